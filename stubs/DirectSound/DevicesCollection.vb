' Stand-in for Managed DirectX's Microsoft.DirectX.DirectSound, which is Windows-only. It holds only
' what MPlayerControl uses, and lists the playback devices that ALSA describes (libasound.so.2).
Imports System.Runtime.InteropServices

Public Class DevicesCollection
    Implements IEnumerable

    Private Declare Function snd_device_name_hint Lib "libasound.so.2" (ByVal card As Integer, ByVal iface As String, ByRef hints As IntPtr) As Integer
    Private Declare Function snd_device_name_get_hint Lib "libasound.so.2" (ByVal hint As IntPtr, ByVal id As String) As IntPtr
    Private Declare Function snd_device_name_free_hint Lib "libasound.so.2" (ByVal hints As IntPtr) As Integer
    Private Declare Sub free Lib "libc.so.6" (ByVal p As IntPtr)

    Private ReadOnly devices As New List(Of DeviceInformation)

    Public Sub New()
        Dim hints As IntPtr
        Dim hint As IntPtr
        Dim i As Integer

        If snd_device_name_hint(-1, "pcm", hints) <> 0 Then Return
        hint = Marshal.ReadIntPtr(hints)
        While hint <> IntPtr.Zero
            ' A hint with no IOID serves both directions; "Input" marks a capture-only device.
            If HintText(hint, "IOID") <> "Input" Then
                Dim description As String = HintText(hint, "DESC")
                If description IsNot Nothing Then devices.Add(New DeviceInformation(description))
            End If
            i += 1
            hint = Marshal.ReadIntPtr(hints, i * IntPtr.Size)
        End While
        snd_device_name_free_hint(hints)
    End Sub

    ' Returns the hint's field as text, or Nothing where the hint lacks it.
    Private Shared Function HintText(ByVal hint As IntPtr, ByVal id As String) As String
        Dim p As IntPtr = snd_device_name_get_hint(hint, id)
        If p = IntPtr.Zero Then Return Nothing
        HintText = Marshal.PtrToStringAnsi(p)
        free(p)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return devices.GetEnumerator()
    End Function
End Class

Public Class DeviceInformation
    Private ReadOnly deviceDescription As String

    Friend Sub New(ByVal description As String)
        deviceDescription = description
    End Sub

    Public ReadOnly Property Description() As String
        Get
            Return deviceDescription
        End Get
    End Property
End Class
