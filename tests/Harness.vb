' What the tests share: a clean HOME and install folder, the form's private parts, and a hand that dismisses message boxes.
Imports System.IO
Imports System.Reflection
Imports System.Threading

Module Harness
    ' Where the launcher looks for ANTClub.exe under Mono, which gives "" for ProgramFilesX86, with MONO_IOMAP=all.
    Public ReadOnly InstallFolder As String = "/VELVERO Technology Company/ANTCLUB/"
    Public ReadOnly ClubLog As String = InstallFolder & "ANTClub.log"
    Private homeEmptied As Boolean = False

    ' Empties the settings in HOME (tests.runsettings points it at a temporary folder) before the first is read,
    ' and lays the install folder anew, with the ANTClub stand-in in it when withClub is set.
    Sub Reset(Optional withClub As Boolean = True)
        If Not homeEmptied Then
            If Directory.Exists(Environ("HOME")) Then Directory.Delete(Environ("HOME"), True)
            Directory.CreateDirectory(Environ("HOME"))
            homeEmptied = True
        End If
        If Directory.Exists(InstallFolder) Then Directory.Delete(InstallFolder, True)
        Directory.CreateDirectory(InstallFolder)
        If withClub Then File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ANTClub.exe"), InstallFolder & "ANTClub.exe")
    End Sub

    ' Runs body on a UI thread of its own, dismisses each message box that it shows, and returns them as "caption: text".
    Function RunUi(body As Action) As List(Of String)
        Dim failure As Exception = Nothing
        Dim ui As New Thread(Sub()
                                 Try
                                     body()
                                 Catch ex As Exception
                                     failure = ex
                                 End Try
                             End Sub)
        ui.Start()
        Dim shown As New List(Of String), seen As New HashSet(Of Form)
        Dim clock = Stopwatch.StartNew()
        While ui.IsAlive AndAlso clock.Elapsed.TotalSeconds < 30
            Try
                For Each box In Application.OpenForms.OfType(Of Form).Where(Function(f) f.GetType.Name = "MessageBoxForm").ToList()
                    If seen.Add(box) Then
                        shown.Add(box.Text & ": " & box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                        box.BeginInvoke(Sub() box.DialogResult = DialogResult.OK)
                    End If
                Next
            Catch ex As InvalidOperationException ' the forms changed while they were read
            End Try
            Thread.Sleep(50)
        End While
        Assert.False(ui.IsAlive, "the program did not finish; messages: " & String.Join(" | ", shown))
        If failure IsNot Nothing Then Throw New Exception("the program failed", failure)
        Return shown
    End Function
End Module
