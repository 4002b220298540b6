Module Main_Validation

  Sub Main()
    Dim o As New MPlayerControl

    o.Height = 400
    o.Width = 600
    o.Xoffset = 1500
    o.Yoffset = 200
    o.Device = 2
    o.Channels = "2:1:0:1"
    o.Executable = My.Settings.Executable
    o.Filename = My.Settings.Filename

    o.PlayFile()

    ' Gives the player thread time to start the process before its window is brought forward.
    Threading.Thread.Sleep(500)

    ' Send the foreground command to one of the MPlayer windows
    Try
      AppActivate("Figure 1")
    Catch e As Exception
    End Try

    ' Wait a couple of seconds while playout starts.
    Threading.Thread.Sleep(2000)

    'Pause playout
    o.Command("pause")

    ' The reply is read on another thread and later appears in Response.
    o.Command("get_time_length")
    Threading.Thread.Sleep(100)

    ' Wait a couple of seconds
    Threading.Thread.Sleep(2000)

    'Start playout again
    o.Command("pause")

    ' Wait a couple of seconds
    Threading.Thread.Sleep(2000)

    'Terminate MPlayer
    o.Command("quit")

  End Sub
End Module
