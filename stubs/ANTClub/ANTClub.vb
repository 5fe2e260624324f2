' Stand-in for ANTClub.exe, the ANTCLUB main program that the launcher starts and this repository does not hold:
' it appends one line with the date and time of its start to ANTClub.log in the install folder, beside itself, and ends.
' It names that folder as the launcher does (under Mono with MONO_IOMAP=all, "/VELVERO Technology Company/ANTCLUB"):
' Mono joins the path that the launcher starts it by, which has no drive, to the working folder.
Imports System.IO

Module ANTClub
    Sub Main()
        File.AppendAllText(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\ANTCLUB\ANTClub.log", Format(Now, "yyyy-MM-dd HH:mm:ss") & vbLf)
    End Sub
End Module
