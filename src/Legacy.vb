' Reads and writes legacy tables through OLE DB, building a connection string from a provider
' choice and a data source path derived from a home directory plus a DBC or table name.
' Constructors set the version, and those given a provider and home directory run
' InitializeSource, which sets the properties and then calls GetConnectionString, which in turn
' calls ValidateDataSource to fill _DataSource and check that the file exists. ExecuteQuery and
' ExecuteCommand rebuild the connection string on each call and fall back to the stored SQL
' statement when given none. Each public method clears _ErrorMssg first, so it holds only the
' latest call's error. GetCounter, GetUsers and GetDateFormat set table, DBC and provider
' properties before querying, and these settings decide which file is opened only if no existing
' file has been resolved yet.
Option Strict On

' ***   Legacy Class   *** '
' This is a class for legacy CIS cababilities comaptible with 1999 to 2010
' 2010-06-12 Initial Release
Imports System.IO
Imports System.Data
Imports System.Data.OleDb

''' <summary>
''' Wraps legacy system tables read through the Visual FoxPro OLE DB provider. The data source path
''' is worked out while it is empty or names no file, so once it names an existing file it stays fixed
''' even if the provider, table or DBC name changes later.
''' </summary>
Public Class Legacy

#Region "Private Property"
    ''' <summary>
    ''' Full path that the VFP connection strings point at. It is filled by ValidateDataSource or by
    ''' GetConnectionString's argument, and it is replaced only when it is empty or the file it
    ''' names is missing.
    ''' </summary>
    Private _DataSource As String

#Region "Paths"
    ''' <summary>
    ''' The four paths are written together only by the mHomeDirectory setter, so the data, work and
    ''' temp directories always sit directly under the last home directory set.
    ''' </summary>
    Private _HomeDir As String  'D:\CIS
    Private _DataDir As String  'D:\CIS\DATA\
    Private _WorkDir As String  'D:\CIS\WORK\
    Private _TempDir As String  'D:\CIS\TEMP\
#End Region

    Private _DbcName As String
    Private _TableName As String
    Private _SqlStatement As String

    Private _ErrorMssg As String
    Private _Provider As DataProvider
    Private _Version As CISVersion
    Private _Initialized As Boolean
    Private _SqlSchema As String

    ''' <summary>
    ''' These three are read only when building the SQLSERVER connection string.
    ''' </summary>
    Private _UserID As String
    Private _Password As String
    Private _Catalog As String

    ''' <summary>
    ''' Adding one to a counter at this value would overflow.
    ''' </summary>
    Private Const COUNTER_OVERFLOW As Integer = Integer.MaxValue

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Leaves every path Nothing and mInitialized False, so mHomeDirectory and mTableName must be
    ''' set before any query.
    ''' </summary>
    Public Sub New()
        _Version = CISVersion.Version2
        _Initialized = False
    End Sub
    Public Sub New(ByVal sSystemDat As String)
        _Version = CISVersion.Version2
        _Initialized = InitFromSystemDat(sSystemDat)
    End Sub
    ''' <summary>
    ''' An empty table name passes through mTableName as ".DBF", so with FreeTable the data source
    ''' resolves to the data directory followed by ".DBF".
    ''' </summary>
    Public Sub New(ByVal nProvider As DataProvider, ByVal sHomeDir As String)
        _Version = CISVersion.Version2
        _Initialized = InitializeSource(nProvider, sHomeDir, "", "")
    End Sub
    Public Sub New(ByVal nProvider As DataProvider, ByVal sHomeDir As String, ByVal sTableName As String)
        _Version = CISVersion.Version2
        _Initialized = InitializeSource(nProvider, sHomeDir, sTableName, "")
    End Sub
    Public Sub New(ByVal nProvider As DataProvider, ByVal sHomeDir As String, ByVal sTableName As String, ByVal sSqlCmd As String)
        _Version = CISVersion.Version2
        _Initialized = InitializeSource(nProvider, sHomeDir, sTableName, sSqlCmd)
    End Sub

#End Region

