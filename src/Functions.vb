Imports System.Text
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Security.Cryptography

''' <summary>
''' Shared helpers. Most catch every exception, log it to ERROR.LOG through FileIO.WriteErrorLog and
''' return Nothing, False or a fallback value instead of throwing.
''' </summary>
Public Class Functions

#Region "Member Variables"
    ''' <summary>
    ''' Enter and Leave skip recolouring the control that currently has focus; GotFocus and
    ''' LostFocus always recolour it.
    ''' </summary>
    Public Enum HoverEffect
        Enter
        Leave
        GotFocus
        LostFocus
    End Enum

    Public Structure MyDirectoryies
        Dim Windows As String
        Dim Current As String
    End Structure

    Public Structure MyAppliction
        Dim CommandLineParameters As ArrayList
        Dim Version As String
        Dim UsedBytes As Long

    End Structure

    Public Structure MyOperationSystem
        Dim Platform As String
        Dim Version As String
        Dim GroupName As String
        Dim Name As String
    End Structure

    Public Structure MyMachine
        Dim Name As String
        Dim LifeTime As Long
        Dim DomainName As String
        Dim EnvironmentVariables As ArrayList
    End Structure

    ''' <summary>
    ''' Filled by getSystemInformation.
    ''' </summary>
    Public Structure MySystem
        Dim Directory As MyDirectoryies
        Dim Appliction As MyAppliction
        Dim Machine As MyMachine
        Dim OperationSystem As MyOperationSystem
        Dim UserName As String
        Dim UserInteractiveLogin As Boolean
    End Structure

    ''' <summary>
    ''' One entry per control from collectControls. Form and Parent hold names, not references.
    ''' </summary>
    Public Structure MyControlData
        Dim Form As String
        Dim Type As String
        Dim Name As String
        Dim Text As String
        Dim Parent As String
        Dim Visible As Boolean
        Dim Enabled As Boolean
    End Structure

#End Region

#Region "centerForm(Window As Form)"
    ''' <summary>
    ''' zentriert das Fenster
    ''' </summary>
    ''' <param name="Window">Fenster, das zentriert werden soll</param>
    ''' <remarks></remarks>
    Public Shared Sub centerForm(ByRef Window As Form)
        With Window
            Try
                ' When the window has no MdiParent, this access throws and the Catch centres the
                ' window on the primary screen. The Double result of "/" is rounded when assigned,
                ' e.g. (1000 - 401) / 2 = 299.5 becomes 300.
                .Left = (.MdiParent.ClientSize.Width - .Width) / 2
                .Top = (.MdiParent.ClientSize.Height - .Height) / 2
            Catch
                ' The full screen bounds are used, so the taskbar area counts. A window larger
                ' than the screen gets a negative Left or Top.
                .Left = (Screen.PrimaryScreen.Bounds.Width - .Width) / 2
                .Top = (Screen.PrimaryScreen.Bounds.Height - .Height) / 2
            End Try
        End With
    End Sub
#End Region

#Region "minimizeForm(ByRef Fenster As Form)"
    ''' <summary>
    ''' prüft und setzt das minimal Maß.
    ''' </summary>
    ''' <param name="Fenster">Mit minimum</param>
    ''' <returns>false, wenn ein Fehler auftaucht.</returns>
    ''' <remarks></remarks>
    Public Shared Function minimizeForm(ByRef Fenster As Form) As Boolean
        Try
            ' Überprüfen, ob das Formular überhaupt verkleinert wird:
            If Fenster.WindowState = FormWindowState.Minimized Then Return False

            ' Breite überprüfen:
            If Fenster.Width < Fenster.MinimumSize.Width Then _
                Fenster.Width = Fenster.MinimumSize.Width
            ' Höhe überprüfen:
            If Fenster.Height < Fenster.MinimumSize.Height Then _
                Fenster.Height = Fenster.MinimumSize.Height

            Return True
        Catch ex As Exception
            minimizeForm = False : FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False)
        End Try
    End Function

#End Region

#Region "collectControls(MyControl As Control, CollectControlList As ArrayList, WithMe As Boolean = True) as boolean"
    ''' <summary>
    ''' Walks the control tree depth-first and appends one MyControlData per control. The starting
    ''' control comes first when WithMe is True, then each child followed by its own descendants.
    ''' The given list is appended to, never cleared.
    ''' </summary>
    Public Shared Function collectControls(ByRef MyControlList As ArrayList, _
                                           ByVal MyControl As Control, _
                                           Optional ByVal WithMe As Boolean = True) As Boolean
        ' MyControlData is a Structure, so every Add stores a boxed copy. Reusing ControlData for
        ' the next control does not change earlier entries.
        Dim ControlData As MyControlData
        Try

            collectControls = True

            If WithMe = True Then
                With MyControl
                    ControlData.Type = .GetType.ToString
                    ControlData.Name = .Name
                    ControlData.Text = .Text
                    ControlData.Enabled = .Enabled
                    ControlData.Visible = .Visible
                    ' FindForm returns Nothing for a control that is not on a form, and .Name then
                    ' throws. The Catch returns False, and entries added before that point stay in
                    ' the list.
                    ControlData.Form = .FindForm.Name
                    If IsNothing(.Parent) = False Then
                        ControlData.Parent = .Parent.Name
                    End If
                End With

                MyControlList.Add(ControlData)
            End If

            For Each Ctrl As Control In MyControl.Controls

                With Ctrl
                    ControlData.Type = .GetType.ToString
                    ControlData.Name = .Name
                    ControlData.Text = .Text
                    ControlData.Enabled = .Enabled
                    ControlData.Visible = .Visible
                    ControlData.Form = .FindForm.Name
                    If IsNothing(.Parent) = False Then
                        ControlData.Parent = .Parent.Name
                    End If
                End With

                MyControlList.Add(ControlData)
                ' WithMe:=False keeps the child from being added twice, because this loop has
                ' already added it.
                collectControls(MyControlList, Ctrl, WithMe:=False)
            Next

        Catch ex As Exception
            collectControls = False
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False)
        End Try
    End Function

