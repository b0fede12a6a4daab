Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Windows

''' <summary>
''' The command that shows the feature line report palette.
''' </summary>
Public Class Commands

    <CommandMethod("FeatureLineReport")>
    Public Sub ShowFeatureLineReport()
        Dim ps As New PaletteSet("Feature Line Report")
        ps.Add("Feature Line Report", New UC_FeaturLineReport())
        ps.Visible = True
    End Sub

End Class
