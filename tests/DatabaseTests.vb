Imports System.Data.Odbc
Imports System.IO
Imports Universal4
Imports Universal4.Database

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Database's MySQL branch, and its SQL Anywhere branch through the stand-in, against the MariaDB
''' database that test.sh starts, on the server that U4_DB_SERVER names (localhost by default).
''' </summary>
Public Class DatabaseTests

    ''' <summary>
    ''' The two-argument If yields the environment variable whenever it is set and "localhost" only
    ''' when it is Nothing.
    ''' </summary>
    Private Shared ReadOnly Server As String = If(Environment.GetEnvironmentVariable("U4_DB_SERVER"), "localhost")

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so this runs before every test: it reconnects
    ''' over MySQL and recreates Kunde with the single row ID 1, Anna, 10. Tests that switch to the
    ''' SQL Anywhere branch, close the connection or add rows therefore leave no trace for the next
    ''' test. The tests must run one at a time because they share the global DB connection and the
    ''' same tables.
    ''' </summary>
    Public Sub New()
        DBQuiet = True
        Assert.Equal(EnumConnectionType.MySQL, DBSConnect(Server, "universal4", "u4", "u4pass", EnumConnectionType.MySQL))
        DBSExecute("DROP TABLE IF EXISTS Kunde")
        DBSExecute("CREATE TABLE Kunde (ID INT, Name VARCHAR(50), Betrag DOUBLE)")
        ' DBSInsert returns its outcome as a string, here "1" for the single row written.
        Assert.Equal("1", DBSInsert("Kunde", Kunde(1, "Anna", 10)))
    End Sub

    ''' <summary>
    ''' Parameters are added in column order ID, Name, Betrag, and ParameterListsAndUpdateByName
    ''' expects every list it builds in that order.
    ''' </summary>
    Private Shared Function Kunde(ByVal ID As Integer, ByVal Name As String, ByVal Betrag As Double) As ArrayList
        Dim List As New ArrayList
        DBParameterAdd(DB, List, ID, "ID", DbType.Int32)
        DBParameterAdd(DB, List, Name, "Name", DbType.String, 50)
        DBParameterAdd(DB, List, Betrag, "Betrag", DbType.Double)
        Return List
    End Function

    ''' <summary>
    ''' Wraps a single parameter, for use either as the value of one ? placeholder or as a
    ''' one-column update.
    ''' </summary>
    Private Shared Function One(ByVal Name As String, ByVal Value As Object, ByVal Type As DbType) As ArrayList
        Dim List As New ArrayList
        DBParameterAdd(DB, List, Value, Name, Type)
        Return List
    End Function

    ''' <summary>
    ''' Debug.Log and ERROR.LOG are expected in Application.StartupPath, beside the program.
    ''' </summary>
    Private Shared Function LogFile(ByVal Name As String) As String
        Return Path.Combine(Application.StartupPath, Name)
    End Function

    <Fact>
    Public Sub ConnectKeepsParametersChecksOpensAndCloses()
        Assert.Equal("u4", DBSConnectionParameter.User)
        Assert.Equal(EnumConnectionType.MySQL, DBSConnectionParameter.Type)
        ' The stored parameters must hold the very connection object that DB holds, not a copy.
        Assert.Same(DB, DBSConnectionParameter.Connection)
        ' The newest entry of DBConnectionParameter belongs to the connect call made in the
        ' constructor.
        Dim Added As DBConnectionParameterData = DBConnectionParameter(DBConnectionParameter.Count - 1)
        Assert.Equal("universal4", Added.Database)
        Assert.Equal(EnumConnectionType.MySQL, Added.Type)
        Assert.True(DBSConnectionCheck())
        Assert.True(DBSConnectionOpen())
        Assert.Equal(ConnectionState.Open, DB.State)
        Assert.True(DBSConnectionClose())
        Assert.Equal(ConnectionState.Closed, DB.State)

        ' A failed connect returns None and also resets the type stored in DBSConnectionParameter
        ' to None.
        Assert.Equal(EnumConnectionType.None, DBSConnect(Server, "universal4", "u4", "wrong", EnumConnectionType.MySQL))
        Assert.Equal(EnumConnectionType.None, DBSConnectionParameter.Type)
    End Sub

    <Fact>
    Public Sub ConnectOracleGivesNoneHereAndSqlAnywhereChecksItsPassword()
        Dim Oracle As IDbConnection = Nothing
        ' No Oracle server is available here, so this connect returns None.
        Assert.Equal(EnumConnectionType.None, DBConnect(Oracle, "localhost", "XE", "u", "p", EnumConnectionType.Oracle))
        Assert.Equal(EnumConnectionType.None, DBSConnect(Server, "probe", "universal4", "u4", "wrong"))
        Assert.Equal(EnumConnectionType.Sybase_Windows, DBSConnect(Server, "probe", "universal4", "u4", "u4pass"))
        Dim Target As IDbConnection = Nothing
        ' DBSClone reports the type of the connection it copies.
        Assert.Equal(EnumConnectionType.Sybase_Windows, DBSClone(Target))
    End Sub

    <Fact>
    Public Sub SqlAnywhereWritesAndReadsBracketedNames()
        ' This replaces the global connection for the rest of the test, and the next test's
        ' constructor goes back to MySQL.
        DBSConnect(Server, "probe", "universal4", "u4", "u4pass")
        DBSExecute("DROP TABLE IF EXISTS [Lager]")
        DBSExecute("CREATE TABLE [Lager] ([ID] INT, [Name] VARCHAR(50))")
        Dim Row As New ArrayList
        DBParameterAdd(DB, Row, 1, "ID", DbType.Int32)
        DBParameterAdd(DB, Row, "Anna", "Name", DbType.String, 50)
        Assert.Equal("1", DBSInsert("Lager", Row, True))
        ' DBParameterUpdate changes values in the same list by name, so the second insert writes
        ' ID 2, Bert.
        DBParameterUpdate(Row, 2, "ID")
        DBParameterUpdate(Row, "Bert", "Name")
        Assert.Equal("1", DBSInsert("Lager", Row, True))

        Dim Table As DataTable = Nothing
        Assert.True(DBSRead(Table, "SELECT [Name] FROM [Lager] WHERE [ID]=?", One("ID", 2, DbType.Int32)))
        Assert.Equal("Bert", Table.Rows(0)("Name"))
        ' NewID is one more than the largest ID: rows 1 and 2 give 3.
        Assert.Equal(3, NewID("Lager"))
    End Sub

    <Fact>
    Public Sub SqlAnywhereListsTablesViewsAndColumns()
        DBSConnect(Server, "probe", "universal4", "u4", "u4pass")
        ' Kunde still exists from the constructor's MySQL connection, so the SQL Anywhere branch
        ' sees the same table.
        DBSExecute("CREATE OR REPLACE VIEW [KundeSicht] AS SELECT [Name] FROM [Kunde]")
        Dim Tables As DataTable = DBSTables()
        Assert.Equal("TABLE", Tables.Select("TABLE_NAME='Kunde'")(0)("TABLE_TYPE"))
        Assert.IsType(Of Date)(Tables.Select("TABLE_NAME='Kunde'")(0)("DATE_CREATED"))
        Assert.Equal("VIEW", Tables.Select("TABLE_NAME='KundeSicht'")(0)("TABLE_TYPE"))

        Dim Columns As DataTable = DBSColumns("Kunde")
        Assert.Equal({"ID", "Name", "Betrag"}, Columns.Rows.Cast(Of DataRow).Select(Function(Column) Column("COLUMN_NAME")))
        Assert.Equal({"Integer", "VarChar", "Double"}, Columns.Rows.Cast(Of DataRow).Select(Function(Column) Column("DATA_TYPE_NAME")))
        ' 50L, because the stub stores CHARACTER_MAXIMUM_LENGTH as Long, taken from VARCHAR(50).
        Assert.Equal(50L, Columns.Rows(1)("CHARACTER_MAXIMUM_LENGTH"))
        Assert.True(CBool(Columns.Rows(1)("IS_NULLABLE")))
    End Sub

    <Fact>
    Public Sub CloneOfAUserWithoutPassword()
        ' The user u4nopw must exist on the server with an empty password. The clone must be a new
        ' OdbcConnection, separate from DB.
        Assert.Equal(EnumConnectionType.MySQL, DBSConnect(Server, "universal4", "u4nopw", "", EnumConnectionType.MySQL))
        Dim Target As IDbConnection = Nothing
        Assert.Equal(EnumConnectionType.MySQL, DBSClone(Target))
        Assert.IsType(Of OdbcConnection)(Target)
        Assert.NotSame(DB, Target)
    End Sub

    <Fact>
    Public Sub TableCheckFindsColumnsThatExist()
        Assert.True(DBSTableCheck("Kunde", "Name"))
        ' An unknown column gives False rather than an error.
        Assert.False(DBSTableCheck("Kunde", "Nope"))
    End Sub

    <Fact>
    Public Sub ReadIntoTableAndReaderWithParameter()
        Dim Table As DataTable = Nothing
        Dim ID As ArrayList = One("ID", 1, DbType.Int32)
        Assert.True(DBSRead(Table, "SELECT * FROM Kunde WHERE ID=?", ID))
        Assert.Equal("Anna", Table.Rows(0)("Name"))

        Dim Reader As IDataReader = Nothing
        Assert.True(DBSRead(Reader, "SELECT Name FROM Kunde WHERE ID=?", ID))
        Assert.True(Reader.Read())
        Assert.Equal("Anna", Reader("Name"))
        Reader.Close()
        ' The parameter list can be reused after the reader is closed, and reading into a table
        ' works again.
        Assert.True(DBSRead(Table, "SELECT * FROM Kunde WHERE ID=?", ID))
    End Sub

    <Fact>
    Public Sub GetValueAndValuesWithAndWithoutConstraint()
        DBSInsert("Kunde", Kunde(2, "Bert", 20))
        ' The constraint is accepted both with and without a leading WHERE. Without any
        ' constraint, Anna is expected, since she was inserted first.
        Assert.Equal("Bert", DBSGetValue("Kunde", "Name", "ID=2"))
        Assert.Equal("Anna", DBSGetValue("Kunde", "Name", "WHERE ID=1"))
        Assert.Equal("Anna", DBSGetValue("Kunde", "Name"))
        Assert.Equal(New ArrayList From {"Anna", "Bert"}, DBSGetValues("Kunde", "Name"))
        Assert.Equal(New ArrayList From {"Bert"}, DBSGetValues("Kunde", "Name", "ID>1"))
    End Sub

    <Fact>
    Public Sub ExecuteWithParametersAndConstraintsAndCommandSet()
        ' Betrag is passed first and ID last, with two optional arguments skipped between them,
        ' matching the order of the ? placeholders. The return value is the count of affected
        ' rows.
        Assert.Equal(1, DBSExecute("UPDATE Kunde SET Betrag=? WHERE ID=?", One("Betrag", 99, DbType.Double), , , One("ID", 1, DbType.Int32)))
        Assert.Equal(99.0, DBSGetValue("Kunde", "Betrag", "ID=1"))

        Dim Command As IDbCommand = New OdbcCommand
        ' DBSCommandSet fills a fresh command with the text and the current connection. The count
        ' is 1 because the constructor reset the table.
        Assert.True(DBSCommandSet(Command, "SELECT COUNT(*) FROM Kunde"))
        Assert.Equal(1L, Convert.ToInt64(Command.ExecuteScalar()))
        DBSConnectionClose()
    End Sub

    <Fact>
    Public Sub ParameterListsAndUpdateByName()
        Dim List As ArrayList = Kunde(5, "Bob", 2)
        ' Name lookup ignores case, since "name" finds Name. An unknown name returns False.
        Assert.True(DBParameterUpdate(List, "Eva", "name"))
        Assert.False(DBParameterUpdate(List, "x", "Nope"))

        Dim All As DBParameterList = DBParameter(List)
        Assert.Equal("ID, Name, Betrag", All.ParameterList)
        Assert.Equal("?,?,?", All.ValueList)
        Assert.Equal("SET ID=?, Name=?, Betrag=?", All.SetList)
        Assert.Equal("WHERE ID=? AND Name=? AND Betrag=?", All.WhereList)
        ' The "Real" lists put values inline and quote strings, as in 5,'Eva',2. RealWhereList
        ' holds the SET form.
        Assert.Equal("5,'Eva',2", All.RealValueList)
        Assert.Equal("SET ID=5, Name='Eva', Betrag=2", All.RealWhereList)
        Assert.Equal("[ID], [Name], [Betrag]", DBParameter(List, True).ParameterList)

        ' A third argument of 1 drops ID, the first entry. Adding a fourth argument of 1 leaves
        ' Name alone.
        Dim Rest As DBParameterList = DBParameter(List, False, 1)
        Assert.Equal("Name, Betrag", Rest.ParameterList)
        Assert.Equal("SET Name=?, Betrag=?", Rest.SetList)
        Assert.Equal("WHERE Name=? AND Betrag=?", Rest.WhereList)
        Assert.Equal("SET Name='Eva'", DBParameter(List, False, 1, 1).RealWhereList)

        ' DBValues joins the raw values, unquoted, with ", ". Passing True adds a leading ", ".
        Assert.Equal("5, Eva, 2", DBValues(List))
        Assert.Equal(", 5, Eva, 2", DBValues(List, True))
    End Sub

    <Fact>
    Public Sub InsertAndUpdateWriteRowsOrReturnTheirSql()
        ' A fourth argument of True returns the SQL text with its values inline instead of running
        ' it, so the next insert of ID 3 writes the only such row.
        Assert.Equal("INSERT INTO Kunde(ID, Name, Betrag) VALUES (3,'Carl',30)", DBSInsert("Kunde", Kunde(3, "Carl", 30), False, True))
        Dim Row As ArrayList = Kunde(3, "Carl", 30)
        Assert.Equal("1", DBSInsert("Kunde", Row))
        Assert.Equal("Carl", DBSGetValue("Kunde", "Name", "ID=3"))
        Assert.True(DBParameterUpdate(Row, 4, "ID"))
        Assert.Equal("1", DBSInsert("Kunde", Row))
        Assert.Equal("Carl", DBSGetValue("Kunde", "Name", "ID=4"))

        Assert.Equal("UPDATE Kunde SET Name='Cora' WHERE ID=3", DBSUpdate("Kunde", One("Name", "Cora", DbType.String), "ID=3", False, True))
        Assert.Equal("1", DBSUpdate("Kunde", One("Name", "Cora", DbType.String), "ID=3"))
        Assert.Equal("Cora", DBSGetValue("Kunde", "Name", "ID=3"))

        ' The constraint can also be given as a parameter list, not only as text.
        Assert.Equal("1", DBSUpdate("Kunde", One("Name", "Cleo", DbType.String), One("ID", 3, DbType.Int32)))
        Assert.Equal("Cleo", DBSGetValue("Kunde", "Name", "ID=3"))
    End Sub

    ' On the MySQL branch DBCopy stops at DBColumns, which gives Nothing without Mono's ODBC schema metadata;
    ' with metadata (SQL Anywhere branch) it would build OleDbParameters, which Mono does not implement.
    <Fact>
    Public Sub CopyNeedsSchemaMetadataThatMonoOdbcLacks()
        DBSExecute("DROP TABLE IF EXISTS Ziel")
        DBSExecute("CREATE TABLE Ziel (ID INT, Name VARCHAR(50), Betrag DOUBLE)")
        Assert.False(DBSCopy("Kunde", "Ziel"))
        Assert.Empty(DBSGetValues("Ziel", "ID"))
    End Sub

    <Fact>
    Public Sub FieldTypesFromASchemeTable()
        ' The length decides the type: Char 50 gives VarChar and Char 300 gives LongVarChar. WChar
        ' without a size gives LongVarWChar and with size 10 gives VarWChar. An unknown value
        ' gives IUnknown.
        Assert.Equal(OleDb.OleDbType.VarChar, GetOleDbType(EnumFieldType._Char, 50))
        Assert.Equal(OleDb.OleDbType.LongVarChar, GetOleDbType(EnumFieldType._Char, 300))
        Assert.Equal(OleDb.OleDbType.LongVarWChar, GetOleDbType(EnumFieldType._WChar))
        Assert.Equal(OleDb.OleDbType.VarWChar, GetOleDbType(EnumFieldType._WChar, 10))
        Assert.Equal(OleDb.OleDbType.DBTimeStamp, GetOleDbType(EnumFieldType._Date))
        Assert.Equal(OleDb.OleDbType.IUnknown, GetOleDbType(CType(99, EnumFieldType)))

        ' A hand-built schema table with the columns the lookups read. A column missing from it
        ' gives IUnknown and size 0, and a DBNull length gives size 0.
        Dim Scheme As New DataTable
        Scheme.Columns.Add("COLUMN_NAME")
        Scheme.Columns.Add("COLUMN_FLAGS", GetType(Integer))
        Scheme.Columns.Add("IS_NULLABLE", GetType(Boolean))
        Scheme.Columns.Add("DATA_TYPE", GetType(Integer))
        Scheme.Columns.Add("DATA_TYPE_NAME")
        Scheme.Columns.Add("CHARACTER_MAXIMUM_LENGTH", GetType(Long))
        Scheme.Rows.Add("Name", 0, True, EnumFieldType._Char, "Char", 50)
        Scheme.Rows.Add("ID", 0, False, EnumFieldType._Integer, "Integer", DBNull.Value)
        Assert.Equal(OleDb.OleDbType.VarChar, GetOleDbType(Scheme, "Name"))
        Assert.Equal(OleDb.OleDbType.Integer, GetOleDbType(Scheme, "ID"))
        Assert.Equal(OleDb.OleDbType.IUnknown, GetOleDbType(Scheme, "Nope"))
        Assert.Equal(50, GetOleDbSize(Scheme, "Name"))
        Assert.Equal(0, GetOleDbSize(Scheme, "ID"))
        Assert.Equal(0, GetOleDbSize(Scheme, "Nope"))
    End Sub

    <Fact>
    Public Sub NewIDOnEmptyTableAndAfterRows()
        DBSExecute("DROP TABLE IF EXISTS Leer")
        DBSExecute("CREATE TABLE Leer (ID INT)")
        Assert.Equal(1, NewID("Leer"))
        DBSInsert("Kunde", Kunde(7, "Gus", 0))
        Assert.Equal(8, NewID(DB, "Kunde"))
        Assert.Equal(0, NewID("Nope"))
    End Sub

    <Fact>
    Public Sub CorrectCommandStringPerDialect()
        ' For SQL, LIKE wildcards * and ? become % and _. For Access, # becomes [0-9]. MySQL and
        ' Oracle drop the brackets, and Oracle also drops AS, leaving two spaces. MID and VAL map
        ' to SUBSTRING and CONVERT for SQL, and back again for Access, where CONVERT(FLOAT,...)
        ' also becomes VAL.
        Assert.Equal("SELECT * FROM T WHERE A LIKE 'x%' AND B LIKE 'y_'", DBCorrectCommandString("SELECT * FROM T WHERE A LIKE 'x*' AND B LIKE 'y?'", EnumConnectionType.SQL))
        Assert.Equal("SELECT * FROM T WHERE A LIKE '[0-9]%' AND B LIKE 'y%'", DBCorrectCommandString("SELECT * FROM T WHERE A LIKE '#*' AND B LIKE 'y*'", EnumConnectionType.Access))
        Assert.Equal("SELECT A FROM T", DBCorrectCommandString("SELECT [A] FROM [T]", EnumConnectionType.MySQL))
        Assert.Equal("SELECT LASTNAME  N FROM T", DBCorrectCommandString("SELECT LASTNAME AS N FROM [T]", EnumConnectionType.Oracle))
        Assert.Equal("SELECT SUBSTRING(Name,1,2), CONVERT(INTEGER,X) FROM T", DBCorrectCommandString("SELECT MID(Name,1,2), VAL(X) FROM T", EnumConnectionType.SQL))
        Assert.Equal("SELECT MID(Name,1,2), VAL(X), VAL(Y) FROM T", DBCorrectCommandString("SELECT SUBSTRING(Name,1,2), CONVERT(INTEGER,X), CONVERT(FLOAT,Y) FROM T", EnumConnectionType.Access))
    End Sub

    <Fact>
    Public Sub DateLiteralsPerType()
        ' D is 1 March 2024, 13:45. A third argument of 1 moves DBDate on by a day (#2024/3/2#)
        ' but DBDateTime on by a minute (13:46). DBDate drops the time, and DBSDate and
        ' DBSDateTime use the connected MySQL form.
        Dim D As Date = #3/1/2024 1:45:00 PM#
        Assert.Equal("'20240301'", DBDate(D))
        Assert.Equal("#2024/3/2#", DBDate(D, EnumConnectionType.Access, 1))
        Assert.Equal("TIMESTAMP'2024-03-01 00:00:00'", DBDate(D, EnumConnectionType.Oracle))
        Assert.Equal("'2024-03-01-00.00.00'", DBDate(D, EnumConnectionType.DB2))
        Assert.Equal("'2024-03-01'", DBSDate(D))
        Assert.Equal("'20240301 13:45:00'", DBDateTime(D))
        Assert.Equal("#2024/3/1 13:46:00#", DBDateTime(D, EnumConnectionType.Access, 1))
        Assert.Equal("TIMESTAMP'2024-03-01 13:45:00'", DBDateTime(D, EnumConnectionType.Oracle))
        Assert.Equal("'2024-03-01-13.45.00'", DBDateTime(D, EnumConnectionType.DB2))
        Assert.Equal("'2024-03-01 13:45:00'", DBSDateTime(D))
    End Sub

    <Fact>
    Public Sub NullSafeConversions()
        ' NINS turns Nothing into "" and DBNull into the default, and appends a suffix. NIND adds
        ' its third argument (2.5 + 1 = 3.5). NINI falls back to the default for text it cannot
        ' read. NINB counts any nonzero number as true, but counts "TRUE" as true only with its
        ' second argument set. NINT gives New Date for Nothing, cuts the time with DateOnly, and
        ' reads a text default for DBNull.
        Assert.Equal("", NINS(Nothing))
        Assert.Equal("d", NINS(DBNull.Value, "d"))
        Assert.Equal("5x", NINS(5, , "x"))
        Assert.Equal(0.0, NIND(DBNull.Value))
        Assert.Equal(3.5, NIND(2.5, , 1))
        Assert.Equal(7, NINI("7"))
        Assert.Equal(3, NINI("x", 3))
        Assert.Equal(4, NINI(Nothing, 4))
        Assert.True(NINB(1))
        Assert.True(NINB(-1))
        Assert.False(NINB("TRUE"))
        Assert.True(NINB("TRUE", True))
        Assert.False(NINB(DBNull.Value))
        Assert.Equal(New Date, NINT(Nothing))
        Assert.Equal(#3/1/2024#, NINT(#3/1/2024 1:45:00 PM#, , EnumTimeType.DateOnly))
        Assert.Equal(#3/1/2024#, NINT(DBNull.Value, "2024-03-01"))
    End Sub

    <Fact>
    Public Sub DebugWritesDebugLogBesideTheProgram()
        ' Deleting first means Contains sees only this run's output. The Finally switches Debug
        ' off even on failure, so later tests write no log.
        File.Delete(LogFile("Debug.Log"))
        Database.Debug = True
        Try
            DBSTableCheck("Kunde", "Name")
        Finally
            Database.Debug = False
        End Try
        Assert.Contains("DBTableCheck: CommandText SELECT Name FROM Kunde", File.ReadAllText(LogFile("Debug.Log")))
    End Sub

    <Fact>
    Public Sub FailingStatementsReturnErrorValuesAndWriteErrorLog()
        ' Failing calls give -1, False and Nothing rather than throwing, and each failure is
        ' written to ERROR.LOG.
        File.Delete(LogFile("ERROR.LOG"))
        Assert.Equal(-1, DBSExecute("INSERT INTO Nope VALUES (1)"))
        Dim Table As DataTable = Nothing
        Assert.False(DBSRead(Table, "SELECT * FROM Nope"))
        Assert.Null(DBSGetValue("Nope", "ID"))
        Assert.Contains("Nope", File.ReadAllText(LogFile("ERROR.LOG")))
    End Sub

End Class
