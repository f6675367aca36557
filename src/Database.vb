Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Data
Imports System
Imports System.Data.OracleClient
Imports System.Data.Odbc
Imports iAnywhere.Data.SQLAnywhere
Imports System.Collections.Generic

''' <summary>
''' Static data-access helper built on the System.Data interfaces for SQL, Access, DB2, Oracle,
''' Sybase_Windows (SQL Anywhere) and MySQL connections. Every method takes a connection explicitly,
''' and each DBS-prefixed twin forwards to the shared DB connection and DBSConnectionType set by
''' DBSConnect. The provider is chosen at run time with TypeOf checks on the connection. SQL text is
''' passed through DBCorrectCommandString so that bracketed statements can run on the other
''' dialects. Errors are caught locally and turned into False, -1, None or Nothing rather than
''' thrown.
''' </summary>
Public Class Database

    Public DBCommandParameter As System.Data.IDbDataParameter

#Region "DB Connection Variables"

    ''' <summary>
    ''' Shared connection used by every DBS-prefixed wrapper. It stays Nothing until a DBSConnect
    ''' overload assigns it.
    ''' </summary>
    Public Shared DB As System.Data.IDbConnection
    ''' <summary>
    ''' Grows by one DBConnectionParameterData entry for each connection that DBConnect or one of
    ''' its typed overloads manages to open, including each successful probe. Only
    ''' DBConnectionParameterClear empties it. DBSConnect records into DBSConnectionParameter
    ''' instead of reading from here.
    ''' </summary>
    Public Shared DBConnectionParameter As New ArrayList
    ''' <summary>
    ''' Holds the arguments of the last DBSConnect call together with the resulting connection and
    ''' type. It is filled even when the connection failed, in which case Type is None.
    ''' </summary>
    Public Shared DBSConnectionParameter As DBConnectionParameterData
    ''' <summary>
    ''' Dialect detected by the last DBSConnect. The DBS wrappers pass it on so that
    ''' DBCorrectCommandString and DBDate/DBDateTime apply the matching dialect. Before any connect
    ''' it is None, which leaves SQL text unchanged and makes the date helpers fall back to the
    ''' culture's short date string.
    ''' </summary>
    Public Shared DBSConnectionType As EnumConnectionType = EnumConnectionType.None

    ''' <summary>
    ''' When True, WriteDebug writes every traced step (provider chosen, SQL text, masked connection
    ''' string) to Debug.Log. When False the message strings, including the HidePassword call, are
    ''' still built at each call site but are not written.
    ''' </summary>
    Public Shared Debug As Boolean = False
    ''' <summary>
    ''' Passed negated as the third argument of every FileIO.WriteErrorLog call in this class except
    ''' the ones in WriteDebug and DBValues. Setting it True therefore switches that flag off for
    ''' all other logged errors.
    ''' </summary>
    Public Shared DBQuiet As Boolean = False
    ''' <summary>
    ''' Controls what the two DBRead overloads leave in the caller's ByRef output after a failure.
    ''' True sets it to Nothing. False keeps whatever the variable held before the call, so a reused
    ''' DataTable can still show rows from an earlier query.
    ''' </summary>
    Public Shared DBNothingOnError As Boolean = False
    ''' <summary>
    ''' Seconds assigned to CommandTimeout on every command this class configures; 600 s is ten
    ''' minutes. Changing it affects all later reads, writes and DBCommandSet calls.
    ''' </summary>
    Public Shared DBCommandTimeOut As Integer = 600

#End Region

#Region "DBConnection"

    ''' <summary>
    ''' Closes the connection only when it is not already Closed, so repeated calls return True
    ''' without touching it. It returns False only when Close throws, after logging the exception.
    ''' </summary>
    Shared Function DBConnectionClose(ByRef DBConnection As System.Data.IDbConnection) As Boolean
        Try
            If DBConnection.State <> ConnectionState.Closed Then
                DBConnection.Close()
            End If
            Return True
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens only a Closed connection and leaves an open one as it is. An exception from Open, or
    ''' from a Nothing connection, is logged and reported as False instead of being thrown.
    ''' </summary>
    Shared Function DBConnectionOpen(ByRef DBConnection As System.Data.IDbConnection) As Boolean
        Try
            If DBConnection.State = ConnectionState.Closed Then
                DBConnection.Open()
            End If
            Return True
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tests reachability by opening and immediately closing the connection; DBConnect and DBClone
    ''' use it to decide whether a candidate connection string works. The connection always comes
    ''' back Closed, even if it was open before the call, and a failure returns False without
    ''' logging.
    ''' </summary>
    Shared Function DBConnectionCheck(ByVal DBConnection As System.Data.IDbConnection) As Boolean
        Try
            DBConnection.Open()
            DBConnection.Close()
            Return True
        Catch ex As Exception
            'Kein WriteErrorLog, da sonst zuviele Fehler
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reports whether a SELECT of the given column from the given table runs without error, and
    ''' discards the rows fetched. The SQL is written with square brackets and relies on
    ''' DBCorrectCommandString to strip them for Oracle, DB2 and MySQL. Any failure ends in False,
    ''' including an unknown connection class that leaves DBCommand Nothing, and the connection is
    ''' closed afterwards.
    ''' </summary>
    Shared Function DBTableCheck(ByRef DBConnection As System.Data.IDbConnection, ByVal DBTableName As String, ByVal DBColumnName As String, Optional ByVal ConnectionType As EnumConnectionType = EnumConnectionType.None) As Boolean
        Try
            Dim DBCommand As System.Data.IDbCommand = Nothing
            Dim DBDataAdapter As System.Data.IDataAdapter = Nothing
            Dim DBDataSet As DataSet = Nothing
            Dim DBCheckTable As DataTable = Nothing

            ' Names go between the brackets verbatim, so they must be given without brackets of
            ' their own.
            Dim cmdString As String = "SELECT [" & DBColumnName & "] FROM [" & DBTableName & "]"

            If TypeOf DBConnection Is OleDbConnection Then
                WriteDebug("DBTableCheck: OleDbConnection")
                DBCommand = New OleDbCommand
                DBDataAdapter = New OleDbDataAdapter
                ' OleDb serves several engines. A connection string containing "DB2" after its
                ' first character selects the DB2 dialect, which covers the
                ' "Provider=IBMDADB2;..." strings built by DBConnect. Any other OleDb string keeps
                ' the caller's ConnectionType.
                If DBConnection.ConnectionString.IndexOf("DB2") > 0 Then
                    ConnectionType = EnumConnectionType.DB2
                End If
            ElseIf TypeOf DBConnection Is OracleConnection Then
                WriteDebug("DBTableCheck: OracleConnection")
                DBCommand = New OracleCommand
                DBDataAdapter = New OracleDataAdapter
                ConnectionType = EnumConnectionType.Oracle
            ElseIf TypeOf DBConnection Is SAConnection Then
                WriteDebug("DBTableCheck: SAConnection")
                DBCommand = New SACommand
                DBDataAdapter = New SADataAdapter
            ElseIf TypeOf DBConnection Is OdbcConnection Then
                WriteDebug("DBTableCheck: OdbcConnection")
                DBCommand = New OdbcCommand
                DBDataAdapter = New OdbcDataAdapter
                ' Every ODBC connection is treated as MySQL, the only ODBC driver for which
                ' DBConnect builds strings.
                ConnectionType = EnumConnectionType.MySQL
            End If

            WriteDebug("DBTableCheck: ConnectionType " & ConnectionType.ToString)

            Try
                With DBCommand
                    .CommandTimeout = DBCommandTimeOut
                    .CommandType = CommandType.Text
                    .CommandText = DBCorrectCommandString(cmdString, ConnectionType)
                    .Connection = DBConnection

                    WriteDebug("DBTableCheck: CommandText " & .CommandText)
                    WriteDebug("DBTableCheck: Connection " & HidePassword(.Connection.ConnectionString))
                End With

                ' IDataAdapter has no SelectCommand property, so the adapter is cast to
                ' IDbDataAdapter, which all four provider adapters implement.
                CType(DBDataAdapter, IDbDataAdapter).SelectCommand = DBCommand
                If DBConnection.State = ConnectionState.Closed Then DBConnection.Open()
                DBCheckTable = New DataTable
                DBDataSet = New DataSet
                ' Fill places the result in the DataSet's first table. A database error raised
                ' here is what makes the check return False.
                DBDataAdapter.Fill(DBDataSet)
                DBCheckTable = DBDataSet.Tables(0)
                If DBConnection.State <> ConnectionState.Closed Then DBConnection.Close()

                WriteDebug("DBTableCheck: DBTable")

                Return True
            Catch ex As Exception
                WriteDebug("DBTableCheck: " & ex.Message)
                Return False
            Finally
                ' Runs on both the success and failure paths, so the connection is Closed when the
                ' method returns even if the caller had it open.
                If DBConnection.State <> ConnectionState.Closed Then DBConnection.Close()
                If Not DBCommand Is Nothing Then DBCommand.Dispose()
                DBDataAdapter = Nothing
                DBDataSet = Nothing
            End Try
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same as DBClone, with the shared DB connection as the source.
    ''' </summary>
    Shared Function DBSClone(ByRef DBTargetConnection As System.Data.IDbConnection) As EnumConnectionType
        Return DBClone(DB, DBTargetConnection)
    End Function

    ''' <summary>
    ''' Creates a second connection of the same provider class with the same connection string and
    ''' tests it with DBConnectionCheck. It returns the clone's dialect, or None when the clone
    ''' cannot be opened. The clone is left Closed in the ByRef target and is a separate object from
    ''' the source, so opening or closing one does not change the other's state.
    ''' </summary>
    Shared Function DBClone(ByRef DBSourceConnection As System.Data.IDbConnection, ByRef DBTargetConnection As System.Data.IDbConnection) As EnumConnectionType
        Try
            Dim DBToConnect As EnumConnectionType = EnumConnectionType.None
            If TypeOf DBSourceConnection Is OleDbConnection Then
                ' For an OleDb source the dialect depends only on the connection text: DB2 when
                ' "DB2" appears after the first character, Access otherwise.
                DBTargetConnection = New OleDbConnection(DBSourceConnection.ConnectionString)
                If DBSourceConnection.ConnectionString.IndexOf("DB2") > 0 Then
                    DBToConnect = EnumConnectionType.DB2
                Else
                    DBToConnect = EnumConnectionType.Access
                End If
            ElseIf TypeOf DBSourceConnection Is OracleConnection Then
                DBTargetConnection = New OracleConnection(DBSourceConnection.ConnectionString)
                DBToConnect = EnumConnectionType.Oracle
            ElseIf TypeOf DBSourceConnection Is SAConnection Then
                DBTargetConnection = New SAConnection(DBSourceConnection.ConnectionString)
                ' SQL Anywhere maps to Sybase_Windows, and ODBC maps to MySQL in the next branch.
                DBToConnect = EnumConnectionType.Sybase_Windows
            ElseIf TypeOf DBSourceConnection Is OdbcConnection Then
                DBTargetConnection = New OdbcConnection(DBSourceConnection.ConnectionString)
                DBToConnect = EnumConnectionType.MySQL
            End If

            ' When the source is none of the four classes, no new connection is assigned and the
            ' check runs against whatever the target already held.
            If DBConnectionCheck(DBTargetConnection) Then
                WriteDebug("DBConnect: " & DBToConnect.ToString)
                Return DBToConnect
            Else
                WriteDebug("DBConnect: None")
                Return EnumConnectionType.None
            End If
        Catch ex As Exception
            WriteDebug("DBConnect: " & ex.Message)
            ' Any password in the connection string is masked by HidePassword before logging.
            FileIO.WriteErrorLog(ex, HidePassword(DBSourceConnection.ConnectionString), Not DBQuiet, "ERROR.LOG", False)
            Return EnumConnectionType.None
        End Try
    End Function

#End Region

