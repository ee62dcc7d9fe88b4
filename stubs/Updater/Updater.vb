' Stand-in for the maker's Updater.exe, which UpdateCheck starts when the update server's version is
' higher than the program's own. The real updater is a separate program that is not in this
' repository; this one only says what it is and ends.
Module Updater
    Sub Main()
        Console.WriteLine("Updater.exe: a stand-in for the maker's updater; it downloads and installs nothing.")
    End Sub
End Module
