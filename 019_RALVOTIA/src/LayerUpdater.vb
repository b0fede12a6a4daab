Option Compare Text

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.LayerManager
Imports Autodesk.Civil.ApplicationServices
Imports Autodesk.Civil.Settings
Imports System.IO

''' <summary>
''' The stages and helpers that the dialog joins. The shared flags of FrontEndGUI choose which
''' template layer settings a stage copies. The mapping table has one row per layer:
''' old name, old handle, new handle, new name, master drawing, year (handles in hexadecimal).
''' </summary>
Public Module LayerUpdater

    ''' <summary>
    ''' The template that the host's QNEW command starts a drawing from.
    ''' </summary>
    Function GetQNEWTemplate() As String
        Return Autodesk.AutoCAD.ApplicationServices.Application.Preferences.Files.QNewTemplateFile
    End Function

    Sub ProgressUp(ByVal pm As Autodesk.AutoCAD.Runtime.ProgressMeter, ByVal steps As Integer)
        For i = 1 To steps
            pm.MeterProgress()
        Next
    End Sub

    ''' <summary>
    ''' A snapshot of every layer of the database. A layer without a linetype reads "Continuous".
    ''' </summary>
    Function DWGLayerClass(ByVal db As Database) As List(Of TransposedLayer)
        Dim layers As New List(Of TransposedLayer)
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim lt As LayerTable = tr.GetObject(db.LayerTableId, OpenMode.ForRead)
            For Each id As ObjectId In lt
                Dim ltr As LayerTableRecord = tr.GetObject(id, OpenMode.ForRead)
                Dim ltName As String = "Continuous"
                If Not ltr.LinetypeObjectId.IsNull Then ltName = CType(tr.GetObject(ltr.LinetypeObjectId, OpenMode.ForRead), LinetypeTableRecord).Name
                layers.Add(New TransposedLayer(ltr.Handle, ltr.Name, ltName, ltr.Color, ltr.LineWeight, ltr.Transparency,
                                               ltr.IsPlottable, ltr.IsFrozen, ltr.IsOff, ltr.IsLocked, Not ltr.ViewportVisibilityDefault))
            Next
        End Using
        Return layers
    End Function

    ''' <summary>
    ''' Each civil object type (key) and the layer that its object default names (value).
    ''' </summary>
    Function ObjectLayerNames(ByVal civilDoc As CivilDocument, ByVal db As Database, ByVal ed As Autodesk.AutoCAD.EditorInput.Editor) As List(Of KeyValuePair(Of String, String))
        Dim names As New List(Of KeyValuePair(Of String, String))
        Dim settings = civilDoc.Settings.DrawingSettings.ObjectLayerSettings
        For Each objectType As SettingsObjectLayerType In [Enum].GetValues(GetType(SettingsObjectLayerType))
            Dim setting = settings.GetObjectLayerSetting(objectType)
            names.Add(New KeyValuePair(Of String, String)(setting.ObjectType.ToString(), setting.LayerName))
        Next
        Return names
    End Function

    ''' <summary>
    ''' One row per non-empty line of comma separated text, six columns (see above).
    ''' </summary>
    Function CreateArrayFromLayerMappingTable(ByVal table As String) As String(,)
        Dim lines = table.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.Trim() <> "").ToArray()
        Dim result(lines.Length - 1, 5) As String
        For i = 0 To lines.Length - 1
            Dim cells = lines(i).Split(","c)
            For j = 0 To 5
                result(i, j) = If(j < cells.Length, cells(j).Trim(), "")
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' The drawing's layer that a row maps: the layer with the row's old handle, if it still has
    ''' the row's old name. Nothing otherwise.
    ''' </summary>
    Private Function MatchedLayer(ByVal tr As Transaction, ByVal db As Database, ByVal HandleTable(,) As String, ByVal row As Integer) As LayerTableRecord
        Dim id As ObjectId = db.GetObjectId(False, New Handle(Convert.ToInt64(HandleTable(row, 1), 16)), 0)
        If id.IsNull OrElse id.IsErased Then Return Nothing
        Dim ltr = TryCast(tr.GetObject(id, OpenMode.ForRead), LayerTableRecord)
        If ltr Is Nothing OrElse ltr.Name <> HandleTable(row, 0) Then Return Nothing
        Return ltr
    End Function

    Function PrecountTableMatches(ByVal doc As Document, ByVal HandleTable(,) As String) As Integer
        Dim count As Integer = 0
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            For i = 0 To UBound(HandleTable, 1)
                If MatchedLayer(tr, doc.Database, HandleTable, i) IsNot Nothing Then count += 1
            Next
        End Using
        Return count
    End Function

    ''' <summary>
    ''' Copies the template layer's settings that the shared flags select. A linetype the drawing
    ''' lacks is loaded from the host's linetype file for the drawing's units when pLoadLineTypes
    ''' is set; otherwise the layer keeps its linetype.
    ''' </summary>
    Private Sub ApplyLayerSettings(ByVal tr As Transaction, ByVal db As Database, ByVal ltr As LayerTableRecord, ByVal source As TransposedLayer)
        If FrontEndGUI.pLineType Then
            Dim ltt As LinetypeTable = tr.GetObject(db.LinetypeTableId, OpenMode.ForRead)
            If Not ltt.Has(source.LineTypeName) AndAlso FrontEndGUI.pLoadLineTypes Then
                Try
                    db.LoadLineTypeFile(source.LineTypeName, If(db.Measurement = MeasurementValue.English, "acad.lin", "acadiso.lin"))
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    ' Not in the linetype file: the layer keeps its linetype.
                End Try
            End If
            If ltt.Has(source.LineTypeName) Then ltr.LinetypeObjectId = ltt(source.LineTypeName)
        End If
        If FrontEndGUI.pColour Then ltr.Color = source.Colour
        If FrontEndGUI.pLineWeight Then ltr.LineWeight = source.LineWeight
        If FrontEndGUI.pTranparency Then ltr.Transparency = source.Transparency
        If FrontEndGUI.pPlot Then ltr.IsPlottable = source.Plotable
        If FrontEndGUI.playOn Then ltr.IsOff = source.SwitchedOff
        If FrontEndGUI.pFreeze Then ltr.IsFrozen = source.Frozen
        If FrontEndGUI.pLayLock Then ltr.IsLocked = source.Locked
        If FrontEndGUI.pVPFreeze Then ltr.ViewportVisibilityDefault = Not CBool(source.NewVPFreeze)
    End Sub

    ''' <summary>
    ''' Renames each layer that a row matches to the name of the template layer with the row's new
    ''' handle and gives it that layer's settings. A rename that would clash with another layer of
    ''' the drawing is skipped. Returns (old name, new name) per layer changed.
    ''' </summary>
    Function ChangeLayersThatMatch(ByVal doc As Document, ByVal HandleTable(,) As String, ByVal sourcelayers As List(Of TransposedLayer)) As List(Of KeyValuePair(Of String, String))
        Dim changed As New List(Of KeyValuePair(Of String, String))
        Dim db As Database = doc.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim lt As LayerTable = tr.GetObject(db.LayerTableId, OpenMode.ForRead)
            For i = 0 To UBound(HandleTable, 1)
                Dim ltr = MatchedLayer(tr, db, HandleTable, i)
                If ltr Is Nothing Then Continue For
                Dim newHandle As Long = Convert.ToInt64(HandleTable(i, 2), 16)
                Dim source = sourcelayers.Find(Function(l) l.Handle().Value = newHandle)
                If source Is Nothing OrElse ltr.Name = "0" Then Continue For
                If lt.Has(source.Name()) AndAlso lt(source.Name()) <> ltr.ObjectId Then Continue For
                Dim oldName As String = ltr.Name
                ltr = tr.GetObject(ltr.ObjectId, OpenMode.ForWrite)
                ltr.Name = source.Name()
                ApplyLayerSettings(tr, db, ltr, source)
                changed.Add(New KeyValuePair(Of String, String)(oldName, source.Name()))
            Next
            tr.Commit()
        End Using
        Return changed
    End Function

    ''' <summary>
    ''' Where the drawing's object default for a type names another layer than the template's, the
    ''' drawing's layer is renamed to the template's name (unless that name is taken) and given the
    ''' template layer's settings. The object defaults themselves are left to UpdateObjectDefaults.
    ''' </summary>
    Function UpdateLayersBasedOnNewObjectDefauts(ByVal doc As Document, ByVal SourceObjectLayerNames As List(Of KeyValuePair(Of String, String)), ByVal civilDoc As CivilDocument, ByVal sourcelayers As List(Of TransposedLayer)) As List(Of KeyValuePair(Of String, String))
        Dim changed As New List(Of KeyValuePair(Of String, String))
        Dim db As Database = doc.Database
        Dim settings = civilDoc.Settings.DrawingSettings.ObjectLayerSettings
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim lt As LayerTable = tr.GetObject(db.LayerTableId, OpenMode.ForRead)
            For Each pair In SourceObjectLayerNames
                Dim current As String = settings.GetObjectLayerSetting([Enum].Parse(GetType(SettingsObjectLayerType), pair.Key)).LayerName
                If current = pair.Value OrElse current = "0" OrElse Not lt.Has(current) OrElse lt.Has(pair.Value) Then Continue For
                Dim ltr As LayerTableRecord = tr.GetObject(lt(current), OpenMode.ForWrite)
                ltr.Name = pair.Value
                Dim source = sourcelayers.Find(Function(l) l.Name() = pair.Value)
                If source IsNot Nothing Then ApplyLayerSettings(tr, db, ltr, source)
                changed.Add(New KeyValuePair(Of String, String)(current, pair.Value))
            Next
            tr.Commit()
        End Using
        Return changed
    End Function

    ''' <summary>
    ''' Adds each template layer that the drawing lacks, with the template's settings that the
    ''' flags select. Returns (name, name) per layer added.
    ''' </summary>
    Function AddMissingLayers(ByVal doc As Document, ByVal sourcelayers As List(Of TransposedLayer)) As List(Of KeyValuePair(Of String, String))
        Dim added As New List(Of KeyValuePair(Of String, String))
        Dim db As Database = doc.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim lt As LayerTable = tr.GetObject(db.LayerTableId, OpenMode.ForWrite)
            For Each source In sourcelayers
                If lt.Has(source.Name()) Then Continue For
                Dim ltr As New LayerTableRecord()
                ltr.Name = source.Name()
                lt.Add(ltr)
                tr.AddNewlyCreatedDBObject(ltr, True)
                ApplyLayerSettings(tr, db, ltr, source)
                added.Add(New KeyValuePair(Of String, String)(source.Name(), source.Name()))
            Next
            tr.Commit()
        End Using
        Return added
    End Function

    ''' <summary>
    ''' Adds, with default settings, each layer that a template object default names and the
    ''' drawing lacks. Returns (name, name) per layer added.
    ''' </summary>
    Function AddMissingObjectLayers(ByVal doc As Document, ByVal SourceObjectLayerNames As List(Of KeyValuePair(Of String, String))) As List(Of KeyValuePair(Of String, String))
        Dim added As New List(Of KeyValuePair(Of String, String))
        Dim db As Database = doc.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim lt As LayerTable = tr.GetObject(db.LayerTableId, OpenMode.ForWrite)
            For Each pair In SourceObjectLayerNames
                If lt.Has(pair.Value) Then Continue For
                Dim ltr As New LayerTableRecord()
                ltr.Name = pair.Value
                lt.Add(ltr)
                tr.AddNewlyCreatedDBObject(ltr, True)
                added.Add(New KeyValuePair(Of String, String)(pair.Value, pair.Value))
            Next
            tr.Commit()
        End Using
        Return added
    End Function

    ''' <summary>
    ''' Sets each object default of the drawing to the template's layer. Returns one record per
    ''' default changed: Name is the object type, Parent the layer it named before, Expression the
    ''' layer it names now. With ShowEach every change is also written to the command line.
    ''' </summary>
    Function UpdateObjectDefaults(ByVal db As Database, ByVal civilDoc As CivilDocument, ByVal doc As Document, ByVal SourceObjectLayerNames As List(Of KeyValuePair(Of String, String)), ByVal ShowEach As Boolean) As List(Of TransposedObjectDefaults)
        Dim changed As New List(Of TransposedObjectDefaults)
        Dim settings = civilDoc.Settings.DrawingSettings.ObjectLayerSettings
        For Each pair In SourceObjectLayerNames
            Dim setting = settings.GetObjectLayerSetting([Enum].Parse(GetType(SettingsObjectLayerType), pair.Key))
            If setting.LayerName = pair.Value Then Continue For
            changed.Add(New TransposedObjectDefaults(pair.Key, setting.LayerName, pair.Value))
            If ShowEach Then doc.Editor.WriteMessage(vbLf & "Info: " & pair.Key & " default layer " & setting.LayerName & " -> " & pair.Value)
            setting.LayerName = pair.Value
        Next
        Return changed
    End Function

    ''' <summary>
    ''' The drawing's layers with "$0$" in the name that no earlier stage renamed or added.
    ''' </summary>
    Function FindUnmolestedLayerNames(ByVal doc As Document, ByVal processed As List(Of KeyValuePair(Of String, String))) As List(Of String)
        Dim names As New List(Of String)
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim lt As LayerTable = tr.GetObject(doc.Database.LayerTableId, OpenMode.ForRead)
            For Each id As ObjectId In lt
                Dim name As String = CType(tr.GetObject(id, OpenMode.ForRead), LayerTableRecord).Name
                If name.Contains("$0$") AndAlso Not processed.Exists(Function(p) p.Key = name OrElse p.Value = name) Then names.Add(name)
            Next
        End Using
        Return names
    End Function

    ''' <summary>
    ''' The part of a "$0$" layer name after its last "$0$".
    ''' </summary>
    Private Function BaseLayerName(ByVal name As String) As String
        Return name.Substring(name.LastIndexOf("$0$") + 3)
    End Function

    ''' <summary>
    ''' Moves each entity on one of the candidate layers whose base name is an object default's old
    ''' or new layer onto the new layer. Returns the number of entities moved.
    ''' </summary>
    Function UpdateEntitiesThatMatchOldObjectdefaults(ByVal doc As Document, ByVal ObjectDefdetails As List(Of TransposedObjectDefaults), ByVal candidates As List(Of String)) As Integer
        Dim count As Integer = 0
        Dim selRes = doc.Editor.SelectAll()
        If selRes.Status <> Autodesk.AutoCAD.EditorInput.PromptStatus.OK Then Return 0
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim lt As LayerTable = tr.GetObject(doc.Database.LayerTableId, OpenMode.ForRead)
            For Each id As ObjectId In selRes.Value.GetObjectIds()
                Dim ent As Entity = tr.GetObject(id, OpenMode.ForRead)
                If Not candidates.Exists(Function(c) c = ent.Layer) Then Continue For
                Dim baseName As String = BaseLayerName(ent.Layer)
                Dim found = ObjectDefdetails.Find(Function(d) d.Parent() = baseName OrElse d.Expression() = baseName)
                If found Is Nothing OrElse Not lt.Has(found.Expression()) Then Continue For
                ent = tr.GetObject(id, OpenMode.ForWrite)
                ent.Layer = found.Expression()
                count += 1
            Next
            tr.Commit()
        End Using
        Return count
    End Function

    ''' <summary>
    ''' Renames each candidate "$0$" layer whose base name is an old name of the mapping table or an
    ''' old object default layer: the base name is replaced by the new one, the part up to "$0$"
    ''' kept. Returns (old name, new name) per layer renamed.
    ''' </summary>
    Function UpdateLayersThatHaveBeenModified(ByVal doc As Document, ByVal HandleTable(,) As String, ByVal candidates As List(Of String), ByVal ObjectDefdetails As List(Of TransposedObjectDefaults)) As List(Of KeyValuePair(Of String, String))
        Dim changed As New List(Of KeyValuePair(Of String, String))
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim lt As LayerTable = tr.GetObject(doc.Database.LayerTableId, OpenMode.ForRead)
            For Each name In candidates
                Dim baseName As String = BaseLayerName(name)
                Dim newBase As String = Nothing
                For i = 0 To UBound(HandleTable, 1)
                    If HandleTable(i, 0) = baseName Then newBase = HandleTable(i, 3)
                Next
                Dim found = ObjectDefdetails.Find(Function(d) d.Parent() = baseName)
                If found IsNot Nothing Then newBase = found.Expression()
                If newBase Is Nothing OrElse newBase = baseName OrElse Not lt.Has(name) Then Continue For
                Dim newName As String = name.Substring(0, name.Length - baseName.Length) & newBase
                If lt.Has(newName) Then Continue For
                CType(tr.GetObject(lt(name), OpenMode.ForWrite), LayerTableRecord).Name = newName
                changed.Add(New KeyValuePair(Of String, String)(name, newName))
            Next
            tr.Commit()
        End Using
        Return changed
    End Function

    ''' <summary>
    ''' Brings the filters nested in rootfilter in line with importFilter, level by level: a filter
    ''' of the same name takes the template's expression, a missing one is added.
    ''' </summary>
    Sub UpdateFilterTree(ByVal filterTree As LayerFilterTree, ByVal rootfilter As LayerFilter, ByVal importFilter As LayerFilterCollection, ByVal depth As Integer)
        For Each source As LayerFilter In importFilter
            Dim target = rootfilter.NestedFilters.Cast(Of LayerFilter)().FirstOrDefault(Function(f) f.Name = source.Name)
            If target Is Nothing Then
                target = New LayerFilter()
                target.Name = source.Name
                rootfilter.NestedFilters.Add(target)
            End If
            target.FilterExpression = source.FilterExpression
            UpdateFilterTree(filterTree, target, source.NestedFilters, depth + 1)
        Next
    End Sub

    ''' <summary>
    ''' Removes, level by level, the filters nested in rootfilter that importFilter has no filter
    ''' of the same name for.
    ''' </summary>
    Sub DeleteFilterTree(ByVal filterTree As LayerFilterTree, ByVal rootfilter As LayerFilter, ByVal importFilter As LayerFilterCollection, ByVal depth As Integer)
        For Each target In rootfilter.NestedFilters.Cast(Of LayerFilter)().ToList()
            Dim source = importFilter.Cast(Of LayerFilter)().FirstOrDefault(Function(f) f.Name = target.Name)
            If source Is Nothing Then
                If target.AllowDelete Then rootfilter.NestedFilters.Remove(target)
            Else
                DeleteFilterTree(filterTree, target, source.NestedFilters, depth + 1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Updates the mapping file from a template: a row whose new handle the template holds takes
    ''' that layer's name, the template's file name and the year; each template layer that no row
    ''' maps gets a row of its own. The file is created when missing.
    ''' </summary>
    Sub HandleFile(ByVal MappingFile As String, ByVal TemplateFile As String, ByVal Year As Integer)
        Dim rows As New List(Of String())
        Dim text As String = ""
        Try
            text = File.ReadAllText(MappingFile)
        Catch ex As FileNotFoundException
        Catch ex As DirectoryNotFoundException
        End Try
        Dim table = CreateArrayFromLayerMappingTable(text)
        For i = 0 To UBound(table, 1)
            Dim row(5) As String
            For j = 0 To 5
                row(j) = table(i, j)
            Next
            rows.Add(row)
        Next
        Using template As New Database(False, False)
            template.ReadDwgFile(TemplateFile, FileShare.Read, True, "")
            Dim master As String = Path.GetFileName(TemplateFile)
            For Each layer In DWGLayerClass(template)
                Dim mapped = rows.FindAll(Function(r) Convert.ToInt64(r(2), 16) = layer.Handle().Value)
                For Each row In mapped
                    row(3) = layer.Name()
                    row(4) = master
                    row(5) = CStr(Year)
                Next
                If mapped.Count = 0 Then rows.Add({layer.Name(), layer.Handle().ToString(), layer.Handle().ToString(), layer.Name(), master, CStr(Year)})
            Next
        End Using
        Directory.CreateDirectory(Path.GetDirectoryName(MappingFile))
        File.WriteAllLines(MappingFile, rows.Select(Function(r) String.Join(",", r)))
    End Sub

    ''' <summary>
    ''' Writes each row of the mapping file that the active drawing matches, then how many did.
    ''' </summary>
    Sub HandleTest(ByVal MappingFile As String)
        Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim table = CreateArrayFromLayerMappingTable(File.ReadAllText(MappingFile))
        Dim count As Integer = 0
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            For i = 0 To UBound(table, 1)
                If MatchedLayer(tr, doc.Database, table, i) Is Nothing Then Continue For
                count += 1
                doc.Editor.WriteMessage(vbLf & "Match: " & table(i, 0) & " (" & table(i, 1) & ") -> " & table(i, 3))
            Next
        End Using
        doc.Editor.WriteMessage(vbLf & "Info: " & count & " of " & (UBound(table, 1) + 1) & " rows of " & Path.GetFileName(MappingFile) & " match the current drawing" & vbCrLf)
    End Sub

End Module