#End Region

#Region "ByteToString(Bytes() As Byte) as string"
    ''' <summary>
    ''' Holt aus einem Byte-Array alle Byte-Strings und verbindet sie mit vbCr
    ''' </summary>
    ''' <param name="ByteArray">Array, das zurückgegeben wird.</param>
    ''' <returns>String aus den einzelnen Bytes, getrennt durch vbCr</returns>
    ''' <remarks></remarks>
    Public Shared Function ByteToString(ByVal ByteArray() As Byte) As String

        ' Each byte becomes its decimal text, joined by vbCr with none after the last: {72, 0,
        ' 255} gives "72" & vbCr & "0" & vbCr & "255". An empty array gives an empty string.
        ' Nothing throws, is logged and returns Nothing.
        Try
            ' Variables needed
            Dim ReturnValue As String = String.Empty

            ' get the bytes
            For CountCharacters As Long = 0 To ByteArray.Length - 1
                If CountCharacters = 0 Then
                    ' first byte
                    ReturnValue &= CStr(ByteArray(CountCharacters))
                Else
                    ' all other bytes
                    ReturnValue &= vbCr & CStr(ByteArray(CountCharacters))
                End If
            Next

            ' give it back
            Return ReturnValue
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False)
            Return Nothing
        End Try

    End Function

#End Region

#Region "StringToByte(Text As String) as byte()"
    ''' <summary>
    ''' Zerlegt einen Text in seine Zeilen und markiert diese jeweils als Byte. Alle Zeilen werden wieder in einem Array zurückgegeben.
    ''' </summary>
    ''' <param name="Text">Text, der aufzusplitten ist.</param>
    ''' <returns>Bytes[], aufgesplittet für jede Zeile</returns>
    ''' <remarks>Die Zeilenumbrüche dürfen NICHT gemischt sein (ENTWEDER "vbLf" ODER  "Chr(13)&amp;Chr(10)")</remarks>
    Public Shared Function StringToByte(ByVal Text As String) As Byte()

        ' Reverses ByteToString. Every LF becomes a CR before splitting on CR, so CR LF, CR and
        ' LF separated text give the same entries. Entries that are empty or only whitespace
        ' are skipped.
        Try

            ' Variables needed
            Dim StringArray() As String = Text.Replace(vbLf, vbCr).Split(CType(vbCr, Char)) ' convert to string array, line feeds taken as line ends
            Dim Conversion As New List(Of Byte) ' the converted array value
            For CountCharacters As Long = 0 To StringArray.Length - 1
                If StringArray(CountCharacters).Trim.Length > 0 Then ' without empty bytes
                    ' CByte throws for text that is not a number or lies outside 0..255. The whole
                    ' call then returns Nothing, not the bytes read so far.
                    Conversion.Add(CByte(StringArray(CountCharacters)))
                End If
            Next

            ' values to the array converted
            Return Conversion.ToArray()
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False)
            Return Nothing
        End Try

    End Function
#End Region

#Region "BoolToByte("
    ''' <summary>
    ''' Konverter von Boolschen-Werten zu Byte
    ''' </summary>
    ''' <param name="Bool">Wert, der konvertiert werden muss.</param>
    ''' <returns>0 oder 1</returns>
    ''' <remarks></remarks>
    Public Shared Function BoolToByte(ByVal Bool As Boolean, Optional ByVal ByteTrue As Byte = 1, Optional ByVal ByteFalse As Byte = 0) As Byte

        Try
            ' ByteTrue and ByteFalse let callers map to other codes, e.g. BoolToByte(False, 255,
            ' 1) gives 1.
            If Bool = True Then Return ByteTrue

            Return ByteFalse

        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False)
            Return ByteFalse
        End Try

    End Function

#End Region

#Region "ByteToBool"

    ''' <summary>
    ''' Konvertiet einen Byte-Wert nach Bolean
    ''' </summary>
    ''' <param name="Number">Byte-Zahl, die konvertiert wird.</param>
    ''' <returns>true bei 1 oder mehr, bei 0 false, bezieht sich nicht auf die eigentliche Zahl.</returns>
    ''' <remarks></remarks>
    Public Shared Function ByteToBool(ByVal Number As Byte, Optional ByVal ByteFalse As Byte = 0) As Boolean

        Try
            ' Any non-zero byte is True, so 1 and 255 both map to True.
            If Not Number = 0 Then Return True

            Return False
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False)
            Return False
        End Try


    End Function

#End Region

#Region "Swap(Value1 As Object, Value2 As Object) as boolean"
    ''' <summary>
    ''' Vertauscht die Werte.
    ''' </summary>
    ''' <param name="Value1">1. Wert</param>
    ''' <param name="Value2">2. Wert</param>
    ''' <returns>true ist ok, bei false aufgetretene Fehler genauer ansehen</returns>
    ''' <remarks></remarks>
    Public Shared Function Swap(ByRef Value1 As Object, ByRef Value2 As Object) As Boolean

        Try

            ' The temporary keeps Value1 before it is overwritten. Both arguments are ByRef, so
            ' the caller's variables are exchanged.
            Dim Value As Object = Value1
            Value1 = Value2
            Value2 = Value

            Return True

        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False) : Return False
        End Try

    End Function
#End Region

#Region "Percent(G As Integer, W As Integer) as integer"
    ''' <summary>
    ''' Berechnet Prozent
    ''' </summary>
    ''' <param name="G">Höchstwert</param>
    ''' <param name="W">momentanen Wert</param>
    ''' <returns>100, wenn Error, sonst Zahl zw. 0 und 100 Prozent</returns>
    ''' <remarks>ABS-Wert</remarks>
    Public Shared Function Percent(ByVal G As Integer, ByVal W As Integer) As Integer
        Try

            ' Both divisions are floating point, so G = 0 gives Infinity or NaN instead of
            ' DivideByZeroException. CInt of those throws OverflowException and the Catch returns
            ' 100. Example: G = 200 and W = 50 gives 50 / 2 = 25. The result is not capped, so G =
            ' 50 and W = 75 gives 150. CInt rounds half to even, so G = 8 and W = 1 gives 12.5,
            ' which becomes 12.
            Return CInt(Math.Abs(W / (G / 100)))

        Catch ex As Exception
            Return 100
        End Try


    End Function
