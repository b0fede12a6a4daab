' Runs a layer update of the active Civil 3D drawing against a template drawing, whose full path
' is kept in TextBoxTemplate.Tag while TextBoxTemplate.Text shows only its file name.
' ButtonLightsCameraAction_Click is the main path. It copies the checkbox states into the shared
' flags, opens the template as a side database and checks units and how many mapping-table rows
' match. It then runs a chain of optional passes, each gated by its own checkbox, and adds each
' pass's layer pairs to one list before merging layer filters and reporting totals. The other
' buttons are diagnostics that list entity layers, dump Civil style properties through reflection
' or show the mapping table. Option Compare Text makes every string = and <> here
' case-insensitive.
Option Compare Text

Imports Autodesk.AutoCAD.LayerManager
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles
Imports Autodesk.Civil.Settings
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports System.IO

Public Class FrontEndGUI

    ''' <summary>
    ''' Shared snapshot of the option checkboxes, written only by SetPublicVariables. Until that
    ''' first runs they hold the Boolean default False, and afterwards they keep the last copied
    ''' state rather than following the checkboxes live.
    ''' </summary>
    Public Shared pLineType As Boolean
    Public Shared pColour As Boolean
    Public Shared pLineWeight As Boolean
    Public Shared pTranparency As Boolean
    Public Shared pPlot As Boolean
    Public Shared playOn As Boolean
    Public Shared pFreeze As Boolean
    Public Shared pLayLock As Boolean
    Public Shared pVPFreeze As Boolean
    Public Shared pLoadLineTypes As Boolean

    ''' <summary>
    ''' Copies the ten option checkboxes into the shared flags in one step. pLoadLineTypes can only
    ''' be True while pLineType is also True, because CheckBoxLayerLineType_CheckedChanged unchecks
    ''' and disables the import checkbox whenever line types are off.
    ''' </summary>
    Public Sub SetPublicVariables()

        pLineType = CheckBoxLayerLineType.Checked
        pColour = CheckBoxLayerColour.Checked
        pLineWeight = CheckBoxLineWeight.Checked
        pTranparency = CheckBoxLayerTransparancy.Checked
        pPlot = CheckBoxLayerPlot.Checked
        playOn = CheckBoxLayerON.Checked
        pFreeze = CheckBoxLayerFrozen.Checked
        pLayLock = CheckBoxLayerLock.Checked
        pVPFreeze = CheckBoxLayerNewVPFreeze.Checked
        pLoadLineTypes = CheckBoxImportMissingLineTypes.Checked
    End Sub

    ''' <summary>
    ''' Asks for a Yes/No confirmation, then passes HandleFile a fixed CSV path, a fixed template
    ''' path and 2021. The modal "END" box appears only after HandleFile returns, which tells the
    ''' user the work is finished.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If (MsgBox("This will update the layer mapping file, make sure you fully understand what is about to happen. I would check the code first! Do you wish to run me?", MsgBoxStyle.YesNo, "UPDATE") = MsgBoxResult.Yes) Then
            MsgBox("PRESS OK TO START. BE PATIENT, WAIT FOR MESSAGE TO DECLARE END")
            Call HandleFile("c:\autodesk\SYSATIX_Layer_Handles.csv", "C:\Users\user01\AppData\Local\Autodesk\C3D 2021\enu\Template\_Autodesk Civil 3D 2021 SYSATIX-RC.dwt", 2021)
            MsgBox("END")
        End If
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
    End Sub

    Private Function GCN(dllname As String) As List(Of String)
        Dim dclassnames As List(Of String)
        Return dclassnames
    End Function

    'Filters only.
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' Runs just the filter merge that the main run does when CheckBoxLayerFilters is ticked.
        ' The template is read into a database with no document attached, opened with
        ' FileShare.Read, code-page conversion allowed and an empty password.
        Dim doc = Core.Application.DocumentManager.MdiActiveDocument
        Dim db = doc.Database
        Dim filterTree = db.LayerFilters
        Using iDB As New Database(False, False)
            iDB.ReadDwgFile(TextBoxTemplate.Tag, FileShare.Read, True, "")
            Dim importTree = iDB.LayerFilters
            Dim importFilter As LayerFilterCollection = importTree.Root.NestedFilters
            Dim rootfilter As LayerFilter = filterTree.Root
            Dim depth As Integer = 0
            Call UpdateFilterTree(filterTree, rootfilter, importFilter, depth)
            If CheckBoxDeleteUnmatchedFilters.Checked Then
                ' The delete walk starts again from filterTree.Root with depth 0, so it begins at
                ' the top of the tree whatever state the update walk left these variables in.
                rootfilter = filterTree.Root
                depth = 0
                Call DeleteFilterTree(filterTree, rootfilter, importFilter, depth)
            End If
        End Using
        ' Assigning the tree back to db.LayerFilters is what stores the edited filters in the
        ' drawing; changes to the tree object alone are not saved.
        db.LayerFilters = filterTree
        MsgBox("DONE")
    End Sub

    ''' <summary>
    ''' Opens the dialog in the folder of the current template. On OK it stores the full path in
    ''' Tag, which every ReadDwgFile call uses, and only the file name in Text for display.
    ''' </summary>
    Private Sub ButtonBrowse2Source_Click(sender As Object, e As EventArgs) Handles ButtonBrowse2Source.Click
        OpenFileDialogBrowseForSource.InitialDirectory = Path.GetDirectoryName(TextBoxTemplate.Tag)
        If OpenFileDialogBrowseForSource.ShowDialog = DialogResult.OK Then
            TextBoxTemplate.Tag = OpenFileDialogBrowseForSource.FileName
            TextBoxTemplate.Text = Path.GetFileName(OpenFileDialogBrowseForSource.FileName)
        End If
    End Sub


    ''' <summary>
    ''' The default template comes from GetQNEWTemplate and stays in use until the user browses to
    ''' another one.
    ''' </summary>
    Private Sub FrontEndGUI_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim test As String = GetQNEWTemplate()
        TextBoxTemplate.Tag = test
        TextBoxTemplate.Text = Path.GetFileName(test)
    End Sub

    ''' <summary>
    ''' The template box, label and browse button are enabled only in custom mode, so in QNEW mode
    ''' the path cannot be changed by hand.
    ''' </summary>
    Private Sub RadioButtonCustom_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonCustom.CheckedChanged
        TextBoxTemplate.Enabled = RadioButtonCustom.Checked
        LabelTemplate.Enabled = RadioButtonCustom.Checked
        ButtonBrowse2Source.Enabled = RadioButtonCustom.Checked
    End Sub

    Private Sub RadioButtonQNEW_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonQNEW.CheckedChanged
        ' CheckedChanged fires on both radio buttons when the selection moves, so the Checked test
        ' makes the path reload only when QNEW becomes selected. Reloading overwrites any path
        ' chosen by browsing.
        If RadioButtonQNEW.Checked Then
            Dim test As String = GetQNEWTemplate()
            TextBoxTemplate.Tag = test
            TextBoxTemplate.Text = Path.GetFileName(test)
        End If
    End Sub

    Private Sub CheckBoxLayerLineType_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxLayerLineType.CheckedChanged
        ' Ticking line types also ticks the import option, which the user may then untick.
        ' Unticking line types clears and disables it.
        CheckBoxImportMissingLineTypes.Checked = CheckBoxLayerLineType.Checked
        CheckBoxImportMissingLineTypes.Enabled = CheckBoxLayerLineType.Checked

    End Sub

    Private Sub CheckBoxLayerFilters_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBoxLayerFilters.CheckedChanged
        ' When filters are switched off, the delete option is also cleared, so a leftover tick
        ' cannot trigger the deletion pass at run time.
        If CheckBoxLayerFilters.Checked Then
            CheckBoxDeleteUnmatchedFilters.Enabled = True
        Else
            CheckBoxDeleteUnmatchedFilters.Checked = False
            CheckBoxDeleteUnmatchedFilters.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Selects every entity in the active drawing and prints each object's runtime type and layer
    ''' to the command line.
    ''' </summary>
    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        Dim doc = Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Dim selRes As PromptSelectionResult = ed.SelectAll()

        Dim tr As Transaction = db.TransactionManager.StartTransaction()
        Using (tr)
            Dim ent As Autodesk.AutoCAD.DatabaseServices.DBObject
            Try
                ' The transaction is opened before this test, so leaving here still disposes it
                ' through the Using block, and disposal without Commit ends it.
                If selRes.Status <> PromptStatus.OK Then Exit Sub


                For Each selId As ObjectId In selRes.Value.GetObjectIds()
                    ent = tr.GetObject(selId, OpenMode.ForRead)
                    ' The cast to Entity holds for every id that SelectAll returns, because a
                    ' selection set contains only entities.
                    Dim sLayerName As String = CType(ent, Autodesk.AutoCAD.DatabaseServices.Entity).Layer

                    ed.WriteMessage(ent.GetType().ToString() + " - Layer '" + sLayerName + "'" + vbCrLf)
                Next

                tr.Commit()
            Catch ex As Exception
                ed.WriteMessage(ex.ToString())
                tr.Abort()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Prints the object type and layer name of the Civil junction object-layer setting. It then
    ''' scans the layer table for the record whose ObjectId equals that setting's LayerId and prints
    ''' the layer's name.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click

        'this does nothing relivant, just trying thkings out.

        Dim acaddoc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim db As Database = acaddoc.Database

        Dim civilDoc As CivilDocument = CivilApplication.ActiveDocument
        Using tr As Transaction = Core.Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()

            acaddoc.Editor.WriteMessage(vbLf & "Info: junction obj= " & civilDoc.Settings.DrawingSettings.ObjectLayerSettings.GetObjectLayerSetting(SettingsObjectLayerType.Junction).ObjectType.ToString)
            acaddoc.Editor.WriteMessage(vbLf & "Info: junction obj= " & civilDoc.Settings.DrawingSettings.ObjectLayerSettings.GetObjectLayerSetting(SettingsObjectLayerType.Junction).LayerName.ToString())

            Dim holdID As ObjectId = civilDoc.Settings.DrawingSettings.ObjectLayerSettings.GetObjectLayerSetting(SettingsObjectLayerType.Junction).LayerId

            ' The inner transaction is nested in tr and only reads, so it ends without Commit when
            ' its Using block closes.
            Using tr2 As Transaction = db.TransactionManager.StartTransaction()
                Dim lt As LayerTable = tr2.GetObject(db.LayerTableId, OpenMode.ForRead)
                For Each layID In lt
                    Dim ltr As LayerTableRecord = tr2.GetObject(layID, OpenMode.ForRead)
                    ' A line is printed only when the setting's layer id belongs to this drawing's
                    ' layer table; otherwise the loop finishes silently.
                    If ltr.ObjectId = holdID Then
                        acaddoc.Editor.WriteMessage(vbLf & "Info:LayerId " & holdID.ToString & " matched To - " & ltr.Name)
                    End If
                Next
            End Using
            tr.Commit()
        End Using
    End Sub

    Private Sub ButtonLightsCameraAction_Click(sender As Object, e As EventArgs) Handles ButtonLightsCameraAction.Click
        ' Flags are captured before any work, so every pass sees the same option set even if
        ' checkboxes change during the run.
        Call SetPublicVariables()
        Dim pm As Autodesk.AutoCAD.Runtime.ProgressMeter
        pm = New Autodesk.AutoCAD.Runtime.ProgressMeter()
        pm.Start("SYSATIX Layer Update")
        ' The limit matches nine ProgressUp steps of 10000 each (9 x 10000 = 90000); an early exit
        ' stops the meter short of it.
        pm.SetLimit(90000)
        Try

            Dim doc = Core.Application.DocumentManager.MdiActiveDocument
            Dim db As Database = doc.Database

            ' Each enabled pass appends its result pairs here. The list is used for the final
            ' count and as the input to FindUnmolestedLayerNames.
            Dim allLayersThatNeedToBeRenamed As New List(Of KeyValuePair(Of String, String))
            Dim currentscale As String

            '/// import table first.
            ' grep source template file as database, get layer table information
            Using sourcedrawing As New Database(False, False)
                ' The template database stays open for the whole Using block, through the last
                ' optional pass; the filter step reads the template a second time on its own.
                sourcedrawing.ReadDwgFile(TextBoxTemplate.Tag, FileShare.Read, True, "")
                Dim sourcetransposedlayers As List(Of TransposedLayer) = DWGLayerClass(sourcedrawing)
                Dim SourceObjectLayerNames As List(Of KeyValuePair(Of String, String)) = ObjectLayerNames(Autodesk.Civil.ApplicationServices.CivilDocument.GetCivilDocument(sourcedrawing), sourcedrawing, doc.Editor)

                ' Measurement is compared as enum names, for example "English" against "Metric",
                ' and a mismatch prompts only when line types are being updated.
                Dim sourcelinetypeScale As String = sourcedrawing.Measurement.ToString
                Dim civilDoc As CivilDocument = CivilApplication.ActiveDocument
                currentscale = db.Measurement.ToString

                'does linetype scaling match:
                If (sourcelinetypeScale <> currentscale And CheckBoxLayerLineType.Checked) Then
                    If (MsgBox("There Is a discrepancy between drawing units (ACAD.LIN vs ACADISO.LIN).Linetypes may Not be scaled correctly! Do you wish To Continue? ", MsgBoxStyle.YesNo, "Linetype Issue?") = MsgBoxResult.No) Then
                        ' Exit Sub inside the Try still runs Finally, which stops the meter, but
                        ' it skips the Me.Hide after the Try because the form is already closed.
                        Me.Close()
                        Exit Sub
                    End If
                End If
                ' OK start processing
                '   map layers by handle first
                Call ProgressUp(pm, 10000)

                Dim HandleTable(,) As String
                HandleTable = CreateArrayFromLayerMappingTable(My.Resources.SYSATIX_Layer_Handles)
                ' handletable(x,0) = oldname
                ' handletalble(x,1) = oldhandle
                ' handletable(x,2) = newhandle
                'Handletable(x,3) = newName
                ' handletable (x,4) = drawingname of master
                'HandleTable(x,5) = year released


                ' We need to do a table test now to make sure that we can continue. As this chnage process should only 
                '   be executed  on the latest qnew standard template files. 

                Dim TableTestResult As Integer = 0
                Dim recordcount As Integer = 0
                ' The prompt appears only below 100 matches, because AndAlso skips the MsgBox
                ' otherwise. For example, 57 matched rows ask the user, while 100 or more continue
                ' straight on.
                TableTestResult = PrecountTableMatches(doc, HandleTable)
                If (TableTestResult < 100 AndAlso MsgBox("The current drawing was not based on a previous SYSATIX Template. " + vbCr + vbCr + _
                                                     "(info: " & TableTestResult & " layers matched criteria). " & vbCr & vbCr & _
                                                     "Processing can proceed, but results maybe inconsistant. Are you sure that you wish to continue?", _
                                                     MsgBoxStyle.YesNo, "Continue Processing") = MsgBoxResult.No) Then
                    'Not a sysatix drawing and should not be processed. Conitinue only if you understand the risk.
                    Me.Close()
                    Exit Sub
                End If

                Call ProgressUp(pm, 10000)
                ' first pass map and update layers from handles.
                If (CheckBoxRenameByHandleMatch.Checked) Then
                    ' Handle matching runs first, so later passes work on a drawing whose layers
                    ' may already be renamed.
                    Dim renamedlayers = ChangeLayersThatMatch(doc, HandleTable, sourcetransposedlayers)
                    allLayersThatNeedToBeRenamed.AddRange(renamedlayers)
                    doc.Editor.WriteMessage(vbLf + "Info: " & renamedlayers.Count & " out of " & sourcetransposedlayers.Count & " updated due to safe Handle match")
                End If

                Call ProgressUp(pm, 10000)
                ' Now update layers on the basis of civil3d object defaults
                If (CheckBoxRenameBasedOnObjectDefaults.Checked) Then
                    Dim objectlayers = UpdateLayersBasedOnNewObjectDefauts(doc, SourceObjectLayerNames, civilDoc, sourcetransposedlayers)
                    allLayersThatNeedToBeRenamed.AddRange(objectlayers)
                    doc.Editor.WriteMessage(vbLf + "Info: " & objectlayers.Count & " out of " & sourcetransposedlayers.Count & " updated due to match with Object Defaults" + vbCrLf)
                End If
                ' now add any lays that exist in the source but are not in the target aka missing (with updated settings if found)
                Call ProgressUp(pm, 10000)
                If (CheckBoxAddMissingLayers.Checked) Then
                    Dim addedLayers = AddMissingLayers(doc, sourcetransposedlayers)
                    allLayersThatNeedToBeRenamed.AddRange(addedLayers)
                    doc.Editor.WriteMessage(vbLf + "Info: " & addedLayers.Count & " new layers imported into current drawing")
                End If
                ' Now add missing object layers that are not currently defined in the target but are defined in the source. 
                Call ProgressUp(pm, 10000)
                If (CheckBoxAddLayersNotLinkedObjectDefaults.Checked) Then
                    Dim addedlayers = AddMissingObjectLayers(doc, SourceObjectLayerNames)
                    allLayersThatNeedToBeRenamed.AddRange(addedlayers)
                    doc.Editor.WriteMessage(vbLf + "Info: " & addedlayers.Count & " new layers were created as they were missing")
                End If
                ' copy object defualt settings to the target, creating per object specific object defaults.
                Call ProgressUp(pm, 10000)
                If (CheckBoxUpdateObjectDefaults.Checked) Then
                    ' ObjectDefdetails feeds both the entity move and the modified-layer pass.
                    ' Those two options therefore only take effect when
                    ' CheckBoxUpdateObjectDefaults is ticked, and the second only when
                    ' CheckBoxChangeEntities is also ticked.
                    Dim ObjectDefdetails = UpdateObjectDefaults(db, CivilApplication.ActiveDocument, doc, SourceObjectLayerNames, False)

                    doc.Editor.WriteMessage(vbLf + "Info: " & ObjectDefdetails.Count & " 'Object default' layer settings were updated" + vbCrLf)
                    ' At this point all the civil3D object default layers should be set the same as the .dwt file. this may not have happened in lega SYSATIX drawings by SYSATIX sister companies without strick adherence to CAD setup
                    '   we can now corecy any entities on layers in the new unwised/folder (see below) that can be matched to old layers (without the $0$ denotion). 
                    '   and vias verca if found. That is to say child  objects whose layers match old object defaults can be moved to the relivante correct layer.
                    If (CheckBoxChangeEntities.Checked) Then
                        ' create a list of candidates. Layers with $0$ in the name. These are unsupported layers that represent object default objects draw on a none civil 3D management system.
                        ' get a list of layers with $0$ on the name(unmolested manually drawn layers (havent been renamed as a result of the above code), because evberyting else does.
                        Dim UnmolestedLayerNames As List(Of String)
                        ' The list is built from the pairs gathered so far, so layers added by the
                        ' modified-layer pass below are not in it. Both later steps use this same
                        ' earlier list.
                        UnmolestedLayerNames = FindUnmolestedLayerNames(doc, allLayersThatNeedToBeRenamed)
                        'update items on layers in the unmolested layer list if they match old (current) object defaults.
                        Dim changecount As Integer = 0
                        ' The count is computed here but printed only after the optional
                        ' modified-layer pass.
                        changecount = UpdateEntitiesThatMatchOldObjectdefaults(doc, ObjectDefdetails, UnmolestedLayerNames)

                        If (CheckBoxUpdateLayerMods.Checked) Then
                            Dim updatedmodifiedlayers = UpdateLayersThatHaveBeenModified(doc, HandleTable, UnmolestedLayerNames, ObjectDefdetails)
                            doc.Editor.WriteMessage(vbLf + "Info: " & updatedmodifiedlayers.Count & " layers that were identified as modified variants have been updated" + vbCrLf)
                            allLayersThatNeedToBeRenamed.AddRange(updatedmodifiedlayers)
                        End If

                        doc.Editor.WriteMessage(vbLf + "Info: " & changecount & " drawing entities had their layers changed to match the new Object defaults" + vbCrLf)
                    End If
                End If
                Call ProgressUp(pm, 10000)
            End Using
            ' Same filter merge as Button3_Click, placed after the template Using block closes, so
            ' the template file is opened again here.
            If (CheckBoxLayerFilters.Checked) Then
                Dim filterTree = db.LayerFilters
                Using iDB As New Database(False, False)
                    iDB.ReadDwgFile(TextBoxTemplate.Tag, FileShare.Read, True, "")
                    Dim importTree = iDB.LayerFilters
                    Dim importFilter As LayerFilterCollection = importTree.Root.NestedFilters
                    Dim rootfilter As LayerFilter = filterTree.Root
                    Dim depth As Integer = 0
                    Call UpdateFilterTree(filterTree, rootfilter, importFilter, depth)
                    If CheckBoxDeleteUnmatchedFilters.Checked Then
                        rootfilter = filterTree.Root
                        depth = 0
                        Call DeleteFilterTree(filterTree, rootfilter, importFilter, depth)
                    End If
                End Using
                db.LayerFilters = filterTree
                doc.Editor.WriteMessage(vbLf + "Info: Layerfilters have been updated" + vbCrLf)
            End If

            Call ProgressUp(pm, 10000)
            Dim count As Integer = 0
            ' Counts every layer table record after all passes. The read-only transaction is
            ' disposed without Commit.
            Using trans As Transaction = doc.Database.TransactionManager.StartTransaction()
                Dim ltbl As LayerTable = trans.GetObject(doc.Database.LayerTableId, OpenMode.ForRead)

                For Each lId As ObjectId In ltbl
                    count = count + 1
                Next lId
            End Using

            Call ProgressUp(pm, 10000)
            ' The first number counts pairs collected across passes, so a layer touched by two
            ' passes adds two; the second is the actual layer table size.
            doc.Editor.WriteMessage(vbLf + "Info: " & allLayersThatNeedToBeRenamed.Count & " total layers processed including new ones. updated layer total is now " & count & ". Please purge uneeded layers." + vbCrLf)

        Catch ex As Exception
            ' Any exception ends the run with this message. Finally still stops and disposes the
            ' meter, and the form is then hidden.
            MsgBox("Something went wrong, the error was '" & ex.Message & "'. The layer conversion tool cannot continue", MsgBoxStyle.Critical, "Problem Encountered")
        Finally

        pm.Stop()
        pm.Dispose()
        End Try

        ' The form is hidden, not closed, so it can be shown again with its checkbox states
        ' intact.
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Collects StyleInfo entries for the style tree under civilDoc.Styles through ListRoot. It
    ''' prints only surface-style entries to the command line and then shows the total entry count.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        Dim doc = Core.Application.DocumentManager.MdiActiveDocument
        Dim civilDoc As CivilDocument = CivilApplication.ActiveDocument
        '   /// a = new method for making generic list of all styles.
        Dim MainStyleList As New System.Collections.ArrayList

        Dim Sroot = civilDoc.Styles
        ListRoot(doc, Sroot, MainStyleList)

        For Each entry As StyleInfo In MainStyleList
            ' With Option Compare Text these tests ignore case, so a Parent of "surfacestyles"
            ' would also match.
            If entry.name = "SurfaceStyles" Or entry.Parent = "SurfaceStyles" Then
                doc.Editor.WriteMessage(entry.toString())
            End If
        Next
        MsgBox(MainStyleList.Count)

    End Sub

    ''' <summary>
    ''' Reads the property pf from MyStylesRoot by reflection and, if it is not Nothing, treats it
    ''' as a StyleCollectionBase. For each style id it records the style's name, runtime type and
    ''' every declared public instance property as text.
    ''' </summary>
    Private Sub ListCollection(ByRef Acaddoc As Document, ByRef objectType As Type, ByRef pf As Reflection.PropertyInfo, ByRef MyStylesRoot As Object, ByRef SL As System.Collections.ArrayList)
        Dim myParamList() As Object
        ' myParamList is never assigned, so the getter is invoked with no arguments.
        Dim obj As Object = objectType.InvokeMember(pf.Name, Reflection.BindingFlags.GetProperty, Nothing, MyStylesRoot, myParamList)
        If Not obj Is Nothing Then
            Dim stylecol As StyleCollectionBase = obj
            Using transac As Transaction = Acaddoc.Database.TransactionManager.StartTransaction()
                For Each objid As Object In stylecol
                    ' Each id is opened read-only in one transaction for the whole collection, and
                    ' the transaction ends without Commit.
                    Dim clsstyle = CType(transac.GetObject(CType(objid, ObjectId), OpenMode.ForRead), StyleBase)
                    Dim ThisStyle As New StyleInfo
                    ThisStyle.name = clsstyle.Name
                    ThisStyle.type = clsstyle.GetType().ToString()
                    Dim myType As Type = clsstyle.GetType
                    Dim myPropInfo As Reflection.PropertyInfo() = myType.GetProperties _
                        (Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)

                    Dim property1 As Reflection.PropertyInfo

                    For Each property1 In myPropInfo
                        Dim tvalue As Object = Nothing
                        ' A property whose name contains "Application" or "Document" is skipped.
                        If property1.Name.Contains("Application") Or property1.Name.Contains("Document") Then Continue For
                        Try
                            ' A getter that returns Nothing makes tvalue.GetType throw. The
                            ' general Catch then turns it into "NULL", as it does for indexed
                            ' properties called without arguments.
                            tvalue = myType.InvokeMember(property1.Name, Reflection.BindingFlags.GetProperty, Nothing, clsstyle, myParamList)
                            If tvalue.GetType.Name = "ObjectId" Then
                                ' An ObjectId value is replaced by the name of the object it
                                ' refers to. If that object is not a StyleBase, the cast throws
                                ' and the value becomes "NULL".
                                tvalue = CType(transac.GetObject(CType(tvalue, ObjectId), OpenMode.ForRead), StyleBase).Name
                            End If
                        Catch ex As System.Reflection.TargetInvocationException
                            tvalue = "NULL"
                        Catch ex As Exception
                            tvalue = "NULL"
                        End Try

                        ' Only the first value for a property name is kept, so a repeated name
                        ' cannot make Add throw.
                        If Not ThisStyle.paramValues.ContainsKey(property1.Name) Then ThisStyle.paramValues.Add(property1.Name, tvalue.ToString)
                    Next

                    ' Parent holds the collection property name, for example "SurfaceStyles",
                    ' which is what the filter in Button6_Click matches on.
                    ThisStyle.Parent = pf.Name
                    SL.Add(ThisStyle)
                Next
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Plain record for one style: the collection it came from, its name, its runtime type and its
    ''' property values as strings keyed by property name.
    ''' </summary>
    Public Class StyleInfo
        Public Parent As String
        Public name As String
        Public type As String
        Public paramValues As New Dictionary(Of String, String)
        ''' <summary>
        ''' This is not declared Overrides, so it shadows Object.ToString. The text is used only
        ''' through a StyleInfo-typed reference, as in Button6_Click. It gives one header line, then
        ''' one indented "Param: name-value" line per dictionary entry.
        ''' </summary>
        Public Function toString() As String
            Dim returntext As String = "Patent: " & Parent & " Style: " & name & " Type: " & type & vbCrLf
            For Each item In paramValues
                returntext = returntext & "   Param: " & item.Key & "-" & item.Value & vbCrLf
            Next
            Return returntext
        End Function

    End Class
    ''' <summary>
    ''' Walks a style root recursively. Each declared public instance property whose type name
    ''' contains "Collection" is handed to ListCollection, and one containing "Root" is read and
    ''' walked the same way. Collection is tested first, so a type name containing both words counts
    ''' as a collection.
    ''' </summary>
    Public Sub ListRoot(ByVal acaddoc As Document, ByVal root As Object, ByRef SL As System.Collections.ArrayList)

        Dim myType As Type = root.GetType
        Dim myParamList() As Object

        acaddoc.Editor.WriteMessage("Object Type is : " & myType.Name & vbCrLf)
        Dim myPropInfo As Reflection.PropertyInfo() = myType.GetProperties _
            (Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)

        Dim property1 As Reflection.PropertyInfo
        For Each property1 In myPropInfo

            If property1.PropertyType.ToString.Contains("Collection") Then
                acaddoc.Editor.WriteMessage("Found collection: " & property1.Name & vbCrLf)
                ListCollection(acaddoc, myType, property1, root, SL)
            ElseIf property1.PropertyType.ToString.Contains("Root") Then
                Dim propertyvalue = myType.InvokeMember(property1.Name, Reflection.BindingFlags.GetProperty, Nothing, root, myParamList)
                acaddoc.Editor.WriteMessage("do i ever get here ??? " & property1.Name & vbCrLf)
                ' Exit For ends the scan of this root, so properties after a Nothing-valued Root
                ' property are not visited.
                If propertyvalue Is Nothing Then Exit For
                Call ListRoot(acaddoc, propertyvalue, SL)
            ElseIf property1.PropertyType.ToString.Contains("Default") Then
                'dont need to list these anymore.

            End If
        Next
    End Sub

    ''' <summary>
    ''' Item throws ArgumentException for a name not in the point label style collection, which is
    ''' turned into False. Other exception types reach the caller.
    ''' </summary>
    Public Function PointLabelStyleExists(civDoc As CivilDocument, name As String) As Boolean
        Dim result As Boolean = False
        Dim LSC As LabelStyleCollection = civDoc.Styles.LabelStyles.PointLabelStyles.LabelStyles
        Try
            Dim ptLabelStyle As ObjectId = LSC.Item(name)
            result = True
        Catch ex As ArgumentException
            'Does Not exist

        End Try
        Return result
    End Function

    Private Sub ButtonHelp_Click(sender As Object, e As EventArgs) Handles ButtonHelp.Click
        MsgBox("This is Version 1.0.2b", MsgBoxStyle.Information, "Help")

    End Sub

    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        ' Passes a fixed CSV path to HandleTest.
        Call HandleTest("c:\autodesk\SYSATIX_Layer_Handles.csv")
    End Sub

    ''' <summary>
    ''' Loads the embedded mapping table and reports its upper bounds, columns first and then rows.
    ''' It then prints column 0 of every row to the command line.
    ''' </summary>
    Private Sub Button8_Click(sender As Object, e As EventArgs) Handles Button8.Click
        Dim Acaddoc As Document = Core.Application.DocumentManager.MdiActiveDocument
        Dim DwtArray = CreateArrayFromLayerMappingTable(My.Resources.SYSATIX_Layer_Handles)
        ' UBound returns the last index, not a count. A table with 6 columns and 300 rows would
        ' show "array is 5 x 299".
        MsgBox("array is " & UBound(DwtArray, 2) & " x " & UBound(DwtArray, 1))
        Acaddoc.Editor.WriteMessage(vbLf & "INFO:- ")
        For i = 0 To UBound(DwtArray, 1)
            Acaddoc.Editor.WriteMessage(DwtArray(i, 0) & "- ")
        Next


    End Sub
End Class
