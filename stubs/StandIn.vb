''' <summary>
''' Stand-in for PredatorAdmin.exe and Predator.exe, the two programs that CInstaller starts from
''' TARGETDIR; the real ones are not part of this project. It appends its own name and the
''' arguments it got to stand-ins.log beside itself, writes the same line to the console and
''' exits 0.
''' </summary>
Module StandIn

    Sub Main(ByVal args_arr() As String)
        Dim line_str As String = Trim(My.Application.Info.AssemblyName & " " & Join(args_arr, " "))

        System.IO.File.AppendAllText(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "stand-ins.log"), line_str & vbLf)
        Console.WriteLine(line_str)
    End Sub

End Module
