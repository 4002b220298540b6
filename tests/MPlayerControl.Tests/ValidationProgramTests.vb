Imports Xunit

Public Class ValidationProgramTests

    <Fact>
    Public Sub EndsByItselfOnceThePlayerHasQuit()
        ' The test's output folder holds the built program, its settings and its movie.
        Dim psi As New ProcessStartInfo("mono", "MPlayerControl.exe")
        psi.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
        psi.UseShellExecute = False
        Using run As Process = Process.Start(psi)
            Dim ended As Boolean = run.WaitForExit(60000)
            If Not ended Then run.Kill()
            Assert.True(ended, "the program did not end")
            Assert.Equal(0, run.ExitCode)
        End Using
    End Sub

End Class