#Region "Connection"

    ''' <summary>
    ''' One remembered connection: the connection object, the arguments used to build it (including
    ''' the password) and the detected dialect. ServerName belongs to the SQL Anywhere form.
    ''' </summary>
    Public Structure DBConnectionParameterData
        Dim Connection As System.Data.IDbConnection
        Dim Server As String
        Dim ServerName As String
        Dim Database As String
        Dim User As String
        Dim Password As String
        Dim Type As EnumConnectionType
    End Structure

    ''' <summary>
    ''' Dialect identifiers. Besides naming the provider, they select the rewriting done by
    ''' DBCorrectCommandString and the literal format produced by DBDate and DBDateTime. None leaves
    ''' SQL untouched.
    ''' </summary>
    Public Enum EnumConnectionType
        None
        SQL
        Access
        Sybase_Windows
        Oracle
        DB2
        MySQL
    End Enum

    ''' <summary>
    ''' Numeric type codes as found in a schema DATA_TYPE column. GetOleDbType translates each
    ''' member into an OleDbType and treats any other number as IUnknown.
    ''' </summary>
    Public Enum EnumFieldType
        _SmallInt = 2
        _Integer = 3
        _Double = 5
        _Date = 7
        _UnsignedTinyInt = 17
        _Char = 129
        _WChar = 130
        _DBTimeStamp = 135
    End Enum

    ''' <summary>
    ''' Selects which part of a converted value NINT keeps.
    ''' </summary>
    Public Enum EnumTimeType
        DateTime
        DateOnly
        TimeOnly
    End Enum

    ''' <summary>
    ''' Empties the shared DBConnectionParameter list. The connections stored in it are not closed
    ''' or disposed here.
    ''' </summary>
    Shared Sub DBConnectionParameterClear()
        Try
            DBConnectionParameter.Clear()
        Catch ex As Exception
            WriteDebug("DBConnectionParameterClear: " & ex.Message)
            FileIO.WriteErrorLog(ex, ex.Message, Not DBQuiet, "ERROR.LOG", False)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one DBConnectionParameterData to DBConnectionParameter. No caller in this class
    ''' passes ServerName, so that field stays "" in every entry made here, including SQL Anywhere
    ''' ones.
    ''' </summary>
    Private Shared Sub DBConnectionParameterAdd(ByVal DBConnection As System.Data.IDbConnection, ByVal Server As String, ByVal Database As String, ByVal User As String, ByVal Password As String, ByVal Type As EnumConnectionType, Optional ByVal ServerName As String = "")
        Try
            Dim SingleParameter As New DBConnectionParameterData
            SingleParameter.Connection = DBConnection
            SingleParameter.Server = Server
            SingleParameter.ServerName = ServerName
            SingleParameter.Database = Database
            SingleParameter.User = User
            SingleParameter.Password = Password
            SingleParameter.Type = Type
            DBConnectionParameter.Add(SingleParameter)
        Catch ex As Exception
            WriteDebug("DBConnectionParameterAdd: " & ex.Message)
            FileIO.WriteErrorLog(ex, HidePassword(DBConnection.ConnectionString) & ", " & NINS(Server) & ", " & NINS(Database) & ", " & NINS(User) & "," & "***", Not DBQuiet, "ERROR.LOG", False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a provider-specific connection string from the arguments, tests it with
    ''' DBConnectionCheck and returns the dialect that opened, or None. The new connection object is
    ''' handed back through DBConnection in Closed state and recorded with DBConnectionParameterAdd.
    ''' With an explicit Type only that provider is tried, and a failed test falls out of the Select
    ''' to return None. With None, an empty Server plus a non-empty Database means an Access file.
    ''' Otherwise the engines are probed in the fixed order SQL, DB2, Oracle, MySQL, and the first
    ''' that opens wins.
    ''' </summary>
    Shared Function DBConnect(ByRef DBConnection As System.Data.IDbConnection, ByVal Server As String, ByVal Database As String, ByVal User As String, ByVal Password As String, Optional ByVal Type As EnumConnectionType = EnumConnectionType.None, Optional ByVal WindowsAuth As Boolean = False) As EnumConnectionType
        Try
            Select Case Type
                Case EnumConnectionType.Access
                    WriteDebug("DBConnect: Try Access")
                    ' Database is the Access file path. The two-argument overload places the new
                    ' OleDbConnection in the caller's variable through ByRef.
                    Return DBConnect(DBConnection, Database)
                Case EnumConnectionType.DB2
                    DBConnection = New OleDbConnection("Provider=IBMDADB2;DBALIAS=" & Database & ";Hostname=" & Server & ";Uid=" & User & ";Pwd=" & Password)
                    If DBConnectionCheck(DBConnection) Then
                        DBConnectionParameterAdd(DBConnection, Server, Database, User, Password, EnumConnectionType.DB2)
                        WriteDebug("DBConnect: DB2")
                        Return EnumConnectionType.DB2
                    End If
                Case EnumConnectionType.Oracle
                    DBConnection = New OracleConnection("Server=" & Server & ";Data Source=" & Database & ";User Id=" & User & ";Password=" & Password)
                    If DBConnectionCheck(DBConnection) Then
                        WriteDebug("DBConnect: Oracle")
                        DBConnectionParameterAdd(DBConnection, Server, Database, User, Password, EnumConnectionType.Oracle)
                        Return EnumConnectionType.Oracle
                    End If
                Case EnumConnectionType.SQL
                    If WindowsAuth Then
                        ' Integrated Security=SSPI signs in with the Windows account of the
                        ' running process, so User and Password are not part of this string.
                        DBConnection = New OleDbConnection("Provider=SQLOLEDB.1;Data Source=" & Server & ";Initial Catalog=" & Database & ";Persist Security Info=False;Integrated Security=SSPI;database=" + Database + ";server=" + Server)
                    Else
                        DBConnection = New OleDbConnection("Provider=SQLOLEDB.1;Data Source=" & Server & ";Initial Catalog=" & Database & ";UId=" & User & ";Pwd=" & Password)
                    End If
                    If DBConnectionCheck(DBConnection) Then
                        WriteDebug("DBConnect: SQL")
                        DBConnectionParameterAdd(DBConnection, Server, Database, User, Password, EnumConnectionType.SQL)
                        Return EnumConnectionType.SQL
                    End If
                Case EnumConnectionType.MySQL
                    DBConnection = New OdbcConnection("Driver={MySQL ODBC 3.51 Driver};Server=" & Server & ";DB=" & Database & ";UID=" & User & ";PWD=" & Password)
                    If DBConnectionCheck(DBConnection) Then
                        WriteDebug("DBConnect: MySQL")
                        DBConnectionParameterAdd(DBConnection, Server, Database, User, Password, EnumConnectionType.MySQL)
                        Return EnumConnectionType.MySQL
                    End If
                Case EnumConnectionType.Sybase_Windows
                    ' Sybase_Windows needs the engine name that only the SAConnection overload
                    ' accepts, so this path never connects and returns None.
                    WriteDebug("DBConnect: None")
                    Return EnumConnectionType.None
                Case Else
                    ' Example: Server "" with Database "shop.mdb" goes to Access. Server "db01"
                    ' with the same Database starts the probe chain. Only Server is guarded with
                    ' NINS here.
                    If NINS(Server).Trim.Length <= 0 AndAlso Database.Trim.Length > 0 Then
                        WriteDebug("DBConnect: Try Access")
                        Return DBConnect(DBConnection, Database)
                    Else
                        If WindowsAuth Then
                            DBConnection = New OleDbConnection("Provider=SQLOLEDB.1;Data Source=" & Server & ";Initial Catalog=" & Database & ";Persist Security Info=False;Integrated Security=SSPI;database=" + Database + ";server=" + Server)
                        Else
                            DBConnection = New OleDbConnection("Provider=SQLOLEDB.1;Data Source=" & Server & ";Initial Catalog=" & Database & ";UId=" & User & ";Pwd=" & Password)
                        End If
                        If DBConnectionCheck(DBConnection) Then
                            WriteDebug("DBConnect: SQL")
                            DBConnectionParameterAdd(DBConnection, Server, Database, User, Password, EnumConnectionType.SQL)
                            Return EnumConnectionType.SQL
                        End If

                        ' Each probe overwrites DBConnection. When all four fail, the caller is
                        ' left holding the unopened MySQL attempt while None is returned.
                        DBConnection = New OleDbConnection("Provider=IBMDADB2;DBALIAS=" & Database & ";Hostname=" & Server & ";Uid=" & User & ";Pwd=" & Password)
                        If DBConnectionCheck(DBConnection) Then
                            WriteDebug("DBConnect: DB2")
                            DBConnectionParameterAdd(DBConnection, Server, Database, User, Password, EnumConnectionType.DB2)
                            Return EnumConnectionType.DB2
                        End If

                        DBConnection = New OracleConnection("Server=" & Server & ";Data Source=" & Database & ";User Id=" & User & ";Password=" & Password)
                        If DBConnectionCheck(DBConnection) Then
                            WriteDebug("DBConnect: Oracle")
                            DBConnectionParameterAdd(DBConnection, Server, Database, User, Password, EnumConnectionType.Oracle)
                            Return EnumConnectionType.Oracle
                        End If

                        DBConnection = New OdbcConnection("Driver={MySQL ODBC 3.51 Driver};Server=" & Server & ";DB=" & Database & ";UID=" & User & ";PWD=" & Password)
                        If DBConnectionCheck(DBConnection) Then
                            WriteDebug("DBConnect: MySQL")
                            DBConnectionParameterAdd(DBConnection, Server, Database, User, Password, EnumConnectionType.MySQL)
                            Return EnumConnectionType.MySQL
                        End If
                    End If
            End Select

            WriteDebug("DBConnect: None")
            Return EnumConnectionType.None
        Catch ex As Exception
            WriteDebug("DBConnect: " & ex.Message)
            ' The password argument is never written to the log; "***" stands in its place, and
            ' any password inside the connection string is masked by HidePassword.
            FileIO.WriteErrorLog(ex, HidePassword(DBConnection.ConnectionString) & ", " & NINS(Server) & ", " & NINS(Database) & ", " & NINS(User) & "," & "***", Not DBQuiet, "ERROR.LOG", False)
            Return EnumConnectionType.None
        End Try
    End Function

    ''' <summary>
    ''' Oracle-only variant that builds the same string as the Oracle branch above. If the test
    ''' fails there is no Return, so the function yields the enum's default value, None. Reaching
    ''' this overload needs an OracleConnection-typed variable.
    ''' </summary>
    Shared Function DBConnect(ByRef DBConnection As OracleConnection, ByVal Server As String, ByVal Database As String, ByVal User As String, ByVal Password As String) As EnumConnectionType
        Try
            DBConnection = New OracleConnection("Server=" & Server & ";Data Source=" & Database & ";User Id=" & User & ";Password=" & Password)
            If DBConnectionCheck(DBConnection) Then
                WriteDebug("DBConnect: Oracle")
                DBConnectionParameterAdd(DBConnection, Server, Database, User, Password, EnumConnectionType.Oracle)
                Return EnumConnectionType.Oracle
            End If
        Catch ex As Exception
            WriteDebug("DBConnect: " & ex.Message)
            FileIO.WriteErrorLog(ex, DBConnection.ToString & ", " & NINS(Server) & ", " & NINS(Database) & ", " & NINS(User) & "," & "***", Not DBQuiet, "ERROR.LOG", False)
            Return EnumConnectionType.None
        End Try
    End Function

    ''' <summary>
    ''' MySQL-only variant through the MySQL ODBC 3.51 driver. A failed test likewise falls through
    ''' to the default None.
    ''' </summary>
    Shared Function DBConnect(ByRef DBConnection As Odbc.OdbcConnection, ByVal Server As String, ByVal Database As String, ByVal User As String, ByVal Password As String) As EnumConnectionType
        Try
            DBConnection = New OdbcConnection("Driver={MySQL ODBC 3.51 Driver};Server=" & Server & ";DB=" & Database & ";UID=" & User & ";PWD=" & Password)
            If DBConnectionCheck(DBConnection) Then
                WriteDebug("DBConnect: MySQL")
                DBConnectionParameterAdd(DBConnection, Server, Database, User, Password, EnumConnectionType.MySQL)
                Return EnumConnectionType.MySQL
            End If
        Catch ex As Exception
            WriteDebug("DBConnect: " & ex.Message)
            FileIO.WriteErrorLog(ex, DBConnection.ToString & ", " & NINS(Server) & ", " & NINS(Database) & ", " & NINS(User) & "," & "***", Not DBQuiet, "ERROR.LOG", False)
            Return EnumConnectionType.None
        End Try
    End Function

    ''' <summary>
    ''' Opens an Access database file through the Jet 4.0 OLE DB provider, with Database as the file
    ''' path. No credentials are used, so the stored entry has empty Server, User and Password.
    ''' DBConnect reaches this overload for Access input, and so does DBSConnect(Database).
    ''' </summary>
    Shared Function DBConnect(ByRef DBConnection As OleDbConnection, ByVal Database As String) As EnumConnectionType
        Try
            DBConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Database)
            If DBConnectionCheck(DBConnection) Then
                WriteDebug("DBConnect: Access")
                DBConnectionParameterAdd(DBConnection, String.Empty, Database, String.Empty, String.Empty, EnumConnectionType.Access)
                Return EnumConnectionType.Access
            End If
        Catch ex As Exception
            WriteDebug("DBConnect: " & ex.Message)
            FileIO.WriteErrorLog(ex, DBConnection.ToString & ", " & NINS(Database), Not DBQuiet, "ERROR.LOG", False)
            Return EnumConnectionType.None
        End Try
    End Function

    ''' <summary>
    ''' SQL Anywhere variant: Server goes into a TCP/IP LINKS clause as HOST, SybaseServername
    ''' becomes the engine name ENG and Database becomes DBN. This is the only way to obtain
    ''' Sybase_Windows, since the general DBConnect refuses that type.
    ''' </summary>
    Shared Function DBConnect(ByRef DBConnection As iAnywhere.Data.SQLAnywhere.SAConnection, ByVal Server As String, ByVal SybaseServername As String, ByVal Database As String, ByVal User As String, ByVal Password As String) As EnumConnectionType
        Try
            DBConnection = New SAConnection("LINKS=tcpip(HOST=" & Server & ");ENG=" & SybaseServername & ";DBN=" & Database & ";UID=" & User & ";PWD=" & Password)
            If DBConnectionCheck(DBConnection) Then
                WriteDebug("DBConnect: Sybase_Windows")
                DBConnectionParameterAdd(DBConnection, Server, Database, User, Password, EnumConnectionType.Sybase_Windows)
                Return EnumConnectionType.Sybase_Windows
            End If
        Catch ex As Exception
            WriteDebug("DBConnect: " & ex.Message)
            FileIO.WriteErrorLog(ex, DBConnection.ToString & ", " & NINS(Server) & ", " & NINS(SybaseServername) & ", " & NINS(Database) & ", " & NINS(User) & "," & "***", Not DBQuiet, "ERROR.LOG", False)
            Return EnumConnectionType.None
        End Try
    End Function

#End Region

#Region "Read"

    ''' <summary>
    ''' DBGetValue against the shared DB connection.
    ''' </summary>
    Shared Function DBSGetValue(ByVal TableName As String, ByVal ColumnName As String, Optional ByVal Constraint As String = Nothing) As Object
        Return DBGetValue(DB, TableName, ColumnName, Constraint)
    End Function

    ''' <summary>
    ''' DBGetValues against the shared DB connection.
    ''' </summary>
    Shared Function DBSGetValues(ByVal TableName As String, ByVal ColumnName As String, Optional ByVal Constraint As String = Nothing) As ArrayList
        Return DBGetValues(DB, TableName, ColumnName, Constraint)
    End Function

    ''' <summary>
    ''' Returns the named column from the first row of "SELECT ColumnName FROM TableName" plus an
    ''' optional filter. It returns Nothing when no row matches or anything fails. ColumnName serves
    ''' both in the SELECT list and as the key into the result row, so it must be a plain column
    ''' name that comes back under the same name.
    ''' </summary>
    Shared Function DBGetValue(ByRef DBConnection As System.Data.IDbConnection, ByVal TableName As String, ByVal ColumnName As String, Optional ByVal Constraint As String = Nothing) As Object
        Try
            Dim ResultData As DataTable = Nothing

            Constraint = NINS(Constraint).Trim
            ' The filter may be given with or without its keyword: "ID=5" becomes "WHERE ID=5",
            ' while "where ID=5" is kept as it is because the check ignores case. Nothing or a
            ' blank string means no filter.
            If Constraint.Length > 0 AndAlso Not Constraint.ToUpper.StartsWith("WHERE") Then Constraint = "WHERE " & Constraint

            ' ConnectionType None is passed. DBRead still infers DB2, Oracle and MySQL from the
            ' connection class, but SQL and Access commands go out uncorrected. When the read
            ' fails, ResultData stays Nothing and the Rows access below throws into the catch,
            ' which returns Nothing.
            DBRead(DBConnection, ResultData, "SELECT " & ColumnName & " FROM " & TableName & " " & Constraint, , False, True, EnumConnectionType.None)

            If ResultData.Rows.Count > 0 Then
                Return ResultData.Rows(0).Item(ColumnName)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same query shape as DBGetValue, but it collects the column from every row into an ArrayList
    ''' in result order. No matching rows give an empty list, while a failed read gives Nothing, so
    ''' the two cases can be told apart.
    ''' </summary>
    Shared Function DBGetValues(ByRef DBConnection As System.Data.IDbConnection, ByVal TableName As String, ByVal ColumnName As String, Optional ByVal Constraint As String = Nothing) As ArrayList
        Try
            Dim ResultData As DataTable = Nothing
            Dim ResultArray As New ArrayList

            Constraint = NINS(Constraint).Trim
            If Constraint.Length > 0 AndAlso Not Constraint.ToUpper.StartsWith("WHERE") Then Constraint = "WHERE " & Constraint

            DBRead(DBConnection, ResultData, "SELECT " & ColumnName & " FROM " & TableName & " " & Constraint, , False, True, EnumConnectionType.None)

            For i As Integer = 0 To ResultData.Rows.Count - 1
                ResultArray.Add(ResultData.Rows(i).Item(ColumnName))
            Next

            Return ResultArray
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs a query and hands back an open data reader. Parameters from ParameterList are attached
    ''' in list order. The reader is created with CommandBehavior.CloseConnection, so on success it
    ''' is closing the reader that closes the connection. AutoCloseConnection is only consulted on
    ''' the error path.
    ''' </summary>
    Shared Function DBRead(ByRef DBConnection As System.Data.IDbConnection, ByRef DBReader As System.Data.IDataReader, ByVal CommandString As String, Optional ByVal ParameterList As ArrayList = Nothing, Optional ByVal InsertBrackets As Boolean = False, Optional ByVal AutoCloseConnection As Boolean = True, Optional ByVal ConnectionType As EnumConnectionType = EnumConnectionType.None) As Boolean
        Dim DBCommand As System.Data.IDbCommand = Nothing
        If TypeOf DBConnection Is OleDbConnection Then
            WriteDebug("DBRead: OleDbConnection")
            DBCommand = New OleDbCommand
            ' The ConnectionType passed in is overridden for DB2, Oracle and ODBC connections.
            ' Non-DB2 OleDb and SQL Anywhere keep the caller's value, which is how the DBS
            ' wrappers pass DBSConnectionType to get SQL or Access corrections.
            If DBConnection.ConnectionString.IndexOf("DB2") > 0 Then
                ConnectionType = EnumConnectionType.DB2
            End If
        ElseIf TypeOf DBConnection Is OracleConnection Then
            WriteDebug("DBRead: OracleConnection")
            DBCommand = New OracleCommand
            ConnectionType = EnumConnectionType.Oracle
        ElseIf TypeOf DBConnection Is SAConnection Then
            WriteDebug("DBRead: SAConnection")
            DBCommand = New SACommand
        ElseIf TypeOf DBConnection Is OdbcConnection Then
            WriteDebug("DBRead: OdbcConnection")
            DBCommand = New OdbcCommand
            ConnectionType = EnumConnectionType.MySQL
        End If

        WriteDebug("DBRead: ConnectionType " & ConnectionType.ToString)

        Try
            ' A reader left in the variable by an earlier call is closed first. If that reader was
            ' opened with CloseConnection, this also closes its connection.
            If Not DBReader Is Nothing Then DBReader.Close()

            With DBCommand
                .CommandTimeout = DBCommandTimeOut
                .CommandType = CommandType.Text
                .CommandText = DBCorrectCommandString(CommandString, ConnectionType)
                .Connection = DBConnection
                WriteDebug("DBRead: CommandText " & .CommandText)
                WriteDebug("DBRead: Connection " & HidePassword(.Connection.ConnectionString))
            End With

            If Not ParameterList Is Nothing Then
                For Each DBParameterItem As System.Data.IDataParameter In ParameterList
                    ' Brackets are added to the parameter objects themselves, so the caller's list
                    ' keeps the bracketed names afterwards. MakeBrackets only adds missing
                    ' brackets, so repeated calls do not stack them.
                    If InsertBrackets Then
                        DBParameterItem.ParameterName = MakeBrackets(DBParameterItem.ParameterName)
                    End If
                    DBCommand.Parameters.Add(DBParameterItem)
                Next
            End If

            If DBConnection.State = ConnectionState.Closed Then DBConnection.Open()
            DBReader = DBCommand.ExecuteReader(CommandBehavior.CloseConnection)

            WriteDebug("DBRead: DBReader")

            Return True
        Catch ex As Exception
            If AutoCloseConnection AndAlso DBConnection.State <> ConnectionState.Closed Then DBConnection.Close()
            WriteDebug("DBRead: " & ex.Message)
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            If DBNothingOnError Then
                DBReader = Nothing
            End If
            Return False
        Finally
            ' Clearing detaches the caller's parameter objects from this command, so the same
            ' ArrayList can be attached to a later command. A parameter still owned by one
            ' collection cannot be added to another.
            If Not DBCommand Is Nothing Then DBCommand.Parameters.Clear()
            If Not DBCommand Is Nothing Then DBCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' DataTable variant: fills a DataSet through the provider's data adapter and returns its first
    ''' table through DBTable. The connection is opened if Closed. With AutoCloseConnection True it
    ''' is closed in Finally whatever the outcome; False keeps it open for a series of reads. On
    ''' failure the caller's table is kept unless DBNothingOnError is set.
    ''' </summary>
    Shared Function DBRead(ByRef DBConnection As System.Data.IDbConnection, ByRef DBTable As DataTable, ByVal CommandString As String, Optional ByVal ParameterList As ArrayList = Nothing, Optional ByVal InsertBrackets As Boolean = False, Optional ByVal AutoCloseConnection As Boolean = True, Optional ByVal ConnectionType As EnumConnectionType = EnumConnectionType.None) As Boolean
        Dim DBCommand As System.Data.IDbCommand = Nothing
        Dim DBDataAdapter As System.Data.IDataAdapter = Nothing
        Dim DBDataSet As DataSet = Nothing
        If TypeOf DBConnection Is OleDbConnection Then
            WriteDebug("DBRead: OleDbConnection")
            DBCommand = New OleDbCommand
            DBDataAdapter = New OleDbDataAdapter
            If DBConnection.ConnectionString.IndexOf("DB2") > 0 Then
                ConnectionType = EnumConnectionType.DB2
            End If
        ElseIf TypeOf DBConnection Is OracleConnection Then
            WriteDebug("DBRead: OracleConnection")
            DBCommand = New OracleCommand
            DBDataAdapter = New OracleDataAdapter
            ConnectionType = EnumConnectionType.Oracle
        ElseIf TypeOf DBConnection Is SAConnection Then
            WriteDebug("DBRead: SAConnection")
            DBCommand = New SACommand
            DBDataAdapter = New SADataAdapter
        ElseIf TypeOf DBConnection Is OdbcConnection Then
            WriteDebug("DBRead: OdbcConnection")
            DBCommand = New OdbcCommand
            DBDataAdapter = New OdbcDataAdapter
            ConnectionType = EnumConnectionType.MySQL
        End If

        WriteDebug("DBRead: ConnectionType " & ConnectionType.ToString)

        Try
            If Not ParameterList Is Nothing Then
                For Each DBParameterItem As System.Data.IDataParameter In ParameterList
                    If InsertBrackets Then
                        DBParameterItem.ParameterName = MakeBrackets(DBParameterItem.ParameterName)
                    End If
                    DBCommand.Parameters.Add(DBParameterItem)
                Next
            End If

            With DBCommand
                .CommandTimeout = DBCommandTimeOut
                .CommandType = CommandType.Text
                .CommandText = DBCorrectCommandString(CommandString, ConnectionType)
                .Connection = DBConnection
                WriteDebug("DBRead: CommandText " & .CommandText)
                WriteDebug("DBRead: Connection " & HidePassword(.Connection.ConnectionString))
            End With

            CType(DBDataAdapter, IDbDataAdapter).SelectCommand = DBCommand
            If DBConnection.State = ConnectionState.Closed Then DBConnection.Open()
            DBTable = New DataTable
            DBDataSet = New DataSet
            ' A statement that returns no result set leaves the DataSet without tables, so
            ' Tables(0) throws and the call reports False. On success the empty table assigned
            ' above is replaced by the filled one.
            DBDataAdapter.Fill(DBDataSet)
            DBTable = DBDataSet.Tables(0)

            WriteDebug("DBRead: DBTable")

            Return True
        Catch ex As Exception
            WriteDebug("DBRead: " & ex.Message)
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            If DBNothingOnError Then
                DBTable = Nothing
            End If
            Return False
        Finally
            If AutoCloseConnection Then
                If DBConnection.State <> ConnectionState.Closed Then DBConnection.Close()
            End If

            If Not DBCommand Is Nothing Then DBCommand.Parameters.Clear()
            If Not DBCommand Is Nothing Then DBCommand.Dispose()
            DBDataAdapter = Nothing
            DBDataSet = Nothing
        End Try
    End Function

