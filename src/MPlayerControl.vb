Imports System.Threading
Imports System.Diagnostics
Imports System.IO

''' <summary>
''' These three GUIDs identify the class to COM clients, so changing them breaks existing
''' registrations.
''' </summary>
<ComClass(MPlayerControl.ClassId, MPlayerControl.InterfaceId, MPlayerControl.EventsId)> _
Public Class MPlayerControl

#Region "COM GUIDs"
    Public Const ClassId As String = "4C3E8774-23B3-4304-A6AF-A8856222FC80"
    Public Const InterfaceId As String = "DFC84DFF-74D8-4147-BD89-48A44B771BCA"
    Public Const EventsId As String = "C0B56679-A590-49DD-844D-DB9A101AF991"
#End Region

    'Private container for the process object
    Private p As Process = Nothing

    'Private containers for the user specified values
    Private window_Width As Integer
    Private window_Height As Integer
    Private window_Xoffset As Integer
    Private window_Yoffset As Integer
    Private mplayer_executable As String
    Private directsound_DeviceList As String
    Private directsound_Device As Integer
    Private mplayer_channels As String
    Private movie_filename As String

    'Private containers for the working streams for command, error and out
    Private swCommand As StreamWriter = Nothing
    Private srError As StreamReader = Nothing
    Private srOut As StreamReader = Nothing

    'Private container for the response from MPLAYER
    Private sResponse As String

    ' Property: Width
    ' Use - User specified window width in pixels
    Public Property Width() As Integer
        Get
            Return (window_Width)
        End Get
        Set(ByVal Value As Integer)
            window_Width = Value
        End Set
    End Property

    ' Property: Height
    ' Use - User specified window height in pixels
    Public Property Height() As Integer
        Get
            Return (window_Height)
        End Get
        Set(ByVal Value As Integer)
            window_Height = Value
        End Set
    End Property

    ' Property: XOffset
    ' Use - User specified window position offset along the X-axis in pixels
    Public Property Xoffset() As Integer
        Get
            Return (window_Xoffset)
        End Get
        Set(ByVal Value As Integer)
            window_Xoffset = Value
        End Set
    End Property

    ' Property: Yoffset
    ' Use - User specified window position offset along the Y-axis in pixels
    Public Property Yoffset() As Integer
        Get
            Return (window_Yoffset)
        End Get
        Set(ByVal Value As Integer)
            window_Yoffset = Value
        End Set
    End Property

    ' Property: Executable
    ' Use - User specified full path and filename of desired MPlayer executable
    Public Property Executable() As String
        Get
            Return (mplayer_executable)
        End Get
        Set(ByVal Value As String)
            mplayer_executable = Value
        End Set
    End Property

    ' Property: DeviceList
    ' Use - Internally generated list of available DirectSound compatible audio
    '       devices
    Public ReadOnly Property DeviceList() As String
        Get
            Return (directsound_DeviceList)
        End Get
    End Property

    ' Property: Device
    ' Use - User specified audio device number used with the argument:
    '       "-ao dsound:device=#"
    Public Property Device() As Integer
        Get
            Return (directsound_Device)
        End Get
        Set(ByVal Value As Integer)
            directsound_Device = Value
        End Set
    End Property

    ' Property: Channels
    ' Use - User specified channel mapping used with the argument:
    '       "-af channels=x:x:x:x..."
    Public Property Channels() As String
        Get
            Return (mplayer_channels)
        End Get
        Set(ByVal Value As String)
            mplayer_channels = Value
        End Set
    End Property

    ' Property: Filename
    ' Use - User specified full path and filename of desired movie file
    Public Property Filename() As String
        Get
            Return (movie_filename)
        End Get
        Set(ByVal Value As String)
            movie_filename = Value
        End Set
    End Property

    ' Property: Response
    ' Use - Data returned from MPLAYER to this driver
    Public ReadOnly Property Response() As Object
        Get
            Return (sResponse)
        End Get
    End Property

    ' Sub: New
    ' Use - Class object constructor
    Public Sub New()
        MyBase.New()
        ' This is the default path; set Executable before PlayFile to use another player.
        mplayer_executable = "C:\Programs\MPlayer\mplayer.exe"
        ' Devices are listed only once, here, so devices added later do not appear in DeviceList.
        directsound_DeviceList = enumerateDirectSoundDevices()
    End Sub

    ' Sub: PlayFile
    ' Use - Start this controller driver, then start the MPLAYER execution
    '       thread as well as a response monitoring thread
    Public Sub PlayFile()
        Dim tMPlayer As System.Threading.Thread
        Dim tUpdateResponse As System.Threading.Thread

        ' Neither thread is awaited. The stream fields stay Nothing until StartMPlayer has started
        ' the process, so Command and UpdateResponse poll for them.
        tMPlayer = New System.Threading.Thread(AddressOf StartMPlayer)
        tMPlayer.Start()
        tUpdateResponse = New System.Threading.Thread(AddressOf UpdateResponse)
        tUpdateResponse.Start()
    End Sub

    ' Sub: StartMPlayer
    ' Use - Start a process to execeute MPLAYER within a working thread
    Private Sub StartMPlayer()
        Dim sChannels, sGeometry As String
        Dim psiMPlayer As ProcessStartInfo

        ' For 600 by 400 at offsets 1500 and 200 this gives " -geometry 600x400+1500+200".
        sGeometry = " -geometry " & window_Width.ToString & "x" & window_Height.ToString & "+" & window_Xoffset.ToString & "+" & window_Yoffset.ToString
        ' For device 2 and channels "2:1:0:1" this gives " -ao dsound:device=2 -af
        ' channels=2:1:0:1 ".
        sChannels = " -ao dsound:device=" & directsound_Device.ToString & " -af channels=" & mplayer_channels & " "

        'Set up a process start information object
        psiMPlayer = New ProcessStartInfo()
        psiMPlayer.FileName = mplayer_executable
        ' With -slave MPlayer reads commands from standard input, which is why input is
        ' redirected.
        ' The movie is quoted, so a path with spaces stays one argument.
        psiMPlayer.Arguments = " -slave -quiet " & sGeometry & sChannels & " -vo gl """ & movie_filename & """"
        ' The standard streams can only be redirected when UseShellExecute is False.
        psiMPlayer.UseShellExecute = False
        psiMPlayer.CreateNoWindow = True
        psiMPlayer.RedirectStandardInput = True
        psiMPlayer.RedirectStandardOutput = True
        psiMPlayer.RedirectStandardError = True

        'Start a new process
        p = New Process()
        p.StartInfo = psiMPlayer
        Try
            p.Start()
        Catch e As Exception
            ' The error text is left in Response, and an empty output stream ends UpdateResponse.
            sResponse = e.Message
            srOut = StreamReader.Null
            Exit Sub
        End Try

        'Assign the command, out and error streams to the user workspace
        swCommand = p.StandardInput
        srOut = p.StandardOutput
        srError = p.StandardError
        ' The error stream is drained, so a player that writes much to it does not block.
        srError.BaseStream.CopyToAsync(Stream.Null)
    End Sub

    ' Sub: Command
    ' Use - Send a command string to the MPLAYER process
    Public Sub Command(ByVal commandstring As String)
        Dim i As Integer
        ' There are at most four tries, with a 25 ms wait each while the stream is unset, so a
        ' command sent about 100 ms before the process starts is dropped.
        For i = 1 To 4
            If swCommand Is Nothing Then
                System.Threading.Thread.Sleep(25)
            Else
                Try
                    swCommand.WriteLine(commandstring)
                    Exit For
                Catch e As Exception
                    ' A failed write leaves the error text in Response, and the next pass writes
                    ' again.
                    sResponse = e.Message
                End Try
            End If
        Next i
    End Sub

    ' Sub: UpdateResponse
    ' Use - Monitor the output stream from MPLAYER for response strings and
    ' report them back to the user workspace
    Private Sub UpdateResponse()
        Dim s As String
        Dim i As Integer

        ' Force the MPLAYER parent window to the foreground of the user workspace
        For i = 1 To 5
            Thread.Sleep(100)
            Try
                AppActivate("Run Experiment")
            Catch e As Exception
            End Try
        Next i

        ' Accumulate character data from the response stream from MPLAYER until
        ' data is collected that is not an EOF.
        s = ""

        ' MPlayer may block leaving srOut Nothing.  Just loop until the stream
        ' is primed with one or more characters.
        While srOut Is Nothing
            Thread.Sleep(100)
        End While
        s = srOut.ReadLine()

        ' ReadLine returns Nothing only once the output stream closes, so this thread runs until
        ' MPlayer exits.
        While Not s Is Nothing
            ' Empty lines are skipped, so Response keeps the last non-empty reply.
            If s.Length > 0 Then sResponse = s
            s = srOut.ReadLine()
        End While
    End Sub


End Class
