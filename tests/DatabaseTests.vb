Imports Universal4
Imports Universal4.Database

Public Class DatabaseTests

    Public Sub New()
        DBQuiet = True
    End Sub

    <Fact>
    Public Sub ConnectOracleAndSqlAnywhereGiveNoneHere()
        Dim Oracle As IDbConnection = Nothing
        Assert.Equal(EnumConnectionType.None, DBConnect(Oracle, "localhost", "XE", "u", "p", EnumConnectionType.Oracle))
        Assert.Equal(EnumConnectionType.None, DBSConnect("localhost", "demo", "demo", "dba", "sql"))
        Dim Table As DataTable = Nothing
        Assert.False(DBSRead(Table, "SELECT 1"))
        Assert.Equal(-1, DBSExecute("DELETE FROM T"))
    End Sub

End Class
