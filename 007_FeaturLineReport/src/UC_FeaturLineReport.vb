' Builds a text report of Civil 3D feature line vertex coordinates, with a site list and a feature
' line list for choosing what to export. Loading fills the site combo box. Choosing a site lists
' its feature lines as checkable "FeatureName,SiteName" entries, and picking objects in the
' drawing checks or adds entries in that same format. The report button parses each checked entry
' back into a feature line name and a site name, finds the objects again, and writes the vertices
' of their base curves. Each handler that reads the drawing calls GetBaseObjects first and goes on
' only when it returns True, then uses AcadDoc and CivilDoc under a document lock and a
' transaction.
#Region "Imports"

Imports System.IO
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Aec
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices.Core

#End Region

''' <summary>
''' The list items' text is the only link between listing, picking and reporting: no ObjectIds are
''' kept, so the report finds each object again by its names.
''' </summary>
Public Class UC_FeaturLineReport

#Region "Form Load "

    ''' <summary>
    ''' The transaction is only read from and is disposed without Commit, so it is aborted and the
    ''' drawing is left unchanged.
    ''' </summary>
    Private Sub UC_FeaturLineReport_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Cbo_Site.Items.Clear()
        LSV_FL.Items.Clear()
        LSV_FL.CheckBoxes = True
        Try
            If GetBaseObjects() Then
                Using AcadLock As DocumentLock = AcadDoc.LockDocument
                Using AcTrans As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application. _
              DocumentManager.MdiActiveDocument.TransactionManager.StartTransaction
                    Dim idc As ObjectIdCollection = CivilDoc.GetSiteIds
                    For Each ObjId As ObjectId In idc
                        Dim OSite As Site = AcTrans.GetObject(ObjId, OpenMode.ForRead)
                        ' Names are added in GetSiteIds order; two sites with the same name give
                        ' two identical entries.
                        Cbo_Site.Items.Add(OSite.Name)
                    Next
                End Using
                End Using
            End If

        Catch ex As System.Exception

            ' Any entries added before the failure stay in the combo box.
            MsgBox(ex.Message)

        End Try
    End Sub 'UC_FeaturLineReport_Load

