''' <summary>
''' Runs a call that opens modal message boxes (under Xvfb nobody clicks them) while a WinForms timer
''' closes each one, and counts them.
''' </summary>
Friend Module MessageBoxes

    Function Closing(ByVal Action As Action) As Integer
        Dim Closed As Integer = 0
        Using Closer As New Timer With {.Interval = 300}
            AddHandler Closer.Tick, Sub()
                                        For Each Box As Form In Application.OpenForms.Cast(Of Form).Where(Function(F) F.Modal).ToList()
                                            Box.Close()
                                            Closed += 1
                                        Next
                                    End Sub
            Closer.Start()
            Action()
        End Using
        Return Closed
    End Function

End Module