#Region "Public Property"

    Public Property mHomeDirectory() As String
        Get
            Return _HomeDir
        End Get
        Set(ByVal value As String)
            ' Appends a backslash unless the value already ends in one: for "C:\Cis", LastIndexOf
            ' gives 2, and 2 + 1 is not 6, so home becomes "C:\CIS\" and data becomes
            ' "C:\CIS\DATA\". An empty value gives -1 + 1 = 0, which equals the length, so home
            ' stays empty and data becomes "DATA\". A Nothing value throws.
            If ((value.LastIndexOf("\") + 1) <> value.Length()) Then value = value.Insert(value.Length(), "\")
            _HomeDir = value.ToUpper()
            _DataDir = value.ToUpper() & "DATA\"
            _WorkDir = value.ToUpper() & "WORK\"
            _TempDir = value.ToUpper() & "TEMP\"
        End Set
    End Property
    'ReadOnly 'Make this ReadOnly, change _DataDir value only through Homedirectory property
    Public ReadOnly Property mDataDirectory() As String
        Get
            Return _DataDir
        End Get
    End Property
    Public ReadOnly Property mWorkDirectory() As String
        Get
            Return _WorkDir
        End Get
    End Property
    Public ReadOnly Property mTempDirectory() As String
        Get
            Return _TempDir
        End Get
    End Property
    Public Property mTableName() As String
        Get
            Return _TableName
        End Get
        Set(ByVal value As String)
            ' The name is uppercased, and ".DBF" is appended only when it occurs nowhere in the
            ' name: "counters" becomes "COUNTERS.DBF", while "A.DBF.BAK" is kept unchanged.
            value = value.ToUpper()
            If (value.LastIndexOf(".DBF") < 0) Then value = value.Insert(value.Length(), ".DBF")
            _TableName = value.ToUpper()
        End Set
    End Property
    Public Property mDbcName() As String
        Get
            Return _DbcName
        End Get
        Set(ByVal value As String)
            value = value.ToUpper()
            ' Same rule as the table name, using ".DBC". The backing field starts as Nothing,
            ' which ValidateDataSource treats as no DBC.
            If (value.LastIndexOf(".DBC") < 0) Then value = value.Insert(value.Length(), ".DBC")
            _DbcName = value
        End Set
    End Property
    Public Property mProvider() As DataProvider
        Get
            Return _Provider
        End Get
        Set(ByVal value As DataProvider)
            _Provider = value
        End Set
    End Property
    Public Property mCISVersion() As CISVersion
        Get
            Return _Version
        End Get
        Set(ByVal value As CISVersion)
            _Version = value
        End Set
    End Property
    Public Property mSqlStatement() As String
        Get
            Return _SqlStatement
        End Get
        Set(ByVal value As String)
            ' Only the stored copy is uppercased. ExecuteQuery and ExecuteCommand run a statement
            ' passed to them exactly as given, and they use this uppercased copy only when called
            ' without one.
            _SqlStatement = value.ToUpper()
        End Set
    End Property
    Public ReadOnly Property mDataSource() As String
        Get
            Return _DataSource
        End Get
    End Property
    Public ReadOnly Property mInitialized() As Boolean
        Get
            Return _Initialized
        End Get
    End Property
    Public ReadOnly Property mErrorMessage() As String
        Get
            Return _ErrorMssg
        End Get
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns the next number for a counter code and stores it in COUNTERS. A new code starts at
    ''' 1. The result is 0 when the query gives no data set or no tables and -1 on overflow.
    ''' </summary>
    Public Function GetCounter(ByVal sCounterCode As String) As Integer
        Dim nCount As Integer = 0
        ' Each single quote in the code is split out of the literal and rejoined with CHR(39): O'K
        ' becomes 'O'+CHR(39)+'K'. The same rewrite is repeated in the INSERT and UPDATE
        ' statements so all three match the same row.
        Dim sSqlStatement As String = "SELECT I_COUNTER FROM COUNTERS WHERE C_COUNTER='" & sCounterCode.Trim.Replace("'", "'+CHR(39)+'") & "'"
        Dim sExecuteCmd As String = ""
        Dim uDmlCommand As DMLCommandType = DMLCommandType.None
        Dim ds As New DataSet
        Dim nNewCount As Integer = 0
        _ErrorMssg = ""
        ' With FreeTable, an unresolved data source becomes the data directory plus COUNTERS.DBF.
        mTableName = "COUNTERS"
        ' Takes effect only while the data source is still empty or missing; otherwise the earlier
        ' resolved path is used.
        mProvider = DataProvider.FreeTable

        Try
            ds = ExecuteQuery(sSqlStatement)

            ' ExecuteQuery returns Nothing when the connection string is empty, so no write
            ' happens and 0 is returned with ExecuteQuery's message left in mErrorMessage.
            If (ds IsNot Nothing AndAlso ds.Tables.Count > 0) Then
                If (ds.Tables(0).Rows.Count > 0) Then
                    ' Only the first matching row is read. Duplicate counter codes all receive the
                    ' same UPDATE.
                    nCount = CType(ds.Tables(0).Rows(0).Item("I_COUNTER"), Integer)
                    uDmlCommand = DMLCommandType.Update
                Else
                    uDmlCommand = DMLCommandType.Insert
                End If

                Select Case uDmlCommand
                    Case DMLCommandType.Insert
                        nNewCount = 1
                        sExecuteCmd = "INSERT INTO COUNTERS(C_COUNTER, I_COUNTER) VALUES( '" & sCounterCode.Trim.Replace("'", "'+CHR(39)+'") & "'," & nNewCount.ToString() & ")"

                    Case DMLCommandType.Update
                        ' At Integer.MaxValue the stored value is left unchanged and -1 is
                        ' returned, so callers can tell overflow apart from a normal number, which
                        ' is at least 1.
                        If (nCount >= COUNTER_OVERFLOW) Then
                            nNewCount = -1
                            _ErrorMssg = "GetCounter: Integer Overlow"
                        Else
                            nNewCount = nCount + 1
                            sExecuteCmd = "UPDATE COUNTERS SET I_COUNTER=" & nNewCount.ToString() & " WHERE C_COUNTER='" & sCounterCode.Trim().Replace("'", "'+CHR(39)+'") & "'"
                        End If

                End Select

                ' sExecuteCmd stays empty only in the overflow branch. Otherwise the new number is
                ' returned even when the write reports failure, so callers must also check
                ' mErrorMessage.
                If Not String.IsNullOrEmpty(sExecuteCmd) Then
                    If Not ExecuteCommand(sExecuteCmd) Then _ErrorMssg = "GetCounter: Error on executing " & sExecuteCmd
                End If
            End If
        Catch ex As Exception
            ' Keeping the message here lets callers that catch the rethrown exception still read
            ' it from mErrorMessage.
            _ErrorMssg = ex.Message
            Throw ex
        Finally
            ds = Nothing
        End Try

        Return nNewCount
    End Function

    ''' <summary>
    ''' Returns Nothing in two cases: when the connection string is empty, with a message set, or
    ''' when both the argument and the stored statement are empty, with no message. The adapter
    ''' opens and closes its own connection during Fill.
    ''' </summary>
    Public Function ExecuteQuery(Optional ByVal sSqlQuery As String = "") As DataSet
        _ErrorMssg = ""
        Dim ds As DataSet = Nothing
        Dim toData As OleDbDataAdapter
        Dim toCommand As OleDbCommand
        Dim sConnString As String
        Dim ex As Exception

        ' Resolving again on every call means a data source whose file has disappeared is rebuilt
        ' from the current provider, directory and names.
        sConnString = GetConnectionString()

        If Not String.IsNullOrEmpty(sConnString) Then
            If String.IsNullOrEmpty(sSqlQuery) Then
                sSqlQuery = mSqlStatement
            Else
                mSqlStatement = sSqlQuery
            End If

            If Not String.IsNullOrEmpty(sSqlQuery) Then
                toCommand = New OleDbCommand(sSqlQuery)
                toData = New OleDbDataAdapter(sSqlQuery, sConnString)

                Try
                    ds = New DataSet
                    toData.Fill(ds)
                Catch ex
                    _ErrorMssg = ex.Message
                    Throw ex
                End Try
            End If
        Else
            _ErrorMssg = "ExecuteQuery: Empty connection string."
        End If

        Return ds

    End Function

    ''' <summary>
    ''' Returns True only when the statement reports at least one affected row. The Using block
    ''' disposes the connection whether the command succeeds or throws.
    ''' </summary>
    Public Function ExecuteCommand(Optional ByVal sSqlCommand As String = "") As Boolean

        _ErrorMssg = ""
        Dim isSuccess As Boolean = False

        Dim dbConn As OleDbConnection
        Dim dbCmnd As OleDbCommand
        Dim sConnString As String
        Dim ex As Exception

        sConnString = GetConnectionString()

        If Not String.IsNullOrEmpty(sConnString) Then
            If String.IsNullOrEmpty(sSqlCommand) Then
                sSqlCommand = mSqlStatement
            Else
                mSqlStatement = sSqlCommand
            End If

            If Not String.IsNullOrEmpty(sSqlCommand) Then

                Try
                    dbConn = New OleDbConnection(sConnString)

                    Using dbConn 'dbConn.Dispose() here
                        dbConn.Open()

                        dbCmnd = New OleDbCommand(sSqlCommand, dbConn)

                        ' An UPDATE or DELETE that matches no row counts as failure here, even
                        ' though the statement itself ran.
                        If (dbCmnd.ExecuteNonQuery() > 0) Then
                            isSuccess = True
                        Else
                            _ErrorMssg = "ExecuteCommand: Affected 0 Row - " & sSqlCommand
                        End If
                    End Using
                Catch ex
                    _ErrorMssg = ex.Message
                    Throw ex
                End Try

            End If
        Else
            _ErrorMssg = "ExecuteCommand: Empty connection string."
        End If

        Return isSuccess

    End Function

    Public Function GetUsers() As DataSet
        _ErrorMssg = ""
        Dim dsRtn As DataSet = Nothing

        ' These settings matter only while the data source is unresolved. The DBC name is used
        ' only by the VFPDBC provider, which this method does not select.
        mDbcName = "CTRLDATA.DBC"
        mTableName = "SYS010"

        Try
            dsRtn = ExecuteQuery("SELECT C_USERID, C_NAME FROM SYS010")
        Catch ex As Exception
            _ErrorMssg = "GetUsers: " & ex.Message
            Throw ex
        End Try

        Return dsRtn
    End Function

    Public Function GetDateFormat(Optional ByVal sDataPath As String = "") As String
        _ErrorMssg = ""
        Dim dsRtn As DataSet = Nothing
        Dim sDateFormat As String = ""

        ' Only Version2 switches to CTRLDATA.DBC under VFPDBC. Other versions query SYS001 with
        ' whatever provider and data source are already set.
        If (mCISVersion = CISVersion.Version2) Then
            mDbcName = "CTRLDATA.DBC"
            mTableName = "SYS001"
            mProvider = DataProvider.VFPDBC
        End If

        Try
            dsRtn = ExecuteQuery("SELECT C_DATEFORMAT FROM SYS001")

            If (dsRtn IsNot Nothing AndAlso dsRtn.Tables.Count > 0) Then
                If (dsRtn.Tables(0).Rows.Count > 0) Then
                    ' Only the first row's value is returned. When no row comes back, the result
                    ' is an empty string with a message.
                    sDateFormat = CStr(dsRtn.Tables(0).Rows(0).Item("C_DATEFORMAT"))
                Else
                    'Error
                    _ErrorMssg = "GetDateFormat: 0 row returned."
                End If
            Else
                'Error
                _ErrorMssg = "GetDateFormat: No tables where created."
            End If
        Catch ex As Exception
            _ErrorMssg = "GetDateFormat: " & ex.Message
            Throw ex
        Finally
            dsRtn = Nothing
        End Try

        Return sDateFormat
    End Function

    Private Function InitializeSource(ByVal nProvider As DataProvider, ByVal sHomePath As String, ByVal sTableName As String, ByVal sSqlComm As String) As Boolean
        Dim bIsSuccess As Boolean = False

        Try
            mProvider = nProvider
            ' Order matters: the home directory must be set before GetConnectionString, because
            ' ValidateDataSource builds the path from mDataDirectory.
            mHomeDirectory = sHomePath.Trim()
            mTableName = sTableName.Trim()
            mSqlStatement = sSqlComm.Trim()

            ' Success needs both a non-empty connection string and an existing _DataSource. The
            ' GetConnectionString call fills _DataSource as a side effect.
            If (String.IsNullOrEmpty(mDataDirectory)) Then
                bIsSuccess = False
            Else
                'make sure data source is created
                bIsSuccess = ((Not String.IsNullOrEmpty(GetConnectionString())) AndAlso (File.Exists(_DataSource)))
            End If
        Catch ex As Exception
            System.Diagnostics.Debug.WriteLine("Error:" & ex.Message)
            Throw ex
        End Try

        Return bIsSuccess

    End Function

    Private Function InitFromSystemDat(ByVal sSystemDatPath As String) As Boolean
        Dim bIsSuccess As Boolean = False

        If (Not String.IsNullOrEmpty(sSystemDatPath)) Then
            Try
                Dim aSystemDat() As String = sSystemDatPath.Split(CChar(","))
            Catch ex As Exception
                System.Diagnostics.Debug.WriteLine("Error:" & ex.Message)
                Throw ex
            End Try
        End If

        Return bIsSuccess
    End Function

    ''' <summary>
    ''' A non-empty argument replaces _DataSource before validation. For the VFP providers it
    ''' survives only if the file exists; otherwise ValidateDataSource rebuilds it from the
    ''' directory and names.
    ''' </summary>
    Private Function GetConnectionString(Optional ByVal sDataSource As String = "") As String
        Dim sConnString As String = ""

        If Not String.IsNullOrEmpty(sDataSource) Then _DataSource = sDataSource

        If (ValidateDataSource()) Then
            Try
                Select Case mProvider

                    Case DataProvider.FreeTable
                        ' FreeTable and VFPDBC produce the same connection string; they differ
                        ' only in which file ValidateDataSource chose as the data source.
                        sConnString = "Provider=VFPOLEDB.1;Data Source=" & mDataSource & ";Collating Sequence=MACHINE"

                    Case DataProvider.VFPDBC
                        sConnString = "Provider=VFPOLEDB.1;Data Source=" & mDataSource & ";Collating Sequence=MACHINE"

                    Case DataProvider.SQLSERVER
                        sConnString = "Provider=SQLOLEDB.1;Data Source=" & mDataSource & _
                                        ";Persist Security Info=True;Password=" & _Password & _
                                        ";User ID=" & _UserID & ";Initial Catalog=" & _Catalog

                    Case DataProvider.ORACLE

                End Select
            Catch ex As Exception
                System.Diagnostics.Debug.WriteLine("Error:" & ex.Message)
                Throw ex
            End Try
        Else
            ' An empty string is returned here, and callers report it as an empty connection
            ' string, overwriting this message.
            _ErrorMssg = "GetConnectionString: Invalid Data Source - " & mDataSource
            System.Diagnostics.Debug.WriteLine(_ErrorMssg)
        End If

        Return sConnString
    End Function

    ''' <summary>
    ''' Example: with VFPDBC, home "C:\CIS\" and DBC "CTRLDATA.DBC", an empty source becomes
    ''' "C:\CIS\DATA\CTRLDATA.DBC"; with no DBC name it becomes the data directory plus the table
    ''' name.
    ''' </summary>
    Private Function ValidateDataSource() As Boolean
        Dim bIsValid As Boolean = False

        Try
            Select Case mProvider

                Case DataProvider.FreeTable
                    'if dbc property is blank, then table should be a valid FreeTable
                    'filename case should be handled by Microsoft OLEDB driver.
                    If (String.IsNullOrEmpty(mDataSource) OrElse Not File.Exists(mDataSource)) Then _DataSource = mDataDirectory & mTableName

                Case DataProvider.VFPDBC
                    'make sure that dbc has a table referneced. otherwise, table will try to use a free table source
                    If (String.IsNullOrEmpty(mDataSource) OrElse Not File.Exists(mDataSource)) Then
                        _DataSource = mDataDirectory

                        If (Not String.IsNullOrEmpty(mDbcName)) Then
                            _DataSource &= mDbcName
                        Else
                            _DataSource &= mTableName
                        End If
                    End If

                Case DataProvider.SQLSERVER

                Case DataProvider.ORACLE

            End Select

            ' This existence check runs for every provider, so the result is True only when
            ' mDataSource names an existing file, whatever the provider.
            If (File.Exists(mDataSource)) Then
                bIsValid = True
            Else
                _ErrorMssg = "File does not exist: " & mDataSource
            End If

        Catch ex As Exception

        End Try

        Return bIsValid
    End Function

    Private Function GetDataRow() As DataRow
        Dim drRtn As DataRow
        Dim dtData As New DataTable
        drRtn = Nothing

        Try

        Catch ex As Exception

        End Try

        Return drRtn
    End Function
#End Region

End Class

''' <summary>
''' FreeTable and VFPDBC decide how ValidateDataSource builds the file path, and SQLSERVER selects
''' the SQLOLEDB connection string.
''' </summary>
Public Enum DataProvider
    FreeTable
    VFPDBC
    SQLSERVER
    ORACLE
End Enum

''' <summary>
''' Constructors default to Version2, and GetDateFormat switches to the control database only for
''' that value.
''' </summary>
Public Enum CISVersion
    Version2 = 2
    Version3 = 3
End Enum

''' <summary>
''' GetCounter keeps None when no result set comes back, picks Insert when the lookup finds no row,
''' and picks Update when it finds one.
''' </summary>
Public Enum DMLCommandType
    None
    Insert
    Update
    Delete
End Enum
