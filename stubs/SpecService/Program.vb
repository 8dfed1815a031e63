' Start program of the specification web service replacement (see SpecService.vb):
'   SpecService.exe <port> [<data folder>]   (data folder default: "specs" beside the program)
Module Program

    Sub Main(args As String())
        Dim port As Integer = CInt(args(0))
        Dim folder As String = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "specs"))
        SpecService.Start(port, folder)
        Console.WriteLine("Specification service replacement on http://127.0.0.1:" & port & "/ serving " & Path.GetFullPath(folder))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