#End Region

#Region "Write"

    ''' <summary>
    ''' Runs a non-query command and returns ExecuteNonQuery's count. It returns -1 when the
    ''' connection class is unknown or any step throws, and DBCopy counts only results above zero as
    ''' success. Unlike DBRead, it does not infer the dialect from the connection, so corrections
    ''' happen only when ConnectionType says so. ParameterList is attached before ConstraintList,
    ''' which must match the order of positional ? placeholders: SET values first, WHERE values
    ''' after.
    ''' </summary>
    Shared Function DBExecute(ByRef DBConnection As System.Data.IDbConnection, ByVal CommandString As String, Optional ByVal ParameterList As ArrayList = Nothing, Optional ByVal InsertBrackets As Boolean = False, Optional ByVal AutoCloseConnection As Boolean = True, Optional ByVal ConnectionType As EnumConnectionType = EnumConnectionType.None, Optional ByVal ConstraintList As ArrayList = Nothing) As Integer
        Dim DBCommand As System.Data.IDbCommand = Nothing

        Try
            If TypeOf DBConnection Is OleDbConnection Then
                WriteDebug("DBExecute: OleDbConnection")
                DBCommand = New OleDbCommand
            ElseIf TypeOf DBConnection Is OracleConnection Then
                WriteDebug("DBExecute: OracleConnection")
                DBCommand = New OracleCommand
            ElseIf TypeOf DBConnection Is SAConnection Then
                WriteDebug("DBExecute: SAConnection")
                DBCommand = New SACommand
            ElseIf TypeOf DBConnection Is OdbcConnection Then
                WriteDebug("DBExecute: OdbcConnection")
                DBCommand = New OdbcCommand
            Else
                WriteDebug("DBExecute: Unknown")
                ' A Return inside Try still runs Finally, where DBCommand is Nothing and only the
                ' connection is closed.
                Return -1
            End If

            With DBCommand
                .CommandTimeout = DBCommandTimeOut
                .CommandType = CommandType.Text
                .CommandText = DBCorrectCommandString(CommandString, ConnectionType)
                .Connection = DBConnection
                WriteDebug("DBExecute: CommandText" & .CommandText)
                WriteDebug("DBExecute: Connection" & HidePassword(.Connection.ConnectionString))
            End With

            If Not ParameterList Is Nothing Then
                For Each DBParameterItem As System.Data.IDataParameter In ParameterList
                    If InsertBrackets Then
                        DBParameterItem.ParameterName = MakeBrackets(DBParameterItem.ParameterName)
                    End If
                    DBCommand.Parameters.Add(DBParameterItem)
                Next
            End If

            If Not ConstraintList Is Nothing Then
                For Each DBParameterItem As System.Data.IDataParameter In ConstraintList
                    If InsertBrackets Then
                        DBParameterItem.ParameterName = MakeBrackets(DBParameterItem.ParameterName)
                    End If
                    DBCommand.Parameters.Add(DBParameterItem)
                Next
            End If

            If DBConnection.State = ConnectionState.Closed Then DBConnection.Open()
            ' The count is returned unchanged. Statements other than INSERT, UPDATE or DELETE
            ' usually report -1 here as well.
            Return DBCommand.ExecuteNonQuery()
        Catch ex As Exception
            WriteDebug("DBExecute: " & ex.Message)
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return -1
        Finally
            If AutoCloseConnection Then
                If DBConnection.State <> ConnectionState.Closed Then DBConnection.Close()
            End If
            If Not DBCommand Is Nothing Then DBCommand.Parameters.Clear()
            If Not DBCommand Is Nothing Then DBCommand.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' DBCopy with a parameter-list filter on the shared DB connection.
    ''' </summary>
    Shared Function DBSCopy(ByVal TableSource As String, ByVal TableTarget As String, ByVal DBParameterList As ArrayList, Optional ByVal EmptyTargetOnly As Boolean = False) As Boolean
        Return DBCopy(DB, TableSource, TableTarget, DBParameterList, EmptyTargetOnly)
    End Function

    ''' <summary>
    ''' Copies rows from TableSource into TableTarget with one parameterized INSERT per row. Both
    ''' selects use the WHERE clause built from DBParameterList, so its names must be columns of the
    ''' tables read. The column list comes from DBColumns on the source table, keeping those present
    ''' in the fetched rows and not flagged AutoIncrement. Returns True only if at least one source
    ''' row existed and every INSERT affected rows. A failed row does not stop the loop.
    ''' </summary>
    Shared Function DBCopy(ByRef DBConnection As System.Data.IDbConnection, ByVal TableSource As String, ByVal TableTarget As String, ByVal DBParameterList As ArrayList, Optional ByVal EmptyTargetOnly As Boolean = False) As Boolean
        Try
            Dim ColumnsCheck As DataTable = Nothing
            Dim ColumnTable As DataTable = Nothing
            Dim DBInsertList As New ArrayList
            Dim DBInsertSuccess As Boolean = True

            If EmptyTargetOnly Then
                ' With EmptyTargetOnly the copy is refused when the target already has a row
                ' matching the same filter. This read brackets the parameter names in place, so
                ' the source read below sees them bracketed too.
                DBRead(DBConnection, ColumnTable, "SELECT * FROM " & TableTarget & " " & DBParameter(DBParameterList).WhereList, DBParameterList, True)
                If ColumnTable.Rows.Count > 0 Then
                    'Zieltabelle nicht leer !
                    Return False
                End If
            End If

            DBRead(DBConnection, ColumnTable, "SELECT * FROM " & TableSource & " " & DBParameter(DBParameterList).WhereList, DBParameterList)

            If ColumnTable.Rows.Count > 0 Then
                ' DBColumns closes the connection in its Finally. The loop reads its schema rows
                ' by position: 0 is COLUMN_NAME, 3 is DATA_TYPE and 5 is CHARACTER_MAXIMUM_LENGTH.
                ColumnsCheck = DBColumns(DBConnection, TableSource)

                For iRow As Integer = 0 To ColumnTable.Rows.Count - 1

                    DBInsertList.Clear()

                    For iColumn As Integer = 0 To ColumnsCheck.Rows.Count - 1

                        If ColumnTable.Columns(ColumnsCheck.Rows(iColumn).Item(0)) Is Nothing OrElse ColumnTable.Columns(NINS(ColumnsCheck.Rows(iColumn).Item(0))).AutoIncrement Then
                            'Spalte nicht in Ursprungstabelle oder AutoIncrement-Feld
                        Else
                            ' DATA_TYPE is taken as an OleDbType number. Only VarChar keeps its
                            ' schema length as the parameter size, and every other type gets size
                            ' 0. Example: a VarChar column of length 40 gives a parameter of size
                            ' 40.
                            Dim DBType As OleDb.OleDbType = NINI(ColumnsCheck.Rows(iColumn).Item(3))
                            Select Case DBType
                                Case OleDbType.VarChar
                                    DBParameterAdd(DBConnection, DBInsertList, ColumnTable.Rows(iRow).Item(ColumnsCheck.Rows(iColumn).Item(0)), ColumnsCheck.Rows(iColumn).Item(0), DBType, NINI(ColumnsCheck.Rows(iColumn).Item(5)))
                                Case Else
                                    DBParameterAdd(DBConnection, DBInsertList, ColumnTable.Rows(iRow).Item(ColumnsCheck.Rows(iColumn).Item(0)), ColumnsCheck.Rows(iColumn).Item(0), DBType, 0)
                            End Select
                        End If
                    Next

                    If DBInsertList.Count > 0 Then
                        ' The insert list is cleared for every row. Example: columns Name and City
                        ' on an OleDb connection give "INSERT INTO T(Name, City) VALUES (?,?)".
                        If DBExecute(DBConnection, "INSERT INTO " & TableTarget & "(" & DBParameter(DBInsertList).ParameterList & ") VALUES (" & DBParameter(DBInsertList).ValueList & ")", DBInsertList) > 0 Then
                        Else
                            DBInsertSuccess = False
                        End If
                    Else
                        DBInsertSuccess = False
                    End If

                Next
            Else
                DBInsertSuccess = False
            End If

            Return DBInsertSuccess
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' DBCopy with a raw SQL filter on the shared DB connection.
    ''' </summary>
    Shared Function DBSCopy(ByVal TableSource As String, ByVal TableTarget As String, Optional ByVal Constraint As String = Nothing, Optional ByVal EmptyTargetOnly As Boolean = False) As Boolean
        Return DBCopy(DB, TableSource, TableTarget, Constraint, EmptyTargetOnly)
    End Function

    ''' <summary>
    ''' Same copy as the ArrayList overload, but the filter is raw SQL appended after " WHERE " when
    ''' non-empty. No parameters are bound for the two selects; only the per-row INSERTs are
    ''' parameterized.
    ''' </summary>
    Shared Function DBCopy(ByRef DBConnection As System.Data.IDbConnection, ByVal TableSource As String, ByVal TableTarget As String, Optional ByVal Constraint As String = Nothing, Optional ByVal EmptyTargetOnly As Boolean = False) As Boolean
        Try
            Dim SQL As String = String.Empty
            Dim ColumnsCheck As DataTable = Nothing
            Dim ColumnTable As DataTable = Nothing
            Dim DBInsertList As New ArrayList
            Dim DBInsertSuccess As Boolean = True

            If EmptyTargetOnly Then
                SQL = "SELECT * FROM " & TableTarget
                If NINS(Constraint).Length > 0 Then
                    SQL &= " WHERE " & Constraint
                End If
                ' This read uses default arguments, so the connection is closed after it.
                ' ColumnTable is then reused for the source read.
                DBRead(DBConnection, ColumnTable, SQL)
                If ColumnTable.Rows.Count > 0 Then
                    'Zieltabelle nicht leer !
                    Return False
                End If
            End If

            SQL = "SELECT * FROM " & TableSource
            If NINS(Constraint).Length > 0 Then
                SQL &= " WHERE " & Constraint
            End If
            DBRead(DBConnection, ColumnTable, SQL)

            If ColumnTable.Rows.Count > 0 Then
                ColumnsCheck = DBColumns(DBConnection, TableSource)

                For iRow As Integer = 0 To ColumnTable.Rows.Count - 1

                    DBInsertList.Clear()

                    For iColumn As Integer = 0 To ColumnsCheck.Rows.Count - 1

                        If ColumnTable.Columns(ColumnsCheck.Rows(iColumn).Item(0)) Is Nothing OrElse ColumnTable.Columns(NINS(ColumnsCheck.Rows(iColumn).Item(0))).AutoIncrement Then
                            'Spalte nicht in Ursprungstabelle oder AutoIncrement-Feld

                        Else
                            Dim DBType As OleDb.OleDbType = NINI(ColumnsCheck.Rows(iColumn).Item(3))
                            Select Case DBType
                                Case OleDbType.VarChar
                                    DBParameterAdd(DBConnection, DBInsertList, ColumnTable.Rows(iRow).Item(ColumnsCheck.Rows(iColumn).Item(0)), ColumnsCheck.Rows(iColumn).Item(0), DBType, NINI(ColumnsCheck.Rows(iColumn).Item(5)))
                                Case Else
                                    DBParameterAdd(DBConnection, DBInsertList, ColumnTable.Rows(iRow).Item(ColumnsCheck.Rows(iColumn).Item(0)), ColumnsCheck.Rows(iColumn).Item(0), DBType, 0)
                            End Select
                        End If
                    Next

                    If DBInsertList.Count > 0 Then
                        If DBExecute(DBConnection, "INSERT INTO " & TableTarget & "(" & DBParameter(DBInsertList).ParameterList & ") VALUES (" & DBParameter(DBInsertList).ValueList & ")", DBInsertList) > 0 Then
                        Else
                            DBInsertSuccess = False
                        End If
                    Else
                        DBInsertSuccess = False
                    End If

                Next
            Else
                DBInsertSuccess = False
            End If

            Return DBInsertSuccess
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return False
        End Try
    End Function

