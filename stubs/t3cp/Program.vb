' Stand-in for T3CP itself (t3cp.exe), which the starter downloads and starts:
' it writes the arguments it was started with to t3cp-args.txt beside itself, one a line, then exits.
Module Program

    Sub Main(args As String())
        File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "t3cp-args.txt"), String.Join(vbLf, args))
    End Sub
End Module
