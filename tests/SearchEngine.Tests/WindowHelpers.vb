<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Closes the message boxes a test's own action opens, since nobody is there to press OK, and
''' keeps their captions.
''' </summary>
Friend Class MessageBoxWatcher
    Implements IDisposable

    Private WithEvents _timer As New Timer With {.Interval = 50}
    Public ReadOnly Captions As New List(Of String)

    Public Sub New()
        _timer.Start()
    End Sub

    Private Sub CloseModalForms(ByVal sender As Object, ByVal e As EventArgs) Handles _timer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If f.Modal Then
                Captions.Add(f.Text)
                f.Close()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Stop()
        _timer.Dispose()
    End Sub
End Class

Friend Module WindowHelpers
    ''' <summary>
    ''' Edits a cell as a user does and leaves it: the edit is committed, which validates the cell.
    ''' A check box cell gets the value given; any other cell gets the text typed into its editor.
    ''' </summary>
    Public Sub EditCell(ByVal grid As DataGridView, ByVal column As String, ByVal row As Integer, ByVal value As Object)
        grid.CurrentCell = grid(column, row)
        grid.BeginEdit(True)
        If grid.EditingControl Is Nothing Then
            CType(grid.CurrentCell, IDataGridViewEditingCell).EditingCellFormattedValue = value
        Else
            grid.EditingControl.Text = CStr(value)
        End If
        grid.NotifyCurrentCellDirty(True)
        grid.EndEdit()
        Application.DoEvents()
    End Sub
End Module
