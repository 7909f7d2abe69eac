' Stand-in, not the outside WinUSB helper class: a small working replacement of DeviceManagement,
' with only the member that USB_RTCsetter calls. A unit that is plugged in (stubs/RtcUnit) leaves a
' registration file named by its interface GUID in the temp folder, holding its host:port.
Imports System.IO

Friend Class DeviceManagement

    Friend Function FindDeviceFromGuid(ByVal myGuid As Guid, ByRef devicePathName As String) As Boolean

        Dim registration As String = Path.Combine(Path.GetTempPath(), myGuid.ToString("B"))
        If Not File.Exists(registration) Then Return False
        devicePathName = File.ReadAllText(registration)
        Return True

    End Function

End Class
