Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports FeaturLineReport

''' <summary>
''' The palette's jobs on the sample drawing: sites "Road North" (3D lines Kerb Left, Kerb Right)
''' and "Car Park" (3D line Edge, 2D line Outline).
''' </summary>
Public Class PaletteTests

    ''' <summary>
    ''' xUnit builds this class anew for each fact, so every fact gets its own palette and its own
    ''' freshly opened drawing.
    ''' </summary>
    Private ReadOnly Palette As New UC_FeaturLineReport()

    Public Sub New()
        Dim manager As DocumentCollection = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager
        manager.MdiActiveDocument = manager.Open(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FeatureLines.dwg"), False)
        Raise("UC_FeaturLineReport_Load")
    End Sub

    ''' <summary>
    ''' The handlers are private, so reflection finds them by name; a renamed handler makes
    ''' GetMethod return Nothing and the call throw.
    ''' </summary>
    Private Sub Raise(handler As String)
        GetType(UC_FeaturLineReport).GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic).
            Invoke(Palette, {Palette, EventArgs.Empty})
    End Sub

    Private Function Sites() As ComboBox
        Return Palette.Controls("Cbo_Site")
    End Function

    Private Function Lines() As ListView
        Return Palette.Controls("LSV_FL")
    End Function

    Private Function Listed() As String()
        ' Each item's text, with "+" appended when it is checked, so one assertion compares both
        ' the text and the check state.
        Return Lines.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & If(i.Checked, "+", "")).ToArray()
    End Function

    <Fact>
    Public Sub LoadListsTheSites()
        Assert.Equal({"Road North", "Car Park"}, Sites.Items.Cast(Of String).ToArray())
        Assert.True(Lines.CheckBoxes)
    End Sub

    <Fact>
    Public Sub ChoosingASiteListsItsLines()
        ' Index 1 is "Car Park", the second site in the order the load test expects.
        Sites.SelectedIndex = 1
        Assert.Equal({"Edge,Car Park", "Outline,Car Park"}, Listed)
    End Sub

    <Fact>
    Public Sub SelectAllAndNoneCheckAndClearEveryLine()
        Sites.SelectedIndex = 0
        Raise("BTN_SelectAll_Click")
        Assert.Equal({"Kerb Left,Road North+", "Kerb Right,Road North+"}, Listed)
        Raise("BTN_SelectNone_Click")
        Assert.Equal({"Kerb Left,Road North", "Kerb Right,Road North"}, Listed)
    End Sub

    <Fact>
    Public Sub PickingChecksAListedLineAndAddsAnUnlistedOne()
        Sites.SelectedIndex = 0
        ' The pick prompts read their answers from this text; the expected list shows a listed
        ' line checked and a line of the other site appended, already checked.
        Editor.Input = New StringReader("31 33")
        Raise("BTN_PickSFL_Click")
        Assert.Equal({"Kerb Left,Road North", "Kerb Right,Road North+", "Outline,Car Park+"}, Listed)
    End Sub

    Private Function CreateReport() As String
        Dim report As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".csv")
        Palette.Controls("TXT_ReportName").Text = report
        ' The written report is then opened; where that fails (Mono opens no file that is not
        ' executable) the message box that says so is closed.
        Dim closer As New Timer With {.Interval = 200}
        ' A Windows Forms timer ticks only while messages are pumped, as inside a modal message
        ' box, and each tick closes every open form.
        AddHandler closer.Tick, Sub() System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToList().ForEach(Sub(f) f.Close())
        closer.Start()
        Raise("BTN_CreateReport_Click")
        closer.Stop()
        Return report
    End Function

    <Fact>
    Public Sub CreateReportWritesTheCheckedLines()
        Sites.SelectedIndex = 1
        Lines.Items(0).Checked = True
        Lines.Items(1).Checked = True
        ' This added item stays unchecked, so it must not reach the report.
        Lines.Items.Add("Kerb Left,Road North")
        ' Per line: name, header, blank line, one row per point, blank line; the 2D line's Z
        ' prints as " 0.000".
        Assert.Equal({"Edge", "X, Y, Z", "", "300,400,5.5", "320.123,400,5.5", "320.123,425.5,5.75", "",
                      "Outline", "X, Y, Z", "", "290,390, 0.000", "330,390, 0.000", "330,430, 0.000", "",
                      ""}, File.ReadAllLines(CreateReport()))
    End Sub

    <Fact>
    Public Sub CreateReportWritesPointDecimalsWhereTheCultureUsesCommas()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' German formatting uses a comma as its decimal separator, which would clash with the
        ' comma-separated columns; Finally restores the culture for later facts.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Sites.SelectedIndex = 1
            Lines.Items(0).Checked = True
            Assert.Equal({"Edge", "X, Y, Z", "", "300,400,5.5", "320.123,400,5.5", "320.123,425.5,5.75", "", ""},
                         File.ReadAllLines(CreateReport()))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub CreateReportWithoutADrawingClosesTheFile()
        Dim manager As DocumentCollection = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager
        manager.MdiActiveDocument = Nothing
        ' FileShare.None throws an IOException while any handle to the report is still open, so
        ' this checks that the file was released even without an active drawing.
        File.Open(CreateReport(), FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
    End Sub

End Class
