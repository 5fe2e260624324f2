Imports System.IO

' One test a job of the launcher, then the error paths that they rest on. All but the first begin behind the
' activation check in Load, with a key name of their own.
Public Class LauncherTests
    Const NewUpdate = "INSERT INTO lanrania_com_ant.tech_update_aplicacion (upapp_id, techlic_codigo) VALUES (@p0, @p1)"
    Const NewFile = "INSERT INTO lanrania_com_ant.tech_update_aplicacion_archivo (upapp_id, upappa_descripcion, upappa_nombre_archivo, upappa_url_descarga) VALUES (@p0, @p1, @p2, @p3)"

    <Fact>
    Sub StartOnAMachineNotActivatedShowsTheMessageAndEnds()
        Reset()
        Dim shown = RunUi(Sub() GetType(frmLaucher).Assembly.EntryPoint.Invoke(Nothing, Nothing))
        Assert.Equal({"ERROR: Es necesario activar el sistema ANTCLUB."}, shown)
        Assert.False(File.Exists(ClubLog))
    End Sub

    <Fact>
    Sub GetPageHTMLReturnsThePage()
        Dim web = Serve(New Dictionary(Of String, Byte()) From {{"/conex.html", Text.Encoding.UTF8.GetBytes("<p>Data Source=x</p><p>ANTCLUB0001</p>")}})
        Dim page = ""
        RunUi(Sub() page = New frmLaucher().GetPageHTML(web & "conex.html"))
        Assert.Equal("<p>Data Source=x</p><p>ANTCLUB0001</p>", page)
    End Sub

    <Fact>
    Sub AnUpdateNewerThanTheInstalledVersionIsOffered()
        Reset()
        Dim db = StartDatabase()
        Sql(db, NewUpdate, "4", "0002")
        Sql(db, NewUpdate, "5", "0002")
        SaveSetting("ANT", "ANTCLUB0002", "FECHAV", "01/12/2026")
        Dim run As New Launch(db, "ANTCLUB0002", "4", {"Analizador"}, Function(form) True)
        Assert.False(run.Ended)
        Assert.Empty(run.Shown)
        Assert.Equal("Hay actualizaciones pendientes..." & vbCrLf, run.Form.Controls("txtInfo").Text)
        Assert.Equal("01/12/2026", run.Form.Controls("lblUlA").Text)
        Assert.True(run.Form.Controls("btnIniciar").Enabled)
    End Sub

    <Fact>
    Sub UpToDateStartsANTClubAndEnds()
        Reset()
        Dim db = StartDatabase()
        Sql(db, NewUpdate, "5", "0003")
        Sql(db, NewUpdate, "9", "0004")
        Dim run As New Launch(db, "ANTCLUB0003", "5", {"Analizador"})
        Assert.True(run.Ended)
        Assert.Empty(run.Shown)
        Assert.True(ClubStarted())
    End Sub

    <Fact>
    Sub ActualizarDownloadsAndUnpacksEachFileSavesTheVersionAndStartsANTClub()
        Reset()
        Dim web = Serve(New Dictionary(Of String, Byte()) From {
            {"/a.zip", Zip("ANTClub.cfg", "config 6", "lib/Datos.dll", "datos 6")},
            {"/b.zip", Zip("Leeme.txt", "leeme 6")}})
        Dim db = StartDatabase()
        Sql(db, NewUpdate, "6", "0005")
        Sql(db, NewFile, "6", "Configuración", "a.zip", web & "a.zip")
        Sql(db, NewFile, "6", "Léame", "b.zip", web & "b.zip")
        ' ACTUALIZAR is clicked twice: the second click comes during the download and starts nothing.
        Dim run As New Launch(db, "ANTCLUB0005", "5", {"Analizador", "btnIniciar_Click", "btnIniciar_Click"})
        Assert.True(run.Ended)
        Assert.Empty(run.Shown)
        Assert.Equal(vbCrLf & "Configuración" & vbCrLf & "Léame", run.Form.Controls("txtInfo").Text)
        Assert.Equal("config 6", File.ReadAllText(InstallFolder & "ANTClub.cfg"))
        Assert.Equal("datos 6", File.ReadAllText(InstallFolder & "Datos.dll"))
        Assert.Equal("leeme 6", File.ReadAllText(InstallFolder & "Leeme.txt"))
        Assert.Equal("6", GetSetting("ANT", "ANTCLUB0005", "VERSION"))
        Assert.Equal(Format(Now, "dd/MM/yyyy"), GetSetting("ANT", "ANTCLUB0005", "FECHAV"))
        Assert.True(ClubStarted())
    End Sub

    <Fact>
    Sub DescargarMasTardeStartsANTClubAndEnds()
        Reset()
        Dim run As New Launch("", "ANTCLUB0006", "0", {"btnTarde_Click"})
        Assert.True(run.Ended)
        Assert.Empty(run.Shown)
        Assert.True(ClubStarted())
    End Sub

    <Fact>
    Sub GetPageHTMLWithNothingAnsweringGivesError()
        Dim page = ""
        RunUi(Sub() page = New frmLaucher().GetPageHTML("http://127.0.0.1:" & FreePort() & "/conex.html"))
        Assert.Equal("Error", page)
    End Sub

    <Fact>
    Sub NoDatabaseShowsTheConnectionError()
        Reset()
        Dim run As New Launch("Data Source=127.0.0.1," & FreePort() & ";User ID=ant;Password=ant;Connect Timeout=2", "ANTCLUB0007", "0", {"Analizador"}, Function(form) True)
        Assert.StartsWith("Error de conexión: No se puede conectar a la base de datos", Assert.Single(run.Shown))
        Assert.False(File.Exists(ClubLog))
    End Sub

    <Fact>
    Sub AnUpdateWithNoFilesAsksToTryLater()
        Reset()
        Dim db = StartDatabase()
        Sql(db, NewUpdate, "6", "0008")
        Dim run As New Launch(db, "ANTCLUB0008", "5", {"Analizador", "btnIniciar_Click"}, Function(form) Not Downloading(form))
        Assert.Empty(run.Shown)
        Assert.Equal("Intente descargar la actualización más tarde.", run.Form.Controls("txtInfo").Text)
        Assert.False(run.Form.Controls("btnIniciar").Enabled)
    End Sub

    <Fact>
    Sub AFileThatCantBeDownloadedSavesNoVersion()
        Reset()
        Dim web = Serve(New Dictionary(Of String, Byte()))
        Dim db = StartDatabase()
        Sql(db, NewUpdate, "6", "0009")
        Sql(db, NewFile, "6", "Configuración", "a.zip", web & "a.zip")
        Dim run As New Launch(db, "ANTCLUB0009", "5", {"Analizador", "btnIniciar_Click"}, Function(form) Not Downloading(form))
        Assert.StartsWith("Error: An Error occurred While downloading file.", Assert.Single(run.Shown))
        Assert.Equal("Error al descargar archivos, intente más tarde.", run.Form.Controls("txtInfo").Text)
        Assert.Equal("", GetSetting("ANT", "ANTCLUB0009", "VERSION"))
    End Sub

    <Fact>
    Sub DescargarMasTardeWithNoANTClubShowsTheErrorAndEnds()
        Reset(withClub:=False)
        Dim run As New Launch("", "ANTCLUB0010", "0", {"btnTarde_Click"})
        Assert.True(run.Ended)
        Assert.Equal({"ERROR: El sistema no puede iniciar."}, run.Shown)
    End Sub
End Class