#End Region

#Region "Commands"

#Region "DBColumns"

    ''' <summary>
    ''' Finds all columns in a table or Nothing when an error occured.
    ''' </summary>
    ''' <param name="DBConnection">The connection to use</param>
    ''' <param name="TableName">The table to find the columns of</param>
    ''' <returns>A DataTable with all columns of the table or Nothing when an error occured.</returns>
    ''' <remarks></remarks>
    Shared Function DBColumns(ByRef DBConnection As System.Data.IDbConnection, ByVal TableName As String) As DataTable
        Try

            ' The connection is opened if needed, and Finally closes it whatever its state on
            ' entry.
            If Not DBConnection.State = ConnectionState.Open Then DBConnection.Open()

            ' Callers index this fixed six-column shape by position. Merge with
            ' MissingSchemaAction.Ignore copies only provider columns with these names, so other
            ' provider columns are dropped and missing ones stay DBNull.
            Dim TableScheme As New DataTable
            With TableScheme.Columns
                .Add("COLUMN_NAME")
                .Add("COLUMN_FLAGS", GetType(Integer))
                .Add("IS_NULLABLE", GetType(Boolean))
                .Add("DATA_TYPE", GetType(Integer))
                .Add("DATA_TYPE_NAME")
                .Add("CHARACTER_MAXIMUM_LENGTH", GetType(Long))
            End With

            Dim TableSchema As DataTable
            ' Only the third restriction slot carries the table name. The first two stay Nothing,
            ' which places no restriction on them.
            Dim TableRestrictions As String() = New String(2) {Nothing, Nothing, TableName}

            If TypeOf DBConnection Is OleDbConnection Then
                WriteDebug("DBColumns: OleDbConnection")
                TableSchema = CType(DBConnection, OleDbConnection).GetSchema("Columns", TableRestrictions)
                TableScheme.Merge(TableSchema, False, MissingSchemaAction.Ignore)
                For i As Integer = 0 To TableScheme.Rows.Count - 1
                    Dim SchemaRow As DataRow = TableScheme.Rows(i)
                    ' DATA_TYPE_NAME is derived by casting the numeric type to the provider's enum
                    ' and calling ToString; a number that is not a member prints as digits. A
                    ' DBNull DATA_TYPE makes the cast throw, so the whole call returns Nothing.
                    Dim DBType As OleDb.OleDbType = CType(SchemaRow("DATA_TYPE"), OleDb.OleDbType)
                    SchemaRow("DATA_TYPE_NAME") = DBType.ToString()
                    SchemaRow = Nothing
                Next
            ElseIf TypeOf DBConnection Is OracleConnection Then
                WriteDebug("DBColumns: OracleConnection")
                TableSchema = CType(DBConnection, OracleConnection).GetSchema("Columns", TableRestrictions)
                TableScheme.Merge(TableSchema, False, MissingSchemaAction.Ignore)
                For i As Integer = 0 To TableScheme.Rows.Count - 1
                    Dim SchemaRow As DataRow = TableScheme.Rows(i)
                    Dim DBType As OracleClient.OracleType = CType(SchemaRow("DATA_TYPE"), OracleClient.OracleType)
                    SchemaRow("DATA_TYPE_NAME") = DBType.ToString()
                    SchemaRow = Nothing
                Next
            ElseIf TypeOf DBConnection Is SAConnection Then
                WriteDebug("DBColumns: SAConnection")
                TableSchema = CType(DBConnection, SAConnection).GetSchema("Columns", TableRestrictions)
                TableScheme.Merge(TableSchema, False, MissingSchemaAction.Ignore)
                For i As Integer = 0 To TableScheme.Rows.Count - 1
                    Dim SchemaRow As DataRow = TableScheme.Rows(i)
                    Dim DBType As SADbType = CType(SchemaRow("DATA_TYPE"), SADbType)
                    SchemaRow("DATA_TYPE_NAME") = DBType.ToString()
                    SchemaRow = Nothing
                Next
            ElseIf TypeOf DBConnection Is OdbcConnection Then
                WriteDebug("DBColumns: OdbcConnection")
                TableSchema = CType(DBConnection, OdbcConnection).GetSchema("Columns", TableRestrictions)
                TableScheme.Merge(TableSchema, False, MissingSchemaAction.Ignore)
                For i As Integer = 0 To TableScheme.Rows.Count - 1
                    Dim SchemaRow As DataRow = TableScheme.Rows(i)
                    Dim DBType As OdbcType = CType(SchemaRow("DATA_TYPE"), Odbc.OdbcType)
                    SchemaRow("DATA_TYPE_NAME") = DBType.ToString()
                    SchemaRow = Nothing
                Next
            Else
                WriteDebug("DBColumns: Unknown")
                Return Nothing
            End If

            Return TableScheme
        Catch ex As Exception
            WriteDebug("DBColumns: " & ex.Message)
            Return Nothing
        Finally
            If Not DBConnection.State = ConnectionState.Closed Then DBConnection.Close()
        End Try
    End Function

#End Region

#Region "DBTables"
    ''' <summary>
    ''' Lists tables and views in one DataTable with the columns TABLE_NAME, TABLE_TYPE and
    ''' DATE_CREATED; Merge keeps only these columns from the provider schema. Two schema queries
    ''' are made with the same array: first with TABLE in the fourth restriction slot, then with
    ''' VIEW, and tables are merged before views. Returns Nothing for an unknown class or on error,
    ''' and closes the connection in Finally.
    ''' </summary>
    Public Shared Function DBTables(ByRef DBConnection As System.Data.IDbConnection) As DataTable

        Try

            Dim TableSchema As New DataTable
            With TableSchema.Columns
                .Add("TABLE_NAME")
                .Add("TABLE_TYPE")
                .Add("DATE_CREATED", GetType(DateTime))
            End With

            If Not DBConnection.State = ConnectionState.Open Then DBConnection.Open()

            Dim SchemaData As DataTable
            Dim SchemaDataWithViews As DataTable
            Dim TableRestrictions As String() = New String(3) {Nothing, Nothing, Nothing, "TABLE"}

            If TypeOf DBConnection Is OleDbConnection Then
                WriteDebug("DBTables: OleDbConnection")
                SchemaData = CType(DBConnection, OleDbConnection).GetSchema("Tables", TableRestrictions)
                TableRestrictions(3) = "VIEW"
                SchemaDataWithViews = CType(DBConnection, OleDbConnection).GetSchema("Tables", TableRestrictions)
            ElseIf TypeOf DBConnection Is OracleConnection Then
                WriteDebug("DBTables: OracleConnection")
                SchemaData = CType(DBConnection, OracleConnection).GetSchema("Tables", TableRestrictions)
                TableRestrictions(3) = "VIEW"
                SchemaDataWithViews = CType(DBConnection, OracleConnection).GetSchema("Tables", TableRestrictions)
            ElseIf TypeOf DBConnection Is SAConnection Then
                WriteDebug("DBTables: SAConnection")
                SchemaData = CType(DBConnection, SAConnection).GetSchema("Tables", TableRestrictions)
                TableRestrictions(3) = "VIEW"
                SchemaDataWithViews = CType(DBConnection, SAConnection).GetSchema("Tables", TableRestrictions)
            ElseIf TypeOf DBConnection Is OdbcConnection Then
                WriteDebug("DBTables: OdbcConnection")
                SchemaData = CType(DBConnection, OdbcConnection).GetSchema("Tables", TableRestrictions)
                TableRestrictions(3) = "VIEW"
                SchemaDataWithViews = CType(DBConnection, OdbcConnection).GetSchema("Tables", TableRestrictions)
            Else
                WriteDebug("DBTables: Unknown")
                Return Nothing
            End If

            TableSchema.Merge(SchemaData, False, MissingSchemaAction.Ignore)
            TableSchema.Merge(SchemaDataWithViews, False, MissingSchemaAction.Ignore)
            Return TableSchema
        Catch ex As Exception
            WriteDebug("DBTables: " & ex.Message)
            Return Nothing
        Finally
            If Not DBConnection.State = ConnectionState.Closed Then DBConnection.Close()
        End Try
    End Function
