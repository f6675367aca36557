Imports System.Drawing
Imports Universal4.Functions

Public Class FunctionsTests

    <Fact>
    Public Sub FormHelpersOnARealForm()
        ' The odd sizes 301 and 401 make half of the leftover space a fraction, so the expected
        ' values pin down how `CInt` rounds the centred offset.
        Using Parent As New Form With {.IsMdiContainer = True, .Size = New Size(800, 600)},
              Child As New Form With {.Size = New Size(301, 200)},
              Lone As New Form With {.Size = New Size(401, 300)}
            Parent.Show()
            Child.MdiParent = Parent
            Child.Show()
            ' A form with an `MdiParent` is centred inside the parent's `ClientSize`. A form
            ' without one (`Lone`) is centred on the primary screen's bounds.
            centerForm(Child)
            Assert.Equal(CInt((Parent.ClientSize.Width - 301) / 2), Child.Left)
            Assert.Equal(CInt((Parent.ClientSize.Height - 200) / 2), Child.Top)
            centerForm(Lone)
            Assert.Equal(CInt((Screen.PrimaryScreen.Bounds.Width - 401) / 2), Lone.Left)

            ' `minimizeForm` returns True and leaves the form no smaller than its `MinimumSize`.
            ' On a form that is already minimized, it returns False.
            Lone.MinimumSize = New Size(500, 350)
            Assert.True(minimizeForm(Lone))
            Assert.True(Lone.Width >= 500 AndAlso Lone.Height >= 350)
            Lone.WindowState = FormWindowState.Minimized
            Assert.False(minimizeForm(Lone))
        End Using
    End Sub

    <Fact>
    Public Sub CollectControlsDepthFirst()
        Using F As New Form With {.Name = "F", .Text = "Titel"}
            Dim P As New Panel With {.Name = "P"}
            P.Controls.Add(New TextBox With {.Name = "T", .Text = "x", .Enabled = False})
            F.Controls.Add(P)
            F.Controls.Add(New Button With {.Name = "B", .Text = "OK"})
            Dim List As New ArrayList
            ' Controls are collected depth first, with the form itself first. Each entry records
            ' its own name, the name of its direct parent (empty for the form) and the name of the
            ' owning form.
            Assert.True(collectControls(List, F))
            Dim Names = List.Cast(Of MyControlData).Select(Function(C) C.Name & "<" & C.Parent & "@" & C.Form).ToArray()
            Assert.Equal({"F<@F", "P<F@F", "T<P@F", "B<F@F"}, Names)
            ' Index 2 is the nested `TextBox`, because the panel's children come before the form's
            ' later `Button`.
            Dim T As MyControlData = List(2)
            Assert.Equal("System.Windows.Forms.TextBox", T.Type)
            Assert.Equal("x", T.Text)
            Assert.False(T.Enabled)

            Dim Own As New ArrayList
            ' With the third argument False, only the given control is recorded, so its `TextBox`
            ' child is not added.
            Assert.True(collectControls(Own, P, False))
            Assert.Equal(1, Own.Count)
        End Using
    End Sub

    <Fact>
    Public Sub HoverColoursLeaveTheFocusedControlToFocusEffects()
        Using F As New Form
            Dim A As Control = New TextBox
            Dim B As Control = New TextBox With {.Top = 40}
            F.Controls.AddRange({A, B})
            F.Show()
            F.ActiveControl = A
            ' Colours are compared through `ToArgb`, because `Color` equality also compares
            ' whether a colour is named, not only its channels.
            Assert.True(Hover(F, B, HoverEffect.Enter))
            Assert.Equal(Color.FromArgb(255, 192, 128).ToArgb, B.BackColor.ToArgb)
            A.BackColor = Color.Gray
            ' `A` is the active control, so `Enter` and `Leave` leave its colour untouched and it
            ' stays Gray. Only `GotFocus` and `LostFocus` recolour it.
            Hover(F, A, HoverEffect.Enter)
            Hover(F, A, HoverEffect.Leave)
            Assert.Equal(Color.Gray, A.BackColor)
            Hover(F, A, HoverEffect.GotFocus)
            Assert.Equal(Color.FromArgb(255, 128, 0).ToArgb, A.BackColor.ToArgb)
            Hover(F, A, HoverEffect.LostFocus)
            Assert.Equal(Color.White, A.BackColor)
            Hover(F, B, HoverEffect.Leave)
            Assert.Equal(Color.White, B.BackColor)

            ' The three extra colours act as the enter, got-focus and lost-focus colours in that
            ' order. `Leave` still resets to White.
            Assert.True(Hover(F, B, HoverEffect.Enter, Color.Red, Color.Green, Color.Blue))
            Assert.Equal(Color.Red, B.BackColor)
            Hover(F, A, HoverEffect.Enter, Color.Red, Color.Green, Color.Blue)
            Hover(F, A, HoverEffect.Leave, Color.Red, Color.Green, Color.Blue)
            Assert.Equal(Color.White, A.BackColor)
            Hover(F, A, HoverEffect.GotFocus, Color.Red, Color.Green, Color.Blue)
            Assert.Equal(Color.Green, A.BackColor)
            Hover(F, A, HoverEffect.LostFocus, Color.Red, Color.Green, Color.Blue)
            Assert.Equal(Color.Blue, A.BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub ByteBoolAndNumberHelpers()
        ' `ByteToString` joins the decimal values with `vbCr`. `StringToByte` accepts `vbCr`,
        ' `vbLf` or `vbCrLf` as separators and skips blank lines.
        Dim Text As String = "72" & vbCr & "0" & vbCr & "255"
        Assert.Equal(Text, ByteToString({72, 0, 255}))
        Assert.Equal(New Byte() {72, 0, 255}, StringToByte("72" & vbCrLf & vbCrLf & "0" & vbCr & "255"))
        Assert.Equal(New Byte() {1, 2}, StringToByte("1" & vbLf & "2"))
        Assert.Equal(CByte(1), BoolToByte(True))
        ' The second and third arguments are the bytes for True and False, so False maps to 1
        ' here.
        Assert.Equal(CByte(1), BoolToByte(False, 255, 1))
        Assert.True(ByteToBool(255))
        Assert.False(ByteToBool(0))
        Dim X As Object = 1, Y As Object = "b"
        Assert.True(Swap(X, Y))
        ' After the swap X holds "b" and Y holds 1, so `{Y, X}` is `{1, "b"}`, and reversing it
        ' gives `{"b", 1}`.
        Assert.Equal({"b", 1}, {Y, X}.Reverse())
        ' `Percent(base, part)` gives part as a share of base: 50 of 200 is 25, and 75 of 50 is
        ' 150. A zero base yields 100.
        Assert.Equal(25, Percent(200, 50))
        Assert.Equal(150, Percent(50, 75))
        Assert.Equal(100, Percent(0, 5))
        Assert.Equal(7, max(7, -2))
        Assert.Equal(-2, min(7, -2))
    End Sub

    <Fact>
    Public Sub TextHelpers()
        Assert.Equal("qZk+NkcGgWq6PiVxeFDCbJzQ2J0=", hashText("abc"))
        ' Non-alphanumeric characters are dropped and the rest is upper-cased. Empty input gives
        ' Nothing rather than "".
        Assert.Equal("AB12C", alphaNum("ab-12c"))
        Assert.Null(alphaNum(""))
        Assert.Equal("ababab", repeatString("ab", 3))
        Assert.Equal("", repeatString("ab", 0))
        ' Matches may overlap: "aa" is found at positions 0, 1 and 2 of "aaaa". The True flag
        ' ignores case.
        Assert.Equal(3, countOf("aaaa", "aa"))
        Assert.Equal(3, countOf("aAa", "a", True))
        Assert.Equal(0, countOf("abc", "x"))
        ' Dots sit at indices 1 and 3. The second one counted from the end is at 1, and there is
        ' no third, so -1 comes back.
        Assert.Equal(1, lastPosition("a.b.c", ".", 2))
        Assert.Equal(-1, lastPosition("a.b.c", ".", 3))
        Assert.Equal("SGk=", TextToBase64("Hi"))
        Assert.Equal("Hi", Base64ToText("SGk="))
        ' With the flag set, the encoding differs from plain Base64 of the same text. Decoding it
        ' with the flag gives back the original `vbCrLf`.
        Assert.Equal("YQpi", TextToBase64("a" & vbCrLf & "b", True))
        Assert.Equal("a" & vbCrLf & "b", Base64ToText("YQpi", True))
        Assert.Equal("Bericht 34txt", GenerateFileName("Bericht 3/4.txt"))
        ' By default the slash and dot are removed. The second flag turns them into spaces, the
        ' third keeps the dot, and the fourth keeps parentheses and the non-ASCII letter.
        Assert.Equal("Bericht 3 4 txt", GenerateFileName("Bericht 3/4.txt", True))
        Assert.Equal("Bericht 34.txt", GenerateFileName("Bericht 3/4.txt", False, True))
        Assert.Equal("ä(1)", GenerateFileName("ä(1)!", False, False, True))
        Assert.Equal("123", GetNumberic("A12-3"))
        Assert.Equal("12-3", GetNumberic("A12-3", True))
        Assert.Equal("", GetNumberic(Nothing))
    End Sub

    <Fact>
    Public Sub Colours()
        Assert.Equal("255,165,0", toRGB(Color.Orange))
        Assert.Equal(Color.FromArgb(255, 165, 0), toColor("255,165,0"))
        ' Each field keeps only its digits, so "12px" reads as 12 and "x" as 0. Fewer than three
        ' fields gives Black.
        Assert.Equal(Color.FromArgb(12, 0, 3), toColor("12px;x;3", ";"))
        Assert.Equal(Color.Black, toColor("1,2"))
    End Sub

    <Fact>
    Public Sub WeekdaysAndCalendarWeeks()
        Assert.Equal("Freitag", getWeekday(#3/1/2024#))
        ' Both a `Date` and an OLE automation double are accepted, and the True flag selects the
        ' short name.
        Assert.Equal("So", getWeekday(#3/3/2024 11:00:00 PM#.ToOADate, True))
        Assert.Equal("Montag", getWeekday(#3/4/2024#.ToOADate))
        Assert.Equal("Sa", getWeekday(#3/2/2024#, True))
        Assert.Equal(#1/4/2021#, DateOfWeek(1, 2021))
        ' Week 53 requested for 2021 gives the Monday 28 Dec 2020, and week 54 falls back to 1 Jan
        ' 1900.
        Assert.Equal(#12/28/2020#, DateOfWeek(53, 2021))
        Assert.Equal(#1/1/1900#, DateOfWeek(54, 2021))
        Assert.Equal("53/2020", KW(#12/31/2020#))
        ' The True flag puts the year first. The date's calendar year is kept here even though its
        ' week number is 53.
        Assert.Equal("2021/53", KW(#1/3/2021#, True))
        Assert.Equal("2021/01", KW(#1/4/2021#, True))
        ' A six-character yyyyww string is only reformatted. Shorter input gives Nothing.
        Assert.Equal("07/2005", KW("200507"))
        Assert.Equal("2005/07", KW("200507", True))
        Assert.Null(KW("2005"))
        Assert.Equal("200507", DBKW(#2/16/2005#))
    End Sub

    <Fact>
    Public Sub SystemInformationAndProductTitle()
        Dim Info As MySystem = getSystemInformation()
        Assert.Equal(Environment.UserName, Info.UserName)
        Assert.Equal(Environment.MachineName, Info.Machine.Name)
        Assert.Equal(Environment.CurrentDirectory, Info.Directory.Current)
        Assert.Equal(Environment.OSVersion.Platform.ToString, Info.OperationSystem.Platform)
        ' Only the major and minor parts are compared, with a trailing dot, so the rest of the
        ' version is free.
        Assert.StartsWith(Environment.OSVersion.Version.Major & "." & Environment.OSVersion.Version.Minor & ".", Info.OperationSystem.Version)
        Assert.Equal(Environment.GetCommandLineArgs(), Info.Appliction.CommandLineParameters.Cast(Of String)())
        Assert.Contains("PATH=" & Environment.GetEnvironmentVariable("PATH"), Info.Machine.EnvironmentVariables.Cast(Of String)())
        Assert.Equal("Universal4 V" & Application.ProductVersion, getProductTitle())
    End Sub

    <Fact>
    Public Sub FailuresShowAMessageAndReturnNothing()
        ' Each invalid input shows one modal message, which `Closing` closes and counts. The call
        ' then returns Nothing, or Black for an out-of-range colour channel.
        Assert.Equal(1, Closing(Sub() Assert.Null(StringToByte("1" & vbCr & "x"))))
        Assert.Equal(1, Closing(Sub() Assert.Null(Base64ToText("%%%"))))
        Assert.Equal(1, Closing(Sub() Assert.Equal(Color.Black, toColor("300,0,0"))))
    End Sub

End Class
