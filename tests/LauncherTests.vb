Imports System.IO

Public Class LauncherTests
    <Fact>
    Sub StartOnAMachineNotActivatedShowsTheMessageAndEnds()
        Reset()
        Dim shown = RunUi(Sub() GetType(frmLaucher).Assembly.EntryPoint.Invoke(Nothing, Nothing))
        Assert.Equal({"ERROR: Es necesario activar el sistema ANTCLUB."}, shown)
        Assert.False(File.Exists(ClubLog))
    End Sub
End Class
