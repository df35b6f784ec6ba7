' Stand-in for BrisaLin, the application that the updater updates and starts.
' It carries a four-part file version and only says that it started.
Module BrisaLin
    Sub Main()
        Dim text As String = "BrisaLin started."
        Console.WriteLine(text)
        IO.File.AppendAllText("BrisaLin.log", text & Environment.NewLine)
    End Sub
End Module
