' Stand-in for LrMain.exe, the suite's main program (not part of NorteVo): says which version of it started, and in which folder.
Module LrMain
    Sub Main()
        Dim a = Reflection.Assembly.GetExecutingAssembly()
        Console.WriteLine("LrMain " & a.GetName().Version.ToString & " started in " & IO.Path.GetDirectoryName(a.Location))
    End Sub
End Module
