' The library's example: each argument is evaluated with CalculateLine, no argument runs a
' script from standard input with Calculate, and /about shows the About box.
Module Program
    Sub Main(args As String())
        Dim calculator As New VelviDor.Calculator()
        If args.Length = 1 AndAlso args(0) = "/about" Then
            calculator.About()
        ElseIf args.Length = 0 Then
            Dim script As String = Console.In.ReadToEnd()
            script = Replace(Replace(script, vbCrLf, vbLf), vbLf, vbCrLf)
            Console.WriteLine(calculator.Calculate(script))
        Else
            For Each expression As String In args
                Console.WriteLine(calculator.CalculateLine(expression))
            Next
        End If
    End Sub
End Module