#End Region

    Private Sub BTN_CreateReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTN_CreateReport.Click
        Try
            ' Only the empty string is rejected; a name made only of spaces reaches the
            ' StreamWriter constructor.
            If TXT_ReportName.Text = "" Then
                MsgBox("Filename for the report is Required !", vbCritical)
                Exit Sub
            End If

            ' The writer is opened before GetBaseObjects is checked, so an existing file is
            ' truncated and a new one created even when nothing is written to it.
            Using t_writer As New StreamWriter(TXT_ReportName.Text)

            If GetBaseObjects() Then
                Using AcadLock As DocumentLock = AcadDoc.LockDocument
                Using acTrans As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager. _
                  MdiActiveDocument.TransactionManager.StartTransaction
                    'Finds all site objects in AutoCAD 
                    Dim idhc As ObjectIdCollection = CivilDoc.GetSiteIds()
                    Dim recSite As Site = Nothing
                    Dim recFeatureLine As FeatureLine = Nothing
                    ' Unchecked items are not skipped outright: each one still gets the blank line
                    ' written at the end of the loop body.
                    For Each itm As ListViewItem In LSV_FL.Items
                        If itm.Checked Then
                            Dim arText(1) As String
                            Dim str As String = itm.SubItems(0).Text
                            ' "FL1,Site A" splits into arText(0) = "FL1" and arText(1) = "Site A",
                            ' which is the format the list builders produce.
                            arText = str.Split(",")


                            For Each objid As ObjectId In idhc
                                recSite = acTrans.
                          GetObject(objid, OpenMode.ForRead)
                                If recSite.Name = arText(1) Then
                                    Exit For
                                End If
                                ' Clearing on each mismatch leaves recSite as Nothing when no site
                                ' name matched, which skips the feature line lookup below.
                                recSite = Nothing
                            Next

                            Dim fixidc As ObjectIdCollection

                            recFeatureLine = Nothing
                            If recSite IsNot Nothing Then

                                fixidc = recSite.GetFeatureLineIds
                                For Each objidf As ObjectId In fixidc
                                    recFeatureLine = acTrans.
                             GetObject(objidf, OpenMode.ForRead)
                                    ' The same clear-on-mismatch pattern: recFeatureLine ends as
                                    ' Nothing unless a feature line of that name exists in the
                                    ' matched site.
                                    If recFeatureLine.Name = arText(0) Then Exit For
                                    recFeatureLine = Nothing
                                Next

                            End If


                            If recFeatureLine IsNot Nothing Then

                                Dim acCurDb As Database = AcadDoc.Database
                                ' Reference the BlockTable to add the 3D polyline
                                Dim acBlkTbl As BlockTable
                                acBlkTbl = acTrans.
                         GetObject(acCurDb.BlockTableId, OpenMode.ForRead)
                                ' Give the BlockTableRecord (model space) to add the
                                ' 3D polyline
                                Dim acBlkTblRec As BlockTableRecord
                                ' Model space is opened for write because the base curve is
                                ' appended to it before its vertices are read.
                                acBlkTblRec = acTrans.GetObject(acBlkTbl( _
                            BlockTableRecord.ModelSpace), OpenMode.ForWrite)


                                Dim p3d As Polyline3d
                                ' A curve cannot be both types, so at most one of p3d and pl is
                                ' set; if neither is, only the name and header lines are written.
                                p3d = TryCast(recFeatureLine.BaseCurve, Polyline3d)

                                Dim pl As Polyline
                                pl = TryCast(recFeatureLine.BaseCurve, Polyline)

                                ' Each feature line block starts with its name, the "X, Y, Z"
                                ' header and a blank line, followed by one row per vertex.
                                t_writer.WriteLine(recFeatureLine.Name)
                                t_writer.WriteLine("X, Y, Z")
                                t_writer.WriteLine()

                                If p3d IsNot Nothing Then

                                    ' Iterating a Polyline3d yields vertex ObjectIds that are
                                    ' opened through acTrans, so the curve is added to the
                                    ' database and the transaction before the loop.
                                    acBlkTblRec.AppendEntity(p3d)
                                    acTrans.AddNewlyCreatedDBObject(p3d, True)

                                    For Each ObjID As ObjectId In p3d

                                        Dim PolylineVertex3D As PolylineVertex3d

                                        PolylineVertex3D = acTrans.
                             GetObject(ObjID, OpenMode.ForRead)

                                        ' Each value is rounded to three places without padding
                                        ' and printed with a dot separator whatever the user's
                                        ' culture, so X = 1234.56789 becomes "1234.568" and 10.5
                                        ' stays "10.5".
                                        t_writer.WriteLine(Math.Round(PolylineVertex3D. _
                                  Position.X, 3).ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Math.Round(PolylineVertex3D. _
                                  Position.Y, 3).ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Math.Round(PolylineVertex3D. _
                                  Position.Z, 3).ToString(System.Globalization.CultureInfo.InvariantCulture))

                                    Next

                                    ' The curve is erased again, and since the transaction is
                                    ' never committed, disposing it rolls back both the append and
                                    ' the erase.
                                    p3d.Erase()

                                ElseIf pl IsNot Nothing Then

                                    acBlkTblRec.AppendEntity(pl)
                                    acTrans.AddNewlyCreatedDBObject(pl, True)

                                    ' A lightweight Polyline only holds 2D vertices, read by index
                                    ' from 0 to NumberOfVertices - 1.
                                    For i As Integer = 0 To pl.NumberOfVertices - 1

                                        Dim PolylineVertex2D As Point2d = pl.GetPoint2dAt(i)

                                        ' Z is always written as a fixed " 0.000" with a leading
                                        ' space, so a vertex at (10.5, 20.25) becomes "10.5,20.25,
                                        ' 0.000".
                                        t_writer.WriteLine(Math.Round(PolylineVertex2D. _
                                  X, 3).ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & Math.Round(PolylineVertex2D. _
                                  Y, 3).ToString(System.Globalization.CultureInfo.InvariantCulture) & ", 0.000")

                                    Next

                                    pl.Erase()

                                End If

                            End If


                        End If

                        ' This blank line is written for every list item, checked or not, so
                        ' unchecked items leave empty lines in the report.
                        t_writer.WriteLine()

                    Next

                    ' Closing here flushes the file while the transaction is still open; the
                    ' enclosing Using disposes the writer again afterwards.
                    t_writer.Close()

                End Using

                End Using

            End If
            End Using

            ' The report is opened with whatever application the shell associates with its
            ' extension, even when GetBaseObjects failed and the file is empty.
            If File.Exists(TXT_ReportName.Text) Then System.Diagnostics.Process.Start(TXT_ReportName.Text)

        Catch ex As System.Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The dialog result is not inspected; the text box is set from FileName whether the user saved
    ''' or cancelled.
    ''' </summary>
    Private Sub BTN_SaveAs_Click(sender As Object, e As EventArgs) Handles BTN_SaveAs.Click
        SaveFileDialog1.Filter = "CSV File (*.csv)|*.csv"
        SaveFileDialog1.DefaultExt = "csv"
        SaveFileDialog1.ShowDialog()
        TXT_ReportName.Text = SaveFileDialog1.FileName
    End Sub

    ''' <summary>
    ''' Rebuilds the list from the selected site only, discarding all previous entries and their
    ''' check states.
    ''' </summary>
    Private Sub Cbo_Site_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Cbo_Site.SelectedIndexChanged
        Try
            LSV_FL.Items.Clear()
            LSV_FL.CheckBoxes = True
            LSV_FL.FullRowSelect = True
            If GetBaseObjects() Then
                Using AcadLock As DocumentLock = AcadDoc.LockDocument
                Using AcTrans As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.
                    DocumentManager.MdiActiveDocument.TransactionManager.StartTransaction
                    Dim idc As ObjectIdCollection = CivilDoc.GetSiteIds
                    Dim OSite As Site = Nothing

                    For Each ObjId As ObjectId In idc
                        OSite = AcTrans.GetObject(ObjId, OpenMode.ForRead)

                        ' Unlike the report lookup, OSite is not cleared on a mismatch: with no
                        ' match it holds the last site read, and it stays Nothing only when there
                        ' are no sites.
                        If OSite.Name = Cbo_Site.SelectedItem Then Exit For
                    Next
                    If OSite IsNot Nothing Then
                        Dim idsf As ObjectIdCollection = OSite.GetFeatureLineIds

                        For Each IDFeature As ObjectId In idsf
                            Dim OFeature As FeatureLine = AcTrans.GetObject(IDFeature, OpenMode.ForRead)
                            ' Writes the "FeatureName,SiteName" text that the report button splits
                            ' on the comma.
                            LSV_FL.Items.Add(OFeature.Name & "," & OSite.Name)
                        Next
                    End If

                End Using
                End Using
            End If
        Catch ex As System.Exception

            MsgBox(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Checks every listed entry so the report includes all of them.
    ''' </summary>
    Private Sub BTN_SelectAll_Click(sender As Object, e As EventArgs) Handles BTN_SelectAll.Click
        Try
            For Each lvwItem As ListViewItem In LSV_FL.Items
                lvwItem.Checked = True
            Next
        Catch ex As System.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Unchecks every entry; a report made afterwards holds only blank lines.
    ''' </summary>
    Private Sub BTN_SelectNone_Click(sender As Object, e As EventArgs) Handles BTN_SelectNone.Click
        Try
            For Each lvwItem As ListViewItem In LSV_FL.Items
                lvwItem.Checked = False
            Next
        Catch ex As System.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub BTN_PickSFL_Click(sender As Object, e As EventArgs) Handles BTN_PickSFL.Click
        If GetBaseObjects() Then
            LSV_FL.CheckBoxes = True
            Dim ed As Editor = AcadDoc.Editor
            Dim psr As PromptSelectionResult
            Try
                ' The user is prompted before the document is locked; a cancelled prompt returns a
                ' status other than OK and nothing is added.
                psr = AcadDoc.Editor.GetSelection()


                Using AcadLock As DocumentLock = AcadDoc.LockDocument
                Using AcTrans As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.
                    DocumentManager.MdiActiveDocument.TransactionManager.StartTransaction
                    If psr.Status = PromptStatus.OK Then
                        Dim set0 As SelectionSet = psr.Value
                        For Each selObj As SelectedObject In set0
                            If Not IsDBNull(selObj) Then
                                ' TryCast yields Nothing for selected objects that are not feature
                                ' lines, so those are ignored.
                                Dim FL As FeatureLine = TryCast(AcTrans.GetObject(selObj.ObjectId,
                                                           OpenMode.ForRead), FeatureLine)
                                If FL IsNot Nothing Then
                                    'gets first Site for Featurline
                                    Dim idc As ObjectIdCollection = CivilDoc.GetSiteIds
                                    Dim OSite As Site = Nothing
                                    Dim OSiteName As String = ""
                                    ' Every site is searched; Exit For only leaves the inner loop,
                                    ' so if several sites listed the id, the last one's name would
                                    ' stand.
                                    For Each ObjId As ObjectId In idc
                                        OSite = AcTrans.GetObject(ObjId, OpenMode.ForRead)

                                        For Each ObjFId As ObjectId In OSite.GetFeatureLineIds
                                            If ObjFId = FL.ObjectId Then
                                                OSiteName = OSite.Name
                                                Exit For
                                            End If
                                        Next

                                    Next
                                    ' A feature line found in no site gives text such as "FL1,"
                                    ' whose site part is empty, and the report then finds no site
                                    ' for it.
                                    Dim Featline As String = FL.Name & "," & OSiteName
                                    Dim flag As Boolean = False
                                    ' An entry that is already listed is only checked, which
                                    ' avoids adding a duplicate.
                                    For Each lvwItem As ListViewItem In LSV_FL.Items
                                        If lvwItem.Text = Featline Then

                                            lvwItem.Checked = True
                                            flag = True
                                            Exit For
                                        End If
                                    Next
                                    If flag = False Then
                                        LSV_FL.Items.Add(Featline)
                                        ' Items.Add appends at the end, so the last index is the
                                        ' entry that was just added.
                                        LSV_FL.Items.Item(LSV_FL.Items.Count - 1).Checked = True
                                    End If
                                End If
                            End If
                        Next
                    End If
                End Using
                End Using
            Catch ex As System.Exception
                MsgBox(ex.Message)
            End Try

        End If
    End Sub
End Class