#End Region

#Region "hashText(TextToHash As String) as string"
    ''' <summary>
    ''' Konvertiert einen String in einen Hash.
    ''' </summary>
    ''' <param name="TextToHash">Text, der gehashed werden soll.</param>
    ''' <returns>Base64-String des Hash</returns>
    ''' <remarks>gleiche Werte, gleicher Hash</remarks>
    Public Shared Function hashText(ByVal TextToHash As String) As String
        Try

            ' SHA-1 over the UTF-8 bytes. The 20-byte digest becomes a 28-character Base64 string
            ' ending in "=". Equal input text always gives equal output. Nothing as input throws
            ' in GetBytes and returns Nothing.
            Dim CryptoService As New SHA1CryptoServiceProvider()
            Dim dataToHash As Byte() = System.Text.Encoding.UTF8.GetBytes(TextToHash)
            Dim hash As Byte() = CryptoService.ComputeHash(dataToHash)

            ' Clear releases the provider's resources once the hash is taken.
            CryptoService.Clear()

            Return Convert.ToBase64String(hash)

        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False)
            Return Nothing
        End Try
    End Function
#End Region

#Region "alphaNum(Text As String) as String"
    ''' <summary>
    ''' Nur die Buchstaben und Nummern aus dem Text und Sonderzeichen werden herausgefiltert.
    ''' </summary>
    ''' <param name="Text">Text, der gefiltert werden soll.</param>
    ''' <returns>string mit Text A-Z und Zahlen 0-9</returns>
    ''' <remarks></remarks>
    Public Shared Function alphaNum(ByVal Text As String) As String
        Try

            ' In Visual Basic, comparing a string with Nothing using = treats Nothing as an empty
            ' string, so both Nothing and "" return Nothing here.
            If Text = Nothing Then Return Nothing
            Dim ReturnValue As String = String.Empty
            Dim CountChars As Integer
            Dim CheckChar As String
            ' Upper-casing first keeps lowercase letters that the A..Z check below would otherwise
            ' drop. The result is always upper case, e.g. "ab-12c" gives "AB12C".
            Text = Text.ToUpper ' nur groß

            For CountChars = 0 To Len(Text) - 1
                CheckChar = Text.Substring(CountChars, 1)
                If CheckChar >= "A" AndAlso CheckChar <= "Z" Then

                    ReturnValue += Text.Substring(CountChars, 1)
                ElseIf CheckChar >= "0" AndAlso CheckChar <= "9" Then

                    ReturnValue += Text.Substring(CountChars, 1)

                End If
            Next CountChars


            Return ReturnValue

        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False)
            Return Nothing
        End Try
    End Function
#End Region

#Region "repeatString(Text As String, Count As Integer) as string"
    ''' <summary>
    ''' Wiederholt den Text <b>Count</b>-mal.
    ''' </summary>
    ''' <param name="Text">Text, der wiederholt werden soll.</param>
    ''' <param name="Count">Anzahl, wie oft <b>Text</b> wiederholt werden soll.</param>
    ''' <returns>1mal Text+Text+Text+...+...</returns>
    ''' <remarks></remarks>
    Public Shared Function repeatString(ByVal Text As String, ByVal Count As Integer) As String
        Try

            Dim ReturnValue As String = String.Empty

            ' A Count of 0 or less skips the loop and returns an empty string.
            For I = 1 To Count
                ReturnValue += Text

            Next

            Return ReturnValue
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False)
            Return Nothing
        End Try
    End Function
#End Region

#Region "countOf(Text As String, CountChar As String, Optional ToUpper As Boolean = False) as integer"
    ''' <summary>
    ''' Sucht mehrerfach vorhandene Zeichen.
    ''' </summary>
    ''' <param name="Text">Text, indem gesucht werden muss.</param>
    ''' <param name="CountChar">das gesuchte Zeichen.</param>
    ''' <param name="ToUpper">Soll Groß und Kleinschreibung ignoriert werden? (Vorsicht große/kleine Texte)</param>
    ''' <returns>positive Zahl, wenn Char ein mal oder mehr gefunden ist. ansonsten 0. -1 deutet auf Fehler.</returns>
    ''' <remarks>gibt an, wie oft CountChar im Text enthalten ist. case-sensitive, außer bei ToUpper</remarks>
    Public Shared Function countOf(ByVal Text As String, ByVal CountChar As String, Optional ByVal ToUpper As Boolean = False) As Integer
        Try

            countOf = 0

            If ToUpper = True Then
                Text = Text.ToUpper()
                CountChar = CountChar.ToUpper
            End If

            ' Nicht enhalten
            If Text.IndexOf(CountChar) < 0 Then
                Return 0
            End If

            ' Every start position is tested, so overlapping matches count: "aaaa" with "aa" gives
            ' 3.
            For I = 0 To Text.Length - CountChar.Length

                If Text.Substring(I, CountChar.Length) = CountChar Then countOf += 1

            Next

        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False)
            Return -1
        End Try

    End Function
#End Region

#Region "max(Value1 As Integer, Value2 As Integer) as integer"
    ''' <summary>
    ''' Ermittelt den größten Wert
    ''' </summary>
    ''' <param name="Value1">1. Wert</param>
    ''' <param name="Value2">2. Wert</param>
    ''' <returns>der höchste Wert unter Value1+2. bei Error 0.</returns>
    ''' <remarks></remarks>
    Public Shared Function max(ByVal Value1 As Integer, ByVal Value2 As Integer) As Integer
        Try

            If Value1 > Value2 Then
                Return Value1
            Else
                Return Value2
            End If

        Catch ex As Exception
            ' The Catch has no Return, so reaching it ends the function with the Integer default
            ' 0.
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False)
        End Try
    End Function
