' Registers the AutoCAD command UKIELAYERUPDATER, which makes a new FrontEndGUI on each run and
' opens it with ShowDialog.
Imports Autodesk.AutoCAD.Runtime

Namespace RALVOTIA
    Public Class MyCommands
        <CommandMethod("UKIELAYERUPDATER")>
        Public Sub UKIELAYERUPDATER()
            Dim Ofrm = New FrontEndGUI()
            Ofrm.ShowDialog()
        End Sub
    End Class

End Namespace
