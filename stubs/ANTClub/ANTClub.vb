' Stand-in for ANTClub.exe, the ANTCLUB main program that the launcher starts and this repository does not hold:
' it appends one line with the date and time of its start to ANTClub.log beside itself and ends.
Imports System.IO

Module ANTClub
    Sub Main()
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ANTClub.log"), Format(Now, "yyyy-MM-dd HH:mm:ss") & vbLf)
    End Sub
End Module
