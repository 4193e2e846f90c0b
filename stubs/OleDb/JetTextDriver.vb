' Stand-in for the Jet 4.0 OLE DB text driver (System.Data.OleDb with Provider=Microsoft.Jet.OLEDB.4.0
' and Extended Properties='text;HDR=YES;FMT=CSVDelimited;'), which Mono does not implement. Only the
' members SearchEngine calls are here. The Data Source folder is the database and each file in it a
' table; the first line holds the column names, values are comma separated (double quotes around a
' value that holds a comma), each column takes the type all its values fit (Int32, Double, DateTime,
' Boolean, else String), an empty value is NULL, and "SELECT * FROM [file] WHERE condition" is
' evaluated. A Windows drive path such as C:\AsterixLog names the folder AsterixLog under the folder
' in the WINDOWS_DRIVE_ROOT environment variable, or under the working directory when it is unset.

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Private _folder As String

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Property ConnectionString As String

        Friend ReadOnly Property Folder As String
            Get
                Return _folder
            End Get
        End Property

        Public Sub Open()
            Dim m As Match = Regex.Match(ConnectionString, "Data Source\s*=\s*([^;]*)", RegexOptions.IgnoreCase)
            Dim path As String = m.Groups(1).Value.Trim().TrimEnd("\"c, "/"c)
            Dim drive As Match = Regex.Match(path, "^[A-Za-z]:\\?(.*)$")
            If drive.Success Then
                Dim root As String = Environment.GetEnvironmentVariable("WINDOWS_DRIVE_ROOT")
                If String.IsNullOrEmpty(root) Then root = Directory.GetCurrentDirectory()
                path = IO.Path.Combine(root, drive.Groups(1).Value.Replace("\"c, "/"c))
            End If
            If Not Directory.Exists(path) Then
                Throw New DirectoryNotFoundException("'" & path & "' is not a valid path.")
            End If
            _folder = path
        End Sub

        Public Sub Close()
            _folder = Nothing
        End Sub
    End Class

    Public Class OleDbCommand
        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
            Me.CommandText = commandText
            Me.Connection = connection
        End Sub

        Public Property CommandText As String
        Public Property Connection As OleDbConnection
    End Class

    Public Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Dim m As Match = Regex.Match(SelectCommand.CommandText, "^\s*SELECT\s+\*\s+FROM\s+\[([^\]]+)\](?:\s+WHERE\s+(.+))?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success Then Throw New InvalidOperationException("Syntax error in query: " & SelectCommand.CommandText)
            If SelectCommand.Connection.Folder Is Nothing Then Throw New InvalidOperationException("The connection is not open.")

            Dim lines As String() = File.ReadAllLines(Path.Combine(SelectCommand.Connection.Folder, m.Groups(1).Value))
            Dim names As List(Of String) = SplitLine(lines(0))
            Dim rows As New List(Of List(Of String))
            For i As Integer = 1 To lines.Length - 1
                If lines(i).Trim().Length > 0 Then rows.Add(SplitLine(lines(i)))
            Next

            Dim table As New DataTable
            For c As Integer = 0 To names.Count - 1
                table.Columns.Add(names(c), ColumnType(rows, c))
            Next
            For Each values As List(Of String) In rows
                Dim row As DataRow = table.NewRow()
                For c As Integer = 0 To names.Count - 1
                    If c < values.Count AndAlso values(c).Length > 0 Then
                        row(c) = Convert.ChangeType(values(c), table.Columns(c).DataType, CultureInfo.InvariantCulture)
                    End If
                Next
                table.Rows.Add(row)
            Next

            ' The WHERE condition is evaluated as a DataTable expression, which spells the simple
            ' comparisons the way Jet SQL does.
            Dim selected As New HashSet(Of DataRow)(If(m.Groups(2).Success, table.Select(m.Groups(2).Value), table.Select()))
            dataTable.Merge(table.Clone())
            For Each row As DataRow In table.Rows
                If selected.Contains(row) Then dataTable.ImportRow(row)
            Next
            Return selected.Count
        End Function

        Private Shared Function ColumnType(ByVal rows As List(Of List(Of String)), ByVal c As Integer) As Type
            Dim candidates As Type() = {GetType(Integer), GetType(Double), GetType(DateTime), GetType(Boolean)}
            For Each candidate As Type In candidates
                Dim fits As Boolean = True
                Dim seen As Boolean = False
                For Each values As List(Of String) In rows
                    If c >= values.Count OrElse values(c).Length = 0 Then Continue For
                    seen = True
                    Try
                        Convert.ChangeType(values(c), candidate, CultureInfo.InvariantCulture)
                    Catch ex As Exception
                        fits = False
                        Exit For
                    End Try
                Next
                If fits AndAlso seen Then Return candidate
            Next
            Return GetType(String)
        End Function

        Private Shared Function SplitLine(ByVal line As String) As List(Of String)
            Dim values As New List(Of String)
            Dim current As New Text.StringBuilder
            Dim quoted As Boolean = False
            For i As Integer = 0 To line.Length - 1
                Dim ch As Char = line(i)
                If ch = """"c Then
                    If quoted AndAlso i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                        current.Append(ch)
                        i += 1
                    Else
                        quoted = Not quoted
                    End If
                ElseIf ch = ","c AndAlso Not quoted Then
                    values.Add(current.ToString().Trim())
                    current.Clear()
                Else
                    current.Append(ch)
                End If
            Next
            values.Add(current.ToString().Trim())
            Return values
        End Function
    End Class

End Namespace
