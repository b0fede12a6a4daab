' Gives AutoCAD an extension application entry point whose load and unload hooks are both empty.
Imports Autodesk.AutoCAD.Runtime

Namespace LAYERUPDATER4
    Public Class MyPlugin
        Implements IExtensionApplication

        Public Sub Initialize() Implements IExtensionApplication.Initialize
        End Sub

        Public Sub Terminate() Implements IExtensionApplication.Terminate
        End Sub

    End Class
End Namespace
