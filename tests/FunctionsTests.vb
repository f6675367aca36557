Public Class FunctionsTests

    <Fact>
    Public Sub CalendarWeeks()
        Assert.Equal("1/2021", Universal4.Functions.KW(#1/4/2021#))
    End Sub

End Class
