Imports System.IO
Imports Xunit

Public Class DeviceListTests

    <Fact>
    Public Sub ListsTheDescribedDevicesJoinedByBars()
        Dim config As String = Path.GetTempFileName()
        ' ALSA reads its configuration from this file instead of the system's, so the newly
        ' created empty file describes no devices.
        Environment.SetEnvironmentVariable("ALSA_CONFIG_PATH", config)
        Try
            ' With no device described the list is empty.
            Assert.Equal("", New MPlayerControl().DeviceList)
            ' Each null device has a description and no IOID hint, so both count as playback
            ' devices.
            File.WriteAllText(config, "pcm.front { type null hint.description ""Front speakers"" }" & vbLf &
                                      "pcm.rear { type null hint.description ""Rear speakers"" }" & vbLf)
            Assert.Equal("Front speakers|Rear speakers", New MPlayerControl().DeviceList)
        Finally
            ' Cleared so that later tests read the system's ALSA configuration again.
            Environment.SetEnvironmentVariable("ALSA_CONFIG_PATH", Nothing)
            File.Delete(config)
        End Try
    End Sub

End Class