#End Region

#End Region

#Region "Parameter"

#Region "Read from Scheme"

    ''' <summary>
    ''' Looks up FieldName in a DBColumns-shaped table and returns its maximum length only when the
    ''' column maps to OleDbType.VarChar; otherwise it returns 0. Example: a _Char column of length
    ''' 50 maps to VarChar and returns 50, while length 300 maps to LongVarChar and returns 0. A
    ''' name containing a single quote breaks the Select filter, so the error is logged and 0 is
    ''' returned.
    ''' </summary>
    Shared Function GetOleDbSize(ByVal TableScheme As DataTable, ByVal FieldName As String) As Integer
        Try
            Dim FindRow As DataRow() = TableScheme.Select("COLUMN_NAME='" & FieldName & "'")
            If FindRow.Length > 0 Then
                Dim DBType As OleDb.OleDbType = GetOleDbType(CType(NINI(FindRow(0)(3)), EnumFieldType), NINI(FindRow(0)(5)))
                Select Case DBType
                    Case OleDbType.VarChar
                        Return NINI(FindRow(0)(5))
                    Case Else
                        Return 0
                End Select
            Else
                Return 0
            End If
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Same lookup, returning the mapped OleDbType, or IUnknown when no row has that COLUMN_NAME.
    ''' </summary>
    Shared Function GetOleDbType(ByVal TableScheme As DataTable, ByVal FieldName As String) As OleDb.OleDbType
        Try
            Dim FindRow As DataRow() = TableScheme.Select("COLUMN_NAME='" & FieldName & "'")
            If FindRow.Length > 0 Then
                Return GetOleDbType(CType(NINI(FindRow(0)(3)), EnumFieldType), NINI(FindRow(0)(5)))
            Else
                Return OleDbType.IUnknown
            End If
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return OleDbType.IUnknown
        End Try
    End Function

    ''' <summary>
    ''' Maps schema type codes to OleDbType. Size matters only for the two character kinds: _Char
    ''' above 255 becomes LongVarChar and otherwise VarChar; _WChar with size 0 or less becomes
    ''' LongVarWChar and otherwise VarWChar. _Date and _DBTimeStamp both map to DBTimeStamp.
    ''' </summary>
    Shared Function GetOleDbType(ByVal Type As EnumFieldType, Optional ByVal Size As Integer = 0) As OleDb.OleDbType
        Try
            Select Case Type
                Case EnumFieldType._SmallInt
                    Return OleDbType.SmallInt
                Case EnumFieldType._Integer
                    Return OleDbType.[Integer]
                Case EnumFieldType._Double
                    Return OleDbType.[Double]
                Case EnumFieldType._Date
                    Return OleDbType.[DBTimeStamp]
                Case EnumFieldType._UnsignedTinyInt
                    Return OleDbType.TinyInt
                Case EnumFieldType._Char
                    If Size > 255 Then
                        Return OleDbType.[LongVarChar]
                    Else
                        Return OleDbType.[VarChar]
                    End If
                Case EnumFieldType._WChar
                    If Size <= 0 Then
                        Return OleDbType.LongVarWChar
                    Else
                        Return OleDbType.VarWChar
                    End If
                Case EnumFieldType._DBTimeStamp
                    Return OleDbType.[DBTimeStamp]
                Case Else
                    Return OleDbType.IUnknown
            End Select
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return OleDbType.IUnknown
        End Try
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Prepares a caller-owned command against the connection and opens the connection, leaving it
    ''' open for the caller to close. Unlike DBRead and DBExecute, the text is not passed through
    ''' DBCorrectCommandString, so it must already be in the target dialect. A Nothing command or a
    ''' failing Open returns False without an error log entry.
    ''' </summary>
    Shared Function DBCommandSet(ByRef DBConnection As System.Data.IDbConnection, ByRef DBCommand As System.Data.IDbCommand, ByVal CommandString As String) As Boolean
        Try
            With DBCommand
                .CommandTimeout = DBCommandTimeOut
                .CommandType = CommandType.Text
                .CommandText = CommandString
                .Connection = DBConnection
                WriteDebug("DBCommandSet: CommandText" & CommandString)
                WriteDebug("DBCommandSet: Connection" & HidePassword(DBConnection.ConnectionString))
            End With

            If DBConnection.State = ConnectionState.Closed Then DBConnection.Open()

            Return True
        Catch ex As Exception
            WriteDebug("DBCommandSet: " & ex.Message)
            Return False
        End Try
    End Function

#Region "Parameter List"
    ''' <summary>
    ''' DBParameterAdd with an OleDbType for the shared DB connection.
    ''' </summary>
    Shared Function DBSParameterAdd(ByRef DBArrayList As ArrayList, ByVal Value As Object, ByVal Name As String, ByVal Type As OleDbType, Optional ByVal Size As Integer = 0, Optional ByVal CheckUpdate As Boolean = False) As Boolean
        Return DBParameterAdd(DB, DBArrayList, Value, Name, Type, Size, CheckUpdate)
    End Function

    ''' <summary>
    ''' Converts the OleDbType to the provider-neutral DbType by assigning it to a throwaway
    ''' OleDbParameter and reading back DbType; for example, OleDbType.VarChar reads back as
    ''' DbType.AnsiString. The DbType overload then builds the parameter for whatever provider
    ''' DBConnection uses, so the final provider type is derived from that DbType alone.
    ''' </summary>
    Shared Function DBParameterAdd(ByVal DBConnection As System.Data.IDbConnection, ByRef DBArrayList As ArrayList, ByVal Value As Object, ByVal Name As String, ByVal Type As OleDbType, Optional ByVal Size As Integer = 0, Optional ByVal CheckUpdate As Boolean = False) As Boolean
        Try
            Dim dbParameter As OleDbParameter = New OleDbParameter
            dbParameter.OleDbType = Type
            WriteDebug("DBParameterAdd: " & "OleDbParameter" & " " & Name & "@" & Type.ToString)
            Return DBParameterAdd(DBConnection, DBArrayList, Value, Name, dbParameter.DbType, Size, CheckUpdate)
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return False
        End Try
    End Function

    Shared Function DBParameterAdd(ByVal DBConnection As System.Data.IDbConnection, ByRef DBArrayList As ArrayList, ByVal Value As Object, ByVal Name As String, ByVal Type As DbType, Optional ByVal Size As Integer = 0, Optional ByVal CheckUpdate As Boolean = False) As Boolean
        Try
            ' With CheckUpdate, an existing parameter of the same name only has its value
            ' replaced, and no second entry is added. If none matches, a new parameter is appended
            ' as usual.
            If CheckUpdate Then
                If DBParameterUpdate(DBArrayList, Value, Name) Then
                    Return True
                End If
            End If

            ' Names get a marker per provider: "@" for OleDb, ODBC and SQL Anywhere, and ":" for
            ' Oracle. Oracle and ODBC drop square brackets from the name, while OleDb and SQL
            ' Anywhere keep them. Example: "[Order No]" becomes "@[Order No]" for OleDb but
            ' ":Order No" for Oracle. DBParameter later removes these markers when building column
            ' lists.
            If TypeOf DBConnection Is OleDbConnection Then
                Dim OleDbParameter As OleDbParameter = New OleDbParameter()
                With OleDbParameter
                    .ParameterName = "@" & Name
                    .DbType = Type
                    .Value = Value
                    .Size = Size
                End With
                WriteDebug("DBParameterAdd: " & "OleDbParameter" & " " & Name & "@" & Type.ToString)
                DBArrayList.Add(OleDbParameter)
            ElseIf TypeOf DBConnection Is OdbcConnection Then
                Dim OdbcParameter As OdbcParameter = New OdbcParameter()
                With OdbcParameter
                    .ParameterName = "@" & Name.Replace("[", String.Empty).Replace("]", String.Empty)
                    .DbType = Type
                    .Value = Value
                    .Size = Size
                End With
                WriteDebug("DBParameterAdd: " & "OdbcParameter" & " " & Name & "@" & Type.ToString)
                DBArrayList.Add(OdbcParameter)
            ElseIf TypeOf DBConnection Is OracleConnection Then
                Dim OracleParameter As OracleParameter = New OracleParameter()
                With OracleParameter
                    .ParameterName = ":" & Name.Replace("[", String.Empty).Replace("]", String.Empty)
                    .DbType = Type
                    .Value = Value
                    .Size = Size
                End With
                WriteDebug("DBParameterAdd: " & "OdbcParameter" & " " & Name & "@" & Type.ToString)
                DBArrayList.Add(OracleParameter)
            ElseIf TypeOf DBConnection Is SAConnection Then
                Dim SAParameter As SAParameter = New SAParameter()
                With SAParameter
                    .ParameterName = "@" & Name
                    .DbType = Type
                    .Value = Value
                    .Size = Size
                    ' When the DbType assignment results in SADbType.NVarChar, the parameter is
                    ' switched to VarChar.
                    If .SADbType = SADbType.NVarChar Then .SADbType = SADbType.VarChar
                End With
                WriteDebug("DBParameterAdd: " & "SAParameter" & " " & Name & "@" & Type.ToString)
                DBArrayList.Add(SAParameter)
            Else
                ' Any other connection class, including Nothing, adds nothing and returns False.
                WriteDebug("DBParameterAdd: Unkown")
                Return False
            End If

            Return True
        Catch ex As Exception
            WriteDebug("DBParameterAdd: " & ex.Message)
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the first parameter whose name, trimmed, uppercased and stripped of @, :, [ and ],
    ''' equals Name trimmed and uppercased, and replaces its value. Example: "@[Kunde]" matches Name
    ''' "kunde". Name itself is not stripped, so passing "[Kunde]" finds nothing and returns False.
    ''' </summary>
    Shared Function DBParameterUpdate(ByRef DBArrayList As ArrayList, ByVal Value As Object, ByVal Name As String) As Boolean
        Try
            Dim dbParameterName As String = String.Empty
            For ParNum As Integer = 0 To DBArrayList.Count - 1
                dbParameterName = CType(DBArrayList(ParNum), IDataParameter).ParameterName.ToUpper.Trim
                dbParameterName = dbParameterName.Replace("@", String.Empty)
                dbParameterName = dbParameterName.Replace(":", String.Empty)
                dbParameterName = dbParameterName.Replace("[", String.Empty)
                dbParameterName = dbParameterName.Replace("]", String.Empty)
                If dbParameterName = Name.Trim.ToUpper Then
                    CType(DBArrayList(ParNum), IDataParameter).Value = Value
                    WriteDebug("DBParameterUpdate: " & Name)
                    Return True
                End If
            Next

            WriteDebug("DBParameterUpdate: Unkown")
            Return False
        Catch ex As Exception
            WriteDebug("DBParameterUpdate: " & ex.Message)
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' SQL fragments built by DBParameter from one parameter list. ParameterList holds the
    ''' comma-separated column names and ValueList the matching placeholders. SetList is a "SET a=?,
    ''' b=?" clause and WhereList a "WHERE a=? AND b=?" clause. The two Real lists carry literal
    ''' values from MakeRealValue instead; RealWhereList starts with SET because DBUpdate's demo
    ''' text uses it.
    ''' </summary>
    Public Structure DBParameterList
        Dim ParameterList As String
        Dim ValueList As String
        Dim SetList As String
        Dim WhereList As String
        Dim RealValueList As String
        Dim RealWhereList As String
    End Structure

    ''' <summary>
    ''' Builds the DBParameterList fragments from a slice of the list. IndexStart and IndexEnd
    ''' default to the whole list, are clamped to the last index, and are swapped when reversed.
    ''' Example with three items, IndexStart 5 and IndexEnd 1: the start is clamped to 2, then
    ''' swapped to give the range 1..2. An empty list clamps to index -1; reading that index throws,
    ''' and the logged error returns a structure whose strings are all Nothing.
    ''' </summary>
    Shared Function DBParameter(ByRef DBArrayList As ArrayList, Optional ByVal InsertBrackets As Boolean = False, Optional ByVal IndexStart As Integer = -1, Optional ByVal IndexEnd As Integer = -1) As DBParameterList
        Try
            Dim DBParameterStartNumber As Integer = 0
            Dim DBParameterEndNumber As Integer = DBArrayList.Count - 1

            If IndexStart >= 0 Then
                DBParameterStartNumber = IndexStart
            End If

            If IndexEnd >= 0 Then
                DBParameterEndNumber = IndexEnd
            End If

            If DBParameterStartNumber > DBArrayList.Count - 1 Then
                DBParameterStartNumber = DBArrayList.Count - 1
            End If

            If DBParameterEndNumber > DBArrayList.Count - 1 Then
                DBParameterEndNumber = DBArrayList.Count - 1
            End If

            If DBParameterStartNumber > DBParameterEndNumber Then
                Dim Swap As Integer = DBParameterEndNumber
                DBParameterEndNumber = DBParameterStartNumber
                DBParameterStartNumber = Swap
            End If

            Dim DBParameterList As New DBParameterList
            DBParameterList.ParameterList = String.Empty
            DBParameterList.ValueList = String.Empty
            DBParameterList.SetList = String.Empty
            DBParameterList.WhereList = String.Empty
            DBParameterList.RealValueList = String.Empty
            DBParameterList.RealWhereList = String.Empty

            For ParNum As Integer = DBParameterStartNumber To DBParameterEndNumber
                Dim DBParameterItem As IDataParameter = DBArrayList(ParNum)

                ' OleDb, SQL Anywhere and ODBC bind by position, so each value is written as "?"
                ' and the list order must match the order in the SQL. Other parameters, such as
                ' Oracle ones, are referenced by their own name, e.g. ":ID".
                If TypeOf DBParameterItem Is OleDbParameter OrElse TypeOf DBParameterItem Is SAParameter OrElse TypeOf DBParameterItem Is OdbcParameter Then

                    DBParameterList.ValueList &= ",?"

                    If InsertBrackets Then
                        DBParameterList.ParameterList &= ", " & MakeBrackets(DBParameterItem.ParameterName)
                        If ParNum = DBParameterStartNumber Then
                            DBParameterList.SetList &= "SET " & MakeBrackets(DBParameterItem.ParameterName) & "=?"
                            DBParameterList.WhereList &= "WHERE " & MakeBrackets(DBParameterItem.ParameterName) & "=?"
                            ' The first item opens its clause with SET or WHERE, and later items
                            ' append ", " or " AND ". Example for "@A" and "@B" on OleDb: once the
                            ' markers are removed below, SetList is "SET A=?, B=?" and WhereList
                            ' is "WHERE A=? AND B=?". With InsertBrackets, "@A" is wrapped as
                            ' "[@A]" and ends up as "[A]".
                            DBParameterList.RealWhereList &= "SET " & MakeBrackets(DBParameterItem.ParameterName) & "=" & MakeRealValue(DBParameterItem)
                        Else
                            DBParameterList.SetList &= ", " & MakeBrackets(DBParameterItem.ParameterName) & "=?"
                            DBParameterList.WhereList &= " AND " & MakeBrackets(DBParameterItem.ParameterName) & "=?"
                            DBParameterList.RealWhereList &= ", " & MakeBrackets(DBParameterItem.ParameterName) & "=" & MakeRealValue(DBParameterItem)
                        End If
                    Else
                        DBParameterList.ParameterList &= ", " & DBParameterItem.ParameterName
                        If ParNum = DBParameterStartNumber Then
                            DBParameterList.SetList &= "SET " & DBParameterItem.ParameterName & "=?"
                            DBParameterList.WhereList &= "WHERE " & DBParameterItem.ParameterName & "=?"
                            DBParameterList.RealWhereList &= "SET " & DBParameterItem.ParameterName & "=" & MakeRealValue(DBParameterItem)
                        Else
                            DBParameterList.SetList &= ", " & DBParameterItem.ParameterName & "=?"
                            DBParameterList.WhereList &= " AND " & DBParameterItem.ParameterName & "=?"
                            DBParameterList.RealWhereList &= ", " & DBParameterItem.ParameterName & "=" & MakeRealValue(DBParameterItem)
                        End If
                    End If

                    DBParameterList.RealValueList &= "," & MakeRealValue(DBParameterItem)

                Else
                    DBParameterList.ValueList &= "," & DBParameterItem.ParameterName

                    If InsertBrackets Then
                        DBParameterList.ParameterList &= ", " & MakeBrackets(DBParameterItem.ParameterName)
                        If ParNum = DBParameterStartNumber Then
                            DBParameterList.SetList &= "SET " & MakeBrackets(DBParameterItem.ParameterName) & "=" & DBParameterItem.ParameterName
                            DBParameterList.WhereList &= "WHERE " & MakeBrackets(DBParameterItem.ParameterName) & "=" & DBParameterItem.ParameterName
                            DBParameterList.RealWhereList &= "SET " & MakeBrackets(DBParameterItem.ParameterName) & "=" & MakeRealValue(DBParameterItem)
                        Else
                            DBParameterList.SetList &= ", " & MakeBrackets(DBParameterItem.ParameterName) & "=" & DBParameterItem.ParameterName
                            DBParameterList.WhereList &= " AND " & MakeBrackets(DBParameterItem.ParameterName) & "=" & DBParameterItem.ParameterName
                            DBParameterList.RealWhereList &= ", " & MakeBrackets(DBParameterItem.ParameterName) & "=" & MakeRealValue(DBParameterItem)
                        End If
                    Else
                        DBParameterList.ParameterList &= ", " & DBParameterItem.ParameterName
                        If ParNum = DBParameterStartNumber Then
                            DBParameterList.SetList &= "SET " & DBParameterItem.ParameterName & "=" & DBParameterItem.ParameterName
                            DBParameterList.WhereList &= "WHERE " & DBParameterItem.ParameterName & "=" & DBParameterItem.ParameterName
                            DBParameterList.RealWhereList &= "SET " & DBParameterItem.ParameterName & "=" & MakeRealValue(DBParameterItem)
                        Else
                            DBParameterList.SetList &= ", " & DBParameterItem.ParameterName & "=" & DBParameterItem.ParameterName
                            DBParameterList.WhereList &= " AND " & DBParameterItem.ParameterName & "=" & DBParameterItem.ParameterName
                            DBParameterList.RealWhereList &= ", " & DBParameterItem.ParameterName & "=" & MakeRealValue(DBParameterItem)
                        End If
                    End If

                    DBParameterList.RealValueList &= "," & MakeRealValue(DBParameterItem)

                End If
            Next

            ' Each list was built with a leading separator. The two-character ", " is cut from
            ' ParameterList and "," from the value lists. ParameterList also loses every @ and :,
            ' turning ", @A, @B" into "A, B".
            If DBParameterList.ParameterList.Length > 2 Then
                DBParameterList.ParameterList = DBParameterList.ParameterList.Replace("@", String.Empty)
                DBParameterList.ParameterList = DBParameterList.ParameterList.Replace(":", String.Empty)
                DBParameterList.ParameterList = DBParameterList.ParameterList.Substring(2)
            End If

            If DBParameterList.ValueList.Length > 1 Then
                DBParameterList.ValueList = DBParameterList.ValueList.Substring(1)
            End If

            If DBParameterList.RealValueList.Length > 1 Then
                DBParameterList.RealValueList = DBParameterList.RealValueList.Substring(1)
            End If

            ' Markers are removed from SetList and WhereList as well, while RealWhereList loses
            ' only "@".
            DBParameterList.WhereList = DBParameterList.WhereList.Replace("@", String.Empty)
            DBParameterList.SetList = DBParameterList.SetList.Replace("@", String.Empty)
            DBParameterList.WhereList = DBParameterList.WhereList.Replace(":", String.Empty)
            DBParameterList.SetList = DBParameterList.SetList.Replace(":", String.Empty)
            DBParameterList.RealWhereList = DBParameterList.RealWhereList.Replace("@", String.Empty)

            Return DBParameterList
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Renders a parameter's value as a SQL literal for demo text. Nothing becomes NULL and string
    ''' types are quoted. Numbers go through NIND with a comma replaced by a dot, so a
    ''' culture-formatted 3,5 prints as 3.5. Dates become a 'yyyyMMdd' SQL literal without time via
    ''' DBDate, and Booleans and other types print as text. DBNull is not Nothing, so it prints as
    ''' '' for strings and 0 for numbers. Any exception gives "?".
    ''' </summary>
    Private Shared Function MakeRealValue(ByVal DBParameterItem As System.Data.IDataParameter) As String
        Try
            If DBParameterItem.Value Is Nothing Then
                Return "NULL"
            Else
                Select Case DBParameterItem.DbType
                    Case DbType.String, DbType.StringFixedLength, DbType.AnsiString, DbType.AnsiStringFixedLength
                        Return "'" & NINS(DBParameterItem.Value) & "'"
                    Case DbType.Boolean
                        Return NINS(DBParameterItem.Value)

                    Case DbType.SByte, DbType.Double, DbType.UInt16, DbType.UInt32, DbType.Decimal, DbType.Currency, DbType.Single, DbType.VarNumeric, DbType.Int32, DbType.Int64, DbType.Int16, DbType.Byte
                        Return NIND(DBParameterItem.Value).ToString.Replace(",", ".")

                    Case DbType.Date, DbType.DateTime, DbType.Time
                        Return DBDate(NINT(DBParameterItem.Value, , EnumTimeType.DateTime), EnumConnectionType.SQL)
                    Case Else
                        Return NINS(DBParameterItem.Value)
                End Select
            End If
        Catch ex As Exception
            Return "?"
        End Try
    End Function

