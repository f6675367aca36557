' Reads and writes text files, a plain-text error log and a general log, and keeps key/value
' settings in INI-style files made of "[Section]" headers and "Key = Value" lines. Every INI
' operation reads the file line by line through a StreamReader whose encoding is chosen from
' TextEncodings. The ones that change the file collect the kept or changed lines in an ArrayList,
' close the reader, then rewrite the whole file. The INIS and Config wrappers only build a path
' and forward to the file-based methods: the path is either the application start folder plus the
' product name, or Config.Dat in a per-user or all-users application data folder. The working
' methods catch their exceptions, record them through WriteErrorLog and return False, Nothing or a
' default value instead of throwing.
Option Strict On
Imports System.IO
Imports System.Text
Imports Universal4.Functions

''' <summary>
''' Every method is Shared and the class has no fields, so nothing is kept between calls; calls only
''' affect each other through the files they read and write.
''' </summary>
Public Class FileIO
    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Schreibt einen Eintrag in die Fehlerlogdatei
    ''' </summary>
    ''' <param name="Exception">Das Exceptionobjekt, welches die Fehlerangaben enthält</param>
    ''' <param name="Text">Eine optionale Beschreibung</param>
    ''' <param name="ShowErrorMessage">Optional: True oder False. Standard: True</param>
    ''' <param name="ErrorFile">Optional: Der Dateiname der Logdatei. Standard: ERROR.LOG</param>
    ''' <param name="BeginNewLog">Optional: True oder False. Standard: False</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>
    ''' Die Datei wird im Anwendungsstartpfad erzeugt
    ''' </remarks>
    ''' --------------------------------------------------------------------------------
    Public Shared Function WriteErrorLog(ByRef Exception As System.Exception,
                                         Optional ByVal Text As String = Nothing,
                                         Optional ByVal ShowErrorMessage As Boolean = True,
                                         Optional ByVal ErrorFile As String = "ERROR.LOG",
                                         Optional ByVal BeginNewLog As Boolean = False) As Boolean

        ' Declared outside the Try so the Finally block can close the writer whether writing
        ' succeeded or failed.
        Dim sw As System.IO.StreamWriter = Nothing
        ' Kept outside the Try so the failure message can name the path; it stays empty if
        ' building the path itself threw.
        Dim FileName As String = ""

        Try
            ' Indent is as wide as the timestamp plus ": ", so continuation lines line up under
            ' the text that follows the timestamp; for a 19-character timestamp it is 21 spaces.
            Dim Indent As String = Space(System.DateTime.Now.ToString.Length + 2)

            ' The log always lives in the application's start folder; ErrorFile is taken as a file
            ' name relative to it, ERROR.LOG by default.
            FileName = Application.StartupPath & "\" & ErrorFile
            ' The second argument is the append flag, so BeginNewLog True truncates an existing
            ' log and False adds to its end; a missing file is created either way.
            sw = New System.IO.StreamWriter(FileName, Not BeginNewLog)
            ' Exception.ToString spans several lines (type, message, stack trace); each CRLF is
            ' followed by Indent so the whole entry reads as one indented block under its
            ' timestamp.
            sw.WriteLine(System.DateTime.Now.ToString & ": " & Replace(Database.NINS(Exception.ToString, "", ""), vbCrLf, vbCrLf & Indent))
            ' TargetSite is Nothing for an exception that was created but never thrown, so it is
            ' checked before its text or name is used here and in the message box below.
            If Exception.TargetSite IsNot Nothing Then
                sw.WriteLine(Indent & Replace(Database.NINS(Exception.TargetSite.ToString, "", ""), vbCrLf, vbCrLf & Indent))
            End If
            If Text IsNot Nothing Then
                ' The user text is only written when supplied; its embedded line breaks get the
                ' same indentation as the exception text.
                sw.WriteLine(Indent & "UserText:       " & Replace(Database.NINS(Text, "", ""), vbCrLf, vbCrLf & Indent))
            End If
            ' The message box is modal and the writer is only closed in Finally after it is
            ' dismissed, so the log file stays open while the dialog is shown.
            If ShowErrorMessage Then
                ' The caption is the name of the method that threw, or empty when there is none.
                MessageBox.Show(Exception.Message, If(Exception.TargetSite IsNot Nothing, Exception.TargetSite.Name, ""), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            ' True means the entry was written; Finally still runs and closes the writer before
            ' the value reaches the caller.
            Return True
        Catch ex As System.Exception
            ' Any failure in opening, writing or showing the dialog lands here; the warning
            ' appears only when the caller asked for dialogs, and the result is False.
            If ShowErrorMessage Then
                MessageBox.Show("Fehler beim Schreiben von " & FileName, "WriteErrorLog", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            Return False
        Finally
            ' Closing flushes the buffered text to disk and releases the file for the next call,
            ' which reopens it.
            If sw IsNot Nothing Then sw.Close()
        End Try

    End Function

    ''' <summary>
    ''' Writes a text-based entry: the first line is "timestamp: ErrorText (ErrorSource)", and an
    ''' optional second line, indented to the timestamp width plus two, carries detail that is
    ''' logged but never shown in the dialog. Most other methods of the class call this overload
    ''' with their own name as ErrorSource and the file or arguments as the hidden detail, so by
    ''' default each of their failures also shows a message box.
    ''' </summary>
    Public Shared Function WriteErrorLog(ByVal ErrorText As String,
                                         ByVal ErrorSource As String,
                                         Optional ByVal ErrorTextNotShown As String = Nothing,
                                         Optional ByVal ShowErrorMessage As Boolean = True,
                                         Optional ByVal ErrorFile As String = "ERROR.LOG",
                                         Optional ByVal BeginNewLog As Boolean = False) As Boolean

        Dim FileName As String
        Dim sw As System.IO.StreamWriter = Nothing

        ' Set before the Try so the message in the Catch has a defined value even if the path
        ' could not be built.
        FileName = String.Empty

        Try
            FileName = Application.StartupPath & "\" & ErrorFile
            ' Same append rule as the other overload: BeginNewLog True starts the file afresh.
            sw = New System.IO.StreamWriter(FileName, Not BeginNewLog)
            sw.WriteLine(System.DateTime.Now.ToString & ": " & ErrorText & " (" & ErrorSource & ")")
            If ErrorTextNotShown IsNot Nothing Then
                ' Space(2 + timestamp length) aligns this line with the text after "timestamp: "
                ' on the line above.
                sw.WriteLine(Space(2 + Len(System.DateTime.Now.ToString)) & ErrorTextNotShown)
            End If
            If ShowErrorMessage Then
                ' ErrorSource becomes the dialog caption and ErrorText its body; ErrorTextNotShown
                ' stays only in the file.
                MessageBox.Show(ErrorText, ErrorSource, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return True
        Catch ex As Exception
            ' In this overload the failure dialog is shown whatever ShowErrorMessage says, then
            ' False is returned.
            MessageBox.Show("Fehler beim Schreiben von " & FileName, "WriteErrorLog", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        Finally
            ' Closing flushes and releases the file so the next log call can reopen it for
            ' appending.
            If sw IsNot Nothing Then sw.Close()
        End Try

    End Function

    ''' <summary>
    ''' Selects the text encoding for the file methods; each method maps these values to a
    ''' System.Text.Encoding in its own Select Case, and _Default as well as any integer not listed
    ''' falls through to Case Else and uses Encoding.Default.
    ''' </summary>
    Enum TextEncodings As Integer
        _Default = 0
        _ASCII = 1
        _UTF7 = 2
        _UTF8 = 3
        _Unicode = 4
        _BigEndianUnicode = 5
        ''' <summary>
        ''' Mapped to code page 1252 through Encoding.GetEncoding(1252) rather than to a built-in
        ''' Encoding property.
        ''' </summary>
        _ANSI1252 = 6
    End Enum

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Schreiben einer Datei
    ''' </summary>
    ''' <param name="File">Dateiname</param>
    ''' <param name="Text">Inhalt</param>
    ''' <param name="Overwrite">Optional: True oder False. Standard: True</param>
    ''' <param name="Encoding">Optional: TextEncodings.[____Encoding]. Standard: TextEncodings._Default</param>
    ''' <returns>Boolean</returns>
    ''' <history>
    ''' 	[]	02.06.2011	created
    ''' </history>
    ''' --------------------------------------------------------------------------------
    Public Shared Function FileWrite(ByVal File As String,
                                     ByVal Text As String,
                                     Optional ByVal Overwrite As Boolean = True,
                                     Optional ByVal Encoding As FileIO.TextEncodings = FileIO.TextEncodings._Default) As Boolean

        ' Overwrite is passed negated as the StreamWriter append flag: Overwrite True replaces the
        ' file, False adds to its end; a missing file is created either way.
        Try
            Dim sw As StreamWriter

            ' Case Else covers _Default and any value outside the enum, which get
            ' Encoding.Default.
            Select Case Encoding
                Case TextEncodings._ANSI1252
                    sw = New StreamWriter(File, Not Overwrite, System.Text.Encoding.GetEncoding(1252))
                Case TextEncodings._ASCII
                    sw = New StreamWriter(File, Not Overwrite, System.Text.Encoding.ASCII)
                Case TextEncodings._BigEndianUnicode
                    sw = New StreamWriter(File, Not Overwrite, System.Text.Encoding.BigEndianUnicode)
                Case TextEncodings._Unicode
                    sw = New StreamWriter(File, Not Overwrite, System.Text.Encoding.Unicode)
                Case TextEncodings._UTF7
                    sw = New StreamWriter(File, Not Overwrite, System.Text.Encoding.UTF7)
                Case TextEncodings._UTF8
                    sw = New StreamWriter(File, Not Overwrite, System.Text.Encoding.UTF8)
                Case Else
                    sw = New StreamWriter(File, Not Overwrite, System.Text.Encoding.Default)
            End Select

            ' WriteLine adds a line break after Text, so repeated appends each end up as separate
            ' lines, which LogWrite depends on.
            sw.WriteLine(Text)
            ' Closing flushes the buffered text; True is returned only after it succeeds.
            sw.Close()

            Return True

        Catch ex As Exception
            ' The target file name goes to the log as detail not shown in the dialog; the dialog
            ' shows the exception message with "FileWrite" as caption.
            Call WriteErrorLog(ex.Message,
                               "FileWrite",
                               File)
            ' False covers any failure, such as a missing folder or a locked file, without telling
            ' the caller which.
            Return False
        End Try
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Lesen einer Datei
    ''' </summary>
    ''' <param name="File">Dateiname</param>
    ''' <param name="Lines">Optional: Anzahl der Zeilen, die gelesen werden (Val() = 0 liest die gesamte Datei)</param>
    ''' <param name="Encoding">Optional: TextEncodings.[____Encoding]. Standard: TextEncodings._Default</param>
    ''' <returns>String der gelesenen Datei, Nothing im Fehlerfall</returns>
    ''' <history>
    ''' 	[]	02.06.2011	created
    ''' </history>
    ''' --------------------------------------------------------------------------------
    Public Shared Function FileRead(ByVal File As String,
                                    Optional ByVal Lines As Integer = 0,
                                    Optional ByVal Encoding As FileIO.TextEncodings = FileIO.TextEncodings._Default,
                                    Optional ByVal AutoDetectEncoding As Boolean = True) As String

        ' i and data are only used by the line-limited read below.
        Dim i As Integer = -1
        Dim data As String = ""
        Dim sr As System.IO.StreamReader = Nothing

        Try
            ' The result starts as an empty string so the line-by-line loop can append to it with
            ' +=.
            FileRead = String.Empty

            ' A missing file is not treated as an error: it yields an empty string without
            ' logging, whereas a read failure yields Nothing.
            If System.IO.File.Exists(File) Then
                Select Case Encoding
                    Case TextEncodings._ANSI1252
                        ' With AutoDetectEncoding True, a byte order mark at the start of the file
                        ' overrides the encoding chosen here; without one the chosen encoding is
                        ' used.
                        sr = New StreamReader(File, System.Text.Encoding.GetEncoding(1252), AutoDetectEncoding)
                    Case TextEncodings._ASCII
                        sr = New StreamReader(File, System.Text.Encoding.ASCII, AutoDetectEncoding)
                    Case TextEncodings._BigEndianUnicode
                        sr = New StreamReader(File, System.Text.Encoding.BigEndianUnicode, AutoDetectEncoding)
                    Case TextEncodings._Unicode
                        sr = New StreamReader(File, System.Text.Encoding.Unicode, AutoDetectEncoding)
                    Case TextEncodings._UTF7
                        sr = New StreamReader(File, System.Text.Encoding.UTF7, AutoDetectEncoding)
                    Case TextEncodings._UTF8
                        sr = New StreamReader(File, System.Text.Encoding.UTF8, AutoDetectEncoding)
                    Case Else
                        sr = New StreamReader(File, System.Text.Encoding.Default, AutoDetectEncoding)
                End Select

                ' Lines = 0 returns the whole file unchanged, line breaks included; a negative
                ' Lines runs the loop below zero times and returns an empty string.
                If Val(Lines) = 0 Then
                    FileRead = sr.ReadToEnd
                Else
                    ' Each line read gets CRLF appended, so the result always ends with a line
                    ' break. With Lines = 2 on a five-line file starting "a", "b", the result is
                    ' "a" & vbCrLf & "b" & vbCrLf; with Lines = 3 on a one-line file "a", the
                    ' second ReadLine returns Nothing and the result is "a" & vbCrLf.
                    For i = 1 To Lines
                        data = sr.ReadLine
                        ' ReadLine returns Nothing at end of file, which ends the loop early when
                        ' the file has fewer lines than requested.
                        If IsNothing(data) Then Exit For
                        FileRead += data & vbCrLf
                    Next
                End If
            Else
                FileRead = ""
            End If
        Catch ex As Exception
            ' Nothing here, as opposed to the empty string for a missing file, marks a failed
            ' read; INIGetSections and INIGetValues call Replace on the result, which then throws
            ' into their own Catch blocks.
            FileRead = Nothing
            WriteErrorLog(ex.Message,
                          "FileRead",
                          File)
        Finally
            ' The reader is closed on every path, including after a partial read that failed.
            If sr IsNot Nothing Then sr.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sets Key in Section to Value by reading the whole file into memory, replacing matching key
    ''' lines inside the section, then rewriting the file from the collected lines. If the section
    ''' exists but lacks the key, the new line goes directly under its header; if the section is
    ''' absent, a header and the key line are appended at the end; if the file is absent, it is
    ''' created with just those two lines. New lines are written as Key &amp; " = " &amp;
    ''' CStr(Value), with Key spelled as passed, and all other lines are copied unchanged.
    ''' </summary>
    Public Shared Function INIWrite(ByVal File As String,
                                     ByVal Section As String,
                                     ByVal Key As String,
                                     ByVal Value As Object,
                                     Optional ByVal Encoding As FileIO.TextEncodings = FileIO.TextEncodings._Default,
                                     Optional ByVal AutoDetectEncoding As Boolean = True,
                                     Optional ByVal Encrypt As Boolean = False) As Boolean

        ' Holds every output line in order; it is filled while reading and written back as a whole
        ' afterwards.
        Dim alFile As New ArrayList
        Dim i As Integer
        Dim strData As String
        Dim sR As System.IO.StreamReader
        Dim sW As System.IO.StreamWriter
        ' Set to Section while the reader is below a header that matches it case-insensitively,
        ' and to "" after any other header.
        Dim strCurrentSection As String = ""
        ' -1 means no header for Section was seen; otherwise it is the list index right after that
        ' header.
        Dim lngSectionPos As Integer = -1
        ' Records whether at least one existing key line was replaced, so no second copy is
        ' inserted below the header.
        Dim KeyUpdated As Boolean = False

        Try
            ' A blank or whitespace-only File, Section or Key leaves the function before anything
            ' is touched; the implicit result is then False.
            If File.Trim.Length = 0 Then Exit Function
            If Section.Trim.Length = 0 Then Exit Function
            If Key.Trim.Length = 0 Then Exit Function

            ' The value is passed through Database.NINS and TextToBase64 before it is stored, so
            ' the file holds the converted text; INIRead with Decrypt True applies Base64ToText to
            ' read it back.
            If Encrypt Then
                Value = TextToBase64(Database.NINS(Value, "", ""), False)
            End If

            ' When the file exists it is streamed once from top to bottom; otherwise the Else
            ' branch starts a new file.
            If System.IO.File.Exists(File) Then
                Select Case Encoding
                    Case TextEncodings._ANSI1252
                        sR = New StreamReader(File, System.Text.Encoding.GetEncoding(1252), AutoDetectEncoding)
                    Case TextEncodings._ASCII
                        sR = New StreamReader(File, System.Text.Encoding.ASCII, AutoDetectEncoding)
                    Case TextEncodings._BigEndianUnicode
                        sR = New StreamReader(File, System.Text.Encoding.BigEndianUnicode, AutoDetectEncoding)
                    Case TextEncodings._Unicode
                        sR = New StreamReader(File, System.Text.Encoding.Unicode, AutoDetectEncoding)
                    Case TextEncodings._UTF7
                        sR = New StreamReader(File, System.Text.Encoding.UTF7, AutoDetectEncoding)
                    Case TextEncodings._UTF8
                        sR = New StreamReader(File, System.Text.Encoding.UTF8, AutoDetectEncoding)
                    Case Else
                        sR = New StreamReader(File, System.Text.Encoding.Default, AutoDetectEncoding)
                End Select

                Do
                    strData = sR.ReadLine

                    If IsNothing(strData) Then Exit Do

                    ' Key lines are only examined inside the target section; elsewhere every line
                    ' is copied as is.
                    If strCurrentSection = Section Then
                        ' Matching is a case-insensitive prefix test on the trimmed line for "KEY
                        ' =" or "KEY=". For Key "Port", "  port=80" and "PORT = 80" match, but
                        ' "PortNo=1" and "Port  = 80" with two spaces do not. Every matching line
                        ' in the section is replaced, so duplicates all receive the new value.
                        If (strData.Trim.ToUpper.StartsWith(Key.ToUpper & " =")) Or (strData.Trim.ToUpper.StartsWith(Key.ToUpper & "=")) Then
                            KeyUpdated = True
                            alFile.Add(Key & " = " & CStr(Value))
                        Else
                            alFile.Add(strData)
                        End If
                    Else
                        alFile.Add(strData)
                    End If

                    ' The header test runs after the line was stored, so a header is itself copied
                    ' unchanged and only changes the section state for the lines after it.
                    If (strData.Trim.StartsWith("[") And strData.Trim.EndsWith("]")) Then
                        ' The comparison ignores case and whitespace around the line, but not
                        ' spaces inside the brackets: "[ Main ]" does not match Section "Main".
                        If strData.Trim.ToUpper = "[" & Section.ToUpper & "]" Then
                            strCurrentSection = Section
                            ' Count is taken after the header line was already added above,
                            ' so it is the index just below the header. If the header is the
                            ' third stored line, Count is 3 and Insert(3, ...) puts a new key
                            ' directly under it. When a section header occurs more than once,
                            ' this ends up pointing at the last one.
                            lngSectionPos = alFile.Count
                        Else
                            ' Any other header ends the target section, so keys of the same name
                            ' in later sections are left alone.
                            strCurrentSection = ""
                        End If
                    End If
                Loop

                ' The section was never seen, so it is created at the end of the file with the key
                ' as its only line.
                If lngSectionPos = -1 Then
                    alFile.Add("[" & Section & "]")
                    alFile.Add(Key & " = " & CStr(Value))
                Else
                    If Not KeyUpdated Then
                        ' Inserting at the recorded index makes the new key the first line of the
                        ' section, ahead of its existing keys.
                        alFile.Insert(lngSectionPos, Key & " = " & CStr(Value))
                    End If
                End If

                ' The reader is closed before the same file is opened for writing below; opening
                ' it for writing while it is still open for reading would fail.
                sR.Close()
            Else
                alFile.Add("[" & Section & "]")
                alFile.Add(Key & " = " & CStr(Value))
            End If

            ' False as the append flag truncates the file so the collected lines fully replace the
            ' old contents; the selected encoding is used even if reading detected a different one
            ' from a byte order mark.
            Select Case Encoding
                Case TextEncodings._ANSI1252
                    sW = New StreamWriter(File, False, System.Text.Encoding.GetEncoding(1252))
                Case TextEncodings._ASCII
                    sW = New StreamWriter(File, False, System.Text.Encoding.ASCII)
                Case TextEncodings._BigEndianUnicode
                    sW = New StreamWriter(File, False, System.Text.Encoding.BigEndianUnicode)
                Case TextEncodings._Unicode
                    sW = New StreamWriter(File, False, System.Text.Encoding.Unicode)
                Case TextEncodings._UTF7
                    sW = New StreamWriter(File, False, System.Text.Encoding.UTF7)
                Case TextEncodings._UTF8
                    sW = New StreamWriter(File, False, System.Text.Encoding.UTF8)
                Case Else
                    sW = New StreamWriter(File, False, System.Text.Encoding.Default)
            End Select

            ' Lines are written back in list order, so the file keeps its layout apart from the
            ' changed or added key line.
            For i = 0 To alFile.Count - 1
                sW.WriteLine(alFile(i))
            Next

            ' Closing flushes the new content; True is returned only after it.
            sW.Close()

            Return True

        Catch ex As Exception
            ' The logged detail joins file, section, key and value with commas; with Encrypt the
            ' value appears in its converted form.
            WriteErrorLog(ex.Message,
                          "INIWrite",
                          File & "," & Section & "," & Key & "," & CStr(Value))
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Looks up Key inside Section and returns its value converted to the type of DefaultValue.
    ''' DefaultValue comes back when File, Section or Key is blank, when the file is missing, or
    ''' when the section holds no such key; Nothing comes back after any exception, including a
    ''' failed conversion. Only the first matching line is used.
    ''' </summary>
    Public Shared Function INIRead(ByVal File As String,
                                    ByVal Section As String,
                                    ByVal Key As String,
                                    Optional ByVal DefaultValue As Object = "",
                                    Optional ByVal Encoding As FileIO.TextEncodings = FileIO.TextEncodings._Default,
                                    Optional ByVal AutoDetectEncoding As Boolean = True,
                                    Optional ByVal Decrypt As Boolean = False) As Object

        ' Holds the raw text after "=" of the matching line before it is decoded and converted.
        Dim ret As String = Nothing

        Try
            ' Assigning the function name first makes DefaultValue the result of every early Exit
            ' Function and of a search that finds nothing.
            INIRead = DefaultValue

            If File.Trim.Length = 0 Then Exit Function
            If Section.Trim.Length = 0 Then Exit Function
            If Key.Trim.Length = 0 Then Exit Function

            If (System.IO.File.Exists(File)) Then
                Dim StreamReader As System.IO.StreamReader = Nothing
                Dim currentSection As String = Nothing
                Dim Line As String = Nothing
                Dim Datentyp As String

                'open file
                Section = "[" & Section.Trim.ToUpper & "]"

                Select Case Encoding
                    Case TextEncodings._ANSI1252
                        StreamReader = New StreamReader(File, System.Text.Encoding.GetEncoding(1252), AutoDetectEncoding)
                    Case TextEncodings._ASCII
                        StreamReader = New StreamReader(File, System.Text.Encoding.ASCII, AutoDetectEncoding)
                    Case TextEncodings._BigEndianUnicode
                        StreamReader = New StreamReader(File, System.Text.Encoding.BigEndianUnicode, AutoDetectEncoding)
                    Case TextEncodings._Unicode
                        StreamReader = New StreamReader(File, System.Text.Encoding.Unicode, AutoDetectEncoding)
                    Case TextEncodings._UTF7
                        StreamReader = New StreamReader(File, System.Text.Encoding.UTF7, AutoDetectEncoding)
                    Case TextEncodings._UTF8
                        StreamReader = New StreamReader(File, System.Text.Encoding.UTF8, AutoDetectEncoding)
                    Case Else
                        StreamReader = New StreamReader(File, System.Text.Encoding.Default, AutoDetectEncoding)
                End Select

                Do
                    Line = StreamReader.ReadLine

                    ' end of file reached: the key was not found
                    If IsNothing(Line) Then Exit Do

                    ' Each header replaces currentSection with its trimmed upper-case text, so "[
                    ' main ]" stays "[ MAIN ]" and does not match "[MAIN]". Lines before the first
                    ' header leave currentSection Nothing, which never equals the target.
                    If (Line.Trim.StartsWith("[") And Line.Trim.EndsWith("]")) Then
                        currentSection = Line.Trim.ToUpper
                    End If

                    ' we are only interested if we are in the correct section
                    If (currentSection = Section) Then
                        ' Same prefix rule as INIWrite: the trimmed, upper-cased line must start
                        ' with "KEY =" or "KEY=".
                        If (Line.Trim.ToUpper.StartsWith(Key.ToUpper & " =") Or Line.Trim.ToUpper.StartsWith(Key.ToUpper & "=")) Then
                            ' The value is everything after the first "=", trimmed, so "Path =
                            ' a=b" yields "a=b" and "Key=" yields an empty string.
                            ret = Line.Substring(Line.IndexOf("=") + 1).Trim
                            StreamReader.Close()

                            ' Decoding happens before conversion, so a typed value written with
                            ' Encrypt is first turned back into text and then converted.
                            If Decrypt Then
                                ret = Base64ToText(ret, False)
                            End If

                            ' The conversion target is the runtime type of DefaultValue. With
                            ' DefaultValue 0 and a stored "42" the result is the Integer 42; with
                            ' DefaultValue False, "True" gives True; for a type not listed, such
                            ' as Long, the raw string is returned.
                            Datentyp = DefaultValue.GetType.ToString

                            If Datentyp = "System.String" Then
                                INIRead = ret
                            ElseIf Datentyp = "System.Double" Then
                                ' CDbl parses according to the current culture settings; text that
                                ' cannot be converted throws, and the method then returns Nothing.
                                INIRead = CDbl(ret)
                            ElseIf Datentyp = "System.Int32" Then
                                INIRead = CInt(ret)
                            ElseIf Datentyp = "System.Boolean" Then
                                INIRead = CBool(ret)
                            Else
                                INIRead = ret
                            End If

                            ' The first match ends the search, so a later duplicate of the key in
                            ' the same section is never read.
                            Exit Do
                        End If
                    End If
                Loop

                ' Reached both after a match and when the file ended without one.
                StreamReader.Close()
            Else
                ' A missing file is not logged; the default is returned silently.
                INIRead = DefaultValue
            End If

        Catch ex As Exception
            ' Any exception, such as stored text that does not convert to the type of
            ' DefaultValue, makes the result Nothing rather than the default.
            INIRead = Nothing
            WriteErrorLog(ex.Message,
                          "INIRead",
                          File & "," & Section & "," & Key)
        End Try

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Entfernt einen Schlüssel aus einer INI-Datei
    ''' </summary>
    ''' <param name="File">Dateiname</param>
    ''' <param name="Section">Abschnitt</param>
    ''' <param name="Key">Optional: Schlüssel (wenn leer, wird der komplette Abschnitt gelöscht). Standard:String.Empty</param>
    ''' <param name="Encoding">Optional: TextEncodings.[____Encoding]. Standard: TextEncodings._Default</param>
    ''' <returns>Boolean</returns>
    ''' <history>
    ''' 	[]	02.06.2011	created
    ''' </history>
    ''' --------------------------------------------------------------------------------
    Public Shared Function INIRemoveKey(ByVal File As String,
                                        ByVal Section As String,
                                        Optional ByVal Key As String = "",
                                        Optional ByVal Encoding As FileIO.TextEncodings = FileIO.TextEncodings._Default,
                                        Optional ByVal AutoDetectEncoding As Boolean = True) As Boolean

        ' Collects the surviving lines, in order, for the rewrite below.
        Dim alFile As New ArrayList
        Dim i As Integer
        Dim strData As String
        Dim sR As System.IO.StreamReader
        Dim sW As System.IO.StreamWriter
        Dim strCurrentSection As String = ""

        Try
            ' Without the file nothing happens and the implicit result is False, the same as on
            ' failure.
            If (System.IO.File.Exists(File)) Then
                Select Case Encoding
                    Case TextEncodings._ANSI1252
                        sR = New StreamReader(File, System.Text.Encoding.GetEncoding(1252), AutoDetectEncoding)
                    Case TextEncodings._ASCII
                        sR = New StreamReader(File, System.Text.Encoding.ASCII, AutoDetectEncoding)
                    Case TextEncodings._BigEndianUnicode
                        sR = New StreamReader(File, System.Text.Encoding.BigEndianUnicode, AutoDetectEncoding)
                    Case TextEncodings._Unicode
                        sR = New StreamReader(File, System.Text.Encoding.Unicode, AutoDetectEncoding)
                    Case TextEncodings._UTF7
                        sR = New StreamReader(File, System.Text.Encoding.UTF7, AutoDetectEncoding)
                    Case TextEncodings._UTF8
                        sR = New StreamReader(File, System.Text.Encoding.UTF8, AutoDetectEncoding)
                    Case Else
                        sR = New StreamReader(File, System.Text.Encoding.Default, AutoDetectEncoding)
                End Select

                Do
                    strData = sR.ReadLine
                    If IsNothing(strData) Then Exit Do

                    ' Headers update the section state before the filter below, so each header is
                    ' judged as part of its own section. The stored header keeps inner spaces and
                    ' Section is not trimmed in the comparison, so " Main" never matches "[MAIN]".
                    If (strData.Trim.ToUpper.StartsWith("[") And strData.Trim.ToUpper.EndsWith("]")) Then
                        strCurrentSection = strData.Trim.ToUpper
                    End If

                    ' With an empty Key, no line of the matching section is kept. The header
                    ' is counted as part of the section by the test above, so the whole section
                    ' disappears up to the next header.
                    If strCurrentSection = "[" & Section.ToUpper & "]" Then
                        ' With a Key, each line of the section starting with "KEY =" or "KEY=" is
                        ' dropped and the rest, header included, is kept; for Key "a", a section
                        ' "[Main]" with "a=1" and "b=2" loses only "a=1".
                        If Key <> "" Then
                            If Not (strData.Trim.ToUpper.StartsWith(Key.ToUpper & " =") Or strData.Trim.ToUpper.StartsWith(Key.ToUpper & "=")) Then alFile.Add(strData)
                        End If
                    Else
                        ' Lines outside the target section are always kept.
                        alFile.Add(strData)
                    End If
                Loop

                ' Closed before the rewrite below opens the same file for writing.
                sR.Close()

            Else
                Exit Function
            End If

            ' The file is rewritten and truncated first even when nothing matched, using the
            ' selected encoding.
            Select Case Encoding
                Case TextEncodings._ANSI1252
                    sW = New StreamWriter(File, False, System.Text.Encoding.GetEncoding(1252))
                Case TextEncodings._ASCII
                    sW = New StreamWriter(File, False, System.Text.Encoding.ASCII)
                Case TextEncodings._BigEndianUnicode
                    sW = New StreamWriter(File, False, System.Text.Encoding.BigEndianUnicode)
                Case TextEncodings._Unicode
                    sW = New StreamWriter(File, False, System.Text.Encoding.Unicode)
                Case TextEncodings._UTF7
                    sW = New StreamWriter(File, False, System.Text.Encoding.UTF7)
                Case TextEncodings._UTF8
                    sW = New StreamWriter(File, False, System.Text.Encoding.UTF8)
                Case Else
                    sW = New StreamWriter(File, False, System.Text.Encoding.Default)
            End Select

            For i = 0 To alFile.Count - 1
                sW.WriteLine(alFile(i))
            Next

            sW.Close()

            ' True means the rewrite finished, not that a key or section was found.
            Return True

        Catch ex As Exception
            WriteErrorLog(ex.Message,
                          "INIRemoveKey",
                          File & "," & Section & "," & Key)
            Return False
        End Try

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Schreiben in eine INI-Datei im Hauptpfad mit dem Produktnamen der Applikation für den Dateinamen: Produktname.ini
    ''' </summary>
    ''' <param name="Section">*.ini Abschnitt</param>
    ''' <param name="Key">*.ini Schlüssel</param>
    ''' <param name="Value">Wert</param>
    ''' <param name="Encoding">Optional: TextEncodings.[____Encoding]. Standard: TextEncodings._Default</param>
    ''' <history>
    ''' 	[]	02.06.2011	created
    ''' </history>
    ''' --------------------------------------------------------------------------------
    Public Shared Function INISWrite(ByVal Section As String, ByVal Key As String, ByVal Value As Object,
                                     Optional ByVal Encoding As FileIO.TextEncodings = FileIO.TextEncodings._Default,
                                     Optional ByVal AutoDetectEncoding As Boolean = True,
                                     Optional ByVal Encrypt As Boolean = False) As Boolean

        ' The settings file is ProductName.ini in the application's start folder, so all INIS
        ' methods work on one shared file per application.
        Return INIWrite(Application.StartupPath & "\" & Application.ProductName & ".ini",
                        Section,
                        Key,
                        Value,
                        Encoding,
                        AutoDetectEncoding,
                        Encrypt)
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Lesen aus einer INI-Datei im Hauptpfad mit dem Produktnamen der Applikation für den Dateinamen: Produktname.ini
    ''' </summary>
    ''' <param name="Section">*.ini Abschnitt</param>
    ''' <param name="Key">*.ini Schlüssel</param>
    ''' <param name="DefaultValue">Optional: Rückgabewert, wenn Abschnitt oder Schlüssel nicht vorhanden sind</param>
    ''' <param name="Encoding">Optional: TextEncodings.[____Encoding]. Standard: TextEncodings._Default</param>
    ''' <returns>object</returns>
    ''' <history>
    ''' 	[]	02.06.2011	created
    ''' </history>
    ''' --------------------------------------------------------------------------------
    Public Shared Function INISRead(ByVal Section As String, ByVal Key As String,
                                    Optional ByVal DefaultValue As Object = "",
                                    Optional ByVal Encoding As FileIO.TextEncodings = FileIO.TextEncodings._Default,
                                    Optional ByVal AutoDetectEncoding As Boolean = True,
                                    Optional ByVal Decrypt As Boolean = False) As Object

        ' Reads the same file that INISWrite writes; DefaultValue and Decrypt behave as in
        ' INIRead.
        Return INIRead(Application.StartupPath & "\" & Application.ProductName & ".ini",
                       Section,
                       Key,
                       DefaultValue,
                       Encoding,
                       AutoDetectEncoding,
                       Decrypt)
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Entfernt einen Schlüssel aus einer INI-Datei im Hauptpfad mit dem Produktnamen der Applikation für den Dateinamen: Produktname.ini
    ''' </summary>
    ''' <param name="Section">*.ini Abschnitt</param>
    ''' <param name="Key">Optional: Schlüssel. Standard: String.Empty</param>
    ''' <param name="Encoding">Optional: TextEncodings.[____Encoding]. Standard: TextEncodings._Default</param>
    ''' <returns>Boolean</returns>
    ''' <history>
    ''' 	[]	02.06.2011	created
    ''' </history>
    ''' --------------------------------------------------------------------------------
    Public Shared Function INISRemoveKey(ByVal Section As String,
                                         Optional ByVal Key As String = "",
                                         Optional ByVal Encoding As FileIO.TextEncodings = FileIO.TextEncodings._Default,
                                         Optional ByVal AutoDetectEncoding As Boolean = True) As Boolean

        ' An empty Key, the default, removes the whole section through INIRemoveKey.
        Return INIRemoveKey(Application.StartupPath & "\" & Application.ProductName & ".ini", Section, Key, Encoding, AutoDetectEncoding)
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Gibt ein ArrayList Objekt zurück, welches alle Abschnitte als String beinhaltet
    ''' Imports System.Collections
    ''' </summary>
    ''' <param name="Encoding">Optional: TextEncodings.[____Encoding]. Standard: TextEncodings._Default</param>
    ''' <returns>alSections (ArrayList)</returns>
    ''' <remarks>zum Lesen nutzen: For Each strSection As String In alSections</remarks>
    ''' <history>
    ''' 	[]	02.06.2011	created
    ''' </history>
    ''' --------------------------------------------------------------------------------
    Public Shared Function INISGetSections(Optional ByVal Encoding As FileIO.TextEncodings = FileIO.TextEncodings._Default,
                                           Optional ByVal AutoDetectEncoding As Boolean = True) As ArrayList

        ' Lists sections of the same ProductName.ini used by the other INIS methods.
        Return INIGetSections(Application.StartupPath & "\" & Application.ProductName & ".ini", Encoding, AutoDetectEncoding)
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Gibt ein ArrayList Objekt zurück, welches alle Abschnitte als String beinhaltet
    ''' Imports System.Collections
    ''' </summary>
    ''' <param name="File">Dateiname</param>
    ''' <param name="Encoding">Optional: TextEncodings.[____Encoding]. Standard: TextEncodings._Default</param>
    ''' <returns>alSections (ArrayList)</returns>
    ''' <remarks>zum Lesen nutzen: For Each strSection As String In alSections</remarks>
    ''' <history>
    ''' 	[]	02.06.2011	created
    ''' </history>
    ''' --------------------------------------------------------------------------------
    Public Shared Function INIGetSections(ByVal File As String,
                                          Optional ByVal Encoding As FileIO.TextEncodings = FileIO.TextEncodings._Default,
                                          Optional ByVal AutoDetectEncoding As Boolean = True) As ArrayList

        ' Names are added in file order and duplicates are kept.
        Dim alSections As New ArrayList
        Dim sTmp As String
        Dim data() As String

        Try
            sTmp = String.Empty

            ' CR is dropped and the text is split on LF, which handles CRLF and LF line ends
            ' (INIWrite writes LF under Mono). A missing file yields one empty element and so
            ' an empty list.
            data = FileRead(File, 0, Encoding, AutoDetectEncoding).Replace(vbCr, String.Empty).Split(CChar(vbLf))

            For i As Integer = 0 To data.Length - 1
                ' Only lines that are a bracketed header after trimming count; the brackets are
                ' cut off but inner spaces stay, so "[ Main ]" becomes " Main ".
                sTmp = data(i).Trim
                If sTmp.StartsWith("[") AndAlso sTmp.EndsWith("]") Then
                    alSections.Add(sTmp.Substring(1, sTmp.Length - 2))
                End If
            Next
            Return alSections
        Catch ex As Exception
            WriteErrorLog(ex.Message,
                          "INIGetSections",
                          File)
            ' Nothing signals failure, including a failed FileRead, whose Nothing result makes the
            ' Replace call throw into this Catch.
            Return Nothing
        End Try

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Gibt ein ArrayList Objekt zurück, welches alle Werte des angegebenen Schlüssels als String beinhaltet
    ''' Imports System.Collections
    ''' </summary>
    ''' <param name="Key">Gesuchter Schlüsselname</param>
    ''' <param name="Encoding">Optional: TextEncodings.[____Encoding]. Standard: TextEncodings._Default</param>
    ''' <returns>alValues (ArrayList)</returns>
    ''' <history>
    ''' 	[]	02.06.2011	created
    ''' </history>
    ''' --------------------------------------------------------------------------------
    Public Shared Function INISGetValues(ByVal Key As String,
                                         Optional ByVal Encoding As FileIO.TextEncodings = FileIO.TextEncodings._Default,
                            Optional ByVal AutoDetectEncoding As Boolean = True) As ArrayList

        ' Searches the same ProductName.ini as the other INIS methods.
        Return INIGetValues(Application.StartupPath & "\" & Application.ProductName & ".ini", Key, Encoding, AutoDetectEncoding)
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Gibt ein ArrayList Objekt zurück, welches alle Werte des angegebenen Schlüssels als String beinhaltet
    ''' Imports System.Collections
    ''' </summary>
    ''' <param name="File">Dateiname</param>
    ''' <param name="Key">Gesuchter Schlüsselname</param>
    ''' <param name="Encoding">Optional: TextEncodings.[____Encoding]. Standard: TextEncodings._Default</param>
    ''' <returns>alValues (ArrayList)</returns>
    ''' <history>
    ''' 	[]	02.06.2011	created
    ''' </history>
    ''' --------------------------------------------------------------------------------
    Public Shared Function INIGetValues(ByVal File As String, ByVal Key As String,
                                        Optional ByVal Encoding As FileIO.TextEncodings = FileIO.TextEncodings._Default,
                                        Optional ByVal AutoDetectEncoding As Boolean = True) As ArrayList

        ' Receives every value of the key in file order.
        Dim alValues As New ArrayList
        Dim sTmp As String
        Dim data() As String

        Try
            sTmp = String.Empty

            ' Same splitting as INIGetSections: CR removed, split on LF; a missing file gives one
            ' empty line and so no values.
            data = FileRead(File, 0, Encoding, AutoDetectEncoding).Replace(vbCr, String.Empty).Split(CChar(vbLf))

            For i As Integer = 0 To data.Length - 1
                sTmp = data(i).Trim
                ' Unlike INIRead, this scans every line regardless of section, and Key is trimmed
                ' before matching. For Key "host" and lines "[A]", "Host=x", "[B]", "host = y" the
                ' result is "x", "y".
                If (sTmp.ToUpper.StartsWith(Key.ToUpper.Trim & " =") Or sTmp.ToUpper.StartsWith(Key.ToUpper.Trim & "=")) AndAlso sTmp.Contains("=") Then
                    ' The value is the text after the first "=", trimmed, as in INIRead, but
                    ' always returned as a string without decoding.
                    alValues.Add(sTmp.Substring(sTmp.IndexOf("=") + 1).Trim)
                End If
            Next
            Return alValues
        Catch ex As Exception
            WriteErrorLog(ex.Message,
                          "INIGetValues",
                          File)
            ' Nothing signals failure, as in INIGetSections.
            Return Nothing
        End Try
    End Function

#Region "Log"
    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Schreiben in die LOG-Datei
    ''' </summary>
    ''' <param name="Message">Optional</param>
    ''' <param name="StartNewLog">Optional</param>
    ''' <returns>Boolean</returns>
    ''' <history>
    ''' 	[]	02.06.2011	created
    ''' </history>
    ''' --------------------------------------------------------------------------------
    Public Overloads Shared Function LogWrite(ByVal Source As String, ByVal Action As String, Optional ByVal Message As String = Nothing, Optional ByVal StartNewLog As Boolean = False) As Boolean
        Dim str As String

        Try
            Dim ProzessName As String
            Dim ProzessID As String

            ' Process name and ID go into each line, so entries from different running instances
            ' in the same log can be told apart.
            ProzessName = Process.GetCurrentProcess.ProcessName
            ProzessID = Process.GetCurrentProcess.Id.ToString

            ' Only the machine name, domain name, user name and current directory are read from
            ' the returned information.
            Dim sInfo As MySystem = getSystemInformation()
            ' The line has the form "[time] machine@domain: user@directory: process@id: Source
            ' [Action]", with " (Message)" appended only when a message is given.
            str = "[" & Now.ToString & "] " & sInfo.Machine.Name & "@" & sInfo.Machine.DomainName & ": " & sInfo.UserName & "@" & sInfo.Directory.Current & ": " & ProzessName & "@" & ProzessID & ": " & Source & " [" & Action & "]"
            If Message IsNot Nothing Then
                str += " (" & Message & ")"
            End If
            ' The log is ProductName.log in the start folder; StartNewLog is passed as FileWrite's
            ' Overwrite, so True replaces the log with this single line and False appends it.
            ' FileWrite logs its own failures and returns False.
            Return FileWrite(Application.StartupPath & "\" & Application.ProductName & ".log", str, StartNewLog, TextEncodings._Default)
        Catch ex As Exception
            ' Errors while gathering the information go to the error log through the exception
            ' overload; the function then ends without a Return and yields False.
            WriteErrorLog(ex)
        End Try
    End Function

#End Region

#Region "ConfigFileFunctions"
    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Schreiben in eine Config-Datei mit dem Produktnamen der Applikation für den Dateinamen: Config.Dat
    ''' </summary>
    ''' <param name="Section">*.ini Abschnitt</param>
    ''' <param name="Key">*.ini Schlüssel</param>
    ''' <param name="Value">Wert</param>
    ''' <param name="PrivateConfig">Optional: True oder False. Standard: True</param>
    ''' <param name="Encoding">Optional: TextEncodings.[____Encoding]. Standard: TextEncodings._Default</param>
    ''' <history>
    ''' 	[]	02.06.2011	created
    ''' </history>
    ''' --------------------------------------------------------------------------------
    Public Shared Function ConfigSWrite(ByVal Section As String, ByVal Key As String, ByVal Value As Object,
                                        Optional ByVal PrivateConfig As Boolean = True,
                                        Optional ByVal Encoding As FileIO.TextEncodings = FileIO.TextEncodings._Default,
                                        Optional ByVal AutoDetectEncoding As Boolean = True,
                                        Optional ByVal Encrypt As Boolean = False) As Boolean

        ' The product name becomes the configuration folder name, so the file is
        ' ProductName\Config.Dat under the per-user or all-users application data folder.
        Return ConfigWrite(Application.ProductName,
                           Section,
                           Key,
                           Value,
                           PrivateConfig,
                           Encoding,
                           AutoDetectEncoding,
                           Encrypt)
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Schreiben in eine Config-Datei mit dem Produktnamen der Applikation für den Dateinamen: Config.Dat,
    ''' </summary>
    ''' <param name="Section">*.ini Abschnitt</param>
    ''' <param name="Key">*.ini Schlüssel</param>
    ''' <param name="Value">Zeichenfolge</param>
    ''' <param name="PrivateConfig">Optional: True oder False. Standard: True</param>
    ''' <param name="Encoding">Optional: TextEncodings.[____Encoding]. Standard: TextEncodings._Default</param>
    ''' <history>
    ''' 	[]	02.06.2011	created
    ''' </history>
    ''' --------------------------------------------------------------------------------
    Public Shared Function ConfigWrite(ByVal ApplicationName As String, ByVal Section As String, ByVal Key As String, ByVal Value As Object,
                                       Optional ByVal PrivateConfig As Boolean = True,
                                       Optional ByVal Encoding As FileIO.TextEncodings = FileIO.TextEncodings._Default,
                                       Optional ByVal AutoDetectEncoding As Boolean = True,
                                       Optional ByVal Encrypt As Boolean = False) As Boolean

        Dim strApplicationConfigPath As String

        Try
            ' PrivateConfig True picks the current user's application data folder, False the
            ' machine-wide common application data folder; either way the file is Config.Dat in a
            ' subfolder named ApplicationName.
            If PrivateConfig Then
                strApplicationConfigPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & ApplicationName ' Speicherort unter "%APPDATA%"
            Else
                strApplicationConfigPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName ' Speicherort unter "%ProgramData%"
            End If

            ' The folder is created on the first write so INIWrite can create Config.Dat inside
            ' it; CreateDirectory also creates missing parent folders.
            If Not System.IO.Directory.Exists(strApplicationConfigPath) Then
                Call System.IO.Directory.CreateDirectory(strApplicationConfigPath)
            End If

            ' The value is converted here and INIWrite below is called without Encrypt, so the
            ' stored text is converted exactly once.
            If Encrypt Then
                Value = TextToBase64(Database.NINS(Value, "", ""), False)
            End If

            ' The result comes straight from INIWrite, including its False for a blank Section or
            ' Key.
            Return INIWrite(strApplicationConfigPath & "\Config.Dat", Section, Key, Value, Encoding, AutoDetectEncoding)

        Catch ex As Exception
            ' The logged detail carries application name, section, key and value, the value
            ' possibly already converted.
            WriteErrorLog(ex.Message,
                          "ConfigWrite",
                          ApplicationName & "," & Section & "," & Key & "," & CStr(Value))
            Return False
        End Try

    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Lesen aus einer Config-Datei mit dem Produktnamen der Applikation für den Dateinamen: Config.Dat
    ''' </summary>
    ''' <param name="Section">*.ini Abschnitt</param>
    ''' <param name="Key">*.ini Schlüssel</param>
    ''' <param name="DefaultValue">Optional: Wert, der bei Abschnitt oder Schlüssel-Fehler zurückgegeben wird. Standard: string.empty</param>
    ''' <param name="PrivateConfig">Optional: True oder False. Standard: True</param>
    ''' <param name="Encoding">Optional: TextEncodings.[____Encoding]. Standard: TextEncodings._Default</param>
    ''' <returns>Wert (Object)</returns>
    ''' <history>
    ''' 	[]	02.06.2011	created
    ''' </history>
    ''' --------------------------------------------------------------------------------
    Public Overloads Shared Function ConfigSRead(ByVal Section As String, ByVal Key As String,
                                                 Optional ByVal DefaultValue As Object = "",
                                                 Optional ByVal PrivateConfig As Boolean = True,
                                                 Optional ByVal Encoding As FileIO.TextEncodings = FileIO.TextEncodings._Default,
                                                 Optional ByVal AutoDetectEncoding As Boolean = True,
                                                 Optional ByVal Decrypt As Boolean = False) As Object

        ' Reads the folder and file that ConfigSWrite writes when PrivateConfig is the same on
        ' both calls; a different PrivateConfig looks in the other folder.
        Return ConfigRead(Application.ProductName,
                          Section,
                          Key,
                          DefaultValue,
                          PrivateConfig,
                          Encoding,
                          AutoDetectEncoding,
                          Decrypt)
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <param name="Section">*.ini Abschnitt</param>
    ''' <param name="Key">*.ini Schlüssel</param>
    ''' <param name="DefaultValue">Optional: Wert, der bei Abschnitt oder Schlüssel-Fehler zurückgegeben wird. Standard: string.empty</param>
    ''' <param name="PrivateConfig">Optional: True oder False. Standard: True</param>
    ''' <param name="Encoding">Optional: TextEncodings.[____Encoding]. Standard: TextEncodings._Default</param>
    ''' <returns>Wert (Object)</returns>
    ''' <history>
    ''' 	[]	02.06.2011	created
    ''' </history>
    ''' --------------------------------------------------------------------------------
    Public Shared Function ConfigRead(ByVal ApplicationName As String, ByVal Section As String, ByVal Key As String,
                                      Optional ByVal DefaultValue As Object = "",
                                      Optional ByVal PrivateConfig As Boolean = True,
                                      Optional ByVal Encoding As FileIO.TextEncodings = FileIO.TextEncodings._Default,
                                      Optional ByVal AutoDetectEncoding As Boolean = True,
                                      Optional ByVal Decrypt As Boolean = False) As Object

        Dim strConfigFile As String
        Try
            ' The path is built the same way as in ConfigWrite, but the folder is never created
            ' here.
            If PrivateConfig Then
                strConfigFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & ApplicationName & "\Config.Dat"
            Else
                strConfigFile = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & ApplicationName & "\Config.Dat"
            End If

            ' A missing Config.Dat returns DefaultValue without logging or creating anything.
            If System.IO.File.Exists(strConfigFile) Then
                ' With Decrypt, INIRead decodes the stored value before converting it to the
                ' type of DefaultValue, and returns a missing key's DefaultValue as is; this
                ' reverses the single encoding done in ConfigWrite.
                Return INIRead(strConfigFile, Section, Key, DefaultValue, Encoding, AutoDetectEncoding, Decrypt)
            Else
                Return DefaultValue
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message,
                          "ConfigRead",
                          ApplicationName & "," & Section & "," & Key)
            ' INIRead handles its own exceptions and returns Nothing for them, so failures inside
            ' or outside it both end as Nothing.
            Return Nothing
        End Try
    End Function

#End Region
End Class
