''' <summary>FilterUI hosted on a form over a grid, as the reporting window hosts it.</summary>
Public Class FilterUITests
    Implements IDisposable

    ''' <summary>
    ''' The grid under test; the constructor binds it to a one-row table in which one column is
    ''' hidden and another has a header text that differs from its name.
    ''' </summary>
    Private ReadOnly _host As New Form
    Private ReadOnly _grid As New DataGridView
    Private ReadOnly _filter As New SearchEngine.FilterUI
    Private ReadOnly _criterias As DataGridView
    ''' <summary>
    ''' Each SearchCommited event adds its two arguments as one pair: index 0 holds the filter
    ''' expression and index 1 the sort expression, as the AllowSort test shows.
    ''' </summary>
    Private ReadOnly _raised As New List(Of String())

    Public Sub New()
        Dim table As New DataTable
        table.Columns.Add("Callsign")
        table.Columns.Add("Level", GetType(Integer))
        table.Columns.Add("Hidden")
        table.Columns.Add("MU-AID")
        table.Rows.Add("KLM1023", 100, "x", "4840D6")
        _grid.DataSource = table
        _host.Controls.Add(_grid)
        ' The grid is shown and messages are pumped before its columns are looked up by name, so
        ' the columns bound from the table already exist when the Hidden and Level columns are
        ' changed.
        _host.Show()
        Application.DoEvents()
        _grid.Columns("Hidden").Visible = False
        _grid.Columns("Level").HeaderText = "Flight level (ft)"
        _filter.DataGridView = _grid
        AddHandler _filter.SearchCommited, Sub(f, s) _raised.Add({f, s})
        _host.Controls.Add(_filter)
        Application.DoEvents()
        ' The criteria grid is read only after the filter has been parented and the second message
        ' pump has run.
        _criterias = _filter.dgdCriterias
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _host.Close()
        _host.Dispose()
    End Sub

    ''' <summary>
    ''' This throws if no event has been raised yet, so each caller sets a value that raises one
    ''' first.
    ''' </summary>
    Private Function LastFilter() As String
        Return _raised.Last()(0)
    End Function

    <Fact>
    Public Sub CriteriaRows_ComeFromTheVisibleColumns()
        ' The Hidden column gets no criteria row, so three rows remain. Row 1 shows the column
        ' name Level, not its header text.
        Assert.Equal(3, _criterias.Rows.Count)
        Assert.Equal("Callsign", _criterias("Column", 0).Value)
        Assert.Equal("Level", _criterias("Column", 1).Value)
        Assert.Equal("Equal", _criterias("Criteria", 0).Value)
        Assert.False(_criterias.Columns("SortType").Visible)
    End Sub

    ''' <summary>
    ''' The Criteria cell is set before the Filter cell, so the event raised by the Filter value
    ''' already uses the chosen operator.
    ''' </summary>
    <Theory>
    <InlineData("Equal", "[Callsign] = ('KLM')")>
    <InlineData("Contains", "[Callsign] LIKE ('%KLM%')")>
    <InlineData("Begin With", "[Callsign] LIKE ('KLM%')")>
    <InlineData("End With", "[Callsign] LIKE ('%KLM')")>
    <InlineData("Less than", "[Callsign] < ('KLM')")>
    <InlineData("Greater than", "[Callsign] > ('KLM')")>
    Public Sub EachCriteria_RaisesItsFilterExpression(ByVal criteria As String, ByVal expected As String)
        _criterias("Criteria", 0).Value = criteria
        _criterias("Filter", 0).Value = "KLM"
        Assert.Equal(expected, LastFilter().Trim())
    End Sub

    ''' <summary>
    ''' The Or value is joined to the Filter value with a double space before OR, and the two are
    ''' grouped in parentheses. With only an Or value there are no parentheses.
    ''' </summary>
    <Fact>
    Public Sub OrValues_AndBetween()
        _criterias("Filter", 0).Value = "KLM"
        _criterias("Or1", 0).Value = "BAW"
        Assert.Equal("([Callsign] = ('KLM')  OR [Callsign] = ('BAW'))", LastFilter().Trim())

        ' Only Or values: the leading OR is dropped.
        _criterias("Filter", 0).Value = ""
        Assert.Equal("[Callsign] = ('BAW')", LastFilter().Trim())

        ' The range joins the other rows' conditions.
        _criterias("Criteria", 1).Value = "Between"
        ' For Between, Filter is the inclusive lower bound and Or1 the upper bound.
        _criterias("Filter", 1).Value = "100"
        _criterias("Or1", 1).Value = "200"
        Assert.Equal("[Callsign] = ('BAW') AND ([Level] >= ('100') AND [Level] <= ('200'))", LastFilter().Trim())
    End Sub

    <Fact>
    Public Sub Rows_AreJoinedByAnd_WithTheirOrValuesGrouped()
        _criterias("Filter", 0).Value = "KLM"
        _criterias("Or1", 1).Value = "200"
        ' An Or1 value without a Filter value stands alone, just as a Filter value does.
        Assert.Equal("[Callsign] = ('KLM') AND [Level] = ('200')", LastFilter().Trim())
        _criterias("Filter", 1).Value = "100"
        Assert.Equal("[Callsign] = ('KLM') AND ([Level] = ('100')  OR [Level] = ('200'))", LastFilter().Trim())
    End Sub

    <Fact>
    Public Sub ColumnCellsAndSignedValues_PassValidation()
        Using watcher As New MessageBoxWatcher()
            ' The current cell is first moved to a Column cell, so the signed value is typed while
            ' leaving a cell of a different kind.
            _criterias.CurrentCell = _criterias("Column", 2)
            EditCell(_criterias, "Filter", 1, "-5")
            Assert.Empty(watcher.Captions)
        End Using
        Assert.Equal("[Level] = ('-5')", LastFilter().Trim())
    End Sub

    <Fact>
    Public Sub TypedValues_AreRaisedOnceWhenTheCellIsLeft()
        ' Direct Value assignments in the constructor or in other tests may already have raised
        ' events, so the list is cleared before counting.
        _raised.Clear()
        EditCell(_criterias, "Filter", 0, "KLM")
        Assert.Equal("[Callsign] = ('KLM')", Assert.Single(_raised)(0).Trim())
        EditCell(_criterias, "Or1", 0, "BAW")
        Assert.Equal("([Callsign] = ('KLM')  OR [Callsign] = ('BAW'))", LastFilter().Trim())
    End Sub

    <Fact>
    Public Sub AllowSort_RaisesTheSortExpression_AndClearResetsBoth()
        _filter.chkAllowSort.Checked = True
        Assert.True(_criterias.Columns("SortType").Visible)
        _criterias("Filter", 0).Value = "KLM"
        _criterias("SortType", 1).Value = "Desc"
        ' The filter part keeps a trailing space and the sort part a leading one.
        Assert.Equal({"[Callsign] = ('KLM') ", " [Level] Desc"}, _raised.Last())

        ' The clear button is found by a recursive search of the filter's child controls. Clicking
        ' it raises an empty filter and an empty sort.
        CType(_filter.Controls.Find("btnClearFilter", True)(0), Button).PerformClick()
        Assert.Equal({"", ""}, _raised.Last())
        Assert.Equal("", _criterias("Filter", 0).Value)
    End Sub

    <Fact>
    Public Sub Close_HidesThePanel()
        _filter.btnClose.PerformClick()
        Assert.False(_filter.Visible)
    End Sub

    <Fact>
    Public Sub IllegalCharacter_IsRefused()
        Using watcher As New MessageBoxWatcher()
            EditCell(_criterias, "Filter", 0, "KLM'")
            Assert.Contains("Error filtering", watcher.Captions)
        End Using
        ' The apostrophe is refused, so no raised filter contains it.
        Assert.DoesNotContain(_raised, Function(r) r(0).Contains("KLM'"))
    End Sub
End Class