#End Region

#Region "DBInsert"

    Shared Function DBInsert(ByRef DBConnection As System.Data.IDbConnection, ByVal DBTableName As String, ByVal DBParameterList As ArrayList, Optional ByVal InsertBrackets As Boolean = False, Optional ByVal DemoMode As Boolean = False) As String
        Try
            If InsertBrackets Then
                DBTableName = MakeBrackets(DBTableName)
            End If

            If DemoMode Then
                Return "INSERT INTO " & DBTableName & "(" & DBParameter(DBParameterList, InsertBrackets).ParameterList & ") VALUES (" & DBParameter(DBParameterList, InsertBrackets).RealValueList & ")"
            Else
                ' InsertBrackets is also passed to DBExecute, so the parameter objects receive
                ' bracketed names like the column list.
                Return DBExecute(DBConnection, "INSERT INTO " & DBTableName & "(" & DBParameter(DBParameterList, InsertBrackets).ParameterList & ") VALUES (" & DBParameter(DBParameterList, InsertBrackets).ValueList & ")", DBParameterList, InsertBrackets).ToString
            End If
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return Nothing
        End Try
    End Function

    Shared Function DBSInsert(ByVal DBTableName As String, ByVal DBParameterList As ArrayList, Optional ByVal InsertBrackets As Boolean = False, Optional ByVal DemoMode As Boolean = False) As String
        Return DBInsert(DB, DBTableName, DBParameterList, InsertBrackets, DemoMode)
    End Function

#End Region

