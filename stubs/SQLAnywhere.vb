' A stand-in for the SQL Anywhere ADO.NET provider (iAnywhere.Data.SQLAnywhere), not the provider itself.
' No registry serves that provider and no SQL Anywhere server can be had here, so it holds only the members
' that Universal4's Database calls and hands them on to MariaDB through ODBC (driver "MariaDB Unicode"):
' a connection opens the server HOST, database DBN, user UID and password PWD of its connection string (ENG
' has no counterpart) with the session's sql_mode MSSQL, so [names] work; commands run there with their
' parameters for the ? placeholders, and GetSchema answers from information_schema.

Public Enum SADbType
    VarChar
    NVarChar
    [Integer]
    [Double]
    DateTime
    Bit
End Enum

Public Class SAConnection
    Implements IDbConnection

    Public Sub New(ByVal ConnectionString As String)
        Me.ConnectionString = ConnectionString
    End Sub

    Public Property ConnectionString As String Implements IDbConnection.ConnectionString

    Public ReadOnly Property ConnectionTimeout As Integer Implements IDbConnection.ConnectionTimeout
        Get
            Return 15
        End Get
    End Property

    Public ReadOnly Property Database As String Implements IDbConnection.Database
        Get
            ' The real SQL Anywhere provider's SAConnection reports the current database's name
            ' here; this stub always returns an empty string.
            Return String.Empty
        End Get
    End Property

    ''' <summary>The MariaDB connection that this one hands on to, from its last Open.</summary>
    Friend Inner As OdbcConnection

    Public ReadOnly Property State As ConnectionState Implements IDbConnection.State
        Get
            Return If(Inner Is Nothing, ConnectionState.Closed, Inner.State)
        End Get
    End Property

    Private Function Part(ByVal Name As String) As String
        Return Text.RegularExpressions.Regex.Match(ConnectionString, "\b" & Name & "=([^;]*)").Groups(1).Value
    End Function

    Public Sub Open() Implements IDbConnection.Open
        Inner = New OdbcConnection("Driver={MariaDB Unicode};Server=" & Part("HOST").TrimEnd(")"c) & ";Database=" & Part("DBN") & ";UID=" & Part("UID") & ";PWD=" & Part("PWD"))
        Inner.Open()
        Using Command As New OdbcCommand("SET SESSION sql_mode='MSSQL'", Inner)
            Command.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Close() Implements IDbConnection.Close
        If Inner IsNot Nothing Then Inner.Close()
    End Sub

    ''' <summary>
    ''' "Tables" with restriction 3 "TABLE" or "VIEW": the connected database's tables or views.
    ''' "Columns" with restriction 2 a table name: its columns, DATA_TYPE as the SADbType that fits.
    ''' </summary>
    Public Function GetSchema(ByVal CollectionName As String, ByVal Restrictions As String()) As DataTable
        Dim Schema As New DataTable(CollectionName)
        Dim Command As New OdbcCommand With {.Connection = Inner}
        Select Case CollectionName
            Case "Tables"
                Schema.Columns.Add("TABLE_NAME")
                Schema.Columns.Add("TABLE_TYPE")
                Schema.Columns.Add("DATE_CREATED", GetType(DateTime))
                Command.CommandText = "SELECT TABLE_NAME, IF(TABLE_TYPE='VIEW','VIEW','TABLE') AS TYPE, CREATE_TIME FROM information_schema.TABLES WHERE TABLE_SCHEMA=DATABASE() AND IF(TABLE_TYPE='VIEW','VIEW','TABLE')=? ORDER BY TABLE_NAME"
                ' Only Restrictions(3) is read for "Tables", and only Restrictions(2) for
                ' "Columns"; the real provider filters on every restriction it is given.
                Command.Parameters.AddWithValue("@TABLE_TYPE", Restrictions(3))
            Case "Columns"
                Schema.Columns.Add("COLUMN_NAME")
                Schema.Columns.Add("IS_NULLABLE", GetType(Boolean))
                Schema.Columns.Add("DATA_TYPE", GetType(Integer))
                Schema.Columns.Add("CHARACTER_MAXIMUM_LENGTH", GetType(Long))
                Command.CommandText = "SELECT COLUMN_NAME, IS_NULLABLE, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH FROM information_schema.COLUMNS WHERE TABLE_SCHEMA=DATABASE() AND TABLE_NAME=? ORDER BY ORDINAL_POSITION"
                Command.Parameters.AddWithValue("@TABLE_NAME", Restrictions(2))
            Case Else
                ' The real provider answers further collections as well, such as
                ' "MetaDataCollections"; this stub throws for anything but "Tables" and "Columns".
                Throw New NotSupportedException("Schema collection " & CollectionName & " is not in this stand-in.")
        End Select
        Using Command
            Using Reader As OdbcDataReader = Command.ExecuteReader()
                While Reader.Read()
                    If CollectionName = "Tables" Then
                        Schema.Rows.Add(Reader(0), Reader(1), Reader(2))
                    Else
                        Schema.Rows.Add(Reader(0), CStr(Reader(1)) = "YES", SADbTypeOf(CStr(Reader(2))), Reader(3))
                    End If
                End While
            End Using
        End Using
        Return Schema
    End Function

    ''' <summary>The SADbType that fits a MariaDB column type; character, text and other types read as VarChar.</summary>
    Private Shared Function SADbTypeOf(ByVal MariaDBType As String) As SADbType
        Select Case MariaDBType.ToLower
            Case "tinyint", "smallint", "mediumint", "int", "bigint"
                Return SADbType.Integer
            Case "float", "double", "decimal"
                Return SADbType.Double
            Case "date", "time", "datetime", "timestamp", "year"
                Return SADbType.DateTime
            Case "bit"
                Return SADbType.Bit
            Case Else
                Return SADbType.VarChar
        End Select
    End Function

    Public Function BeginTransaction() As IDbTransaction Implements IDbConnection.BeginTransaction
        Return BeginTransaction(IsolationLevel.Unspecified)
    End Function

    Public Function BeginTransaction(ByVal Level As IsolationLevel) As IDbTransaction Implements IDbConnection.BeginTransaction
        ' Both overloads throw here, while the real SAConnection starts an SATransaction.
        Throw New NotSupportedException()
    End Function

    Public Sub ChangeDatabase(ByVal DatabaseName As String) Implements IDbConnection.ChangeDatabase
        Throw New NotSupportedException()
    End Sub

    Public Function CreateCommand() As IDbCommand Implements IDbConnection.CreateCommand
        Return New SACommand With {.Connection = Me}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub
