' Loads a comma-separated text log into a DataTable through an OLE DB text-file connection and
' shows it in the dgdSearch grid. It then builds a second grid, dgdCriterias, with one row per
' result column; each row holds a match kind, Show and Output checkboxes, a filter value and any
' number of Or alternatives. Whenever a criteria cell is validated, Search turns those rows into a
' DataView RowFilter expression, rebinds the result grid to the filtered view and raises
' SearchCommited. The criteria rows must be built after the result grid is bound, because they are
' copied from its columns.
Imports System.Data.OleDb
Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' The loaded log table. Search filters views of it and reads its column types to pick literal
    ''' delimiters.
    ''' </summary>
    Private dtSN As New DataTable
    ''' <summary>
    ''' Name of the text file, read as a table inside the folder passed to GetDataTable.
    ''' </summary>
    Private FileName As String = "AsterixDecodedLog_08-14-08.txt"

    Public Event SearchCommited As OnSearchCommited

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The grid is bound before SetCriteriasGridColumns runs, because the criteria rows are
        ' generated from dgdSearch.Columns.
        dtSN = GetDataTable("C:\AsterixLog")
        dgdSearch.DataSource = dtSN

        SetCriteriasGridColumns()
    End Sub

    Private Sub SetCriteriasGridColumns()

        With dgdCriterias
            ' Columns are created only on the first call; later calls only rebuild the rows below.
            If dgdCriterias.Columns.Count <= 0 Then

                .RowHeadersWidth = 25
                .RowTemplate.Height = 19
                .AllowUserToAddRows = False
                .AllowUserToDeleteRows = False

                '''''''''''Columns''''''''''''''''''''
                .Columns.Add("Column", "Column")

                Dim colComboCrit As New DataGridViewComboBoxColumn
                colComboCrit.Name = "Criteria"
                colComboCrit.HeaderText = "Criteria"
                colComboCrit.Width = 120
                colComboCrit.Items.Add("Contains")
                colComboCrit.Items.Add("Begin With")
                colComboCrit.Items.Add("End With")
                colComboCrit.Items.Add("Equal")
                colComboCrit.Items.Add("Less than")
                .Columns.Add(colComboCrit)

                Dim colCheckShow As New DataGridViewCheckBoxColumn
                colCheckShow.Name = "Show"
                colCheckShow.HeaderText = "Show"
                .Columns.Add(colCheckShow)

                Dim colCheckOut As New DataGridViewCheckBoxColumn
                colCheckOut.Name = "Output"
                colCheckOut.HeaderText = "Output"
                .Columns.Add(colCheckOut)

                .Columns.Add("Filter", "Filter")
                .Columns.Add("Or1", "Or...")
                .Columns.Add("Or2", "Or...")
                .Columns.Add("Or3", "Or...")
                .Columns("Column").ReadOnly = True
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
                .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            End If
        End With
        Dim I As Integer
        For I = 0 To dgdCriterias.Columns.Count - 1
            dgdCriterias.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        Next
        ' Old rows are cleared so each result column gets exactly one criteria row, defaulting to
        ' Contains, shown, included in the filter, with an empty value.
        dgdCriterias.Rows.Clear()

        '''''''''''''''Rows'''''''''''''''''
        Dim idx_row As Integer = 0
        For Each dtColumn As DataGridViewColumn In dgdSearch.Columns
            dgdCriterias.Rows.Add()
            dgdCriterias("Column", idx_row).Value = dtColumn.HeaderText

            dgdCriterias("Criteria", idx_row).Value = "Contains"
            dgdCriterias("Show", idx_row).Value = True
            dgdCriterias("Filter", idx_row).Value = ""
            dgdCriterias("Output", idx_row).Value = True
            idx_row += 1
        Next
        ResizeColumns()
    End Sub

    Private Sub ResizeColumns()
        ' Resize can fire before the columns exist, so the method does nothing until the Column
        ' column has been added.
        If dgdCriterias.Columns("Column") Is Nothing Then Exit Sub

        Dim count_or As Integer = 0
        Dim columna As DataGridViewColumn
        For Each columna In dgdCriterias.Columns
            If columna.Name.Substring(0, 2).ToUpper = "OR" Then 'counting or1, or2, or3...
                count_or = count_or + columna.Width
            End If
        Next

        ' The Column column takes whatever width is left after the other columns, all Or columns,
        ' the row headers, a scrollbar and 4 pixels. For example, a width of 800 with Filter 100,
        ' Criteria 120, Output 100, Show 100, three Or columns at 100, row headers 25 and a
        ' 17-pixel scrollbar leaves 34.
        dgdCriterias.Columns("Column").Width = dgdCriterias.Width - _
             (dgdCriterias.Columns("Filter").Width + _
             dgdCriterias.Columns("Criteria").Width + _
             dgdCriterias.Columns("Output").Width + _
             dgdCriterias.Columns("Show").Width + _
             count_or + dgdCriterias.RowHeadersWidth + _
             SystemInformation.VerticalScrollBarWidth + 4)
    End Sub

    Private Sub dgdCriterias_CellEndEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgdCriterias.CellEndEdit
    End Sub

    Private Sub dgdCriterias_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgdCriterias.CurrentCellChanged
        ' Entering the last column appends another Or column, so an empty alternative is always
        ' available. Its name comes from the column count: with 8 columns it is "Or6". It copies
        ' the width of Or1, so Or1 must exist.
        If Not dgdCriterias.CurrentCell Is Nothing AndAlso dgdCriterias.CurrentCell.ColumnIndex = dgdCriterias.Columns.Count - 1 Then
            Dim new_col_name As String = "Or" & (dgdCriterias.Columns.Count - 3 + 1)
            dgdCriterias.Columns.Add(new_col_name, "Or...")
            dgdCriterias.Columns(new_col_name).Width = dgdCriterias.Columns.Item("Or1").Width
        End If
    End Sub

    Private Sub dgdCriterias_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgdCriterias.Resize
        ResizeColumns()
    End Sub

    Private Sub Search()
        Dim strFilter As String = String.Empty

        dgdCriterias.EndEdit()
        'Construct filter expression
        For Row = 0 To dgdCriterias.Rows.Count - 1
            ' Output decides whether a row takes part in the filter, while Show only controls
            ' column visibility.
            If dgdCriterias("Output", Row).Value = True Then
                ' Marks where this row's text begins, so that removing the trailing AND and the
                ' grouping below touch only this row's terms.
                Dim rowStart As Integer = strFilter.Length
                If Not dgdCriterias("Filter", Row).Value Is Nothing AndAlso _
                   Not IsDBNull(dgdCriterias("Filter", Row).Value) AndAlso _
                   dgdCriterias("Filter", Row).Value.ToString.Trim.Length > 0 Then
                    Dim Criteria = dgdCriterias("Criteria", Row).Value
                    If Criteria = "Contains" Then
                        strFilter = strFilter & "[" & dgdCriterias("Column", Row).Value.ToString & "] LIKE ('%" & dgdCriterias("Filter", Row).Value.ToString & "%') AND "
                    ElseIf Criteria = "Begin With" Then
                        strFilter = strFilter & "[" & dgdCriterias("Column", Row).Value.ToString & "] LIKE ('" & dgdCriterias("Filter", Row).Value.ToString & "%') AND "
                    ElseIf Criteria = "End With" Then
                        strFilter = strFilter & "[" & dgdCriterias("Column", Row).Value.ToString & "] LIKE ('%" & dgdCriterias("Filter", Row).Value.ToString & "') AND "
                    ElseIf Criteria = "Less than" Then
                        ' The column's data type picks the literal form. DateTime values are
                        ' wrapped in #, String values in quotes, and Int32 and Double values are
                        ' left bare. Boolean and any other type add no term. "Less than" builds a
                        ' <= comparison.
                        If dtSN.Columns(dgdCriterias("Column", Row).Value.ToString).DataType Is System.Type.GetType("System.DateTime") Then
                            strFilter = strFilter & "[" & dgdCriterias("Column", Row).Value.ToString & "] <= (#" & dgdCriterias("Filter", Row).Value.ToString & "#) AND "
                        ElseIf dtSN.Columns(dgdCriterias("Column", Row).Value.ToString).DataType Is System.Type.GetType("System.String") Then
                            strFilter = strFilter & "[" & dgdCriterias("Column", Row).Value.ToString & "] <= ('" & dgdCriterias("Filter", Row).Value.ToString & "') AND "
                        ElseIf dtSN.Columns(dgdCriterias("Column", Row).Value.ToString).DataType Is System.Type.GetType("System.Boolean") Then
                            'boolean type field has not less than criteria
                        ElseIf dtSN.Columns(dgdCriterias("Column", Row).Value.ToString).DataType Is System.Type.GetType("System.Int32") Or _
                                    dtSN.Columns(dgdCriterias("Column", Row).Value.ToString).DataType Is System.Type.GetType("System.Double") Then
                            strFilter = strFilter & "[" & dgdCriterias("Column", Row).Value.ToString & "] <= (" & dgdCriterias("Filter", Row).Value.ToString & ") AND "
                        End If
                    ElseIf Criteria = "Equal" Then
                        If dtSN.Columns(dgdCriterias("Column", Row).Value.ToString).DataType Is System.Type.GetType("System.DateTime") Then
                            strFilter = strFilter & "[" & dgdCriterias("Column", Row).Value.ToString & "] = (#" & dgdCriterias("Filter", Row).Value.ToString & "#) AND "
                        ElseIf dtSN.Columns(dgdCriterias("Column", Row).Value.ToString).DataType Is System.Type.GetType("System.String") Then
                            strFilter = strFilter & "[" & dgdCriterias("Column", Row).Value.ToString & "] = ('" & dgdCriterias("Filter", Row).Value.ToString & "') AND "
                        ElseIf dtSN.Columns(dgdCriterias("Column", Row).Value.ToString).DataType Is System.Type.GetType("System.Boolean") Then
                            strFilter = strFilter & "[" & dgdCriterias("Column", Row).Value.ToString & "] = (" & dgdCriterias("Filter", Row).Value.ToString & ") AND "
                        ElseIf dtSN.Columns(dgdCriterias("Column", Row).Value.ToString).DataType Is System.Type.GetType("System.Int32") Or _
                                    dtSN.Columns(dgdCriterias("Column", Row).Value.ToString).DataType Is System.Type.GetType("System.Double") Then
                            strFilter = strFilter & "[" & dgdCriterias("Column", Row).Value.ToString & "] = (" & dgdCriterias("Filter", Row).Value.ToString & ") AND "
                        End If
                    Else
                        ' Any other Criteria value, including an empty cell, falls back to a
                        ' Contains match.
                        strFilter = strFilter & "[" & dgdCriterias("Column", Row).Value.ToString & "] LIKE ('%" & dgdCriterias("Filter", Row).Value.ToString & "%') AND "
                    End If
                End If

                'corrected to not take several Or ... as only one.
                For Or_Row = 0 To dgdCriterias.Columns.Count - 1 'Look for Or fields
                    Dim or_col As String
                    If dgdCriterias.Columns(Or_Row).Name.ToString.Substring(0, 2).ToUpper = "OR" Then
                        or_col = dgdCriterias.Columns(Or_Row).Name.ToString
                        If Not dgdCriterias(or_col, Row).Value Is Nothing AndAlso _
                            Not IsDBNull(dgdCriterias(or_col, Row).Value) AndAlso _
                            dgdCriterias(or_col, Row).Value.ToString.Trim.Length > 0 Then
                            ' Drops the trailing "AND " (4 characters) of this row's own term so
                            ' this alternative joins it with OR. For example, "[A] LIKE ('%x%') AND "
                            ' becomes "[A] LIKE ('%x%')  OR [A] LIKE ('%y%') AND ".
                            If strFilter.Length > rowStart Then strFilter = strFilter.Substring(0, strFilter.Length - 4)
                            ' Alternatives always use a Contains match, whatever the row's
                            ' Criteria is.
                            strFilter = strFilter & " OR [" & dgdCriterias("Column", Row).Value.ToString & "] LIKE ('%" & dgdCriterias(or_col, Row).Value.ToString & "%') AND "
                        End If
                    End If
                Next
                ' A row's terms joined by OR are grouped, so the other rows' conditions hold for
                ' each of them; a row with only alternatives loses its leading OR.
                If strFilter.Length > rowStart Then
                    ' Takes this row's text without its final "AND ". In the example above this
                    ' gives "[A] LIKE ('%x%')  OR [A] LIKE ('%y%')", which is wrapped as "(...) "
                    ' and given back its "AND ".
                    Dim terms As String = strFilter.Substring(rowStart, strFilter.Length - rowStart - 4)
                    If terms.StartsWith(" OR ") Then terms = terms.Substring(4)
                    If terms.Contains(" OR ") Then terms = "(" & terms.Trim & ") "
                    strFilter = strFilter.Substring(0, rowStart) & terms & "AND "
                End If
            End If
        Next
        'Apply filter

        If strFilter.Length <= 0 Then Exit Sub
        If strFilter.IndexOf("AND") > 0 Then
            ' Every appended piece ends in "AND ", so the last 4 characters are cut to finish the
            ' expression.
            strFilter = strFilter.Substring(0, strFilter.Length - 4)
            ' Rows drop their leading " OR " above, so this no longer applies; Substring(3) cuts
            ' the "OR" and keeps " [Col]...".
            If strFilter.Substring(0, 4).ToUpper = " OR " Then
                strFilter = strFilter.Substring(3)
            End If
        Else
            strFilter = strFilter.Substring(3)
        End If

        Dim myDv As DataView = New DataView(dtSN)
        Try
            ' An invalid expression throws here, before the grid is rebound, so the previous
            ' results stay on screen and the error is shown instead.
            myDv.RowFilter = strFilter
            dgdSearch.DataSource = myDv
            ' Listeners receive the same filtered view that the result grid now shows.
            RaiseEvent SearchCommited(myDv)
        Catch exp As Exception
            MessageBox.Show("Error in Filter Criteria." & vbCrLf & exp.Message, "Error filtering", MessageBoxButtons.OK, _
                            MessageBoxIcon.Information)
        End Try
    End Sub

    Private Function GetDataTable(ByVal DecodedLogPath As String) As DataTable
        Dim strConn As String
        Dim strSQL As String
        Dim oledbConn As OleDbConnection

        ' The text provider treats the folder as a database and each file in it as a table. The
        ' first line supplies the column names, and fields are separated by commas.
        strConn = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & DecodedLogPath & "\\" & _
                  "; Extended Properties='text;HDR=YES;FMT=CSVDelimited;';"
        ' Only the part after the last "\\" is used as the table name. A name without one gives
        ' LastIndexOf of -1, so the whole name is used. Rows whose Mode S MB Data field is empty
        ' are excluded.
        strSQL = "SELECT * FROM [" & FileName.Substring(FileName.LastIndexOf("\\") + 1) & "] WHERE [Mode S MB Data] <> ''"
        oledbConn = New OleDbConnection(strConn)
        Dim oledbCmd As New OleDbCommand(strSQL, oledbConn)
        Dim dtaTemp As New OleDbDataAdapter
        oledbCmd.Connection = oledbConn

        Dim dtTemp As New DataTable
        dtaTemp.SelectCommand = oledbCmd

        oledbConn.Open()
        ' Notifications and index upkeep are suspended while Fill loads every row, then resumed.
        dtTemp.BeginLoadData()
        dtaTemp.Fill(dtTemp)
        dtTemp.EndLoadData()

        oledbConn.Close()
        Return dtTemp
    End Function

    ''' <summary>
    ''' True while Search runs from CellValidating, so that the handler does not run Search again
    ''' inside itself.
    ''' </summary>
    Private validating As Boolean = False

    Private Sub dgdCriterias_CellValidating(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellValidatingEventArgs) Handles dgdCriterias.CellValidating
        ' Under Mono the EndEdit in Search raises CellValidating again; that nested call is skipped.
        If validating Then Exit Sub
        validating = True
        ' The filter is reapplied each time any criteria cell is left.
        Search()
        validating = False
        ' Column index 2 is the Show column. Leaving it copies every row's Show value onto the
        ' visibility of the result column whose name matches that row's Column text.
        If Not dgdCriterias.CurrentCell Is Nothing AndAlso dgdCriterias.CurrentCell.ColumnIndex = 2 Then
            For I As Integer = 0 To dgdCriterias.Rows.Count - 1
                dgdSearch.Columns.Item(dgdCriterias("Column", I).Value).Visible = dgdCriterias("Show", I).Value
            Next
        End If
    End Sub
End Class

''' <summary>
''' Signature of SearchCommited. It receives the filtered view built by Search.
''' </summary>
Public Delegate Sub OnSearchCommited(ByVal DataView As DataView)
