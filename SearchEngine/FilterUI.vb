''' <summary>
''' Builds a criteria grid with one row per visible column of an assigned DataGridView and turns the
''' user's entries into a filter expression and a sort expression, which it hands to listeners
''' through SearchCommited without applying them itself. The target grid must be assigned through
''' the DataGridView property before Load, or SetCriteriasGridColumns must be called afterwards.
''' Editing any cell other than a sort choice runs Search, which rebuilds the filter from scratch.
''' Changing a sort choice runs Sort. Each of them raises the event together with the other's last
''' stored expression, so a filter and a sort survive each other's updates.
''' </summary>
Public Class FilterUI

    ''' <summary>
    ''' Handlers receive the complete filter and sort each time, not changes, and an empty string
    ''' means none; exceptions they throw inside Search are caught there and shown as a message.
    ''' </summary>
    Public Event SearchCommited As OnSearchCommited
    Public Delegate Sub OnSearchCommited(ByVal FilterExpression As String, ByVal SortExpression As String)

    Private dtSN As New DataTable

    ''' <summary>
    ''' Kept between calls so that Sort can resend the current filter; Search resets it at the start
    ''' of every run.
    ''' </summary>
    Private RowFilter As String = String.Empty
    ''' <summary>
    ''' Kept between calls so that Search resends the last sort; Sort resets it at the start of
    ''' every run.
    ''' </summary>
    Private SortExpression As String = String.Empty

    Dim dgdSearch As DataGridView

    ''' <summary>
    ''' Load reads this only once, so assigning it after Load needs an explicit call to
    ''' SetCriteriasGridColumns.
    ''' </summary>
    Public Property DataGridView() As DataGridView
        Get
            Return dgdSearch
        End Get
        Set(ByVal value As DataGridView)
            dgdSearch = value
        End Set
    End Property

    Private Sub FilterUI_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Skipped in the designer, where no target grid is assigned.
        If DesignMode Then
            Return
        End If

        If dgdSearch Is Nothing Then
            Return
        End If

        dtSN = dgdSearch.DataSource

        SetCriteriasGridColumns()

    End Sub

    ''' <summary>
    ''' Public so it can be called again when the target's columns change; columns are created once,
    ''' but rows are rebuilt on every call.
    ''' </summary>
    Public Sub SetCriteriasGridColumns()

        If dgdSearch Is Nothing Then
            Return
        End If

        Dim colsTarget As Integer = dgdSearch.Columns.Count

        With dgdCriterias

            ' The columns are built only on the first call, so any Or columns the user added later
            ' survive a rebuild of the rows.
            If dgdCriterias.Columns.Count <= 0 Then

                .RowHeadersWidth = 25
                .RowTemplate.Height = 19

                .AllowUserToAddRows = False
                .AllowUserToDeleteRows = False

                ' Holds the target column's name, which Search places inside brackets and Show
                ' uses to look up the target column.
                .Columns.Add("Column", "Column")
                ' These item strings must match the Case labels in Search exactly; any other value
                ' falls through to Case Else.
                Dim cbx As New DataGridViewComboBoxColumn
                With cbx
                    .Name = "Criteria"
                    .HeaderText = "Criteria"
                    .Width = 90
                    .Items.Add("Contains")
                    .Items.Add("Begin With")
                    .Items.Add("End With")
                    .Items.Add("Equal")
                    .Items.Add("Less than")
                    .Items.Add("Greater than")
                    .Items.Add("Between")
                End With
                .Columns.Add(cbx)

                Dim sort As New DataGridViewComboBoxColumn
                With sort
                    .Name = "SortType"
                    .HeaderText = "Sort"
                    .Width = 60
                    ' The blank item means no sort for that row; Sort skips it.
                    .Items.Add(String.Empty)
                    .Items.Add("Asc")
                    .Items.Add("Desc")
                End With
                .Columns.Add(sort)

                If chkAllowSort.Checked Then
                    dgdCriterias.Columns("SortType").Visible = True
                Else
                    dgdCriterias.Columns("SortType").Visible = False
                End If

                Dim show As New DataGridViewCheckBoxColumn
                With show
                    .Name = "Show"
                    .HeaderText = "Show"
                    .Width = .MinimumWidth
                    .Visible = False
                End With
                .Columns.Add(show)

                Dim output As New DataGridViewCheckBoxColumn
                With output
                    .Name = "Output"
                    .HeaderText = "Output"
                    .Width = .MinimumWidth
                    .Visible = False
                End With
                .Columns.Add(output)

                .Columns.Add("Filter", "Filter")
                .Columns("Filter").Width = 85

                ' Search and ResizeColumns find OR columns by the "OR" prefix, compared without
                ' regard to case, so added columns must keep that prefix.
                .Columns.Add("Or1", "Or...")
                .Columns.Add("Or2", "Or...")

                .Columns("Or1").Width = 85
                .Columns("Or2").Width = 85

                ' Being read-only also exempts this column from the character check in
                ' CellValidating.
                .Columns("Column").ReadOnly = True

                .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells

                ' Freezes Column, Criteria, SortType and Show, so they stay in view while the user
                ' scrolls across the Or columns.
                For i As Integer = 0 To 3
                    .Columns(i).Frozen = True
                Next

            End If

            For i As Integer = 0 To dgdCriterias.Columns.Count - 1
                dgdCriterias.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            Next
            ' Clearing the rows discards every entered filter and sort choice.
            dgdCriterias.Rows.Clear()

            Dim rowCount As Integer = 0

            ' Hidden target columns are skipped, so rowCount, not the target's column index,
            ' addresses the new row. Each assignment raises CellValueChanged, which runs Search
            ' while rows are being filled.
            For Each c As DataGridViewColumn In dgdSearch.Columns

                If c.Visible Then
                    dgdCriterias.Rows.Add()
                    dgdCriterias("Column", rowCount).Value = c.Name
                    dgdCriterias("Criteria", rowCount).Value = "Equal"
                    dgdCriterias("Show", rowCount).Value = True
                    dgdCriterias("Filter", rowCount).Value = ""
                    dgdCriterias("Output", rowCount).Value = True
                    rowCount += 1
                End If

            Next

            ResizeColumns()

        End With

    End Sub

    ''' <summary>
    ''' Gives the Column column whatever width is left, at least its minimum width. With a 555-pixel
    ''' grid and a 17-pixel scroll bar: 555 - (85 + 90 + 5 + 5 + 170 + 25 + 17 + 4) = 154.
    ''' </summary>
    Private Sub ResizeColumns()

        ' Resize can fire before the columns exist.
        If dgdCriterias.Columns("Column") Is Nothing Then
            Return
        End If

        ' Includes every Or column, added ones too, so each new Or column narrows Column until it
        ' reaches its minimum width.
        Dim w_or As Integer = 0
        For Each col As DataGridViewColumn In dgdCriterias.Columns
            If col.Name.Substring(0, 2).ToUpper = "OR" Then
                w_or += col.Width
            End If
        Next

        Dim width_col As Integer = dgdCriterias.Width - _
                                  (dgdCriterias.Columns("Filter").Width + _
                                  dgdCriterias.Columns("Criteria").Width + _
                                  dgdCriterias.Columns("Output").Width + _
                                  dgdCriterias.Columns("Show").Width + _
                                  w_or + dgdCriterias.RowHeadersWidth + _
                                  SystemInformation.VerticalScrollBarWidth + 4)

        ' Math.Max stops a narrow grid from giving a negative or zero width.
        dgdCriterias.Columns("Column").Width = Math.Max(width_col, dgdCriterias.Columns("Column").MinimumWidth)

    End Sub

    Private Sub dgdCriterias_CellEndEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgdCriterias.CellEndEdit

    End Sub

    ''' <summary>
    ''' Keeps an empty Or column to the right of the user by appending one whenever the current cell
    ''' enters the last column.
    ''' </summary>
    Private Sub dgdCriterias_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgdCriterias.CurrentCellChanged

        If Not dgdCriterias.CurrentCell Is Nothing AndAlso _
            dgdCriterias.CurrentCell.ColumnIndex = dgdCriterias.Columns.Count - 1 Then
            ' Addition binds tighter than the concatenation, so with 8 columns the name is "Or" &
            ' 6 = "Or6", and the next one is "Or7". The names are unique but not consecutive.
            Dim column_name = "Or" & (dgdCriterias.Columns.Count - 3) + 1
            dgdCriterias.Columns.Add(column_name, "Or...")
            dgdCriterias.Columns(column_name).Width = dgdCriterias.Columns("Or1").Width
        End If

    End Sub

    Private Sub dgdCriterias_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgdCriterias.Resize
        ResizeColumns()
    End Sub


    ''' <summary>
    ''' Each row with Output set adds "term AND ". Each non-empty Or cell removes that trailing "AND
    ''' " and appends " OR term AND ". Example: Filter "a", Or1 "b" gives "([N] = ('a')  OR [N] =
    ''' ('b'))" after the final trim.
    ''' </summary>
    Private Sub Search()

        ' Commits a cell still being edited so that its value is read below.
        dgdCriterias.EndEdit()
        RowFilter = String.Empty

        Dim IsBetween As Boolean = False

        For i As Integer = 0 To dgdCriterias.Rows.Count - 1
            If dgdCriterias("Output", i).Value = True Then
                ' Marks where this row's text starts, so the Or loop and the grouping step can
                ' rewrite this row alone without touching earlier rows.
                Dim rowStart As Integer = RowFilter.Length
                ' A blank Filter adds no first term, but the row's Or values can still add terms.
                ' CellValidating has already kept quotes, brackets, parentheses and % out of these
                ' values.
                If Not dgdCriterias("Filter", i).Value Is Nothing AndAlso Not IsDBNull(dgdCriterias("Filter", i).Value) AndAlso dgdCriterias("Filter", i).Value.ToString.Trim.Length > 0 Then
                    Select Case dgdCriterias("Criteria", i).Value
                        Case "Contains"
                            RowFilter &= "[" & dgdCriterias("Column", i).Value.ToString & "] LIKE ('%" & dgdCriterias("Filter", i).Value.ToString & "%') AND "
                        Case "Begin With"
                            RowFilter &= "[" & dgdCriterias("Column", i).Value.ToString & "] LIKE ('" & dgdCriterias("Filter", i).Value.ToString & "%') AND "
                        Case "End With"
                            RowFilter &= "[" & dgdCriterias("Column", i).Value.ToString & "] LIKE ('%" & dgdCriterias("Filter", i).Value.ToString & "') AND "
                        Case "Less than"
                            RowFilter &= "[" & dgdCriterias("Column", i).Value.ToString & "] < ('" & dgdCriterias("Filter", i).Value.ToString & "') AND "
                        Case "Greater than"
                            RowFilter &= "[" & dgdCriterias("Column", i).Value.ToString & "] > ('" & dgdCriterias("Filter", i).Value.ToString & "') AND "
                        Case "Equal"
                            RowFilter &= "[" & dgdCriterias("Column", i).Value.ToString & "] = ('" & dgdCriterias("Filter", i).Value.ToString & "') AND "
                        ' "Between" lands here for its first value. The Or loop then replaces the
                        ' row's term with the range.
                        Case Else
                            RowFilter &= "[" & dgdCriterias("Column", i).Value.ToString & "] LIKE ('%" & dgdCriterias("Filter", i).Value.ToString & "%') AND "
                    End Select
                End If

                Dim col_name As String

                For j As Integer = 0 To dgdCriterias.Columns.Count - 1
                    If dgdCriterias.Columns(j).Name.ToString.Substring(0, 2).ToUpper = "OR" Then
                        col_name = dgdCriterias.Columns(j).Name.ToString
                        If Not dgdCriterias(col_name, i).Value Is Nothing AndAlso Not IsDBNull(dgdCriterias(col_name, i).Value) AndAlso dgdCriterias(col_name, i).Value.ToString.Trim.Length > 0 Then
                            ' The check on rowStart keeps the trim from cutting into the previous
                            ' row's "AND " when this row has written nothing yet.
                            If RowFilter.Length > rowStart Then
                                ' The removal leaves the term's trailing space, which is why terms
                                ' are joined with two spaces before OR.
                                RowFilter = RowFilter.Substring(0, RowFilter.Length - 4) ' Whithout the "AND " string
                            End If
                            Select Case dgdCriterias("Criteria", i).Value
                                Case "Contains"
                                    RowFilter &= " OR [" & dgdCriterias("Column", i).Value.ToString & "] LIKE ('%" & dgdCriterias(col_name, i).Value.ToString & "%') AND "
                                Case "Begin With"
                                    RowFilter &= " OR [" & dgdCriterias("Column", i).Value.ToString & "] LIKE ('" & dgdCriterias(col_name, i).Value.ToString & "%') AND "
                                Case "End With"
                                    RowFilter &= " OR [" & dgdCriterias("Column", i).Value.ToString & "] LIKE ('%" & dgdCriterias(col_name, i).Value.ToString & "') AND "
                                Case "Less than"
                                    RowFilter &= " OR [" & dgdCriterias("Column", i).Value.ToString & "] < ('" & dgdCriterias(col_name, i).Value.ToString & "') AND "
                                Case "Greater than"
                                    RowFilter &= " OR [" & dgdCriterias("Column", i).Value.ToString & "] > ('" & dgdCriterias(col_name, i).Value.ToString & "') AND "
                                Case "Equal"
                                    RowFilter &= " OR [" & dgdCriterias("Column", i).Value.ToString & "] = ('" & dgdCriterias(col_name, i).Value.ToString & "') AND "
                                Case "Between"
                                    ' Because the range is rebuilt from rowStart each time, the
                                    ' last non-empty Or cell is the upper bound. Example: Filter
                                    ' "1", Or1 "5" gives "([N] >= ('1') AND [N] <= ('5')) AND ".
                                    ' If Filter is blank, no range is written.
                                    If dgdCriterias("Filter", i).Value.ToString IsNot Nothing AndAlso dgdCriterias(col_name, i).Value.ToString IsNot Nothing AndAlso dgdCriterias("Filter", i).Value.ToString <> String.Empty AndAlso dgdCriterias(col_name, i).Value.ToString <> String.Empty Then
                                        ' The range replaces this row's term and ends with "AND " like
                                        ' the other terms.
                                        RowFilter = RowFilter.Substring(0, rowStart) & "(" & _
                                                        "[" & dgdCriterias("Column", i).Value.ToString & "] >= ('" & _
                                                        dgdCriterias("Filter", i).Value.ToString & "') AND [" & dgdCriterias("Column", i).Value.ToString & "] <= ('" & _
                                                        dgdCriterias(col_name, i).Value.ToString & "')) AND "
                                    End If
                            End Select
                        End If
                    End If
                Next

                ' A row's terms joined by OR are grouped, so the other rows' conditions hold for
                ' each of them; a row with only Or values loses its leading OR.
                If RowFilter.Length > rowStart Then
                    Dim terms As String = RowFilter.Substring(rowStart, RowFilter.Length - rowStart - 4)
                    If terms.StartsWith(" OR ") Then terms = terms.Substring(4)
                    ' A Between range contains AND but not " OR ", so it is not wrapped a second
                    ' time.
                    If terms.Contains(" OR ") Then terms = "(" & terms.Trim & ") "
                    RowFilter = RowFilter.Substring(0, rowStart) & terms & "AND "
                End If
            End If
        Next

        ' An empty filter is still sent, so listeners drop any earlier filtering, and it is paired
        ' with the current sort.
        If RowFilter.Length <= 0 Then
            RaiseEvent SearchCommited(RowFilter, SortExpression)
        Else
            If Not IsBetween Then

                ' After the row loop, every non-empty filter ends in "AND ", so this branch strips
                ' that final connector.
                If RowFilter.IndexOf("AND") > 0 Then
                    RowFilter = RowFilter.Substring(0, RowFilter.Length - 4)  ' Whithout the "AND " string
                    ' Rows drop their leading " OR " above, so this no longer applies.
                    If RowFilter.Substring(0, 4).ToUpper = " OR " Then
                        RowFilter = RowFilter.Substring(3)
                    End If
                Else
                    RowFilter = RowFilter.Substring(3)    ' Whithout the "Or " string
                End If

            End If

            ' The event is raised synchronously, so an exception from a handler (for example, one
            ' that rejects the expression) is caught here and shown instead of propagating.
            Try
                If RowFilter.Trim.Length > 0 Then
                    RaiseEvent SearchCommited(RowFilter, SortExpression)
                End If
            Catch ex As Exception
                MessageBox.Show("Error in Filter Criteria." & vbNewLine & _
                                ex.Message, "Error filtering", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Rows are taken in grid order, so earlier rows take priority. Example: A Asc and B Desc give
    ''' " [A] Asc,  [B] Desc" once the final ", " is cut.
    ''' </summary>
    Private Sub Sort()

        SortExpression = String.Empty

        For i As Integer = 0 To dgdCriterias.Rows.Count - 1
            If Not dgdCriterias("SortType", i).Value Is Nothing AndAlso Not IsDBNull(dgdCriterias("SortType", i).Value) AndAlso dgdCriterias("SortType", i).Value.ToString.Trim.Length > 0 Then
                SortExpression &= " [" & dgdCriterias("Column", i).Value.ToString & "] " & dgdCriterias("SortType", i).Value.ToString & ", "
            End If
        Next

        ' When every sort choice is blank, no event is raised here; the next Search then sends the
        ' emptied SortExpression.
        If SortExpression.Trim.Length > 0 Then
            SortExpression = SortExpression.Substring(0, SortExpression.Length - 2)

            RaiseEvent SearchCommited(RowFilter, SortExpression)
        End If

    End Sub


    ''' <summary>
    ''' Checks every editable cell, the combo box cells included, whose fixed items contain none of
    ''' these characters. Cancel keeps the user in the cell until the text is changed.
    ''' </summary>
    Private Sub dgdCriterias_CellValidating(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellValidatingEventArgs) Handles dgdCriterias.CellValidating

        If dgdCriterias.Columns(e.ColumnIndex).ReadOnly Then Return
        If e.FormattedValue.ToString.IndexOf("'") >= 0 Or _
         e.FormattedValue.ToString.IndexOf("[") >= 0 Or _
         e.FormattedValue.ToString.IndexOf("]") >= 0 Or _
         e.FormattedValue.ToString.IndexOf("(") >= 0 Or _
         e.FormattedValue.ToString.IndexOf(")") >= 0 Or _
         e.FormattedValue.ToString.IndexOf("%") >= 0 Or _
         e.FormattedValue.ToString.IndexOf("+") >= 0 Or _
         e.FormattedValue.ToString.IndexOf("=") >= 0 Or _
         e.FormattedValue.ToString.IndexOf("{") >= 0 Or _
         e.FormattedValue.ToString.IndexOf("}") >= 0 Then
            MessageBox.Show("Ilegal character in Filter Expression.", "Error filtering", MessageBoxButtons.OK, MessageBoxIcon.Information)
            e.Cancel = True
            Return
        End If

    End Sub

    ''' <summary>
    ''' Only hides the control; criteria and stored expressions are kept.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Visible = False
    End Sub

    Private Sub btnClearFilter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearFilter.Click

        For i As Integer = 0 To dgdCriterias.Rows.Count - 1
            For j As Integer = 0 To dgdCriterias.Columns.Count - 1
                ' Matches only Filter and the Or columns: the match is case-sensitive, and no
                ' other column name contains "Filter" or "Or".
                If dgdCriterias.Columns(j).Name.IndexOf("Filter") >= 0 Or dgdCriterias.Columns(j).Name.IndexOf("Or") >= 0 Then
                    ' Each assignment raises CellValueChanged, so Search runs for every cleared
                    ' cell before the final event below.
                    dgdCriterias(j, i).Value = String.Empty
                End If
            Next
        Next

        For i As Integer = 0 To Me.dgdCriterias.Rows.Count - 1
            dgdCriterias("SortType", i).Value = String.Empty
        Next

        ' Sends empty expressions for both, so listeners remove both the filter and the sort.
        RaiseEvent SearchCommited(String.Empty, String.Empty)

    End Sub

    ''' <summary>
    ''' The checkbox already holds its new state here. When it is checked, the clearing below runs
    ''' Sort, which finds nothing and raises no event; when it is unchecked, Sort is not run.
    ''' </summary>
    Private Sub chkAllowSort_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAllowSort.CheckedChanged

        For i As Integer = 0 To Me.dgdCriterias.Rows.Count - 1
            dgdCriterias("SortType", i).Value = String.Empty
        Next

        If chkAllowSort.Checked Then
            dgdCriterias.Columns("SortType").Visible = True
        Else
            dgdCriterias.Columns("SortType").Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Guards Search against re-entry from the CellValueChanged events that its own EndEdit can
    ''' raise.
    ''' </summary>
    Private searching As Boolean = False

    ''' <summary>
    ''' A sort choice runs only Sort, and only while sorting is allowed; any other changed cell
    ''' rebuilds the whole filter.
    ''' </summary>
    Private Sub dgdCriterias_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgdCriterias.CellValueChanged

        If dgdCriterias.Columns(e.ColumnIndex).Name = "SortType" Then
            If chkAllowSort.Checked Then
                Sort()
            End If
        Else
            ' Under Mono the EndEdit in Search commits the cell again and raises CellValueChanged;
            ' that nested call is skipped.
            If searching Then Exit Sub
            searching = True
            Search()
            searching = False

            If Not dgdCriterias.CurrentCell Is Nothing AndAlso dgdCriterias.CurrentCell.ColumnIndex = 2 Then
                For rw As Integer = 0 To dgdCriterias.Rows.Count - 1
                    dgdSearch.Columns.Item(dgdCriterias("Column", rw).Value).Visible = dgdCriterias("Show", rw).Value
                Next
            End If

        End If

    End Sub

End Class