End Class

Public Class SAParameterCollection
    Inherits ArrayList
    Implements IDataParameterCollection

    Default Public Overloads Property Item(ByVal ParameterName As String) As Object Implements IDataParameterCollection.Item
        Get
            Return Me(IndexOf(ParameterName))
        End Get
        Set(ByVal value As Object)
            Me(IndexOf(ParameterName)) = value
        End Set
    End Property

    Public Overloads Function Contains(ByVal ParameterName As String) As Boolean Implements IDataParameterCollection.Contains
        Return IndexOf(ParameterName) >= 0
    End Function

    Public Overloads Function IndexOf(ByVal ParameterName As String) As Integer Implements IDataParameterCollection.IndexOf
        For i As Integer = 0 To Count - 1
            If CType(Me(i), IDataParameter).ParameterName = ParameterName Then Return i
        Next
        Return -1
    End Function

    Public Overloads Sub RemoveAt(ByVal ParameterName As String) Implements IDataParameterCollection.RemoveAt
        RemoveAt(IndexOf(ParameterName))
    End Sub
End Class

Public Class SACommand
    Implements IDbCommand

    Public Property CommandText As String Implements IDbCommand.CommandText
    Public Property CommandTimeout As Integer = 30 Implements IDbCommand.CommandTimeout
    Public Property CommandType As CommandType = CommandType.Text Implements IDbCommand.CommandType
    Public Property Connection As IDbConnection Implements IDbCommand.Connection
    Public Property Transaction As IDbTransaction Implements IDbCommand.Transaction
    Public Property UpdatedRowSource As UpdateRowSource = UpdateRowSource.Both Implements IDbCommand.UpdatedRowSource
    Public ReadOnly Property Parameters As IDataParameterCollection = New SAParameterCollection Implements IDbCommand.Parameters

    Public Function CreateParameter() As IDbDataParameter Implements IDbCommand.CreateParameter
        Return New SAParameter
    End Function

    Private Sub CheckOpen()
        If Connection Is Nothing OrElse Connection.State <> ConnectionState.Open Then Throw New InvalidOperationException("The connection is not open.")
    End Sub

    ''' <summary>This command's text on the connection's MariaDB connection, its parameters in order for the ? placeholders.</summary>
    Private Function OnServer() As OdbcCommand
        CheckOpen()
        Dim Command As New OdbcCommand(CommandText, CType(Connection, SAConnection).Inner) With {.CommandTimeout = CommandTimeout}
        For Each Parameter As SAParameter In Parameters
            Command.Parameters.Add(New OdbcParameter(Parameter.ParameterName, Parameter.Value) With {.DbType = Parameter.DbType, .Size = Parameter.Size})
        Next
        Return Command
    End Function

    Public Function ExecuteNonQuery() As Integer Implements IDbCommand.ExecuteNonQuery
        Using Command As OdbcCommand = OnServer()
            Return Command.ExecuteNonQuery()
        End Using
    End Function

    Public Function ExecuteReader() As IDataReader Implements IDbCommand.ExecuteReader
        Return ExecuteReader(CommandBehavior.Default)
    End Function

    Public Function ExecuteReader(ByVal Behavior As CommandBehavior) As IDataReader Implements IDbCommand.ExecuteReader
        Return OnServer().ExecuteReader(Behavior)
    End Function

    Public Function ExecuteScalar() As Object Implements IDbCommand.ExecuteScalar
        Using Command As OdbcCommand = OnServer()
            Return Command.ExecuteScalar()
        End Using
    End Function

    Public Sub Prepare() Implements IDbCommand.Prepare
        CheckOpen()
    End Sub

    ''' <summary>
    ''' The real SACommand tries to cancel a running command; in this stub Cancel does nothing.
    ''' </summary>
    Public Sub Cancel() Implements IDbCommand.Cancel
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class SADataAdapter
    Implements IDbDataAdapter

    Public Property SelectCommand As IDbCommand Implements IDbDataAdapter.SelectCommand
    Public Property InsertCommand As IDbCommand Implements IDbDataAdapter.InsertCommand
    Public Property UpdateCommand As IDbCommand Implements IDbDataAdapter.UpdateCommand
    Public Property DeleteCommand As IDbCommand Implements IDbDataAdapter.DeleteCommand
    Public Property MissingMappingAction As MissingMappingAction = MissingMappingAction.Passthrough Implements IDataAdapter.MissingMappingAction
    Public Property MissingSchemaAction As MissingSchemaAction = MissingSchemaAction.Add Implements IDataAdapter.MissingSchemaAction
    Public ReadOnly Property TableMappings As ITableMappingCollection = New Common.DataTableMappingCollection Implements IDataAdapter.TableMappings

    Public Function Fill(ByVal DataSet As DataSet) As Integer Implements IDataAdapter.Fill
        ' Tables.Add() with no name gives the table the DataSet's default name, and TableMappings
        ' is never applied; the real adapter's Fill names its first table "Table" and maps it
        ' through TableMappings.
        Dim Table As DataTable = DataSet.Tables.Add()
        Using Reader As IDataReader = SelectCommand.ExecuteReader()
            Table.Load(Reader)
        End Using
        Return Table.Rows.Count
    End Function

    Public Function FillSchema(ByVal DataSet As DataSet, ByVal SchemaType As SchemaType) As DataTable() Implements IDataAdapter.FillSchema
        Throw New NotSupportedException()
    End Function

    Public Function GetFillParameters() As IDataParameter() Implements IDataAdapter.GetFillParameters
        Return SelectCommand.Parameters.Cast(Of IDataParameter)().ToArray()
    End Function

    Public Function Update(ByVal DataSet As DataSet) As Integer Implements IDataAdapter.Update
        ' The real SADataAdapter writes a DataSet's changed rows back through the insert, update
        ' and delete commands; this stub throws instead.
        Throw New NotSupportedException()
    End Function