#End Region

#Region "min(Value1 As Integer, Value2 As Integer)"
    ''' <summary>
    ''' Ermittelt den kleinsten Wert
    ''' </summary>
    ''' <param name="Value1">1. Wert</param>
    ''' <param name="Value2">2. Wert</param>
    ''' <returns>der kleinste Wert unter Value1+2. bei Error 0.</returns>
    ''' <remarks></remarks>
    Public Shared Function min(ByVal Value1 As Integer, ByVal Value2 As Integer) As Integer
        Try

            If Value1 < Value2 Then
                Return Value1
            Else
                Return Value2
            End If

        Catch ex As Exception
            ' The Catch has no Return, so reaching it yields 0.
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False)
        End Try
    End Function
#End Region

#Region "lastPosition(Text As String, Zeichen As String, Optional Anzahl As Integer = 1) as integer"
    ''' <summary>
    ''' Sucht vom Ende n-mal vorkommendes
    ''' </summary>
    ''' <param name="Text">Text, in dem gesucht wird.</param>
    ''' <param name="Zeichen">Das zu suchende Zeichen.</param>
    ''' <param name="Anzahl">Wann, 1 = letzter Fund, 2 = 2. letzter Fund.</param>
    ''' <returns>Position, wo die Anzahl steht. -1 ist ein Fehler.</returns>
    ''' <remarks></remarks>
    Public Shared Function lastPosition(ByVal Text As String, ByVal Zeichen As String, Optional ByVal Anzahl As Integer = 1) As Integer
        Try

            Dim Pos As Integer = 0
            Dim Count As Integer = 0

            ' Scans from the last possible start down to 0 and counts overlapping matches;
            ' positions are zero-based. Example: "a.b.c" with "." and Anzahl 2 finds matches at 3,
            ' then 1, so 1 is returned.
            For Pos = Text.Length - Zeichen.Length To 0 Step -1

                If Text.Substring(Pos, Zeichen.Length) = Zeichen Then
                    Count += 1
                    ' Because the test is >=, an Anzahl of 0 or less behaves like 1 and returns
                    ' the last match.
                    If Count >= Anzahl Then Return Pos
                End If

            Next

            ' Fewer than Anzahl matches, or Zeichen longer than Text, give -1. Errors in this
            ' function are not logged.
            Return -1

        Catch ex As Exception
            Return -1
        End Try
    End Function
#End Region

#Region "TextToBase64(Text As String, Optional CRLF2LF As Boolean = False) as String"
    ''' <summary>
    ''' Wandelt einen Text in einen Base64-Text um.
    ''' </summary>
    ''' <param name="Text">Text, der konvertiert werden soll.</param>
    ''' <param name="CRLF2LF">Soll das Zeilenvorschubszeichen verändert werden?</param>
    ''' <returns>Base64-kodierter Text</returns>
    ''' <remarks></remarks>
    Public Shared Function TextToBase64(ByVal Text As String, Optional ByVal CRLF2LF As Boolean = False) As String
        Try


            ' Turning CR LF into LF first makes text with either line ending encode to the same
            ' Base64. Base64ToText with LF2CRLF restores CR LF. Example: "Hi" gives "SGk=".
            If CRLF2LF = True Then
                Text = Text.Replace(vbCrLf, vbLf)
            End If

            Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Text))

        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Base64ToText(Text As String, Optional LF2CRLF As Boolean = False) as String"
    ''' <summary>
    ''' Konvertiert einen Base64-String in einen Text.
    ''' </summary>
    ''' <param name="Text">Text, der dekodiert werden soll.</param>
    ''' <param name="LF2CRLF">Soll das Zeilenvorschubszeichen verändert werden?</param>
    ''' <returns>dekodierter Text</returns>
    ''' <remarks></remarks>
    Public Shared Function Base64ToText(ByVal Text As String, Optional ByVal LF2CRLF As Boolean = False) As String
        Try

            If LF2CRLF = True Then
                ' Every LF becomes CR LF, so decoded text that already holds CR LF ends up with CR
                ' CR LF. Text that is not valid Base64 throws FormatException and returns Nothing.
                Return Replace(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(Text)), vbLf, vbCrLf)
            Else
                Return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(Text))
            End If

        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False)
            Return Nothing
        End Try


    End Function
#End Region

#Region "GenerateFileName(Text As string, Optional UnknownCharToSpace As Boolean, Optional AllowPoints As Boolean = False, Optional AllowBrackets As Boolean = False) as string"
    ''' <summary>
    ''' erzeugt aus einem Text einen validen Filenamen.
    ''' </summary>
    ''' <param name="Text">Text, aus denen der Filename erzeugt werden soll.</param>
    ''' <param name="UnknownCharToSpace">Bei TRUE sind alle unbekannten Zeichen als LEERZEICHEN, ansonsten einfach weglassen</param>
    ''' <param name="AllowPoints">Punkte erlaubt ja/nein</param>
    ''' <param name="AllowBrackets">Klammern erlaubt ja/nein</param>
    ''' <returns>String, leer, bei Fehler Nothing</returns>
    ''' <remarks>Nur A-Z a-z 0-9 _ - Umlaute ß und Leerzeichen</remarks>
    Public Shared Function GenerateFileName(ByVal Text As String, Optional ByVal UnknownCharToSpace As Boolean = False, _
                                          Optional ByVal AllowPoints As Boolean = False, _
                                          Optional ByVal AllowBrackets As Boolean = False) As String
        ' Characters are kept one by one from a fixed set. Nothing is trimmed, and the result may
        ' be empty. Example: "Bericht 3/4.txt" gives "Bericht 34txt" by default, "Bericht 3 4 txt"
        ' with UnknownCharToSpace, and "Bericht 34.txt" with AllowPoints.
        Try

            Dim Zeichen As String
            Dim I As Integer
            Dim Neu As String = String.Empty

            With Text
                For I = 0 To .Length - 1
                    Zeichen = .Substring(I, 1)

                    Select Case Zeichen
                        Case "A" To "Z", "a" To "z", "0" To "9"
                            Neu += Text.Substring(I, 1)

                        Case "_", "-", " ", "ö", "ü", "ä", "Ö", "Ü", "Ä", "ß"
                            Neu += Text.Substring(I, 1)

                        ' A point or bracket that is not allowed is handled like any other unknown
                        ' character.
                        Case "."
                            If AllowPoints = True Then
                                Neu += Text.Substring(I, 1)
                            Else
                                If UnknownCharToSpace = True Then Neu += " "
                            End If
                        Case "(", ")"
                            If AllowBrackets = True Then
                                Neu += Text.Substring(I, 1)
                            Else
                                If UnknownCharToSpace = True Then Neu += " "
                            End If

                        Case Else
                            If UnknownCharToSpace = True Then Neu += " "

                    End Select

                Next
            End With

            Return Neu

        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False)
            Return Nothing
        End Try
    End Function
