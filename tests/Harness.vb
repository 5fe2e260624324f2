' What the tests share: a clean HOME and install folder, the form run behind Load, a hand that dismisses message boxes,
' and on 127.0.0.1 the SQL Server stand-in and a web server.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports ICSharpCode.SharpZipLib.Zip

Module Harness
    ' Where the launcher looks for ANTClub.exe under Mono, which gives "" for ProgramFilesX86, with MONO_IOMAP=all.
    Public ReadOnly InstallFolder As String = "/VELVERO Technology Company/ANTCLUB/"
    Public ReadOnly ClubLog As String = InstallFolder & "ANTClub.log"
    Private ReadOnly Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ' Empties HOME, where the settings are kept (tests.runsettings points it at a temporary folder), before the first is read.
    Sub New()
        Assert.EndsWith("/antclub-tests-home", Environ("HOME")) ' never a user's own HOME
        If Directory.Exists(Environ("HOME")) Then Directory.Delete(Environ("HOME"), True)
        Directory.CreateDirectory(Environ("HOME"))
    End Sub

    ' Lays the install folder anew, with the ANTClub stand-in in it when withClub is set.
    Sub Reset(Optional withClub As Boolean = True)
        If Directory.Exists(InstallFolder) Then Directory.Delete(InstallFolder, True)
        Directory.CreateDirectory(InstallFolder)
        If withClub Then File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ANTClub.exe"), InstallFolder & "ANTClub.exe")
    End Sub

    ' Runs body on the UI thread, dismisses each message box that it shows, and returns them as "caption: text".
    ' Mono's Windows Forms serves one UI thread, not one after another: the UI work of every test runs on this one.
    Private ReadOnly UiWork As New BlockingCollection(Of Action)
    Private ReadOnly UiThread As New Thread(Sub()
                                                For Each work In UiWork.GetConsumingEnumerable()
                                                    work()
                                                Next
                                            End Sub) With {.IsBackground = True}

    Function RunUi(body As Action) As List(Of String)
        If Not UiThread.IsAlive Then UiThread.Start()
        Dim failure As Exception = Nothing, finished As New ManualResetEventSlim
        UiWork.Add(Sub()
                       Try
                           body()
                       Catch ex As Exception
                           failure = ex
                       End Try
                       finished.Set()
                   End Sub)
        Dim shown As New List(Of String), seen As New HashSet(Of Form)
        Dim clock = Stopwatch.StartNew()
        While Not finished.IsSet AndAlso clock.Elapsed.TotalSeconds < 30
            Try
                For Each box In Application.OpenForms.OfType(Of Form).Where(Function(f) f.GetType.Name = "MessageBoxForm").ToList()
                    If seen.Add(box) Then
                        shown.Add(box.Text & ": " & box.GetType.GetField("msgbox_text", Hidden).GetValue(box))
                        box.BeginInvoke(Sub() box.DialogResult = DialogResult.OK)
                    End If
                Next
            Catch ex As InvalidOperationException ' the forms changed while they were read
            End Try
            Thread.Sleep(50)
        End While
        Assert.True(finished.IsSet, "the program did not finish; messages: " & String.Join(" | ", shown))
        If failure IsNot Nothing Then Throw New Exception("the program failed", failure)
        Return shown
    End Function

    ' As the program runs the form once Load has passed the activation check: a frmLaucher on the UI thread, with
    ' what Load fills in, whose steps (private methods, the handlers given the form as sender) run in turn inside a
    ' message loop, which ends when the program does (Application.Exit), once done holds, or after 20 seconds.
    Class Launch
        Public Form As frmLaucher
        Public Ended As Boolean = True
        Public ReadOnly Shown As List(Of String)
        Private ReadOnly steps As String(), done As Func(Of frmLaucher, Boolean)
        Private ReadOnly programLoop As New ApplicationContext
        Private tick As Windows.Forms.Timer, clock As Stopwatch, failure As Exception

        Sub New(connection As String, keyName As String, version As String, steps As String(),
                Optional done As Func(Of frmLaucher, Boolean) = Nothing)
            Me.steps = steps
            Me.done = done
            Shown = RunUi(Sub() Run(connection, keyName, version))
        End Sub

        Private Sub Run(connection As String, keyName As String, version As String)
            Control.CheckForIllegalCrossThreadCalls = True ' the window may be touched from its own thread alone
            Form = New frmLaucher
            Form.Handle.ToString() ' the window as shown, without the Load that showing it runs
            GetType(frmLaucher).GetField("strConexion", Hidden).SetValue(Form, connection)
            GetType(frmLaucher).GetField("strKeyNombre", Hidden).SetValue(Form, keyName)
            GetType(frmLaucher).GetField("version", Hidden).SetValue(Form, version)
            tick = New Windows.Forms.Timer With {.Interval = 20}
            AddHandler tick.Tick, AddressOf OnTick
            tick.Start()
            Application.Run(programLoop)
            tick.Dispose()
            If failure IsNot Nothing Then Throw failure
        End Sub

        ' The first tick runs the steps, the later ones end the loop once done holds or time is up.
        Private Sub OnTick(sender As Object, e As EventArgs)
            tick.Stop()
            Try
                If clock Is Nothing Then
                    clock = Stopwatch.StartNew()
                    For Each stepName In steps
                        Dim method = GetType(frmLaucher).GetMethod(stepName, Hidden)
                        method.Invoke(Form, If(method.GetParameters.Length = 0, Nothing, {Form, EventArgs.Empty}))
                    Next
                ElseIf (done IsNot Nothing AndAlso done(Form)) OrElse clock.Elapsed.TotalSeconds > 20 Then
                    Ended = False
                    programLoop.ExitThread()
                    Return
                End If
                tick.Start()
            Catch ex As Exception
                failure = ex
                programLoop.ExitThread()
            End Try
        End Sub
    End Class

    Function Downloading(form As frmLaucher) As Boolean
        Return DirectCast(GetType(frmLaucher).GetProperty("bgwDescarga", Hidden).GetValue(form), BackgroundWorker).IsBusy
    End Function

    Function ClubStarted() As Boolean
        Dim clock = Stopwatch.StartNew()
        While Not File.Exists(ClubLog) AndAlso clock.Elapsed.TotalSeconds < 10
            Thread.Sleep(100)
        End While
        Return File.Exists(ClubLog)
    End Function

    Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ' Starts a SQL Server stand-in of its own on the schema from src/, and returns its connection string.
    Function StartDatabase() As String
        Dim port = FreePort()
        SqlServer.Start(port, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql"))
        Return "Data Source=127.0.0.1," & port & ";User ID=ant;Password=ant"
    End Function

    ' Runs a statement on that database, with the values as its parameters @p0, @p1, ...
    Sub Sql(connection As String, statement As String, ParamArray values As String())
        Using db As New SqlConnection(connection), cmd As New SqlCommand(statement, db)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            db.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Serves each file under its path on 127.0.0.1, any other path with 404, and returns the server's address.
    Function Serve(files As Dictionary(Of String, Byte())) As String
        Dim address = "http://127.0.0.1:" & FreePort() & "/"
        Dim listener As New HttpListener
        listener.Prefixes.Add(address)
        listener.Start()
        Dim serving As New Thread(Sub() Answer(listener, files)) With {.IsBackground = True}
        serving.Start()
        Return address
    End Function

    Private Sub Answer(listener As HttpListener, files As Dictionary(Of String, Byte()))
        Do
            Dim context = listener.GetContext()
            Dim body As Byte() = Nothing
            If files.TryGetValue(context.Request.Url.AbsolutePath, body) Then
                context.Response.OutputStream.Write(body, 0, body.Length)
            Else
                context.Response.StatusCode = 404
            End If
            context.Response.Close()
        Loop
    End Sub

    ' A zip file of the given entries, each a name followed by its text.
    Function Zip(ParamArray entries As String()) As Byte()
        Dim buffer As New MemoryStream
        Using archive As New ZipOutputStream(buffer)
            For i = 0 To entries.Length - 1 Step 2
                archive.PutNextEntry(New ZipEntry(entries(i)))
                Dim bytes = Encoding.UTF8.GetBytes(entries(i + 1))
                archive.Write(bytes, 0, bytes.Length)
            Next
        End Using
        Return buffer.ToArray()
    End Function
End Module
