''' <summary>Form1 on the sample decoded log in tests/data/AsterixLog.</summary>
Public Class Form1Tests
    Implements IDisposable

    Private ReadOnly _form As SearchEngine.Form1
    Private ReadOnly _criterias As DataGridView
    Private ReadOnly _search As DataGridView

    Public Sub New()
        ' C:\AsterixLog is looked up under WINDOWS_DRIVE_ROOT (README).
        Dim data As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "data"))
        ' This must be set before the form is shown, because opening the connection reads it. The
        ' data folder is four levels above the test output folder.
        Environment.SetEnvironmentVariable("WINDOWS_DRIVE_ROOT", data)
        _form = New SearchEngine.Form1()
        _form.Show()
        Application.DoEvents()
        _criterias = CType(_form.Controls("dgdCriterias"), DataGridView)
        _search = CType(_form.Controls("dgdSearch"), DataGridView)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _form.Close()
        _form.Dispose()
    End Sub

    ''' <summary>
    ''' This returns -1 for an unknown column. Search would then index row -1 and throw.
    ''' </summary>
    Private Function RowOf(ByVal column As String) As Integer
        For i As Integer = 0 To _criterias.Rows.Count - 1
            If CStr(_criterias("Column", i).Value) = column Then Return i
        Next
        Return -1
    End Function

    Private Function Shown(ByVal column As String) As List(Of String)
        Dim values As New List(Of String)
        For Each row As DataGridViewRow In _search.Rows
            ' The placeholder new row is skipped, so the count is data rows only.
            If Not row.IsNewRow Then values.Add(row.Cells(column).Value.ToString())
        Next
        Return values
    End Function

    ''' <summary>
    ''' Criteria and Or1 are set directly. Filter is edited last, so leaving it commits a search
    ''' with every part already in place.
    ''' </summary>
    Private Sub Search(ByVal column As String, ByVal criteria As String, ByVal filter As String, Optional ByVal orValue As String = Nothing)
        Dim row As Integer = RowOf(column)
        _criterias("Criteria", row).Value = criteria
        If orValue IsNot Nothing Then _criterias("Or1", row).Value = orValue
        EditCell(_criterias, "Filter", row, filter)
    End Sub

    <Fact>
    Public Sub Load_ShowsRowsWithMBDataAndOneCriteriaRowPerColumn()
        ' 36 rows in the file, 7 of them with an empty Mode S MB Data.
        Assert.Equal(29, Shown("Callsign").Count)
        Assert.DoesNotContain("", Shown("Mode S MB Data"))
        Assert.Equal({"Time", "Track Number", "Mode S Address", "Callsign", "Flight Level", "Latitude", "Longitude", "Mode S MB Data"},
                     _criterias.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("Column").Value)))
        ' The form's default criteria is Contains, whereas a bare FilterUI defaults to Equal.
        Assert.Equal("Contains", _criterias("Criteria", 0).Value)
    End Sub

    <Theory>
    <InlineData("Callsign", "Contains", "LM1", 5)>
    <InlineData("Callsign", "Begin With", "AF", 5)>
    <InlineData("Callsign", "End With", "88", 4)>
    <InlineData("Callsign", "Equal", "BAW256", 5)>
    <InlineData("Flight Level", "Equal", "190", 4)>
    <InlineData("Flight Level", "Less than", "130", 8)>
    <InlineData("Latitude", "Less than", "52.1", 3)>
    <InlineData("Time", "Less than", "08/14/2008 10:01:00", 5)>
    <InlineData("Time", "Equal", "08/14/2008 10:00:07", 1)>
    Public Sub Criteria_FilterTheGridOnLeavingTheCell(ByVal column As String, ByVal criteria As String, ByVal filter As String, ByVal expected As Integer)
        ' The expected counts are the matching rows in the sample log.
        Search(column, criteria, filter)
        Assert.Equal(expected, Shown(column).Count)
    End Sub

    <Fact>
    Public Sub OrValue_WidensTheResult()
        Search("Callsign", "Contains", "KLM", "BAW")
        Assert.Equal({"BAW256", "KLM1023"}, Shown("Callsign").Distinct().OrderBy(Function(s) s))
        ' 5 BAW256 rows plus 5 KLM1023 rows gives 10, the counts the Equal and Contains cases
        ' above find for each callsign.
        Assert.Equal(10, Shown("Callsign").Count)
    End Sub

    <Fact>
    Public Sub Rows_AreJoinedByAnd_WithTheirOrValuesGrouped()
        ' The address condition stays in force while the Callsign row changes, so each Or result
        ' is narrowed to one callsign.
        Search("Mode S Address", "Contains", "40")
        Search("Callsign", "Contains", "", "BAW")
        Assert.Equal({"BAW256"}, Shown("Callsign").Distinct())
        Search("Callsign", "Contains", "KLM", "DLH")
        Assert.Equal({"KLM1023"}, Shown("Callsign").Distinct())
    End Sub

    <Fact>
    Public Sub InvalidExpression_ShowsTheErrorAndKeepsTheGrid()
        Using watcher As New MessageBoxWatcher()
            Search("Flight Level", "Equal", "abc")
            Assert.Contains("Error filtering", watcher.Captions)
        End Using
        ' After the error the grid still shows the 29 rows it had on load.
        Assert.Equal(29, Shown("Callsign").Count)
    End Sub

    <Fact>
    Public Sub EnteringTheLastColumn_AddsAnOrColumn()
        ' Entering the last column appends a ninth column, named Or6, at index 8.
        _criterias.CurrentCell = _criterias(_criterias.Columns.Count - 1, 0)
        Application.DoEvents()
        Assert.Equal(9, _criterias.Columns.Count)
        Assert.Equal("Or6", _criterias.Columns(8).Name)
    End Sub

    <Fact>
    Public Sub UntickingShow_HidesTheColumn()
        Dim row As Integer = RowOf("Latitude")
        ' A check box cell takes the Boolean directly instead of typed text. Only the matching
        ' search column is hidden.
        EditCell(_criterias, "Show", row, False)
        Assert.False(_search.Columns("Latitude").Visible)
        Assert.True(_search.Columns("Longitude").Visible)
    End Sub
End Class
