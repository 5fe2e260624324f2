Imports System.Diagnostics.FileVersionInfo
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports C1.Win.C1Ribbon
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Data.SqlClient

Public Class frmLaucher
    ''' <summary>
    ''' Connection string taken from the first &lt;p&gt;…&lt;/p&gt; block of the remote page. While
    ''' it is empty, DbConn refuses to connect and returns Nothing.
    ''' </summary>
    Dim strConexion As String = ""
    Dim strKeyNombre As String = ""
    ''' <summary>
    ''' Installed update id, read from the per-key registry settings. It defaults to "0" when the
    ''' setting has never been saved.
    ''' </summary>
    Dim version As String = ""
    Dim versionAct As String = ""
    ''' <summary>
    ''' Set True only after every file row has been downloaded and extracted. RunWorkerCompleted
    ''' reads it to decide whether to save the new version and launch.
    ''' </summary>
    Dim bDescarga As Boolean = False
    ''' <summary>
    ''' Set when the remote configuration could not be read or parsed. Analizador then skips the
    ''' database check entirely.
    ''' </summary>
    Dim bError As Boolean = False
    Dim strNombreArchivo As String = ""
    Dim strRuta As String = ""


    ''' <summary>
    ''' The launcher requires an activation value in the registry, then reads connection data from a
    ''' remote page, then checks for updates. An empty or missing setting gives length 0, so it
    ''' shows the error and exits. Exit Sub stops Analizador from running while the application is
    ''' shutting down.
    ''' </summary>
    Private Sub frmLaucher_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblVer.Text = "1.0"
        Dim strTempKey As Integer = 0
        Dim strKey As String = "ANTCLUB"
        strTempKey = Len(GetSetting("ANT", "SystemInfo", strKey, ""))
        If strTempKey = 0 Then
            MessageBox.Show("Es necesario activar el sistema ANTCLUB.", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
            Exit Sub
        End If

        Try
            Dim strCadenaConexion As String = GetPageHTML("https://www.lanrania.example/antclub/conex.html")
            ' The length of the text between the first "<p>" and "</p>" is the difference of their
            ' positions minus the 3 characters of "<p>". For "<p>abc</p><p>xyz</p>", this gives 7
            ' - 1 - 3 = 3, and Mid from position 4 yields "abc".
            Dim nLenConexion As Integer = InStr(strCadenaConexion, "</p>") - InStr(strCadenaConexion, "<p>") - 3
            strConexion = Mid(strCadenaConexion, InStr(strCadenaConexion, "<p>") + 3, nLenConexion)
            ' Everything after the first "</p>" is kept, so the same <p> extraction then yields
            ' the second block ("xyz" in the example), used as the registry key name. When
            ' GetPageHTML returns "Error", both InStr calls give 0 and the length is -3. Mid then
            ' throws, so control lands in the Catch and bError is set.
            strKeyNombre = Mid(strCadenaConexion, InStr(strCadenaConexion, "</p>") + 4)
            Dim nLenKey As Integer = InStr(strKeyNombre, "</p>") - InStr(strKeyNombre, "<p>") - 3
            strKeyNombre = Mid(strKeyNombre, InStr(strKeyNombre, "<p>") + 3, nLenKey)
            version = GetSetting("ANT", strKeyNombre, "VERSION", "0")
        Catch ex As Exception
            MessageBox.Show("Ocurrió un error con el servidor.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            btnIniciar.Enabled = False
            bError = True
        End Try

        Analizador()

    End Sub
    ''' <summary>
    ''' Compares the installed id with the server's latest id. If an update is pending, it enables
    ''' the download button. Otherwise it launches the main program directly and closes the
    ''' launcher.
    ''' </summary>
    Private Sub Analizador()
        'Validamos si hay actualizaciones
        If bError = False Then
            'Vemos si hay conexión
            Dim sqlConn As SqlConnection = DbConn()
            If Not sqlConn Is Nothing Then
                Dim cmd As New SqlCommand
                cmd.Connection = sqlConn
                Dim strsql As String = ""
                Dim licencia As String = ""
                ' Drops the first 7 characters of the key name; the remainder is the licence code
                ' sent to the query.
                licencia = Mid(strKeyNombre, 8)
                ' ISNULL makes the query return 0 when the licence has no updates. With the
                ' default installed version "0", the test below is then false and the program is
                ' launched without updating.
                strsql = "SELECT ISNULL(MAX(upapp_id),0) FROM lanrania_com_ant.tech_update_aplicacion WHERE techlic_codigo = @licencia"
                cmd.CommandText = strsql
                cmd.Parameters.AddWithValue("@licencia", licencia)
                Try
                    versionAct = cmd.ExecuteScalar
                    ' Val turns both texts into numbers. For example, installed "3" and server "5"
                    ' give 3 < 5, so updates are pending.
                    If Val(version) < Val(versionAct) Or Len(version) = 0 Then
                        txtInfo.Text = "Hay actualizaciones pendientes..." & vbCrLf
                        ' Shows the date of the last applied update, falling back to today's date
                        ' when none was stored.
                        lblUlA.Text = GetSetting("ANT", strKeyNombre, "FECHAV", Format(Now(), "dd/MM/yyyy"))
                        pbLaun.Visible = False
                        btnIniciar.Enabled = True
                    Else
                        Try
                            ' Tries the 32-bit Program Files folder first, then the native one.
                            ' These differ only on 64-bit Windows.
                            Process.Start(System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\ANTCLUB\ANTClub.exe")
                        Catch ex11 As Exception
                            Try
                                Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\ANTCLUB\ANTClub.exe")
                            Catch ex12 As Exception
                                MessageBox.Show("El sistema no puede iniciar.", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End Try
                        End Try
                        ' Runs whether or not the program could be started, so the launcher never
                        ' stays open on this path.
                        Application.Exit()
                    End If
                Catch ex1 As Exception
                    sqlConn.Close()
                    MessageBox.Show("Ocurrió un error con el servidor.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    txtInfo.Text = "Intente descargar la actualización más tarde."
                    btnIniciar.Enabled = False
                End Try
                sqlConn.Close()
            End If
        Else
            'Mensaje de error
            txtInfo.Text = "Intente descargar la actualización más tarde."
            btnIniciar.Enabled = False
            btnTarde.Select()
            btnTarde.Focus()
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Runs on the BackgroundWorker thread, so every control access goes through Me.Invoke. For
    ''' each file row of the latest update, it downloads the archive into the Update folder in
    ''' 4096-byte blocks, then extracts its entries into the install folder.
    ''' </summary>
    Private Sub bgwDescarga_DoWork(sender As System.Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgwDescarga.DoWork
        'Vemos si hay conexión
        Me.Invoke(New MethodInvoker(Sub()
                                        txtInfo.Text = ""
                                        pbLaun.Visible = True
                                    End Sub))
        Dim sqlConn As SqlConnection = DbConn()
        If Not sqlConn Is Nothing Then
            Dim cmdTot As New SqlCommand
            cmdTot.Connection = sqlConn
            Dim strsql As String = ""
            'Obtenemos el Número de archivos a descargar
            strsql = "Select COUNT(*) FROM lanrania_com_ant.tech_update_aplicacion_archivo WHERE upapp_id = @upapp_id"
            cmdTot.CommandText = strsql
            ' The same parameter stays on the command, so the later ExecuteReader reuses this
            ' filter.
            cmdTot.Parameters.AddWithValue("@upapp_id", versionAct)
            Dim nTotalArchivos As Integer = 0
            Dim drf As SqlDataReader
            Try
                nTotalArchivos = cmdTot.ExecuteScalar
                ' An update id with no files counts as unavailable. The worker exits with
                ' bDescarga still False, so RunWorkerCompleted neither saves a version nor
                ' launches.
                If nTotalArchivos = 0 Then
                    sqlConn.Close()
                    Me.Invoke(New MethodInvoker(Sub()
                                                    txtInfo.Text = "Intente descargar la actualización más tarde."
                                                    btnIniciar.Enabled = False
                                                    btnTarde.Select()
                                                    btnTarde.Focus()
                                                End Sub))
                    Exit Sub
                End If
            Catch ex As Exception
                sqlConn.Close()
                Me.Invoke(New MethodInvoker(Sub() MessageBox.Show("Ocurrio el siguiente Error" & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)))
                Exit Sub
            End Try

            ' The maximum is the file count, so each row read advances the bar by exactly one.
            Me.Invoke(New MethodInvoker(Sub() pbLaun.Maximum = nTotalArchivos))
            strsql = "Select * FROM lanrania_com_ant.tech_update_aplicacion_archivo WHERE upapp_id = @upapp_id"
            cmdTot.CommandText = strsql
            drf = cmdTot.ExecuteReader()
            Me.Invoke(New MethodInvoker(Sub() pbLaun.Value = 0))
            Dim readByte As Integer = 0
            ' The reader keeps the connection busy until it is closed after the loop; no other
            ' command can use sqlConn meanwhile.
            While drf.Read
                Me.Invoke(New MethodInvoker(Sub()
                                                pbLaun.Value = pbLaun.Value + 1
                                                txtInfo.Text = txtInfo.Text & vbCrLf & drf("upappa_descripcion")
                                            End Sub))
                strNombreArchivo = drf("upappa_nombre_archivo")
                strRuta = drf("upappa_url_descarga")
                Dim req As System.Net.HttpWebRequest
                Dim response As System.Net.HttpWebResponse
                'validamos si existe el archivo
                Try
                    ' GetResponse throws for unreachable hosts and for HTTP error statuses such as
                    ' 404. Any such failure aborts the whole update, not just this file.
                    req = DirectCast(Net.WebRequest.Create(strRuta), System.Net.HttpWebRequest)
                    req.Credentials = System.Net.CredentialCache.DefaultCredentials
                    response = DirectCast(req.GetResponse(), System.Net.HttpWebResponse)
                Catch ex As Exception
                    sqlConn.Close()
                    Me.Invoke(New MethodInvoker(Sub()
                                                    txtInfo.Text = "Error al descargar archivos, intente más tarde."
                                                    btnIniciar.Enabled = False
                                                    btnTarde.Select()
                                                    btnTarde.Focus()
                                                    pbLaun.Visible = False
                                                    MessageBox.Show("An Error occurred While downloading file. Possible causes:" & vbCrLf & "1) File doesn't exist" & vbCrLf & _
                                                                    "2) Remote server error", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                End Sub))
                    Exit Sub
                End Try
                'Vemos si el directorio Existe
                If Not Directory.Exists(System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) + "\VELVERO Technology Company\ANTCLUB\Update\") Then
                    Try
                        Directory.CreateDirectory(System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) + "\VELVERO Technology Company\ANTCLUB\Update\")
                    Catch ex As Exception
                        sqlConn.Close()
                        Me.Invoke(New MethodInvoker(Sub()
                                                        MessageBox.Show("Ocurrio el siguiente Error: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                        txtInfo.Text = "Intente descargar la actualización más tarde."
                                                        btnIniciar.Enabled = False
                                                        btnTarde.Select()
                                                        btnTarde.Focus()
                                                        pbLaun.Visible = False
                                                    End Sub))
                        Exit Sub
                    End Try
                End If
                ' FileMode.Create overwrites an earlier download with the same file name.
                Dim writeStream As New System.IO.FileStream(System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) + "\VELVERO Technology Company\ANTCLUB\Update\" & strNombreArchivo, IO.FileMode.Create)
                'Desde aquí comenzamos a leer por bloques ...
                Dim timer As New Stopwatch
                Dim speed As Double = -1
                Dim timerCount As Integer = 0
                While True
                    ' Cancellation is checked before each block, so a cancelled download leaves a
                    ' partially written archive that still goes through extraction below.
                    If bgwDescarga.CancellationPending Then
                        Exit While
                    End If
                    timer.Start()
                    Dim data(4095) As Byte
                    Dim bytesRead As Integer = response.GetResponseStream().Read(data, 0, 4096)
                    readByte = readByte + bytesRead
                    ' A zero-byte read marks the end of the response stream.
                    If bytesRead = 0 Then
                        Exit While
                    End If
                    writeStream.Write(data, 0, bytesRead)
                    timer.Stop()
                    timerCount += 1
                    If Not timerCount < 5 Then
                        ' The speed is the bytes of five 4096-byte blocks divided by their elapsed
                        ' seconds. Five blocks in 40 ms give 20480 / 0.04 = 512000 bytes per
                        ' second.
                        speed = 4096 * 5 / (timer.ElapsedMilliseconds / 1000.0)
                        timer.Reset()
                        timerCount = 0
                    End If
                End While
                response.GetResponseStream().Close()
                writeStream.Close()
                'Descomprimimos el archivo
                'Stream to read the archive.
                Dim fs_ = File.OpenRead(System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) + "\VELVERO Technology Company\ANTCLUB\Update\" & strNombreArchivo)
                Dim zipStream = New ZipInputStream(fs_)
                Dim wholeZipItem As ZipEntry

                'Until all entries have been read, extract.
                While True
                    wholeZipItem = zipStream.GetNextEntry()
                    If wholeZipItem Is Nothing Then
                        Exit While
                    End If
                    ' Path.GetFileName discards any folders inside the archive, so every entry is
                    ' written flat into the install folder, and entries sharing a name overwrite
                    ' each other.
                    Dim strArchivo As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\ANTCLUB\" & Path.GetFileName(wholeZipItem.Name)
                    Dim streamWriter As FileStream
                    Try
                        streamWriter = File.Create(strArchivo)
                    Catch exDir As DirectoryNotFoundException
                        ' Recreates the missing install folder and retries the create once; a
                        ' second failure propagates to e.Error.
                        Directory.CreateDirectory(Path.GetDirectoryName(strArchivo))
                        streamWriter = File.Create(strArchivo)
                    End Try

                    ' VB array bounds are inclusive, so an upper bound of _SIZE - 1 gives a
                    ' 2049-byte buffer.
                    Dim _SIZE As Integer = 2049
                    Dim data As Byte() = New Byte(_SIZE - 1) {}
                    While True
                        Dim size As Integer = zipStream.Read(data, 0, data.Length)
                        If size > 0 Then
                            streamWriter.Write(data, 0, size)
                        Else
                            Exit While
                        End If
                    End While
                    streamWriter.Close()
                End While
                'Borramos el archivo descargado
                zipStream.Close()
                ' Only on cancellation is the downloaded archive deleted. The worker then returns
                ' before bDescarga is set, so the new version is not recorded.
                If bgwDescarga.CancellationPending Then
                    IO.File.Delete(System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) + "\VELVERO Technology Company\ANTCLUB\Update\" & strNombreArchivo)
                    Exit Sub
                End If
            End While
            ' Reached only after all rows have been processed without an early exit.
            bDescarga = True
            drf.Close()
            sqlConn.Close()
        End If
    End Sub

    ''' <summary>
    ''' Runs back on the UI thread. Exceptions not caught in DoWork arrive here as e.Error. Early
    ''' exits in DoWork leave both bDescarga False and e.Error empty, so nothing more is shown
    ''' because those paths already displayed their own messages.
    ''' </summary>
    Private Sub bgwDescarga_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwDescarga.RunWorkerCompleted
        If bDescarga = True Then
            ' Storing the new id makes the next start compare equal and launch straight away.
            SaveSetting("ANT", strKeyNombre, "VERSION", versionAct)
            SaveSetting("ANT", strKeyNombre, "FECHAV", Format(Now(), "dd/MM/yyyy"))
            Try
                Process.Start(System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\ANTCLUB\ANTClub.exe")
            Catch ex As Exception
                Try
                    Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\ANTCLUB\ANTClub.exe")
                Catch ex2 As Exception
                    MessageBox.Show("El sistema no puede iniciar.", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End Try
            Application.Exit()
        ElseIf Not e.Error Is Nothing Then
            MessageBox.Show("Ocurrio el siguiente Error: " & e.Error.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            pbLaun.Visible = False
        End If
    End Sub
#Region "Conexion"
    ''' <summary>
    ''' Opens a new connection for each caller, who must close it. Messages go through Me.Invoke
    ''' because the worker thread calls this too. Only SqlException is caught here. A nonzero Len
    ''' converts to True, so any non-empty connection string is attempted.
    ''' </summary>
    Function DbConn() As SqlConnection
        If Len(strConexion) Then
            'Trataremos de conectarnos a la base de datos...
            Dim sqlConn As New SqlConnection(strConexion)
            Try
                sqlConn.Open()
            Catch sqlError As SqlClient.SqlException
                Me.Invoke(New MethodInvoker(Sub() MessageBox.Show("No se puede conectar a la base de datos debido a la siguiente causa: " & sqlError.Message, _
                        "Error de conexión", _
                        MessageBoxButtons.OK, MessageBoxIcon.Error)))
                Return Nothing
            End Try

            Return sqlConn
        Else
            Me.Invoke(New MethodInvoker(Sub() MessageBox.Show("Imposible conectarse a la base de datos", _
            "Error de conexión", _
            MessageBoxButtons.OK, MessageBoxIcon.Error)))
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Downloads the page and decodes it as UTF-8. Any failure returns the literal "Error", which
    ''' the caller's parsing turns into an exception.
    ''' </summary>
    Public Function GetPageHTML(ByVal URL As String) As String
        '//declara un cliente web
        Dim client As New System.Net.WebClient()
        Try
            '//asigna la página a un buffer
            Dim buffer As Byte() = client.DownloadData(URL)

            '//devuelve una pagina HTML
            Return (New System.Text.UTF8Encoding()).GetString(buffer)
        Catch ex As Exception
            Return "Error"
        End Try
    End Function

#End Region

    Private Sub btnIniciar_Click(sender As System.Object, e As EventArgs) Handles btnIniciar.Click
        ' RunWorkerAsync throws when the worker is already running, so repeated clicks during a
        ' download are ignored.
        If Not bgwDescarga.IsBusy Then bgwDescarga.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Skips the pending update and starts the currently installed program, using the same
    ''' two-folder fallback, then closes the launcher.
    ''' </summary>
    Private Sub btnTarde_Click(sender As System.Object, e As EventArgs) Handles btnTarde.Click
        Try
            Process.Start(System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\VELVERO Technology Company\ANTCLUB\ANTClub.exe")
        Catch ex As Exception
            Try
                Process.Start(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\VELVERO Technology Company\ANTCLUB\ANTClub.exe")
            Catch ex2 As Exception
                MessageBox.Show("El sistema no puede iniciar.", "ERROR", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Try
        Application.Exit()
    End Sub
End Class