End Class

Public Class SAParameter
    Implements IDbDataParameter

    Private _DbType As DbType = DbType.String

    Public Property SADbType As SADbType = SADbType.NVarChar
    Public Property ParameterName As String Implements IDataParameter.ParameterName
    Public Property Value As Object Implements IDataParameter.Value
    Public Property Size As Integer Implements IDbDataParameter.Size
    Public Property Precision As Byte Implements IDbDataParameter.Precision
    Public Property Scale As Byte Implements IDbDataParameter.Scale
    Public Property Direction As ParameterDirection = ParameterDirection.Input Implements IDataParameter.Direction
    Public Property SourceColumn As String Implements IDataParameter.SourceColumn
    Public Property SourceVersion As DataRowVersion = DataRowVersion.Current Implements IDataParameter.SourceVersion

    Public ReadOnly Property IsNullable As Boolean Implements IDataParameter.IsNullable
        Get
            Return True
        End Get
    End Property

    ''' <summary>Setting DbType sets the SADbType that follows from it.</summary>
    Public Property DbType As DbType Implements IDataParameter.DbType
        Get
            Return _DbType
        End Get
        Set(ByVal value As DbType)
            Select Case value
                Case DbType.AnsiString, DbType.AnsiStringFixedLength
                    SADbType = SADbType.VarChar
                Case DbType.String, DbType.StringFixedLength
                    SADbType = SADbType.NVarChar
                Case DbType.Int16, DbType.Int32, DbType.Byte
                    SADbType = SADbType.Integer
                Case DbType.Double, DbType.Single, DbType.Decimal
                    SADbType = SADbType.Double
                Case DbType.Date, DbType.DateTime, DbType.Time
                    SADbType = SADbType.DateTime
                Case DbType.Boolean
                    SADbType = SADbType.Bit
                Case Else
                    ' Types outside the cases above throw here; the real SAParameter also maps
                    ' further DbType values, such as Int64 and Guid.
                    Throw New NotSupportedException("DbType " & value.ToString & " has no SADbType in this stand-in.")
            End Select
            _DbType = value
        End Set
    End Property
End Class