#Region "DBUpdate"

    ''' <summary>
    ''' Builds an UPDATE from SetList for the new values and appends the raw constraint after "
    ''' WHERE ". Only Nothing omits that clause, so an empty string still appends WHERE. DemoMode
    ''' returns text such as "UPDATE T SET A=1, B='x' WHERE ..." built from RealWhereList instead of
    ''' executing. Otherwise the affected count is returned as text.
    ''' </summary>
    Shared Function DBUpdate(ByRef DBConnection As System.Data.IDbConnection, ByVal DBTableName As String, ByVal DBParameterList As ArrayList, Optional ByVal DBConstraint As String = Nothing, Optional ByVal InsertBrackets As Boolean = False, Optional ByVal DemoMode As Boolean = False) As String
        Try
            Dim SQLConstraint As String = String.Empty

            If Not DBConstraint Is Nothing Then
                SQLConstraint = " WHERE " & DBConstraint
            End If

            If InsertBrackets Then
                DBTableName = MakeBrackets(DBTableName)
            End If

            If DemoMode Then
                Return "UPDATE " & DBTableName & " " & DBParameter(DBParameterList, InsertBrackets).RealWhereList & SQLConstraint
            Else
                Return DBExecute(DBConnection, "UPDATE " & DBTableName & " " & DBParameter(DBParameterList, InsertBrackets).SetList & SQLConstraint, DBParameterList, InsertBrackets).ToString
            End If
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' DBUpdate with a raw constraint on the shared DB connection.
    ''' </summary>
    Shared Function DBSUpdate(ByVal DBTableName As String, ByVal DBParameterList As ArrayList, Optional ByVal DBConstraint As String = Nothing, Optional ByVal InsertBrackets As Boolean = False, Optional ByVal DemoMode As Boolean = False) As String
        Return DBUpdate(DB, DBTableName, DBParameterList, DBConstraint, InsertBrackets, DemoMode)
    End Function

#End Region

#Region "DBUpdate with Constraint List"

    ''' <summary>
    ''' Variant whose WHERE clause is built from a second parameter list. Both lists are passed to
    ''' DBExecute, values first and constraints second, which is the order of their ? placeholders
    ''' in "UPDATE T SET Name=? WHERE ID=?".
    ''' </summary>
    Shared Function DBUpdate(ByRef DBConnection As System.Data.IDbConnection, ByVal DBTableName As String, ByVal DBParameterList As ArrayList, ByVal DBConstraintList As ArrayList, Optional ByVal InsertBrackets As Boolean = False, Optional ByVal DemoMode As Boolean = False) As String
        Try
            If InsertBrackets Then
                DBTableName = MakeBrackets(DBTableName)
            End If

            If DemoMode Then
                Return "UPDATE " & DBTableName & " " & DBParameter(DBParameterList, InsertBrackets).RealWhereList & " " & DBParameter(DBConstraintList, InsertBrackets).WhereList
            Else
                Return DBExecute(DBConnection, "UPDATE " & DBTableName & " " & DBParameter(DBParameterList, InsertBrackets).SetList & " " & DBParameter(DBConstraintList, InsertBrackets).WhereList, DBParameterList, InsertBrackets, True, EnumConnectionType.None, DBConstraintList).ToString
            End If
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' DBUpdate with a constraint list on the shared DB connection.
    ''' </summary>
    Shared Function DBSUpdate(ByVal DBTableName As String, ByVal DBParameterList As ArrayList, ByVal DBConstraintList As ArrayList, Optional ByVal InsertBrackets As Boolean = False, Optional ByVal DemoMode As Boolean = False) As String
        Return DBUpdate(DB, DBTableName, DBParameterList, DBConstraintList, InsertBrackets, DemoMode)
    End Function

#End Region

#Region "DBSConnect"
    ''' <summary>
    ''' Connects the shared DB through DBConnect and records the arguments and result in
    ''' DBSConnectionParameter and DBSConnectionType. DB is cleared first, so afterwards it holds
    ''' only what this DBConnect produced; the previous shared connection is not closed here.
    ''' </summary>
    Shared Function DBSConnect(ByVal Server As String, ByVal Database As String, ByVal User As String, ByVal Password As String, Optional ByVal Type As EnumConnectionType = EnumConnectionType.None, Optional ByVal WindowsAuth As Boolean = False) As EnumConnectionType
        DB = Nothing
        DBSConnectionType = DBConnect(DB, Server, Database, User, Password, Type, WindowsAuth)
        DBSConnectionParameter.Connection = DB
        DBSConnectionParameter.Server = Server
        DBSConnectionParameter.ServerName = String.Empty
        DBSConnectionParameter.Database = Database
        DBSConnectionParameter.User = User
        DBSConnectionParameter.Password = Password
        DBSConnectionParameter.Type = DBSConnectionType
        Return DBSConnectionType
    End Function

    ''' <summary>
    ''' SQL Anywhere form. DBConnect's SAConnection overload needs a variable of that exact type, so
    ''' a local is filled first and then assigned to DB.
    ''' </summary>
    Shared Function DBSConnect(ByVal Server As String, ByVal SybaseServername As String, ByVal Database As String, ByVal User As String, ByVal Password As String) As EnumConnectionType
        DB = Nothing
        Dim SybaseConnection As SAConnection = Nothing
        DBSConnectionType = DBConnect(SybaseConnection, Server, SybaseServername, Database, User, Password)
        DB = SybaseConnection
        DBSConnectionParameter.Connection = DB
        DBSConnectionParameter.Server = Server
        DBSConnectionParameter.ServerName = SybaseServername
        DBSConnectionParameter.Database = Database
        DBSConnectionParameter.User = User
        DBSConnectionParameter.Password = Password
        DBSConnectionParameter.Type = DBSConnectionType
        Return DBSConnectionType
    End Function

    ''' <summary>
    ''' Access file form. Server, ServerName, User and Password are stored as empty strings.
    ''' </summary>
    Shared Function DBSConnect(ByVal Database As String) As EnumConnectionType
        DB = Nothing
        DBSConnectionType = DBConnect(DB, Database)
        DBSConnectionParameter.Connection = DB
        DBSConnectionParameter.Server = String.Empty
        DBSConnectionParameter.ServerName = String.Empty
        DBSConnectionParameter.Database = Database
        DBSConnectionParameter.User = String.Empty
        DBSConnectionParameter.Password = String.Empty
        DBSConnectionParameter.Type = DBSConnectionType
        Return DBSConnectionType
    End Function

    ''' <summary>
    ''' The DBS wrappers add DBSConnectionType, so SQL and Access commands get the dialect
    ''' corrections that the explicit-connection methods apply only when told the type.
    ''' </summary>
    Shared Function DBSExecute(ByVal CommandString As String, Optional ByVal ParameterList As ArrayList = Nothing, Optional ByVal InsertBrackets As Boolean = False, Optional ByVal AutoCloseConnection As Boolean = True, Optional ByVal ConstraintList As ArrayList = Nothing) As Integer
        Return DBExecute(DB, CommandString, ParameterList, InsertBrackets, AutoCloseConnection, DBSConnectionType, ConstraintList)
    End Function

    ''' <summary>
    ''' Reader form of DBRead on DB. On success the connection closes when the returned reader is
    ''' closed.
    ''' </summary>
    Shared Function DBSRead(ByRef DBReader As System.Data.IDataReader, ByVal CommandString As String, Optional ByVal ParameterList As ArrayList = Nothing, Optional ByVal InsertBrackets As Boolean = False, Optional ByVal AutoCloseConnection As Boolean = True) As Boolean
        Return DBRead(DB, DBReader, CommandString, ParameterList, InsertBrackets, AutoCloseConnection, DBSConnectionType)
    End Function

    ''' <summary>
    ''' DataTable form of DBRead on DB.
    ''' </summary>
    Shared Function DBSRead(ByRef DBTable As DataTable, ByVal CommandString As String, Optional ByVal ParameterList As ArrayList = Nothing, Optional ByVal InsertBrackets As Boolean = False, Optional ByVal AutoCloseConnection As Boolean = True) As Boolean
        Return DBRead(DB, DBTable, CommandString, ParameterList, InsertBrackets, AutoCloseConnection, DBSConnectionType)
    End Function

    ''' <summary>
    ''' DBCommandSet on DB, which leaves DB open.
    ''' </summary>
    Shared Function DBSCommandSet(ByRef DBCommand As System.Data.IDbCommand, ByVal CommandString As String) As Boolean
        Return DBCommandSet(DB, DBCommand, CommandString)
    End Function

    ''' <summary>
    ''' Opens DB if it is Closed.
    ''' </summary>
    Shared Function DBSConnectionOpen() As Boolean
        Return DBConnectionOpen(DB)
    End Function

    ''' <summary>
    ''' Closes DB if it is open.
    ''' </summary>
    Shared Function DBSConnectionClose() As Boolean
        Return DBConnectionClose(DB)
    End Function

    ''' <summary>
    ''' Open-and-close test of DB. DB is Closed afterwards.
    ''' </summary>
    Shared Function DBSConnectionCheck() As Boolean
        Return DBConnectionCheck(DB)
    End Function

    ''' <summary>
    ''' Passes None, so DBTableCheck infers only DB2, Oracle and MySQL from the connection.
    ''' </summary>
    Shared Function DBSTableCheck(ByVal DBTableName As String, ByVal DBColumnName As String) As Boolean
        Return DBTableCheck(DB, DBTableName, DBColumnName, EnumConnectionType.None)
    End Function

#End Region

#Region "DateTime"

#Region "DBDate / DBDateTime"

    ''' <summary>
    ''' Formats the date for the dialect of the shared connection. Before DBSConnect the dialect is
    ''' None, and the unquoted short date string comes back.
    ''' </summary>
    Shared Function DBSDate(ByVal vbDate As Date, Optional ByVal DeltaDays As Integer = 0) As String
        Return DBDate(vbDate, DBSConnectionType, DeltaDays)
    End Function

    ''' <summary>
    ''' Date-and-time literal for the shared connection's dialect, shifted by DeltaMinutes.
    ''' </summary>
    Shared Function DBSDateTime(ByVal vbDate As Date, Optional ByVal DeltaMinutes As Integer = 0) As String
        Return DBDateTime(vbDate, DBSConnectionType, DeltaMinutes)
    End Function

#End Region

#Region "DBSColumns / DBSTables"
    ''' <summary>
    ''' DBColumns on DB, which closes DB afterwards.
    ''' </summary>
    Public Shared Function DBSColumns(ByVal TableName As String) As DataTable
        Return DBColumns(DB, TableName)
    End Function
    ''' <summary>
    ''' DBTables on DB, which closes DB afterwards.
    ''' </summary>
    Public Shared Function DBSTables() As DataTable
        Return DBTables(DB)
    End Function

#End Region

#End Region

#Region "Nothing is "

    ''' <summary>
    ''' Converts to String. Nothing or DBNull gives DefaultValueIfNothing, and any other value gets
    ''' AppendValueIfNotNothing added after it. A value that CStr cannot convert also gives the
    ''' default. Example: NINS(5, "-", " kg") is "5 kg", and NINS(DBNull.Value, "-") is "-".
    ''' </summary>
    Shared Function NINS(ByVal Value As Object, Optional ByVal DefaultValueIfNothing As String = "", Optional ByVal AppendValueIfNotNothing As String = "") As String
        Try
            If Not IsDBNull(Value) AndAlso Not Value Is Nothing Then
                Try
                    Return CStr(Value) & AppendValueIfNotNothing
                Catch ex As Exception
                    Return DefaultValueIfNothing
                End Try
            Else
                Return DefaultValueIfNothing
            End If
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Converts to Double. The late-bound Value = Nothing test is also true for values equal to
    ''' their type's default, such as 0 or "", so NIND(0, 7) returns 7, not 0. The append argument
    ''' is added arithmetically: under a culture with comma decimals, NIND("2,5", 0, 1) gives 3.5.
    ''' Conversion failures return the default.
    ''' </summary>
    Shared Function NIND(ByVal Value As Object, Optional ByVal DefaultValueIfNothing As Double = 0, Optional ByVal AppendValueIfNotNothing As Double = 0) As Double
        Try
            If Not IsDBNull(Value) AndAlso Not Value Is Nothing AndAlso Not Value = Nothing Then
                Try
                    Return CDbl(Value) + AppendValueIfNotNothing
                Catch ex As Exception
                    Return DefaultValueIfNothing
                End Try
            Else
                Return DefaultValueIfNothing
            End If
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return 0.0
        End Try
    End Function

    ''' <summary>
    ''' Same rules for Integer. CInt rounds halves to even, so NINI(2.5) is 2 and NINI(3.5) is 4,
    ''' and a zero value returns DefaultValueIfNothing.
    ''' </summary>
    Shared Function NINI(ByVal Value As Object, Optional ByVal DefaultValueIfNothing As Integer = 0, Optional ByVal AppendValueIfNotNothing As Integer = 0) As Integer
        Try
            If Not IsDBNull(Value) AndAlso Not Value Is Nothing AndAlso Not Value = Nothing Then
                Try
                    Return CInt(Value) + AppendValueIfNotNothing
                Catch ex As Exception
                    Return DefaultValueIfNothing
                End Try
            Else
                Return DefaultValueIfNothing
            End If
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns True for Boolean True and for Int32 1 or -1. Nothing, DBNull, False and all other
    ''' values give False, except Strings when StringAsBoolean is set: a numeric string that
    ''' converts to a non-zero Integer, or "TRUE" or "WAHR" in any case. Examples: "2" gives True,
    ''' "0.4" converts to 0 and gives False, and an Int64 1 gives False because only Int32 is
    ''' checked.
    ''' </summary>
    Shared Function NINB(ByVal Value As Object, Optional ByVal StringAsBoolean As Boolean = False) As Boolean
        Try
            If Not IsNothing(Value) AndAlso Not IsDBNull(Value) AndAlso (Not TypeOf (Value) Is Boolean OrElse Not Value = False) Then
                If (TypeOf (Value) Is Boolean AndAlso Value = True) OrElse (TypeOf (Value) Is Int32 AndAlso Value = 1) OrElse (TypeOf (Value) Is Int32 AndAlso Value = -1) Then
                    Return True
                Else
                    If StringAsBoolean Then
                        If TypeOf (Value) Is String Then
                            If (IsNumeric(Value) AndAlso CInt(Value) <> 0) OrElse CStr(Value).ToUpper = "TRUE" OrElse CStr(Value).ToUpper = "WAHR" Then Return True
                        End If
                        Return False
                    Else
                        Return False
                    End If
                End If

            Else
                Return False
            End If
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Converts to Date, trimmed by TimeType: DateOnly drops the time, and TimeOnly re-parses
    ''' ToShortTimeString, so seconds are lost. Missing values (Nothing, DBNull or a default-equal
    ''' value) use DefaultValueIfNothing parsed the same way, or New Date when it is Nothing. An
    ''' unconvertible value or default returns Now rather than the default.
    ''' </summary>
    Shared Function NINT(ByVal Value As Object, Optional ByVal DefaultValueIfNothing As String = Nothing, Optional ByVal TimeType As EnumTimeType = EnumTimeType.DateTime) As DateTime
        Try
            If Not IsDBNull(Value) AndAlso Not Value Is Nothing AndAlso Not Value = Nothing Then
                Try
                    Select Case TimeType
                        Case EnumTimeType.DateTime
                            Return CDate(Value)
                        Case EnumTimeType.DateOnly
                            Return CDate(Value).Date
                        Case EnumTimeType.TimeOnly
                            Return CDate(CDate(Value).ToShortTimeString)
                    End Select
                Catch ex As Exception
                    Return Now
                End Try
            Else
                If DefaultValueIfNothing Is Nothing Then
                    Return New Date
                Else
                    Try
                        Select Case TimeType
                            Case EnumTimeType.DateTime
                                Return CDate(DefaultValueIfNothing)
                            Case EnumTimeType.DateOnly
                                Return CDate(DefaultValueIfNothing).Date
                            Case EnumTimeType.TimeOnly
                                Return CDate(CDate(DefaultValueIfNothing).ToShortTimeString)
                        End Select
                    Catch ex As Exception
                        Return Now
                    End Try
                End If
            End If
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, Not DBQuiet, "ERROR.LOG", False)
            Return New Date
        End Try
    End Function

#End Region

