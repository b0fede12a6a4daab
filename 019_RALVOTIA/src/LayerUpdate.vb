' Holds two value snapshots for layer-updating code. One pairs a name, a parent and an expression
' as strings. The other records an AutoCAD layer's handle, line type name and display and plot
' settings. Both are filled only by their constructors and read back through parameterless
' functions, with no setters, so a snapshot does not change after it is built. The stored Handle
' lets code tie a snapshot back to a layer record in the drawing.
Imports System.Security.Cryptography
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.EditorInput

Public Class TransposedObjectDefaults
    Dim _fname As String
    Dim _fparent As String
    Dim _fexpression As String

    ''' <summary>
    ''' Stores the three strings exactly as passed, with no checks, so null or empty values are kept
    ''' and handed back unchanged.
    ''' </summary>
    Sub New(ByVal Name As String, ByVal Parent As String, ByVal Expression As String)
        _fname = Name
        _fparent = Parent
        _fexpression = Expression
    End Sub

    Function Name() As String
        Return _fname
    End Function
    Function Parent() As String
        Return _fparent
    End Function
    Function Expression() As String
        Return _fexpression
    End Function
End Class
Public Class TransposedLayer
    Dim _acadhandle As Handle
    Dim _name As String
    Dim _colour As Autodesk.AutoCAD.Colors.Color
    Dim _lw As LineWeight
    Dim _trans As Autodesk.AutoCAD.Colors.Transparency
    Dim _plot As Boolean
    Dim _freeze As Boolean
    Dim _off As Boolean
    Dim _lock As Boolean
    Dim _ltname As String
    Dim _vpfreeze As Boolean

    ''' <summary>
    ''' Callers must follow this parameter order, which differs from the field order. LineTypeName
    ''' comes third, right after name, yet it is stored near the end, so positional calls that
    ''' follow the field list would put values in the wrong slots.
    ''' </summary>
    Sub New(
           ByVal handle As Handle,
           ByVal name As String,
           ByVal LineTypeName As String,
           ByVal colour As Autodesk.AutoCAD.Colors.Color,
           ByVal lineweight As LineWeight,
           ByVal transparency As Autodesk.AutoCAD.Colors.Transparency,
           ByVal plotable As Boolean,
           ByVal frozen As Boolean,
           ByVal switchedoff As Boolean,
           ByVal locked As Boolean,
           ByVal newVPfreeze As Boolean
           )
        _acadhandle = handle
        _name = name
        _colour = colour
        _lw = lineweight
        _trans = transparency
        _plot = plotable
        _freeze = frozen
        _off = switchedoff
        _lock = locked
        _ltname = LineTypeName
        _vpfreeze = newVPfreeze
    End Sub

    Function Name() As String
        Return _name
    End Function
    Function Handle() As Handle
        Return _acadhandle
    End Function
    Function LineTypeName() As String
        Return _ltname
    End Function
    Function Colour() As Autodesk.AutoCAD.Colors.Color
        Return _colour
    End Function
    Function LineWeight() As LineWeight
        Return _lw
    End Function
    Function Transparency() As Autodesk.AutoCAD.Colors.Transparency
        Return _trans
    End Function
    Function Plotable() As Boolean
        Return _plot
    End Function
    Function Frozen() As Boolean
        Return _freeze
    End Function
    Function SwitchedOff() As Boolean
        Return _off
    End Function
    Function Locked() As Boolean
        Return _lock
    End Function
    ''' <summary>
    ''' CStr turns the stored Boolean into the text "True" or "False", so callers get a String here
    ''' rather than a Boolean and must compare against those words.
    ''' </summary>
    Function NewVPFreeze() As String
        Return CStr(_vpfreeze)
    End Function
End Class
