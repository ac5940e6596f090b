' Stand-in for the Admin program: notes in admin.log, in its working directory, that it started there.
Module Admin
    Sub Main()
        IO.File.AppendAllText("admin.log", "started in " & Environment.CurrentDirectory & vbLf)
    End Sub
End Module
