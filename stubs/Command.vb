' Stand-in for Visual Basic's Command() under Mono, whose run-time returns the argument wrapped in
' double quotes when it holds a space, shifting every fixed-width field by one column. This gives the
' program's arguments, without its own path, joined by single spaces, so one argument comes back as given.
Module CommandLine
    Public Function Command() As String
        Dim args As String() = Environment.GetCommandLineArgs()
        Return String.Join(" ", args, 1, args.Length - 1)
    End Function
End Module
