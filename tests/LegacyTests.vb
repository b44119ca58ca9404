Imports System.Data
Imports System.IO
Imports Advanced.DataLibrary
Imports Microsoft.Data.Sqlite
Imports Xunit

' The tests change the working folder, so none may run beside another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test works in a scratch working folder on the home "cis", whose data folder Legacy names
''' CIS\DATA\; the tables are SQLite files there, as the OLE DB stand-in reads them.
''' </summary>
Public Class LegacyTests
    Implements IDisposable

    ''' <summary>
    ''' This path is relative, so it resolves inside the scratch folder once the constructor makes
    ''' that folder current.
    ''' </summary>
    Private Const DataDir As String = "CIS\DATA\"
    Private ReadOnly _PreviousDir As String = Directory.GetCurrentDirectory()
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with a fresh empty folder.
    ''' </summary>
    Private ReadOnly _ScratchDir As String = Directory.CreateTempSubdirectory().FullName

    Public Sub New()
        Directory.SetCurrentDirectory(_ScratchDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The previous folder is restored first because the current folder can't be deleted.
        Directory.SetCurrentDirectory(_PreviousDir)
        ' Pooled SQLite connections keep the table files open, and Delete could fail on them.
        SqliteConnection.ClearAllPools()
        Directory.Delete(_ScratchDir, True)
    End Sub

    ' Runs one statement on a table file of the data folder, with the values as $0, $1, ...
    Private Shared Function Sql(ByVal table As String, ByVal statement As String, ParamArray values() As Object) As Object
        ' SQLite creates the file on its first open, so this call also sets up a new table file.
        Using connection As New SqliteConnection("Data Source=" & DataDir & table & ".DBF")
            connection.Open()
            Using command As SqliteCommand = connection.CreateCommand()
                command.CommandText = statement
                For i As Integer = 0 To values.Length - 1
                    command.Parameters.AddWithValue("$" & i, values(i))
                Next
                ' ExecuteScalar returns the first column of the first row, and SQLite integers
                ' come back as Long, hence the 2L comparisons.
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    ' An empty COUNTERS table and a Legacy on it, as a caller creates one.
    Private Shared Function CountersLegacy() As Legacy
        ' The table name is given in lower case, yet mDataSource ends in COUNTERS.DBF.
        Sql("COUNTERS", "CREATE TABLE COUNTERS(C_COUNTER TEXT, I_COUNTER INTEGER)")
        Return New Legacy(DataProvider.FreeTable, "cis", "counters")
    End Function

    <Fact>
    Public Sub GetCounter_StartsANewCodeAtOneAndCountsEachCodeOnItsOwnRow()
        Dim cis As Legacy = CountersLegacy()

        Assert.Equal(1, cis.GetCounter("INV"))
        Assert.Equal(2, cis.GetCounter("INV"))
        ' The apostrophe checks that the quote inside the code reaches the table intact rather
        ' than ending the string.
        Assert.Equal(1, cis.GetCounter("O'NEIL"))
        Assert.Equal(2, cis.GetCounter("O'NEIL"))
        ' The value is passed as a parameter here, so this read-back needs no quoting of its own.
        Assert.Equal(2L, Sql("COUNTERS", "SELECT I_COUNTER FROM COUNTERS WHERE C_COUNTER = $0", "O'NEIL"))
    End Sub

    <Fact>
    Public Sub GetCounter_AtIntegerMaxValue_ReturnsMinusOneAndKeepsTheStoredValue()
        Dim cis As Legacy = CountersLegacy()
        ' The row is seeded at Int32's top value, so one more step would overflow.
        Sql("COUNTERS", "INSERT INTO COUNTERS VALUES($0, $1)", "INV", Integer.MaxValue)

        Assert.Equal(-1, cis.GetCounter("INV"))
        Assert.Equal("GetCounter: Integer Overlow", cis.mErrorMessage)
        ' The failed call leaves the stored counter at Integer.MaxValue rather than writing a
        ' wrapped value.
        Assert.Equal(CLng(Integer.MaxValue), Sql("COUNTERS", "SELECT I_COUNTER FROM COUNTERS"))
    End Sub

    <Fact>
    Public Sub GetUsers_ReturnsTheRowsOfSys010()
        Dim cis As Legacy = CountersLegacy()
        Sql("SYS010", "CREATE TABLE SYS010(C_USERID TEXT, C_NAME TEXT)")
        Sql("SYS010", "INSERT INTO SYS010 VALUES($0, $1), ($2, $3)", "ADMIN", "Administrator", "JDOE", "John Doe")

        Dim users As DataTable = cis.GetUsers().Tables(0)

        ' The rows are expected in insertion order.
        Assert.Equal({"ADMIN:Administrator", "JDOE:John Doe"}, users.Rows.Cast(Of DataRow).Select(Function(r) $"{r("C_USERID")}:{r("C_NAME")}"))
    End Sub

    <Fact>
    Public Sub GetDateFormat_ReadsSys001ThroughCtrlDataDbc_AndGivesEmptyWhenCtrlDataIsMissingOrSys001IsEmpty()
        ' Only the home folder is set, and no CTRLDATA.DBC exists yet, so the call is expected to
        ' give an empty string and an error message.
        Dim cis As New Legacy() With {.mHomeDirectory = "cis"}
        Assert.Equal("", cis.GetDateFormat())
        Assert.Equal("GetDateFormat: No tables where created.", cis.mErrorMessage)

        ' The DBC only needs to exist, so an empty file is enough.
        File.WriteAllBytes(DataDir & "CTRLDATA.DBC", {})
        Sql("SYS001", "CREATE TABLE SYS001(C_DATEFORMAT TEXT)")
        ' An empty SYS001 also yields "".
        Assert.Equal("", cis.GetDateFormat())
        Sql("SYS001", "INSERT INTO SYS001 VALUES($0)", "DD/MM/YYYY")
        Assert.Equal("DD/MM/YYYY", cis.GetDateFormat())
        Assert.Equal(DataDir & "CTRLDATA.DBC", cis.mDataSource)
        ' A FreeTable Legacy with no table name reaches the same value.
        Assert.Equal("DD/MM/YYYY", New Legacy(DataProvider.FreeTable, "cis").GetDateFormat())
    End Sub

    <Fact>
    Public Sub ExecuteQuery_RunsAQueryAsGiven_AndAnEmptyArgumentRerunsTheStoredUppercaseStatement()
        Dim cis As Legacy = CountersLegacy()
        Sql("COUNTERS", "INSERT INTO COUNTERS VALUES($0, 1), ($1, 2)", "inv", "INV")

        ' The lower-case 'inv' matches only the first row, whose value is 1.
        Assert.Equal(1L, cis.ExecuteQuery("select i_counter from counters where c_counter='inv'").Tables(0).Rows(0)(0))
        ' With no argument, the stored statement is rerun in upper case, so 'INV' picks the row
        ' holding 2.
        Assert.Equal(2L, cis.ExecuteQuery().Tables(0).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ExecuteCommand_AnUpdateThatMatchesNoRow_ReturnsFalse()
        Dim cis As Legacy = CountersLegacy()
        Const Update As String = "UPDATE COUNTERS SET I_COUNTER=5 WHERE C_COUNTER='NONE'"

        Assert.False(cis.ExecuteCommand(Update))
        Assert.Equal("ExecuteCommand: Affected 0 Row - " & Update, cis.mErrorMessage)
    End Sub

    <Fact>
    Public Sub New_InitializesOnAnExistingTableOnly_AndACallWorksOutAMissingSourceAgain()
        Dim cis As Legacy = CountersLegacy()
        ' The table sys999 has no file, so this instance is expected not to initialize.
        Dim missing As New Legacy(DataProvider.FreeTable, "cis", "sys999")

        Assert.True(cis.mInitialized)
        Assert.Equal("CIS\DATA\COUNTERS.DBF", cis.mDataSource)
        Assert.False(missing.mInitialized)
        Assert.Equal("GetConnectionString: Invalid Data Source - CIS\DATA\SYS999.DBF", missing.mErrorMessage)
        Assert.Null(missing.ExecuteQuery("SELECT * FROM SYS999"))

        ' Without a table name, GetCounter still finds COUNTERS and starts the code at 1.
        Assert.Equal(1, New Legacy(DataProvider.FreeTable, "cis").GetCounter("INV"))
        ' The home folder "nohome" has no data, so the counter comes back 0 with an empty
        ' connection string.
        Dim noHome As New Legacy(DataProvider.FreeTable, "nohome", "counters")
        Assert.Equal(0, noHome.GetCounter("INV"))
        Assert.Equal("ExecuteQuery: Empty connection string.", noHome.mErrorMessage)
    End Sub

End Class
