Imports Universal4.Database

''' <summary>
''' A short tour of Universal4: connects to MySQL (MariaDB here) through ODBC, writes and reads rows,
''' then uses ProductName.ini and the calendar-week helpers.
''' Arguments: [server [database [user [password]]]], by default localhost universal4 u4 u4pass.
''' </summary>
Module Program

    Function Main(ByVal Args As String()) As Integer
        Dim Values As String() = {"localhost", "universal4", "u4", "u4pass"}
        Array.Copy(Args, Values, Math.Min(Args.Length, Values.Length))
        DBQuiet = True

        Dim Connected As EnumConnectionType = DBSConnect(Values(0), Values(1), Values(2), Values(3), EnumConnectionType.MySQL)
        Console.WriteLine("Connected: " & Connected.ToString)
        If Connected = EnumConnectionType.None Then Return 1

        If Not DBSTableCheck("Beispiel", "ID") Then DBSExecute("CREATE TABLE Beispiel (ID INT, Name VARCHAR(50))")
        For Each Name As String In {"Anna", "Bert"}
            Dim Row As New ArrayList
            DBParameterAdd(DB, Row, NewID("Beispiel"), "ID", DbType.Int32)
            DBParameterAdd(DB, Row, Name, "Name", DbType.String, 50)
            DBSInsert("Beispiel", Row)
        Next

        Dim Table As DataTable = Nothing
        DBSRead(Table, "SELECT ID, Name FROM Beispiel ORDER BY ID")
        For Each Row As DataRow In Table.Rows
            Console.WriteLine("Row: " & NINS(Row("ID")) & " " & NINS(Row("Name")))
        Next
        Console.WriteLine("Next ID: " & NewID("Beispiel"))

        FileIO.INISWrite("Example", "Greeting", "Hallo")
        Console.WriteLine("INI: Greeting = " & NINS(FileIO.INISRead("Example", "Greeting")))
        Console.WriteLine("Today: week " & Functions.KW(Today) & ", " & Functions.getWeekday(Today))
        Return 0
    End Function

End Module
