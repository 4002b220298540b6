Imports Microsoft.DirectX.DirectSound

Module DirectSoundFunctions

    Public Function enumerateDirectSoundDevices() As String

        ' Enumerate the DirectSoundDevices avaialable and report their properties
        Dim devices As DevicesCollection
        Dim deviceInfo As DeviceInformation
        Dim sDeviceString As String

        ' Get the collection of available devices
        devices = New DevicesCollection

        ' Report of available DirectSound compatible devices are: 
        sDeviceString = ""
        For Each deviceInfo In devices
            ' Each description gets a leading "|" here, and no devices gives an empty string.
            sDeviceString = sDeviceString & "|" & deviceInfo.Description
        Next

        ' Discard leading delimiter
        If sDeviceString.Length > 0 Then
            ' Drops the first delimiter, so "|A|B" becomes "A|B".
            enumerateDirectSoundDevices = sDeviceString.Remove(0, 1)
        Else
            enumerateDirectSoundDevices = sDeviceString
        End If
    End Function

End Module