#Region "DBDate"

    ''' <summary>
    ''' Rewrites bracketed SQL for the target dialect. Oracle loses square brackets and every
    ''' standalone uppercase AS, so "SELECT [ID] AS X FROM [T]" becomes "SELECT ID  X FROM T". DB2
    ''' and MySQL only lose brackets. Access maps CONVERT(INTEGER, and CONVERT(FLOAT, to VAL( and
    ''' SUBSTRING( to MID(, and SQL maps VAL( and MID( back. Access and SQL first pass through
    ''' CorrectLikeString. The replacements are exact, case-sensitive text matches, and other types
    ''' return the string unchanged.
    ''' </summary>
    Shared Function DBCorrectCommandString(ByVal CommandString As String, Optional ByVal ConnectionType As EnumConnectionType = EnumConnectionType.None) As String
        Try
            Select Case ConnectionType
                Case EnumConnectionType.Oracle
                    CommandString = Regex.Replace(CommandString.Replace("[", String.Empty).Replace("]", String.Empty), "\bAS\b", String.Empty)
                Case EnumConnectionType.DB2, EnumConnectionType.MySQL
                    CommandString = CommandString.Replace("[", String.Empty).Replace("]", String.Empty)
                Case EnumConnectionType.Access
                    CommandString = CorrectLikeString(CommandString, ConnectionType)
                    CommandString = CommandString.Replace("CONVERT(INTEGER,", "VAL(")
                    CommandString = CommandString.Replace("CONVERT(FLOAT,", "VAL(")
                    CommandString = CommandString.Replace("SUBSTRING(", "MID(")
                Case EnumConnectionType.SQL
                    CommandString = CorrectLikeString(CommandString, ConnectionType)
                    CommandString = CommandString.Replace("VAL(", "CONVERT(INTEGER,")
                    CommandString = CommandString.Replace("MID(", "SUBSTRING(")
            End Select

            Return CommandString
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, ConnectionType.ToString & ": " & CommandString, Not DBQuiet, "ERROR.LOG", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts wildcard characters inside the first quoted literal after each LIKE: * becomes %, ?
    ''' becomes _ and # becomes [0-9]. The text is split at each LIKE regardless of case, each piece
    ''' is trimmed, and the pieces are rejoined with single spaces, which normalizes the spacing
    ''' around LIKE. Example: "WHERE Name LIKE 'A*'" becomes "WHERE Name LIKE 'A%'". Text without
    ''' LIKE is returned untouched.
    ''' </summary>
    Private Shared Function CorrectLikeString(ByVal CommandString As String, Optional ByVal ConnectionType As EnumConnectionType = EnumConnectionType.None) As String
        Try
            If CommandString.ToUpper.IndexOf("LIKE") >= 0 Then
                Dim NewCommand As String = String.Empty
                Dim StringList As New List(Of String)
                Dim StringSwitch As Boolean = False
                Dim Check As String

                ' Each pass moves the text up to and including the next LIKE into StringList.
                ' After the loop, every element but the last ends with LIKE, and the last holds
                ' the remainder.
                Do While CommandString.ToUpper.IndexOf("LIKE") >= 0
                    StringList.Add(CommandString.Substring(0, CommandString.ToUpper.IndexOf("LIKE") + 4).Trim)
                    CommandString = CommandString.Substring(CommandString.ToUpper.IndexOf("LIKE") + 4).Trim
                Loop

                StringList.Add(CommandString)

                Select Case ConnectionType
                    Case EnumConnectionType.Access
                        For iLike As Integer = 1 To StringList.Count - 1
                            If StringList(iLike - 1).ToUpper.EndsWith("LIKE") Then
                                NewCommand = String.Empty
                                StringSwitch = False
                                ' StringSwitch marks being inside the quoted literal. At the
                                ' closing quote the rest of the piece is appended in one go and
                                ' scanning stops, so only the first literal of each piece is
                                ' converted; characters outside it are copied as they are.
                                For iChar As Integer = 0 To StringList(iLike).Length - 1
                                    If StringList(iLike).Substring(iChar, 1) = "'" Then
                                        If StringSwitch Then
                                            NewCommand &= StringList(iLike).Substring(iChar)
                                            Exit For
                                        Else
                                            StringSwitch = True
                                            NewCommand &= StringList(iLike).Substring(iChar, 1)
                                        End If
                                    Else
                                        If StringSwitch Then
                                            Check = StringList(iLike).Substring(iChar, 1)
                                            If Check = "*" Then
                                                NewCommand &= "%"
                                            ElseIf Check = "?" Then
                                                NewCommand &= "_"
                                            ElseIf Check = "#" Then
                                                NewCommand &= "[0-9]"
                                            Else
                                                NewCommand &= StringList(iLike).Substring(iChar, 1)
                                            End If
                                        Else
                                            NewCommand &= StringList(iLike).Substring(iChar, 1)
                                        End If
                                    End If
                                Next
                                StringList(iLike) = NewCommand
                            End If
                        Next
                        NewCommand = String.Empty
                        For i As Integer = 0 To StringList.Count - 1
                            NewCommand &= StringList(i) & " "
                        Next
                    ' The SQL branch performs the same conversion as the Access branch.
                    Case EnumConnectionType.SQL
                        For iLike As Integer = 1 To StringList.Count - 1
                            If StringList(iLike - 1).ToUpper.EndsWith("LIKE") Then
                                NewCommand = String.Empty
                                StringSwitch = False
                                For iChar As Integer = 0 To StringList(iLike).Length - 1
                                    If StringList(iLike).Substring(iChar, 1) = "'" Then
                                        If StringSwitch Then
                                            NewCommand &= StringList(iLike).Substring(iChar)
                                            Exit For
                                        Else
                                            StringSwitch = True
                                            NewCommand &= StringList(iLike).Substring(iChar, 1)
                                        End If
                                    Else
                                        If StringSwitch Then
                                            Check = StringList(iLike).Substring(iChar, 1)
                                            If Check = "*" Then
                                                NewCommand &= "%"
                                            ElseIf Check = "?" Then
                                                NewCommand &= "_"
                                            ElseIf Check = "#" Then
                                                NewCommand &= "[0-9]"
                                            Else
                                                NewCommand &= StringList(iLike).Substring(iChar, 1)
                                            End If
                                        Else
                                            NewCommand &= StringList(iLike).Substring(iChar, 1)
                                        End If
                                    End If
                                Next
                                StringList(iLike) = NewCommand
                            End If
                        Next
                        NewCommand = String.Empty
                        For i As Integer = 0 To StringList.Count - 1
                            NewCommand &= StringList(i) & " "
                        Next
                    Case Else
                        NewCommand = CommandString
                End Select

                Return NewCommand.Trim
            Else
                Return CommandString
            End If
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, ConnectionType.ToString & ": " & CommandString, Not DBQuiet, "ERROR.LOG", False)
            Return String.Empty
        End Try
    End Function

#Region "DBDate/DBDateTime"

    ''' <summary>
    ''' Renders a date, shifted by DeltaDays and cut to midnight, as a literal for the given
    ''' dialect. SQL gets 'yyyyMMdd', Access #y/m/d# without zero padding, Oracle
    ''' TIMESTAMP'yyyy-MM-dd HH:mm:ss' with a zero time, DB2 'yyyy-MM-dd-HH.mm.ss', and
    ''' Sybase_Windows and MySQL 'yyyy-MM-dd'. None returns the culture's short date string without
    ''' quotes. Example: DeltaDays -1 gives the previous day at 00:00.
    ''' </summary>
    Shared Function DBDate(ByVal vbDate As Date, Optional ByVal DBType As EnumConnectionType = EnumConnectionType.SQL, Optional ByVal DeltaDays As Integer = 0) As String
        Try
            vbDate = vbDate.AddDays(DeltaDays)
            vbDate = vbDate.Date

            Select Case DBType
                Case EnumConnectionType.SQL
                    Return "'" & vbDate.ToString("yyyyMMdd") & "'"
                Case EnumConnectionType.Access
                    Return "#" & vbDate.Year.ToString & "/" & vbDate.Month.ToString & "/" & vbDate.Day.ToString & "#"
                Case EnumConnectionType.Oracle
                    Return "TIMESTAMP'" & Format(vbDate, "yyyy-MM-dd HH:mm:ss") & "'"
                Case EnumConnectionType.DB2
                    Return "'" & Format(vbDate, "yyyy-MM-dd-HH.mm.ss") & "'"
                Case EnumConnectionType.Sybase_Windows, EnumConnectionType.MySQL
                    Return "'" & Format(vbDate, "yyyy-MM-dd") & "'"
                Case Else
                    Return vbDate.ToShortDateString
            End Select
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, vbDate.ToString & ", " & DBType.ToString & ", " & DeltaDays.ToString, Not DBQuiet, "ERROR.LOG", False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same dialect table including the time. Minutes are added first and the time is kept, e.g.
    ''' 'yyyyMMdd HH:mm:ss' for SQL, and DB2 uses dots as time separators. The fallback for None
    ''' still returns only the short date, without the time.
    ''' </summary>
    Shared Function DBDateTime(ByVal vbDate As Date, Optional ByVal DBType As EnumConnectionType = EnumConnectionType.SQL, Optional ByVal DeltaMinutes As Integer = 0) As String
        Try
            vbDate = vbDate.AddMinutes(DeltaMinutes)
            Select Case DBType
                Case EnumConnectionType.SQL
                    Return "'" & vbDate.ToString("yyyyMMdd HH:mm:ss") & "'"
                Case EnumConnectionType.Access
                    Return "#" & vbDate.Year.ToString & "/" & vbDate.Month.ToString & "/" & vbDate.Day.ToString & " " & vbDate.ToString("HH:mm:ss") & "#"
                Case EnumConnectionType.Oracle
                    Return "TIMESTAMP'" & Format(vbDate, "yyyy-MM-dd HH:mm:ss") & "'"
                Case EnumConnectionType.DB2
                    Return "'" & Format(vbDate, "yyyy-MM-dd-HH.mm.ss") & "'"
                Case EnumConnectionType.Sybase_Windows, EnumConnectionType.MySQL
                    Return "'" & Format(vbDate, "yyyy-MM-dd HH:mm:ss") & "'"
                Case Else
                    Return vbDate.ToShortDateString
            End Select
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, vbDate.ToString & ", " & DBType.ToString & ", " & DeltaMinutes.ToString, Not DBQuiet, "ERROR.LOG", False)
            Return Nothing
        End Try
    End Function

#End Region

#End Region

#Region "DBValue"

    ''' <summary>
    ''' Joins the parameters' values as text with ", " between them; NINS turns Nothing and DBNull
    ''' into empty strings. WithPrefix keeps the leading ", ". A Nothing list returns "". The result
    ''' is accumulated in the function name, which acts as the return variable.
    ''' </summary>
    Shared Function DBValues(ByRef DBArrayList As ArrayList, Optional ByVal WithPrefix As Boolean = False) As String
        Try
            DBValues = String.Empty
            If Not DBArrayList Is Nothing Then
                For ParNum As Integer = 0 To DBArrayList.Count - 1
                    Dim DBParameterItem As IDbDataParameter = DBArrayList(ParNum)
                    DBValues &= ", " & NINS(DBParameterItem.Value)
                Next
                If Not WithPrefix Then
                    If DBValues.Length > 2 Then DBValues = DBValues.Substring(2)
                End If
            Else
                DBValues = String.Empty
                Exit Function
            End If
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, CStr(Not DBQuiet), True, "ERROR.LOG", False)
            Return Nothing
        End Try
    End Function

    Private Shared Function DBValue(ByVal Value As Object) As String
        Return NINS(Value)
    End Function

    Private Shared Function MakeBrackets(ByVal ParameterName As String) As String
        Try
            If String.IsNullOrEmpty(ParameterName) Then
                Return ParameterName
            End If

            ParameterName = ParameterName.Trim

            If Not ParameterName.StartsWith("[") Then
                ParameterName = "[" & ParameterName
            End If

            If Not ParameterName.EndsWith("]") Then
                ParameterName = ParameterName & "]"
            End If

            Return ParameterName
        Catch ex As Exception
            Return ParameterName
        End Try
    End Function

    ''' <summary>
    ''' Masks the value of every Pwd= or Password= key, ignoring case, up to the next semicolon
    ''' while keeping the key. Example: "User Id=u;Password=p" becomes "User Id=u;Password=***". A
    ''' Nothing string becomes "".
    ''' </summary>
    Private Shared Function HidePassword(ByVal ConnectionString As String) As String
        Return Regex.Replace(NINS(ConnectionString), "((?:Pwd|Password)\s*=)[^;]*", "$1***", RegexOptions.IgnoreCase)
    End Function

#End Region

    ''' <summary>
    ''' NewID on the shared DB connection.
    ''' </summary>
    Shared Function NewID(ByVal Table As String, Optional ByVal Column As String = "ID") As Integer
        Return NewID(DB, Table, Column)
    End Function

    ''' <summary>
    ''' Computes the next key for Column in Table by reading every row and taking the largest
    ''' numeric value plus one. Example: values 3, 7 and "x" give 8; an empty table gives 1; a
    ''' failed read gives 0 and an exception -1. Brackets in the names are stripped and re-added.
    ''' DBRead removes them again for DB2, Oracle and MySQL, and for Oracle also drops the AS,
    ''' leaving the alias as a bare name.
    ''' </summary>
    Shared Function NewID(ByRef DBConnection As System.Data.IDbConnection, ByVal Table As String, Optional ByVal Column As String = "ID") As Integer
        Try
            Dim DBMeineRow As DataTable = New DataTable
            Dim MaxID As Integer = 0

            If DBRead(DBConnection, DBMeineRow, "SELECT [" & Column.Replace("[", "").Replace("]", "").Trim & "] AS MeineID FROM [" & Table.Replace("[", "").Replace("]", "").Trim & "]") Then
                If DBMeineRow.Rows.Count > 0 Then
                    For iRow As Integer = 0 To DBMeineRow.Rows.Count - 1
                        ' Only numeric values count. Since MaxID starts at 0, a column holding
                        ' only zero or negative numbers still yields 1.
                        If IsNumeric(DBMeineRow.Rows(iRow).Item("MeineID")) AndAlso NINI(DBMeineRow.Rows(iRow).Item("MeineID")) > MaxID Then MaxID = NINI(DBMeineRow.Rows(iRow).Item("MeineID"))
                    Next
                    Return MaxID + 1
                Else
                    Return 1
                End If
            Else
                Return 0
            End If
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, NINS(Table) & "/" & NINS(Column), Not DBQuiet, "ERROR.LOG", False)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' When Debug is True, passes FileIO.FileWrite one line for Debug.Log in the application's
    ''' startup folder, prefixed with the current time and the user, machine and operating system
    ''' from Functions.getSystemInformation. A failure is passed to WriteErrorLog with its third
    ''' argument False, whatever DBQuiet says.
    ''' </summary>
    Private Shared Sub WriteDebug(ByVal Text As String)
        Try
            If Debug Then
                Dim loSystem As Functions.MySystem = Functions.getSystemInformation()
                Dim msgOut As String = "[" & Now.ToString & "] " & loSystem.UserName & "@" & loSystem.Machine.Name & " " & loSystem.OperationSystem.Name & " " & loSystem.OperationSystem.Version & ": " & Text
                FileIO.FileWrite(Application.StartupPath & "\Debug.Log", msgOut, False, FileIO.TextEncodings._Default)
            End If
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, False, "ERROR.LOG", False)
        End Try
    End Sub
End Class
