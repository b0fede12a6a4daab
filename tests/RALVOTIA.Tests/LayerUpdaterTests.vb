Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.Settings
Imports RALVOTIA
Imports Xunit

' The dialog runs on the sample drawings in stubs/: LegacyLayers.dwg as the active drawing and
' LayerTemplate.dwt as the QNEW template. Handlers that end in a message box are run through the
' functions as the dialog joins them.
Public Class LayerUpdaterTests

    ''' <summary>
    ''' The template sits beside the test assembly and serves both as the QNEW template and as the
    ''' source that the filter and mapping tests read.
    ''' </summary>
    Private ReadOnly Template As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LayerTemplate.dwt")

    Private Function OpenLegacy() As Document
        Dim manager = Core.Application.DocumentManager
        ' Opened for writing and made active, since HandleTest, among others, takes the active
        ' document.
        manager.MdiActiveDocument = manager.Open(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LegacyLayers.dwg"), False)
        Return manager.MdiActiveDocument
    End Function

    Private Function ShowDialog() As FrontEndGUI
        ' Set before the form is built, because GetQNEWTemplate reads this preference; the dialog
        ' then shows the file name and keeps the full path in Tag.
        Application.Preferences.Files.QNewTemplateFile = Template
        Dim form As New FrontEndGUI()
        form.Show()
        Return form
    End Function

    ''' <summary>Runs the action and returns what it wrote to the command line.</summary>
    Private Function Output(action As Action) As String
        ' The editor's messages are expected on Console.Out here; Finally restores the previous
        ' writer even when the action throws, so later output is not lost.
        Dim saved = Console.Out
        Dim writer As New StringWriter()
        Console.SetOut(writer)
        Try
            action()
        Finally
            Console.SetOut(saved)
        End Try
        Return writer.ToString()
    End Function

    Private Function Layer(db As Database, name As String) As LayerTableRecord
        Dim lt As LayerTable = db.LayerTableId.GetObject(OpenMode.ForRead)
        ' Returns Nothing rather than throwing for a missing layer, so assertions can use
        ' Assert.Null.
        Return If(lt.Has(name), CType(lt(name).GetObject(OpenMode.ForRead), LayerTableRecord), Nothing)
    End Function

    Private Function EntityLayers(db As Database) As List(Of String)
        Dim ms As BlockTableRecord = CType(db.BlockTableId.GetObject(OpenMode.ForRead), BlockTable)(BlockTableRecord.ModelSpace).GetObject(OpenMode.ForRead)
        ' Layers in model space order; the assertion on entity layers depends on that order.
        Return ms.Cast(Of ObjectId)().Select(Function(id) CType(id.GetObject(OpenMode.ForRead), Entity).Layer).ToList()
    End Function

    Private Function Nested(filter As Autodesk.AutoCAD.LayerManager.LayerFilter) As List(Of Autodesk.AutoCAD.LayerManager.LayerFilter)
        Return filter.NestedFilters.Cast(Of Autodesk.AutoCAD.LayerManager.LayerFilter)().ToList()
    End Function

    Private Function FilterNames(filter As Autodesk.AutoCAD.LayerManager.LayerFilter) As String
        ' Recursive: each nested name is followed by its own nested names in parentheses, e.g.
        ' "Civil(Roads,Drainage),Annotation".
        Return String.Join(",", Nested(filter).Select(Function(f) f.Name & If(Nested(f).Any(), "(" & FilterNames(f) & ")", "")))
    End Function

    <Fact>
    Public Sub DialogOpensWithQnewTemplateAndTakesACustomOne()
        OpenLegacy()
        Using form = ShowDialog()
            Assert.Equal(Template, form.TextBoxTemplate.Tag)
            Assert.Equal("LayerTemplate.dwt", form.TextBoxTemplate.Text)
            Assert.False(form.ButtonBrowse2Source.Enabled)
            form.RadioButtonCustom.Checked = True
            Assert.True(form.TextBoxTemplate.Enabled AndAlso form.ButtonBrowse2Source.Enabled)
            form.TextBoxTemplate.Tag = "custom.dwg"
            ' Going back to QNEW overwrites the custom path with the QNEW template again.
            form.RadioButtonQNEW.Checked = True
            Assert.Equal(Template, form.TextBoxTemplate.Tag)
            Assert.False(form.TextBoxTemplate.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateLayersBringsTheLegacyDrawingInLineWithTheTemplate()
        Dim doc = OpenLegacy()
        Dim db = doc.Database
        Dim text As String
        Using form = ShowDialog()
            ' Checking the linetype box also checks the import of missing linetypes, so
            ' ApplyLayerSettings may load CENTER from the linetype file for the drawing's units.
            form.CheckBoxLayerLineType.Checked = True
            text = Output(Sub() form.ButtonLightsCameraAction.PerformClick())
        End Using
        ' The processed total adds the stage counts: 107 by handle + 3 by object default + 6
        ' imported + 4 created + 2 modified variants = 122. The 107 equals PrecountTableMatches on
        ' the sample table.
        Assert.Contains("Info: 107 out of 118 updated due to safe Handle match", text)
        Assert.Contains("Info: 3 out of 118 updated due to match with Object Defaults", text)
        Assert.Contains("Info: 6 new layers imported into current drawing", text)
        Assert.Contains("Info: 4 new layers were created as they were missing", text)
        Assert.Contains("Info: 9 'Object default' layer settings were updated", text)
        Assert.Contains("Info: 2 layers that were identified as modified variants have been updated", text)
        Assert.Contains("Info: 3 drawing entities had their layers changed to match the new Object defaults", text)
        Assert.Contains("Info: Layerfilters have been updated", text)
        Assert.Contains("Info: 122 total layers processed including new ones. updated layer total is now 128.", text)

        ' Renamed by handle, with the template's settings that the checkboxes select.
        Dim kerb = Layer(db, "C-ROAD-KERB")
        ' ChangeLayersThatMatch renames the existing record, so the handle stays the mapped one
        ' and the old name disappears.
        Assert.Equal(&H302L, kerb.Handle.Value)
        Assert.Null(Layer(db, "ROAD_KERB"))
        Assert.Equal(3, kerb.Color.ColorIndex)
        Assert.Equal(LineWeight.LineWeight018, kerb.LineWeight)
        Dim centre = Layer(db, "C-ROAD-CENTRE")
        Assert.Equal("CENTER", CType(centre.LinetypeObjectId.GetObject(OpenMode.ForRead), LinetypeTableRecord).Name)
        Assert.False(Layer(db, "C-ROAD-LEVEL").IsLocked)
        Assert.False(Layer(db, "C-ROAD-GRID").IsPlottable)
        ' A layer renamed by the user since is not safe to map; the template's layer is added.
        Assert.NotNull(Layer(db, "STREET LIGHTS"))
        Assert.NotNull(Layer(db, "C-ANNO-TITLE"))
        Assert.NotNull(Layer(db, "C-UTIL-LIGHT"))
        Assert.NotNull(Layer(db, "C-SAMP"))
        Assert.Equal(&H3A0L, Layer(db, "C-ALGN").Handle.Value)

        Dim settings = CivilDocument.GetCivilDocument(db).Settings.DrawingSettings.ObjectLayerSettings
        ' UpdateObjectDefaults has set each object default to the layer that the template's
        ' default names.
        Assert.Equal("C-PROF", settings.GetObjectLayerSetting(SettingsObjectLayerType.Profile).LayerName)
        Assert.Equal("C-SAMP", settings.GetObjectLayerSetting(SettingsObjectLayerType.SampleLine).LayerName)

        ' For a "$0$" layer only the part after the last "$0$" is replaced. For example,
        ' "SURVEY$0$ROAD_KERB" would give the base ROAD_KERB, whose mapped row names C-ROAD-KERB,
        ' and so become "SURVEY$0$C-ROAD-KERB". Entities on a candidate whose base is an object
        ' default's old or new layer move to that default's layer.
        Assert.Equal({"C-ROAD-KERB", "C-ALGN", "C-PROF", "C-PROF", "C-ALGN", "SURVEY$0$C-ROAD-KERB", "XREF$0$MISC"}, EntityLayers(db))
        ' Compared with the filters-only run without deletion, Old Stuff and Legacy are gone here.
        Assert.Equal("Civil(Roads,Drainage),Annotation", FilterNames(db.LayerFilters.Root))
        Assert.Equal("NAME==""C-*""", Nested(db.LayerFilters.Root)(0).FilterExpression)
    End Sub

    ''' <summary>Filters Only, as its handler joins the two functions.</summary>
    Private Sub FiltersOnly(db As Database, deleteUnmatched As Boolean)
        ' The same tree is edited in place and assigned back at the end, so the drawing takes the
        ' edited tree.
        Dim filterTree = db.LayerFilters
        Using iDB As New Database(False, False)
            ' The template is read into a side database without a document; its filters are used
            ' before Using disposes it.
            iDB.ReadDwgFile(Template, FileShare.Read, True, "")
            Dim importFilter = iDB.LayerFilters.Root.NestedFilters
            UpdateFilterTree(filterTree, filterTree.Root, importFilter, 0)
            If deleteUnmatched Then DeleteFilterTree(filterTree, filterTree.Root, importFilter, 0)
        End Using
        db.LayerFilters = filterTree
    End Sub

    <Fact>
    Public Sub FiltersOnlyAddsTheTemplatesFiltersAndDeletesUnmatchedOnesWhenAsked()
        Dim db = OpenLegacy().Database
        FiltersOnly(db, False)
        ' Existing filters keep their places and the template's missing ones are appended:
        ' Drainage after Old Stuff, and Annotation after Legacy.
        Assert.Equal("Civil(Roads,Old Stuff,Drainage),Legacy,Annotation", FilterNames(db.LayerFilters.Root))
        ' Roads takes the template's expression even though the drawing already had a filter of
        ' that name.
        Assert.Equal("NAME==""C-ROAD*""", Nested(Nested(db.LayerFilters.Root)(0))(0).FilterExpression)
        FiltersOnly(db, True)
        ' A second run with deletion removes Old Stuff and Legacy, which the template lacks and
        ' which allow deletion.
        Assert.Equal("Civil(Roads,Drainage),Annotation", FilterNames(db.LayerFilters.Root))
    End Sub

    <Fact>
    Public Sub OptionsFollowTheCheckboxesTheyDependOn()
        OpenLegacy()
        Using form = ShowDialog()
            form.CheckBoxLayerLineType.Checked = True
            Assert.True(form.CheckBoxImportMissingLineTypes.Checked AndAlso form.CheckBoxImportMissingLineTypes.Enabled)
            form.CheckBoxLayerLineType.Checked = False
            Assert.False(form.CheckBoxImportMissingLineTypes.Checked OrElse form.CheckBoxImportMissingLineTypes.Enabled)
            form.CheckBoxLayerFilters.Checked = False
            Assert.False(form.CheckBoxDeleteUnmatchedFilters.Checked OrElse form.CheckBoxDeleteUnmatchedFilters.Enabled)
            form.CheckBoxLayerFilters.Checked = True
            Assert.True(form.CheckBoxDeleteUnmatchedFilters.Enabled)
            ' Re-enabling the filter box enables the delete option but does not check it again.
            Assert.False(form.CheckBoxDeleteUnmatchedFilters.Checked)
        End Using
    End Sub

    <Fact>
    Public Sub HandleFileUpdatesTheMappingFileAndHandleTestReportsItsMatches()
        ' The path HandleTest (button HandleTest) reads; under MONO_IOMAP=all, a file of that very name in the current folder.
        Dim mapping = "c:\autodesk\SYSATIX_Layer_Handles.csv"
        Directory.CreateDirectory(Path.GetDirectoryName(mapping))
        Dim fresh = "c:\autodesk\new\SYSATIX_Layer_Handles.csv"
        ' One stale row: old name ROAD_KERB, old handle 302, new handle 102. HandleFile finds the
        ' template layer with handle 102 and overwrites the new name, master and year, giving
        ' "C-ROAD-KERB,LayerTemplate.dwt,2021".
        File.WriteAllText(mapping, "ROAD_KERB,302,102,OLD-NAME,Old.dwt,2018" & vbLf)
        Try
            ' A missing file (and folder) is written afresh: one row per template layer.
            HandleFile(fresh, Template, 2021)
            ' With no file, every template layer gets a row with its handle as both the old and
            ' the new handle; layer 0, with handle 10, comes first.
            Assert.Equal("0,10,10,0,LayerTemplate.dwt,2021", File.ReadAllLines(fresh)(0))
            ' 118 is the template's layer count.
            Assert.Equal(118, File.ReadAllLines(fresh).Length)

            ' Update Handle File names its template by a drive-letter path, read from the current folder.
            Directory.CreateDirectory("C:/Users/u1")
            File.Copy(Template, "C:/Users/u1/LayerTemplate.dwt", True)
            HandleFile(mapping, "C:\Users\u1\LayerTemplate.dwt", 2021)
            Dim rows = File.ReadAllLines(mapping)
            ' Still 118: the mapped row stands for one template layer, and the other 117 get rows
            ' of their own.
            Assert.Equal(118, rows.Length)
            Assert.Equal("ROAD_KERB,302,102,C-ROAD-KERB,LayerTemplate.dwt,2021", rows(0))
            Assert.Contains("C-ROAD-EDGE,100,100,C-ROAD-EDGE,LayerTemplate.dwt,2021", rows)

            OpenLegacy()
            Dim text As String
            Using form = ShowDialog()
                ' Button7 runs HandleTest on the fixed mapping path. Two rows match, ROAD_KERB by
                ' handle 302 and layer 0 by handle 10, since both still carry their old names.
                text = Output(Sub() form.Button7.PerformClick())
            End Using
            Assert.Contains("Match: ROAD_KERB (302) -> C-ROAD-KERB", text)
            Assert.Contains("Match: 0 (10) -> 0", text)
            Assert.Contains("Info: 2 of 118 rows of SYSATIX_Layer_Handles.csv match the current drawing", text)
        Finally
            File.Delete(mapping)
            File.Delete(fresh)
        End Try
    End Sub

    <Fact>
    Public Sub MappingTableMapsTheSampleLegacyDrawing()
        ' UBound gives the last index, so the resource has 108 rows of six columns, and 107 of
        ' them match below.
        Dim table = CreateArrayFromLayerMappingTable(Global.RALVOTIA.My.Resources.SYSATIX_Layer_Handles)
        Assert.Equal(107, UBound(table, 1))
        Assert.Equal(5, UBound(table, 2))
        Assert.Equal("ROAD_EDGE", table(0, 0))
        ' STREET LIGHTS holds the handle of UTIL_LIGHT under another name, so it is not matched.
        Assert.Equal(107, PrecountTableMatches(OpenLegacy(), table))
        ' TEST MAPPING TABLE prints every row's first column once its message box is closed.
        Using form = ShowDialog()
            Dim closer As New Windows.Forms.Timer With {.Interval = 200}
            ' Every open form except the dialog is closed on each tick, which clears the message
            ' box that the handler shows.
            AddHandler closer.Tick, Sub() Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().Where(Function(f) f IsNot form).ToList().ForEach(Sub(f) f.Close())
            closer.Start()
            Dim printed = Output(Sub() form.Button8.PerformClick())
            closer.Stop()
            ' Each first column is printed followed by "- ", so the output ends with the table's
            ' last two old names.
            Assert.EndsWith("SIGN_BOUND- SIGN_BRIDGE- ", printed)
        End Using
    End Sub

    <Fact>
    Public Sub DiagnosticsPrintWhatTheyRead()
        Dim doc = OpenLegacy()
        Using form = ShowDialog()
            Dim rock = Output(Sub() form.Button5.PerformClick())
            Assert.Contains("Autodesk.AutoCAD.DatabaseServices.Line - Layer 'ROAD_KERB'", rock)
            Assert.Contains("Autodesk.AutoCAD.DatabaseServices.Circle - Layer 'SURVEY$0$C-ALGN'", rock)
            Dim inte = Output(Sub() form.Button4.PerformClick())
            Assert.Contains("Info: junction obj= Junction" & vbLf & "Info: junction obj= JUNCTIONS", inte)
            Assert.Contains("Info:LayerId (930) matched To - JUNCTIONS", inte)
            ' TEST, as its handler lists the styles before its message box.
            Dim styles As New System.Collections.ArrayList()
            ' ListRoot fills the list with StyleInfo entries as it walks the style collections,
            ' writing out each collection it finds.
            Dim test = Output(Sub() form.ListRoot(doc, CivilApplication.ActiveDocument.Styles, styles))
            Assert.Contains("Found collection: SurfaceStyles", test)
            Assert.Equal(3, styles.Count)
            Assert.Contains("Style: Contours 5m", CType(styles(1), FrontEndGUI.StyleInfo).toString())
            Assert.Contains("Param: ContourInterval-5", CType(styles(1), FrontEndGUI.StyleInfo).toString())
        End Using
    End Sub
End Class