#End Region

#Region "toRGB(Farbe As System.Drawing.Color) as String"
    ''' <summary>
    ''' Wandelt eine Farbe in einen RGB-Farb-String um.
    ''' </summary>
    ''' <param name="Farbe">System.Drawing.Color, zu umgewandelte Farbe</param>
    ''' <returns>RGB-Zahl, umgewandelt da 3x 0-255
    ''' <example>0,0,0 für Schwarz und 0, 0, 255 für blau</example></returns>
    ''' <remarks>Bei nicht berechenbaren Farben immer 0,0,0 = SCHWARZ</remarks>
    Public Shared Function toRGB(ByVal Farbe As System.Drawing.Color) As String
        Try

            ' Alpha is not part of the text, and each part is a byte from 0 to 255, e.g.
            ' Color.Orange gives "255,165,0".
            Return Farbe.R.ToString & "," & Farbe.G.ToString & "," & Farbe.B.ToString


        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False)
            Return "0,0,0"
        End Try
    End Function
#End Region

#Region "toColor(RGB As string, Delimeter as string) as string"
    ''' <summary>
    ''' Ermittelt aus einem Text-Muster eine Farbe. 0-255
    ''' </summary>
    ''' <param name="RGB">RGB-String: 0,0,0 ist schwarz, 0,0,255 ist blau und 255,255,255 ist weiß</param>
    ''' <param name="Delimeter">Trennzeichen</param>
    ''' <returns>System.Drawing.Color schwarz bei Fehler.</returns>
    ''' <remarks></remarks>
    Public Shared Function toColor(ByVal RGB As String, Optional ByVal Delimeter As String = ",") As System.Drawing.Color
        Try
            Dim DataRGB() As String = Split(RGB, Delimeter)

            ' Exactly three parts are required; UBound is 2 for three. Val reads the leading
            ' number of each part and ignores the rest, so "12px" gives 12 and "x" gives 0.
            If UBound(DataRGB) = 2 Then
                ' RGB-Part
                Return System.Drawing.Color.FromArgb(CInt(Val(DataRGB(0))), CInt(Val(DataRGB(1))), CInt(Val(DataRGB(2))))
            Else
                Return Drawing.Color.Black
            End If


        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False)
            Return Drawing.Color.Black
        End Try


    End Function

#End Region

#Region "getWeekday(Datum As Double, Optional Kurz As Boolean = False) as String"
    ''' <summary>
    ''' Holt aus einem Datum den Wochentag.
    ''' </summary>
    ''' <param name="Datum">Datum, aus dem der Wochentag ermittelt werden soll.</param>
    ''' <param name="Kurz">Soll der Wochentag gekürzt werden?</param>
    ''' <returns>So ... Sa wenn Kurz, sonst Sonntag ... Samstag</returns>
    ''' <remarks></remarks>
    Public Shared Function getWeekday(ByVal Datum As Double, Optional ByVal Kurz As Boolean = False) As String
        Try

            If Kurz = False Then
                ' Datum is an OLE Automation date; .Date drops the time of day. A value outside
                ' the supported range makes FromOADate throw, giving Nothing. Weekday with
                ' FirstDayOfWeek.Sunday numbers Sunday 1 to Saturday 7, so every case below is
                ' covered.
                Select Case Weekday(Date.FromOADate(Datum).Date, FirstDayOfWeek.Sunday)

                    Case 1
                        Return "Sonntag"
                    Case 2
                        Return "Montag"
                    Case 3
                        Return "Dienstag"
                    Case 4
                        Return "Mittwoch"
                    Case 5
                        Return "Donnerstag"
                    Case 6
                        Return "Freitag"
                    Case 7
                        Return "Samstag"

                End Select
            Else
                Select Case Weekday(Date.FromOADate(Datum).Date, FirstDayOfWeek.Sunday)

                    Case 1
                        Return "So"
                    Case 2
                        Return "Mo"
                    Case 3
                        Return "Di"
                    Case 4
                        Return "Mi"
                    Case 5
                        Return "Do"
                    Case 6
                        Return "Fr"
                    Case 7
                        Return "Sa"
                End Select
            End If

        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False)
            Return Nothing
        End Try
    End Function
#End Region

#Region "getWeekday(Datum As Date, Optional Kurz As Boolean = False) as string"
    ''' <summary>
    ''' Holt aus einem Datum den Wochentag.
    ''' </summary>
    ''' <param name="Datum">Datum, aus dem der Wochentag ermittelt werden soll.</param>
    ''' <param name="Kurz">Soll der Wochentag gekürzt werden?</param>
    ''' <returns>So ... Sa wenn Kurz, sonst Sonntag ... Samstag</returns>
    ''' <remarks></remarks>
    Public Shared Function getWeekday(ByVal Datum As Date, Optional ByVal Kurz As Boolean = False) As String
        Try

            If Kurz = False Then
                ' Same mapping as the Double overload, with Sunday = 1.
                Select Case Weekday(Datum, FirstDayOfWeek.Sunday)

                    Case 1
                        Return "Sonntag"
                    Case 2
                        Return "Montag"
                    Case 3
                        Return "Dienstag"
                    Case 4
                        Return "Mittwoch"
                    Case 5
                        Return "Donnerstag"
                    Case 6
                        Return "Freitag"
                    Case 7
                        Return "Samstag"

                End Select
            Else
                Select Case Weekday(Datum, FirstDayOfWeek.Sunday)

                    Case 1
                        Return "So"
                    Case 2
                        Return "Mo"
                    Case 3
                        Return "Di"
                    Case 4
                        Return "Mi"
                    Case 5
                        Return "Do"
                    Case 6
                        Return "Fr"
                    Case 7
                        Return "Sa"
                End Select
            End If

        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False)
            Return Nothing
        End Try
    End Function
