Imports System.IO
Imports FileIO = Universal4.FileIO

Public Class FileIOTests

    ''' <summary>The library's ProductName: under the test host Mono takes it from the calling assembly.</summary>
    Private Const Product As String = "Universal4"

    Private Shared Function Beside(ByVal Name As String) As String
        Return Path.Combine(Application.StartupPath, Name)
    End Function

    Private Shared Function Lines(ByVal File As String) As String()
        Return IO.File.ReadAllLines(File)
    End Function

    <Fact>
    Public Sub ErrorLogBesideTheProgram()
        ' Continuation lines are indented by the width of Now.ToString plus two, which lines them
        ' up after the timestamp and ": " of an entry's first line.
        Dim Indent As String = Space(Now.ToString.Length + 2)
        Try
            Throw New InvalidOperationException("kaputt")
        Catch ex As Exception
            ' Both entries stay in the file, so "kaputt" appears twice, but only the first call
            ' passes a user text.
            Assert.True(FileIO.WriteErrorLog(ex, "Benutzertext", False, "U4TEST.LOG", True))
            Assert.True(FileIO.WriteErrorLog(ex, Nothing, False, "U4TEST.LOG"))
        End Try
        Dim Entry As String() = Lines(Beside("U4TEST.LOG"))
        Assert.Contains(": System.InvalidOperationException: kaputt", Entry(0))
        Assert.Contains(Indent & "Void ErrorLogBesideTheProgram()", Entry)
        Assert.Equal(1, Entry.Count(Function(L) L = Indent & "UserText:       Benutzertext"))
        Assert.Equal(2, Entry.Count(Function(L) L.Contains("kaputt")))

        ' With True as the last argument the file is started afresh, so it holds just this entry's
        ' two lines.
        Assert.True(FileIO.WriteErrorLog("Fehltext", "Quelle", "verborgen", False, "U4TEST.LOG", True))
        Entry = Lines(Beside("U4TEST.LOG"))
        Assert.Equal(2, Entry.Length)
        Assert.EndsWith(": Fehltext (Quelle)", Entry(0))
        Assert.Equal(Indent & "verborgen", Entry(1))
        Assert.Equal(1, Closing(Sub() FileIO.WriteErrorLog("Fehltext", "Quelle", Nothing, True, "U4TEST.LOG")))
    End Sub

    <Fact>
    Public Sub WriteAndReadInEachEncoding()
        ' A True third argument replaces the file and False appends to it, and each write ends
        ' with a line break. A count of 2 reads the first two lines, each ending in vbCrLf.
        Dim File As String = Path.GetTempFileName()
        For Each Encoding As FileIO.TextEncodings In [Enum].GetValues(GetType(FileIO.TextEncodings))
            Assert.True(FileIO.FileWrite(File, "Zeile 1" & vbCrLf & "Zeile 2", True, Encoding))
            Assert.True(FileIO.FileWrite(File, "Zeile 3", False, Encoding))
            Assert.Equal("Zeile 1" & vbCrLf & "Zeile 2" & Environment.NewLine & "Zeile 3" & Environment.NewLine, FileIO.FileRead(File, 0, Encoding))
            Assert.Equal("Zeile 1" & vbCrLf & "Zeile 2" & vbCrLf, FileIO.FileRead(File, 2, Encoding))
        Next
        ' A count larger than the number of lines returns all of them, and a missing file returns
        ' "".
        Assert.Equal("Zeile 1" & vbCrLf & "Zeile 2" & vbCrLf & "Zeile 3" & vbCrLf, FileIO.FileRead(File, 9))
        Assert.Equal("", FileIO.FileRead(File & ".missing"))
    End Sub

    <Fact>
    Public Sub IniFiles()
        Dim File As String = Path.GetTempFileName()
        ' The temp file is deleted so that INIWrite has to create it.
        IO.File.Delete(File)
        Assert.True(FileIO.INIWrite(File, "Main", "Name", "Anna"))
        Assert.True(FileIO.INIWrite(File, "Main", "Count", 42))
        Assert.True(FileIO.INIWrite(File, "Other", "Rate", 1.5))
        Assert.True(FileIO.INIWrite(File, "Main", "Flag", True))
        Assert.True(FileIO.INIWrite(File, "Main", "Secret", "geheim", , , True))
        ' Sections and keys match regardless of case, so this overwrites Name under [Main] and
        ' stores the key as "name". The expected lines show new keys going to the top of their
        ' section, and the seventh argument storing the value in a form that reads back as geheim
        ' only with the same flag.
        Assert.True(FileIO.INIWrite(File, "main", "name", "Bob"))
        Assert.Equal({"[Main]", "Secret = Z2VoZWlt", "Flag = True", "Count = 42", "name = Bob", "[Other]", "Rate = 1.5"}, Lines(File))

        Assert.Equal(42, FileIO.INIRead(File, "Main", "Count", 0))
        ' Section and key lookups ignore case here too. A key that is missing, or that exists only
        ' in another section, gives the default.
        Assert.Equal(1.5, FileIO.INIRead(File, "other", "RATE", 0.0))
        Assert.Equal(True, FileIO.INIRead(File, "Main", "Flag", False))
        Assert.Equal("Bob", FileIO.INIRead(File, "Main", "Name"))
        Assert.Equal("geheim", FileIO.INIRead(File, "Main", "Secret", "", , , True))
        Assert.Equal("d", FileIO.INIRead(File, "Main", "Missing", "d"))
        Assert.Equal("d", FileIO.INIRead(File, "Other", "Name", "d"))

        Assert.Equal({"Main", "Other"}, FileIO.INIGetSections(File).Cast(Of String)())
        Assert.True(FileIO.INIWrite(File, "Other", "Name", "Zoe"))
        ' INIGetValues collects the key from every section. "Count" does not match "Counter", so
        ' whole keys are compared.
        Assert.Equal({"Bob", "Zoe"}, FileIO.INIGetValues(File, "name").Cast(Of String)())
        Assert.True(FileIO.INIWrite(File, "Main", "Counter", 1))
        Assert.Equal({"42"}, FileIO.INIGetValues(File, "Count").Cast(Of String)())

        ' With a key given, only that line is removed. With no key, the whole section goes.
        Assert.True(FileIO.INIRemoveKey(File, "MAIN", "Count"))
        Assert.DoesNotContain("Count = 42", Lines(File))
        Assert.True(FileIO.INIRemoveKey(File, "Other"))
        Assert.Equal({"[Main]", "Counter = 1", "Secret = Z2VoZWlt", "Flag = True", "name = Bob"}, Lines(File))

        ' A blank section or an empty file name makes the write fail, and an empty key reads as
        ' the default.
        Assert.False(FileIO.INIWrite(File, " ", "Key", "x"))
        Assert.False(FileIO.INIWrite("", "Main", "Key", "x"))
        Assert.Equal("d", FileIO.INIRead(File, "Main", "", "d"))
        Assert.False(FileIO.INIRemoveKey(File & ".missing", "Main"))
        Assert.Empty(FileIO.INIGetSections(File & ".missing"))
        Assert.Equal(1, Closing(Sub() Assert.Null(FileIO.INIRead(File, "Main", "Name", 0))))
    End Sub

    <Fact>
    Public Sub ProductIniBesideTheProgram()
        ' The INIS variants work on ProductName.ini beside the program. Sections come back in the
        ' order they were written.
        Dim File As String = Beside(Product & ".ini")
        IO.File.Delete(File)
        Assert.True(FileIO.INISWrite("Main", "Key", "Wert"))
        Assert.True(FileIO.INISWrite("Extra", "Key", 7, , , True))
        Assert.True(IO.File.Exists(File))
        Assert.Equal("Wert", FileIO.INISRead("Main", "Key"))
        Assert.Equal(7, FileIO.INISRead("Extra", "Key", 0, , , True))
        Assert.Equal({"Main", "Extra"}, FileIO.INISGetSections().Cast(Of String)())
        Assert.Equal({"Wert", "Nw=="}, FileIO.INISGetValues("Key").Cast(Of String)())
        Assert.True(FileIO.INISRemoveKey("Extra"))
        Assert.Equal({"[Main]", "Key = Wert"}, Lines(File))
    End Sub

    <Fact>
    Public Sub ProgramLog()
        Dim File As String = Beside(Product & ".log")
        ' True restarts the log, so the file holds these two lines only. An empty text leaves out
        ' the "(...)" part.
        Assert.True(FileIO.LogWrite("Quelle", "Aktion", "Text", True))
        Assert.True(FileIO.LogWrite("Quelle", "Zweite"))
        Dim Log As String() = Lines(File)
        Assert.Equal(2, Log.Length)
        Assert.StartsWith("[", Log(0))
        Assert.Contains("] " & Environment.MachineName & "@" & Environment.UserDomainName & ": " & Environment.UserName & "@", Log(0))
        Assert.EndsWith("@" & Process.GetCurrentProcess.Id & ": Quelle [Aktion] (Text)", Log(0))
        Assert.EndsWith(": Quelle [Zweite]", Log(1))
    End Sub

    <Fact>
    Public Sub ConfigFilesPerUserAndShared()
        ' ConfigWrite uses Config.Dat in the per-user application data folder. A fifth argument of
        ' False switches to the shared folder, and the eighth hides the value. Both folders are
        ' deleted in Finally so that every run starts with the default.
        Dim Own As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "U4Test")
        Dim Common As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "U4Test")
        Try
            Assert.Equal("d", FileIO.ConfigRead("U4Test", "Main", "Key", "d"))
            Assert.True(FileIO.ConfigWrite("U4Test", "Main", "Key", "privat"))
            Assert.True(FileIO.ConfigWrite("U4Test", "Main", "Key", "gemeinsam", False, , , True))
            Assert.Equal({"[Main]", "Key = privat"}, Lines(Path.Combine(Own, "Config.Dat")))
            Assert.Equal({"[Main]", "Key = Z2VtZWluc2Ft"}, Lines(Path.Combine(Common, "Config.Dat")))
            Assert.Equal("privat", FileIO.ConfigRead("U4Test", "Main", "Key"))
            Assert.Equal("gemeinsam", FileIO.ConfigRead("U4Test", "Main", "Key", "", False, , , True))
            Assert.True(FileIO.ConfigWrite("U4Test", "Main", "Zahl", 5, , , , True))
            Assert.Equal(0, Closing(Sub()
                                        Assert.Equal(5, FileIO.ConfigRead("U4Test", "Main", "Zahl", 0, , , , True))
                                        Assert.Equal("d", FileIO.ConfigRead("U4Test", "Main", "Missing", "d", , , , True))
                                    End Sub))

            ' The ConfigS variants use the product name as the folder name.
            Assert.True(FileIO.ConfigSWrite("Main", "Zahl", 5))
            Assert.Equal(5, FileIO.ConfigSRead("Main", "Zahl", 0))
            Assert.True(IO.File.Exists(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Product, "Config.Dat")))
        Finally
            Directory.Delete(Own, True)
            Directory.Delete(Common, True)
        End Try
    End Sub

End Class
