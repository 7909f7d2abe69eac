' Stand-in, not the outside WinUSB helper class: a small working replacement of WinUsbDevice, with
' only the members that USB_RTCsetter calls. It talks to the unit over loopback TCP and reports a
' failure the Windows way, through kernel32's SetLastError.
Imports System.Net.Sockets

Friend Class WinUsbDevice

    Friend Structure DeviceInfo
        Friend bulkInPipe As Byte
    End Structure

    Private Const ERROR_INVALID_HANDLE As Integer = 6
    Private Const ERROR_SEM_TIMEOUT As Integer = 121
    Private Declare Sub SetLastError Lib "kernel32" (ByVal dwErrCode As Integer)

    Friend myDevInfo As DeviceInfo
    Private deviceHandle As Socket

    Friend Function GetDeviceHandle(ByVal devicePathName As String) As Boolean

        Dim hostAndPort() As String = devicePathName.Split(":"c)
        Try
            deviceHandle = New TcpClient(hostAndPort(0), CInt(hostAndPort(1))).Client
            Return True
        Catch ex As SocketException
            Return False
        End Try

    End Function

    Friend Sub CloseDeviceHandle()

        If deviceHandle Is Nothing Then Exit Sub
        deviceHandle.Close()
        deviceHandle = Nothing

    End Sub

    Friend Function InitializeDevice() As Boolean

        myDevInfo.bulkInPipe = &H81
        Return deviceHandle IsNot Nothing

    End Function

    Friend Function IsWindowsXpOrLater() As Boolean

        ' On Unix this replacement stands in for WinUSB.
        Dim os As OperatingSystem = Environment.OSVersion
        Return os.Platform = PlatformID.Unix OrElse
            (os.Platform = PlatformID.Win32NT AndAlso os.Version >= New Version(5, 1))

    End Function

    Friend Function SendViaBulkTransfer(ByRef buffer() As Byte, ByRef bytesToWrite As UInt32) As Boolean

        Try
            If deviceHandle IsNot Nothing Then Return deviceHandle.Send(buffer, CInt(bytesToWrite), SocketFlags.None) = bytesToWrite
        Catch ex As SocketException
        End Try
        SetLastError(ERROR_INVALID_HANDLE)
        Return False

    End Function

    Friend Sub ReadViaBulkTransfer(ByVal pipeID As Byte, ByVal timeout As UInt32, ByRef buffer() As Byte,
                                   ByRef lengthTransferred As UInt32, ByRef success As Boolean)

        lengthTransferred = 0
        success = False
        Try
            If deviceHandle Is Nothing Then
                SetLastError(ERROR_INVALID_HANDLE)
            ElseIf Not deviceHandle.Poll(CInt(timeout) * 1000, SelectMode.SelectRead) Then
                SetLastError(ERROR_SEM_TIMEOUT)
            Else
                ' Readable with nothing to read: the unit has gone.
                lengthTransferred = CUInt(deviceHandle.Receive(buffer))
                success = lengthTransferred > 0
                If Not success Then SetLastError(ERROR_INVALID_HANDLE)
            End If
        Catch ex As SocketException
            SetLastError(ERROR_INVALID_HANDLE)
        End Try

    End Sub

End Class