#End Region

#Region "DateOfWeek(Kalenderwoche As Integer[, Jahr As Integer]) as Date"
    ''' <summary>
    ''' Ermittelt das Datum der Kalenderwoche eines Jahres.
    ''' </summary>
    ''' <param name="Kalenderwoche">Kalenderwoche, gesucht wird ab dem 01.01. des Jahres</param>
    ''' <param name="Jahr">Jahr, -1 = das Aktuelle</param>
    ''' <returns>berechnetes Datum, bei Error oder nichtfindung 01.01.1900</returns>
    ''' <remarks>bei JAHR=-1 wird das Aktuelle verwendet. Wochenanfang ist immer Montag</remarks>
    Public Shared Function DateOfWeek(ByVal Kalenderwoche As Integer, Optional ByVal Jahr As Integer = -1) As Date
        Try

            ' -1 means the current year, taken from the local clock.
            If Jahr = -1 Then Jahr = Today.Year

            ' Day and month are both 01, so the day/month order of the current culture's date
            ' pattern does not matter here.
            Dim OrgDate As Date = Date.Parse("01.01." & Jahr.ToString)
            Dim Gefunden As Integer
            Dim I As Integer


            ' The loop makes 61 probes, 7 days apart. The last probe is 420 days after 1 January,
            ' so every week number the year reports is reached. A number it never reports, such as
            ' 0 or 54, ends the loop and gives 01.01.1900.
            For I = 0 To 60

                ' DatePart with vbMonday and FirstWeekOfYear.FirstFourDays starts weeks on Monday.
                ' Week 1 is the first week holding at least four days of the year, so the first
                ' probes may still report the last week of the previous year.
                Gefunden = DatePart("ww", OrgDate, vbMonday, FirstWeekOfYear.FirstFourDays)

                ' The first matching probe wins. When 1 January still belongs to week 52 or 53 of
                ' the previous year, asking for that number returns the Monday in the previous
                ' December, not one at the end of this year.
                If Gefunden = Kalenderwoche Then

                    ' Entspricht Montagsdatum
                    Return DateAdd("d", -(Weekday(OrgDate, vbMonday) - 1), OrgDate)

                End If

                OrgDate = OrgDate.AddDays(7)
            Next

            Return Date.Parse("01.01.1900")
        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False) : Return Date.Parse("01.01.1900")
        End Try

    End Function
#End Region

#Region "KW(Datum As Date, Optional JahrZuerst As Boolean = False) as String"
    ''' <summary>
    ''' Schreibt das Datum in einer Kalenderwochen-Form 7/2005 oder 2005/07
    ''' </summary>
    ''' <param name="Datum">Datum, das konvertiert werden muss.</param>
    ''' <param name="JahrZuerst">Soll das jahr zuerrst kommen, dann TRUE</param>
    ''' <returns>String im Format JJJJ/KK oder KK/JJJJ, null=error</returns>
    ''' <remarks>wenn Datum falsch, Null</remarks>
    Public Shared Function KW(ByVal Datum As Date, Optional ByVal JahrZuerst As Boolean = False) As String
        Try

            Dim Kalenderwoche As Integer

            If JahrZuerst Then
                ' Week numbering is as in DateOfWeek. The year is the calendar year of Datum, so a
                ' late-December date that falls in week 1 gives week 1 with that December's year.
                Kalenderwoche = DatePart("ww", Datum, vbMonday, FirstWeekOfYear.FirstFourDays)
                ' Only the year-first form pads the week to two digits: "2005/07" here, but
                ' "7/2005" below.
                Return Datum.Year.ToString & "/" & Right("0" & Kalenderwoche.ToString, 2)
            Else
                Kalenderwoche = DatePart("ww", Datum, vbMonday, FirstWeekOfYear.FirstFourDays)
                Return Kalenderwoche.ToString & "/" & Datum.Year.ToString
            End If

        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False) : Return Nothing
        End Try
    End Function

#End Region

