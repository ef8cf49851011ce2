' Stand-in for lanrelin26.exe, the application that the update installs and starts:
' it appends to lanrelin26.log beside itself that it was started, and ends.
Module Lanrelin26
    Sub Main()
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "lanrelin26.log"), $"lanrelin26 iniciado {Date.Now:yyyy-MM-dd HH:mm:ss}{Environment.NewLine}")
    End Sub
End Module
