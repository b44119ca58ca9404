' ***   Stand-in for System.Data.OleDb with the Visual FoxPro OLE DB provider (VFPOLEDB.1)   *** '
' The real provider runs on Windows only and can't be had here, so this stand-in holds only the
' members that Legacy calls and hands the work on to Microsoft.Data.Sqlite. A FoxPro table is a
' SQLite file named <TABLE>.DBF (upper case) that holds a table of that name, in the folder of the
' connection string's Data Source (its text up to the last backslash or slash). Like the provider,
' it finds a statement's table beside the free table or the DBC it was opened on; the DBC file only
' has to exist. FoxPro's string + and CHR() are worked out and handed to SQLite as parameters.
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Private Const StringTerm As String = "'[^']*'|\bCHR\(\s*\d+\s*\)"
        Private Shared ReadOnly StringExpression As New Regex("(?:" & StringTerm & ")(?:\s*\+\s*(?:" & StringTerm & "))*", RegexOptions.IgnoreCase)
        Private Shared ReadOnly TableOfStatement As New Regex("\b(?:FROM|INTO|UPDATE)\s+(\w+)", RegexOptions.IgnoreCase)

        Private ReadOnly _DataSource As String

        Public Sub New(ByVal connectionString As String)
            Dim builder As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            _DataSource = CStr(builder("Data Source"))
        End Sub

        Public Sub Open()
            If Not File.Exists(_DataSource) Then Throw New IOException("Data source not found: " & _DataSource)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>
        ''' Runs a statement on the table file that it names. Without a DataSet it returns the rows
        ''' affected; with one it adds a table of the selected rows and returns their count.
        ''' </summary>
        Friend Function Run(ByVal sql As String, ByVal dataSet As DataSet) As Integer
            Dim tableName As String = TableOfStatement.Match(sql).Groups(1).Value.ToUpper()
            Dim folder As String = _DataSource.Substring(0, Math.Max(_DataSource.LastIndexOf("\"c), _DataSource.LastIndexOf("/"c)) + 1)
            Dim tableFile As String = folder & tableName & ".DBF"
            If Not File.Exists(tableFile) Then Throw New IOException("Table " & tableName & " not found: " & tableFile)

            Using connection As New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = tableFile}.ToString())
                connection.Open()
                Using command As SqliteCommand = connection.CreateCommand()
                    command.CommandText = StringExpression.Replace(sql, Function(m) AddValue(command, m.Value))
                    If dataSet Is Nothing Then Return command.ExecuteNonQuery()

                    Using reader As SqliteDataReader = command.ExecuteReader()
                        Dim result As DataTable = dataSet.Tables.Add("Table")
                        result.Load(reader)
                        Return result.Rows.Count
                    End Using
                End Using
            End Using
        End Function

        ' Joins a FoxPro string expression such as 'O'+CHR(39)+'NEIL' into one parameter.
        Private Shared Function AddValue(ByVal command As SqliteCommand, ByVal expression As String) As String
            Dim value As String = ""
            For Each term As Match In Regex.Matches(expression, StringTerm, RegexOptions.IgnoreCase)
                If term.Value.StartsWith("'") Then
                    value &= term.Value.Substring(1, term.Value.Length - 2)
                Else
                    value &= ChrW(CInt(Regex.Match(term.Value, "\d+").Value))
                End If
            Next
            Dim name As String = "$p" & command.Parameters.Count
            command.Parameters.AddWithValue(name, value)
            Return name
        End Function
    End Class

    Public Class OleDbCommand
        Private ReadOnly _CommandText As String
        Private ReadOnly _Connection As OleDbConnection

        Public Sub New(ByVal commandText As String)
            Me.New(commandText, Nothing)
        End Sub

        Public Sub New(ByVal commandText As String, ByVal connection As OleDbConnection)
            _CommandText = commandText
            _Connection = connection
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return _Connection.Run(_CommandText, Nothing)
        End Function
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly _SelectCommandText As String
        Private ReadOnly _ConnectionString As String

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnectionString As String)
            _SelectCommandText = selectCommandText
            _ConnectionString = selectConnectionString
        End Sub

        ' Opens and closes its own connection, as the provider's adapter does.
        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Using connection As New OleDbConnection(_ConnectionString)
                connection.Open()
                Return connection.Run(_SelectCommandText, dataSet)
            End Using
        End Function
    End Class

End Namespace