#Region "KW(Woche As string, Optional JahrZuerst As Boolean = False) as String"
    ''' <summary>
    ''' Wandelt einen Wochentext im Format JJJJKW (z.B. 200507) in 2005/07 oder 07/2005 um.
    ''' </summary>
    ''' <param name="Woche">Text, wo das Datum drin sein sollte.</param>
    ''' <param name="JahrZuerst">Soll das Jahr zuerst kommen, dann TRUE, sonst kommt die Woche zuerst.</param>
    ''' <returns>Null bei Fehler, sonst Text nach Jahr/Woche bzw. Woche/Jahr.</returns>
    ''' <remarks></remarks>
    Public Shared Function KW(ByVal Woche As String, Optional ByVal JahrZuerst As Boolean = False) As String

        Try

            If Not Woche Is Nothing Then
                ' Exactly six characters are required: the first four are the year, the last two
                ' the week. The characters are not checked to be digits. Right("0" & two chars, 2)
                ' leaves the week as it is, so "200507" gives "2005/07" or "07/2005".
                If Woche.Length = 6 Then
                    If JahrZuerst Then
                        Return Woche.Substring(0, 4) & "/" & Right("0" & Woche.Substring(4), 2)
                    Else
                        ' Kalenderwoche ist Zahl 
                        Return Woche.Substring(4) & "/" & Woche.Substring(0, 4)
                    End If
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If

        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False) : Return Nothing
        End Try

    End Function
#End Region

#Region "DBKW(Datum As Date) as out"
    ''' <summary>
    ''' Importfunktion für Importe vorher. Schreibt VB-Datum in Sybase-Datum
    ''' </summary>
    ''' <param name="Datum">Datum zum Konvertieren</param>
    ''' <returns>Nothing bei Fehler</returns>
    ''' <remarks></remarks>
    Public Shared Function DBKW(ByVal Datum As Date) As String
        Try

            ' Produces the six-character year-week form that KW(String) reads, e.g. year 2005,
            ' week 7 gives "200507". The year is Datum.Year, as in KW(Date).
            Return Datum.Year.ToString & Right("0" & DatePart("ww", Datum, vbMonday, FirstWeekOfYear.FirstFourDays).ToString, 2)

        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False) : Return Nothing
        End Try
    End Function
#End Region

#Region "getSystemInformation() as MySystem"
    ''' <summary>
    ''' Holt die Systeminformation
    ''' </summary>
    ''' <returns>Strukturbaum mit Informationen</returns>
    ''' <remarks></remarks>
    Public Shared Function getSystemInformation() As MySystem

        Try

            Dim Param As New ArrayList
            Dim De As DictionaryEntry

            ' Assigning fields on the function name fills the returned structure. Fields not set
            ' below stay Nothing or 0.
            getSystemInformation.UserInteractiveLogin = Environment.UserInteractive
            getSystemInformation.UserName = Environment.UserName

            getSystemInformation.Directory.Windows = Environment.SystemDirectory
            getSystemInformation.Directory.Current = Environment.CurrentDirectory

            ' Environment.Version is the version of the common language runtime.
            getSystemInformation.Appliction.Version = Environment.Version.ToString
            ' WorkingSet is the physical memory mapped to this process, in bytes.
            getSystemInformation.Appliction.UsedBytes = Environment.WorkingSet

            ' Parameters collecting
            Dim Params() As String = Environment.GetCommandLineArgs

            Param.Clear()
            For I = 0 To Params.Length - 1
                Param.Add(Params(I))
            Next

            getSystemInformation.Appliction.CommandLineParameters = Param

            getSystemInformation.Machine.Name = Environment.MachineName
            ' TickCount counts milliseconds since system start as an Integer. After about 24.9
            ' days it wraps to negative values, and LifeTime carries that sign.
            getSystemInformation.Machine.LifeTime = Environment.TickCount
            ' UserDomainName is the domain of the current user.
            getSystemInformation.Machine.DomainName = Environment.UserDomainName

            ' Collecting environment
            Param = New ArrayList
            ' Each variable is stored as one "name=value" string.
            For Each De In Environment.GetEnvironmentVariables
                Param.Add(De.Key.ToString & "=" & De.Value.ToString)
            Next
            getSystemInformation.Machine.EnvironmentVariables = Param

            ' System
            getSystemInformation.OperationSystem.Platform = Environment.OSVersion.Platform.ToString
            With getSystemInformation.OperationSystem
                ' The parts are in the order Major.Minor.Revision.Build.
                .Version = CStr(Environment.OSVersion.Version.Major) & "." & _
                                 CStr(Environment.OSVersion.Version.Minor) & "." & _
                                 CStr(Environment.OSVersion.Version.Revision) & "." & _
                                 CStr(Environment.OSVersion.Version.Build)

                ' do the casting of the Windows versions
                Select Case Environment.OSVersion.Version.Major
                    Case 3
                        .GroupName = "Windows NT 3.x"

                        If Environment.OSVersion.Version.Minor = 51 Then
                            .Name = "Windows NT 3.51"
                        Else
                            .Name = .GroupName
                        End If

                    Case 4
                        ' using MINOR!
                        .GroupName = "Windows 9x, ME, NT 4"
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0
                                .Name = "Windows 95"
                            Case 10
                                .Name = "Windows 98"
                            Case 90
                                .Name = "Windows ME"
                            Case Else
                                .Name = .GroupName
                        End Select

                    Case 5
                        ' using MINOR!
                        .GroupName = "Windows 2000, XP, .NET-Server"
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0
                                .Name = "Windows 2000"
                            Case 1
                                .Name = "Windows XP"
                            Case 2
                                .Name = "Windows 2003"
                            Case Else
                                .Name = .GroupName
                        End Select


                    ' Any major version other than 3, 4 or 5 leaves GroupName empty and Name
                    ' Nothing.
                    Case Else
                        .GroupName = ""
                End Select
            End With

            Param = Nothing
        Catch ex As Exception
            ' Nothing as a Structure return gives a MySystem with every field at its default, not
            ' a null reference.
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False) : Return Nothing
        End Try

    End Function
