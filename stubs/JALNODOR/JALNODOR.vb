' STAND-IN for the main program JALNODOR.exe, which an install starts again afterwards: it writes
' the arguments it was started with, joined by spaces, to JALNODOR_args.txt beside itself (also when
' it was started by a path written with backslashes).
Module JALNODOR

    Sub Main(ByVal args As String())
        System.IO.File.WriteAllText(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Environment.GetCommandLineArgs()(0).Replace("\"c, "/"c)), "JALNODOR_args.txt"), String.Join(" ", args))
    End Sub

End Module
