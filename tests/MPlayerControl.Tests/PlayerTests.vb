Imports System.IO
Imports System.Threading
Imports Xunit

Public Class PlayerTests

    ' The movie stands in a folder whose name has a space, as the test project copies it there.
    Private Shared ReadOnly movie As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "movie folder", "loom.avi")

    ' A control set up as Main_Validation sets it up, with the given player.
    Private Shared Function NewPlayer(ByVal executable As String) As MPlayerControl
        Dim o As New MPlayerControl
        o.Width = 600
        o.Height = 400
        o.Xoffset = 1500
        o.Yoffset = 200
        o.Device = 2
        o.Channels = "2:1:0:1"
        o.Executable = executable
        o.Filename = movie
        Return o
    End Function

    ' Waits up to ten seconds for Response to match the pattern, and returns it.
    Private Shared Function WaitFor(ByVal o As MPlayerControl, ByVal pattern As String) As String
        Dim i As Integer
        For i = 1 To 100
            If o.Response Like pattern Then Exit For
            Thread.Sleep(100)
        Next i
        Return o.Response
    End Function

    <Fact>
    Public Sub PlaysAndAnswersACommand()
        Dim o As MPlayerControl = NewPlayer("mplayer")
        o.PlayFile()
        ' Commands sent before the player is up are dropped, so wait for its first line.
        WaitFor(o, "?*")
        o.Command("get_time_length")
        Assert.Equal("ANS_LENGTH=10.00", WaitFor(o, "ANS_LENGTH=*"))
        o.Command("quit")
    End Sub

    <Fact>
    Public Sub StartsThePlayerWithTheSetWindowDeviceAndChannels()
        Dim o As MPlayerControl = NewPlayer("echo")
        o.PlayFile()
        Assert.Equal("-slave -quiet -geometry 600x400+1500+200 -ao dsound:device=2 -af channels=2:1:0:1 -vo gl " & movie,
                     WaitFor(o, "-slave*"))
    End Sub

    <Fact>
    Public Sub KeepsReadingWhileThePlayerWritesMuchToStandardError()
        ' A player that writes a megabyte of warnings to standard error before its reply.
        Dim player As String = Path.GetTempFileName()
        File.WriteAllText(player, "#!/bin/sh" & vbLf & "head -c 1000000 /dev/zero | tr '\0' w >&2" & vbLf & "echo ANS_LENGTH=10.00" & vbLf)
        Process.Start("chmod", "+x " & player).WaitForExit()
        Try
            Dim o As MPlayerControl = NewPlayer(player)
            o.PlayFile()
            Assert.Equal("ANS_LENGTH=10.00", WaitFor(o, "ANS_LENGTH=*"))
        Finally
            File.Delete(player)
        End Try
    End Sub

    <Fact>
    Public Sub AStartThatFailsLeavesItsErrorInResponse()
        ' The start's error is left in Response, where the host can see it.
        Dim o As MPlayerControl = NewPlayer(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "no-such-player"))
        o.PlayFile()
        Assert.NotNull(WaitFor(o, "?*"))
    End Sub

    <Fact>
    Public Sub CommandsThatCannotBeWritten()
        ' With no player started the command is dropped after its four tries.
        Dim o As MPlayerControl = NewPlayer("mplayer")
        o.Command("pause")
        Assert.Null(o.Response)

        ' Once the player has quit, the failed write's error text stays in Response.
        o.PlayFile()
        WaitFor(o, "?*")
        o.Command("quit")
        WaitFor(o, "Exiting*")
        Thread.Sleep(500)
        o.Command("pause")
        Assert.StartsWith("Write fault", o.Response)
    End Sub

End Class
