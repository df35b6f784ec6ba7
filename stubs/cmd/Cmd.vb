' Stand-in for Windows' command interpreter (cmd.exe), the host's part: it runs nothing
' and only reports what it was asked to run, with the batch file's lines.
Module Cmd
    Sub Main(ByVal args() As String)
        Dim text As String = "cmd.exe " & String.Join(" ", args)
        If args.Length > 0 AndAlso IO.File.Exists(args(args.Length - 1)) Then
            text &= Environment.NewLine & IO.File.ReadAllText(args(args.Length - 1))
        End If
        Console.WriteLine(text)
        IO.File.AppendAllText("cmd.log", text & Environment.NewLine)
    End Sub
End Module
