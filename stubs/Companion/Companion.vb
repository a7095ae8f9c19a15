' Stand-in for the suite's other programs that SPHERA hands over to (HCoreManager.exe, HIMApp.exe,
' APPLICAZIONI/HUTApp.exe, HSTApp.exe, HSSApp.exe), which are not rebuilt here. The build copies it
' under each of those names; it writes its own file name to standard output and ends.
Module Companion
    Sub Main()
        Console.WriteLine(IO.Path.GetFileName(Reflection.Assembly.GetEntryAssembly().Location))
    End Sub
End Module