#End Region

#Region "getProductTitle() as string"
    ''' <summary>
    ''' Holt sich den Titel mit der Version.
    ''' </summary>
    ''' <returns>String als Titel, bei Error "" als String</returns>
    ''' <remarks></remarks>
    Public Shared Function getProductTitle() As String
        Try
            Return System.Windows.Forms.Application.ProductName & " V" & System.Windows.Forms.Application.ProductVersion

        Catch ex As Exception
            Return ""
        End Try
    End Function
#End Region

#Region "getNumberic(Text As String, Optional IncludeSigns As boolean = false) as String"
    ''' <summary>
    ''' Vernichtet nicht Numbers. Also nur mögliche Dezimalzahlen schicken
    ''' </summary>
    ''' <param name="Text">Text, aus dem die Zahl regeneriert erden soll.</param>
    ''' <param name="IncludeSigns">Soll das Vorzeichen mit aufgenommen werden?</param>
    ''' <returns>Dezimalzahlen ohne andere Zeichen, null = error</returns>
    ''' <remarks></remarks>
    Public Shared Function GetNumberic(ByVal Text As String, Optional ByVal IncludeSigns As Boolean = False) As String
        Try

            ' Nothing gives an empty string, not Nothing as in most functions here.
            If Text Is Nothing Then Return String.Empty

            Dim SB As New System.Text.StringBuilder

            For I = 0 To Text.Length - 1
                ' Each character is tested on its own. With IncludeSigns, "+" and "-" are kept
                ' wherever they occur, so "A12-3" gives "123", or "12-3" with IncludeSigns.
                If IsNumeric(Text.Substring(I, 1)) Then
                    SB.Append(Text.Substring(I, 1))
                Else
                    If IncludeSigns Then
                        ' add signs
                        If Text.Substring(I, 1) = "-" OrElse Text.Substring(I, 1) = "+" Then
                            SB.Append(Text.Substring(I, 1))
                        End If
                    End If
                End If
            Next

            Return SB.ToString

        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False) : Return Nothing
        End Try
    End Function
#End Region

#Region "Hover(MyForm As Form, ByRef MyControl As Control, MyEffect As HoverEffect[, [EnterColor As Color, FocusColor As Color, LeaveColor As Color]]) as boolean"
    ''' <summary>
    ''' Hover den 'MyControl' auf 'MyForm' um
    ''' </summary>
    ''' <param name="MyForm">Formular, wo sich das Steuerelement befindet</param>
    ''' <param name="MyControl">Steuerelement</param>
    ''' <param name="MyEffect">enter, leave, gotfocus oder lostfocus</param>
    ''' <param name="EnterColor">Farbe beim Betreten des Steuerelements</param>
    ''' <param name="FocusColor">Farbe beim Fokussieren des Steuerelements(Click)</param>
    ''' <param name="LeaveColor">Farbe beim Verlassen des Steuerelements(LostFocus)</param>
    ''' <returns>true wenn erfolgreich, false bei Error.</returns>
    ''' <remarks></remarks>
    Public Shared Function Hover(ByRef MyForm As Form, ByRef MyControl As Control, ByVal MyEffect As HoverEffect, ByVal EnterColor As Drawing.Color, _
                                  ByVal FocusColor As Drawing.Color, ByVal LeaveColor As Drawing.Color) As Boolean
        Try

            ' This is set first, so an exception makes the function return False.
            Hover = False
            Select Case MyEffect
                Case HoverEffect.Enter
                    ' While the control has focus, Enter and Leave leave its colour alone, so the
                    ' focus colour stays visible until LostFocus.
                    If Not MyForm.ActiveControl Is MyControl Then _
                    MyControl.BackColor = EnterColor

                Case HoverEffect.Leave
                    If Not MyForm.ActiveControl Is MyControl Then _
                    MyControl.BackColor = LeaveColor

                Case HoverEffect.GotFocus
                    MyControl.BackColor = FocusColor

                Case HoverEffect.LostFocus
                    ' LostFocus and Leave set LeaveColor, not the BackColor the control had
                    ' before.
                    MyControl.BackColor = LeaveColor

            End Select

            ' Refresh repaints at once instead of waiting for the next paint.
            MyControl.Refresh() : Return True


        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False)

        End Try
    End Function

    ''' <summary>
    ''' Hover den 'MyControl' auf 'MyForm' um
    ''' </summary>
    ''' <param name="MyForm">Formular, wo sich das Steuerelement befindet</param>
    ''' <param name="MyControl">Steuerelement</param>
    ''' <param name="MyEffect">enter, leave, gotfocus oder lostfocus</param>
    ''' <returns>true wenn erfolgreich, false bei Error.</returns>
    ''' <remarks></remarks>
    Public Shared Function Hover(ByRef MyForm As Form, ByRef MyControl As Control, ByVal MyEffect As HoverEffect) As Boolean
        Try

            Hover = False

            ' Variables
            Dim EnterColor As Color = Color.FromArgb(255, 192, 128)
            Dim FocusColor As Color = Color.FromArgb(255, 128, 0)
            Dim LeaveColor As Color = Color.White

            ' cast color
            Select Case MyEffect
                Case HoverEffect.Enter
                    If Not MyForm.ActiveControl Is MyControl Then _
                        MyControl.BackColor = EnterColor

                Case HoverEffect.Leave
                    If Not MyForm.ActiveControl Is MyControl Then _
                        MyControl.BackColor = LeaveColor

                Case HoverEffect.GotFocus
                    MyControl.BackColor = FocusColor

                Case HoverEffect.LostFocus
                    MyControl.BackColor = LeaveColor
            End Select

            MyControl.Refresh() : Return True

        Catch ex As Exception
            FileIO.WriteErrorLog(ex, Nothing, True, "ERROR.LOG", False)
        End Try

    End Function
#End Region
End Class
