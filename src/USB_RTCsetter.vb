' Drives a USB device found by its interface GUID through WinUSB, exchanging short ASCII command
' lines that read or set clock, day, switch and trigger-mode values. FindMyDevice or USB_Open must
' open the device first, and OpenFlag records whether it is open. Each command wrapper goes
' through UsbSndGetRep, which writes the command with a trailing CR and polls for a reply until a
' deadline. On timeout it reopens the device and retries once. Replies land in the shared gRcv
' string, which the wrappers return, while flg keeps the status code of the last exchange.
Imports System
Imports System.Text

Module USB_RTCsetter
    ''' <summary>
    ''' UsbSndGetRep returns this value when the device is not open and nothing is sent.
    ''' </summary>
    Private Const INVALID_HANDLE_VALUE As Short = -1
    ''' <summary>
    ''' Win32 error code for an invalid handle, compared against GetLastError in CheckInvalidHandle.
    ''' </summary>
    Private Const ERROR_INVALID_HANDLE As Short = 6
    ''' <summary>
    ''' Interface GUID used both to open the device and to test for its presence in CheckPeripheral.
    ''' </summary>
    Private Const WINUSB_DEMO_GUID_STRING As String = "{41835AAB-100C-4e7f-9734-CF2B841EA0E1}"
    '**********************************************************************************************************************
    Declare Function GetLastError Lib "kernel32" () As Integer
    Declare Function timeGetTime Lib "winmm.dll" () As Integer
    Declare Function GetTickCount Lib "kernel32" () As Integer
    Declare Function sndPlaySound Lib "winmm.dll" Alias "sndPlaySoundA" (ByVal lpszSoundName As String, ByVal uFlags As Integer) As Integer
    Declare Function GetKeyState Lib "user32" (ByVal nVirtKey As Integer) As Short
    Declare Function GetKeyboardType Lib "user32" (ByVal nTypeFlag As Integer) As Integer
    Declare Function ExitWindowsEx Lib "user32" (ByVal uFlags As Integer, ByVal dwReserved As Integer) As Integer
    Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)

    Private deviceNotificationHandle As IntPtr
    Dim myDeviceManagement As New DeviceManagement
    Dim myWinUsbDevice As New WinUsbDevice

    Private UerrN, UerrR As Integer
    Public OutTbl(32), BlkInTbl(8) As Short
    Public VerStr As String, gRcv As String
    ''' <summary>
    ''' flg holds the last UsbSndGetRep result: 0 reply received, 1 no reply after the retry, -1
    ''' device not open. erf holds 0 or 1 from the last open or reply wait.
    ''' </summary>
    Public flg, erf As Short
    Public IomFlg As Boolean
    Public OpenFlag As Boolean = False



    Public Function FindMyDevice() As Boolean

        Dim devicePathName As String = ""

        Try

            ' When the device is already open, no search is done and the function simply reports
            ' True.
            If OpenFlag = False Then

                '- Find a device that matches the device information GUID.
                Dim myDeviceDetected As Boolean
                Dim handleOpened As Boolean
                Dim myDeviceInformationGuid As New Guid(WINUSB_DEMO_GUID_STRING)
                ' Find the device.
                myDeviceDetected = myDeviceManagement.FindDeviceFromGuid(myDeviceInformationGuid, devicePathName)
                If myDeviceDetected Then
                    handleOpened = myWinUsbDevice.GetDeviceHandle(devicePathName)
                    If handleOpened Then
                        OpenFlag = True
                    Else
                        OpenFlag = False
                        ' The device was detected but its handle could not be opened, so the
                        ' handle is closed before reporting failure.
                        myWinUsbDevice.CloseDeviceHandle()
                    End If
                End If
                ' The message box also appears when the device was detected but its handle failed
                ' to open.
                If OpenFlag = True Then myWinUsbDevice.InitializeDevice() Else MessageBox.Show("Device not found.")

            End If
            FindMyDevice = OpenFlag

        Catch ex As Exception

            Throw
        End Try

    End Function

    Public Function Check_OS_XpOrLater() As Boolean

        Check_OS_XpOrLater = myWinUsbDevice.IsWindowsXpOrLater
        Try

            If Check_OS_XpOrLater = False Then
                MessageBox.Show("The operating system is not Windows XP or later." & vbNewLine & "The WinUsb driver requires Windows XP or later.")
            End If
        Catch ex As Exception
            Throw
        End Try

    End Function

    Public Function SendDataViaTransfer(ByVal senddata As String) As Boolean

        Dim writeData As String = ""
        Dim encodeing As New ASCIIEncoding
        Dim writebuffer() As Byte
        Dim bytesToWrite As UInt32

        ' The device treats CR as the end of a command line, so each message gets exactly one CR
        ' appended. ASCIIEncoding turns non-ASCII characters into '?'.
        writeData = senddata & vbCr
        writebuffer = encodeing.GetBytes(writeData)
        bytesToWrite = Convert.ToUInt32(writebuffer.Length)
        SendDataViaTransfer = myWinUsbDevice.SendViaBulkTransfer(writebuffer, bytesToWrite)

    End Function

    Public Function ReadDataViaBulkTransfer() As Boolean

        Dim ReadBuffer(63) As Byte
        Dim lengthTransferred As UInt32
        Dim readTimeout As UInt32 = 50
        Dim dataRead As Boolean
        Dim i As Integer = 0

        Dim encodeing As New ASCIIEncoding

        ' Reads at most 64 bytes and waits 50 ms, so one call returns quickly and UsbGetRep can
        ' poll it repeatedly.
        myWinUsbDevice.ReadViaBulkTransfer(myWinUsbDevice.myDevInfo.bulkInPipe, readTimeout, ReadBuffer, lengthTransferred, dataRead)
        If dataRead Then

            ' All 64 buffer bytes are decoded, whatever lengthTransferred says, so unused bytes
            ' become NUL characters in the string.
            gRcv = encodeing.GetString(ReadBuffer)
            ' Cuts the reply after the first CR and keeps the CR. For example, "M1234" CR followed
            ' by NULs becomes "M1234" CR. Without a CR, all 64 characters are kept.
            For i = 1 To gRcv.Length
                If Mid(gRcv, i, 1) = vbCr Then
                    gRcv = Left(gRcv, i)
                    Exit For
                End If
            Next

        Else
            gRcv = ""
        End If
        ReadDataViaBulkTransfer = dataRead

    End Function

    Public Sub CheckInvalidHandle()
        ' GetLastError is called again for the message below, so it may report a later error code
        ' than the one tested here.
        If (GetLastError() = ERROR_INVALID_HANDLE) Then
            OpenFlag = False
            myWinUsbDevice.CloseDeviceHandle()
            OpenFlag = False
        Else
            MsgBox("Error code: " & Str(GetLastError()))
        End If
    End Sub

    '==============================================================================================
    Public Sub USB_Open()

        '----------
        OpenFlag = FindMyDevice()
        ' erf mirrors the open result: 0 when opened, 1 when not.
        If OpenFlag Then erf = 0 Else erf = 1

    End Sub
    '==============================================================================================
    Public Sub USB_Close()

        If OpenFlag = False Then Exit Sub
        myWinUsbDevice.CloseDeviceHandle()
        OpenFlag = False


    End Sub

    '==============================================================================================
    Public Sub USB_Write(ByVal WrtMes As String)


        ' USB Write

        ' Write data to device
        If OpenFlag Then

            ' A failed write closes the device. The retry in UsbSndGetRep reopens it.
            If SendDataViaTransfer(WrtMes) = False Then USB_Close()

        End If

    End Sub

    '====================================================================================
    Public Function USB_Read() As String

        ' USB Read
        ' USB Read to Buffer "gRcv" (global)

        ReadDataViaBulkTransfer()
        USB_Read = gRcv

    End Function
    '============================================================================================================================
    Public Function Get_SW(ByRef sw As Short, ByRef no As Short) As String

        'Get SW status on 2 digits string
        'sw = 0x00 to 0xE5
        'no = 0 to 7

        Call Sleep(1)
        ' sw goes as two hex digits, so sw=&H1A, no=3 sends "S1A3" and sw=5, no=3 sends "S053". The
        ' reply is "" when the exchange timed out.
        flg = UsbSndGetRep("S" & Right("0" & Hex(sw), 2) & Hex(no), 0)
        ' When the device is closed, UsbSndGetRep returns before gRcv is touched, so these
        ' wrappers then return whatever the previous exchange left.
        Get_SW = gRcv

    End Function

    '============================================================================================================================
    Public Function Set_SW(ByRef sw As Short, ByRef no As Short, ByRef dt As String) As String

        'Set SW status string on LSB 2 digits of dt
        'dt="" to 0xFFFFFFFF
        'no = 0 to 7

        Call Sleep(1)
        ' dt follows the switch and index digits unchanged. For example, sw=&H1A, no=3, dt="FF"
        ' sends "S1A3FF".
        flg = UsbSndGetRep("S" & Right("0" & Hex(sw), 2) & Hex(no) & dt, 0)
        Set_SW = gRcv

    End Function

    '============================================================================================================================
    Public Function Get_SFT(ByRef sw As Short, ByRef no As Short) As String

        'Get sftDIP status on 2 digits string
        'sw = 0x00 to 0xE5
        'no = 0 to 7

        Call Sleep(1)
        ' Same layout as Get_SW, but with the "F" prefix.
        flg = UsbSndGetRep("F" & Right("0" & Hex(sw), 2) & Hex(no), 0)
        Get_SFT = gRcv

    End Function

    '============================================================================================================================
    Public Function Set_SFT(ByRef sw As Short, ByRef no As Short, ByRef dt As String) As String

        'Set sftDIP status string on LSB 2 digits of dt
        'dt="" to 0xFFFFFFFF
        'no = 0 to 7

        Call Sleep(1)
        flg = UsbSndGetRep("F" & Right("0" & Hex(sw), 2) & Hex(no) & dt, 0)
        Set_SFT = gRcv

    End Function

    '=====================================================================================================================================
    Public Function Get_STM() As String

        'Get SW trigger mode return   0 = [T0], non 0 = [T1]

        Call Sleep(1)
        flg = UsbSndGetRep("T", 0)
        Get_STM = gRcv

    End Function

    '=====================================================================================================================================
    Public Function Set_STM(ByRef dt As String) As String

        'Set SW trigger mode returns    0 = [T0], non 0 = [T1]
        'dt = 0000H to 03FFH

        Call Sleep(1)
        ' Left-pads to four characters, so "3FF" becomes "03FF" and "5" becomes "0005". Longer
        ' strings keep their last four characters. Because dt is ByRef, the caller's variable is
        ' changed too.
        dt = Right("000" & dt, 4)
        flg = UsbSndGetRep("T" & dt, 0)
        Set_STM = gRcv

    End Function

    '=====================================================================================================================================
    Public Function Regist_SW() As String

        Call Sleep(1)
        ' Fixed command with no arguments.
        flg = UsbSndGetRep("SE", 0)
        Regist_SW = gRcv

    End Function
    '=====================================================================================================================================
    Public Function Get_Time() As String

        Call Sleep(1)
        ' Bare "M" reads the time. Set_Time sends the same letter followed by the time data.
        flg = UsbSndGetRep("M", 0)
        Get_Time = gRcv

    End Function

    '=====================================================================================================================================
    Public Function Set_Time(ByRef tim As String) As String

        'SetRTC time to given time data

        Call Sleep(1)
        flg = UsbSndGetRep("M" & tim, 0)
        Set_Time = gRcv

    End Function

    '=====================================================================================================================================
    Public Function Get_Day() As String

        Call Sleep(1)
        ' Bare "Y" reads the day. Set_Day appends the day data to the same letter.
        flg = UsbSndGetRep("Y", 0)
        Get_Day = gRcv

    End Function
    '=====================================================================================================================================
    Public Function Set_Day(ByRef daydat As String) As String

        'SetRTC day to given day data

        Call Sleep(1)
        flg = UsbSndGetRep("Y" & daydat, 0)
        Set_Day = gRcv

    End Function

    '=====================================================================================================================================
    Public Function Get_DayTime() As String

        Call Sleep(1)
        ' "N" asks for day and time in one reply.
        flg = UsbSndGetRep("N", 0)
        Get_DayTime = gRcv

    End Function

    Public Function CheckPeripheral() As Boolean

        Dim devicePathName As String = ""
        Dim myDeviceInformationGuid As New Guid(WINUSB_DEMO_GUID_STRING)
        ' Only checks whether the device is present. No handle is opened and OpenFlag is left
        ' unchanged.
        CheckPeripheral = myDeviceManagement.FindDeviceFromGuid(myDeviceInformationGuid, devicePathName)


    End Function

    '=========================================================================================================================
    Public Function UsbSndGetRep(ByVal Cm As String, ByVal tout As Short) As Short

        Dim ercd As Short
        Dim retryCnt As Short

        If OpenFlag = False Then
            UsbSndGetRep = INVALID_HANDLE_VALUE
            Exit Function
        End If

        IomFlg = False
        ' A nonzero tout is appended as two hex digits: tout=5 adds "05", and tout=&H1FF adds only
        ' "FF".
        If tout Then Cm = Cm & Right("0" & Hex(tout), 2)
        ' Reply deadline in milliseconds: tout=0 gives 1200 ms and tout=5 gives 1250 ms. The 1200
        ' is counted before the appended digits were added, so Hex used the raw value.
        tout = tout * 10 + 1200
        Do

            USB_Write(Cm)
            ercd = UsbGetRep(tout)
            ' IomFlg goes True once at least one exchange has been attempted since this call
            ' began.
            IomFlg = True
            If ercd = 0 Then Exit Do
            ' At most two attempts are made. If the first wait fails, retryCnt goes from 0 to 1,
            ' the device is reopened and the command is sent again. A second failure exits with
            ' ercd=1.
            If retryCnt >= 1 Then Exit Do
            retryCnt = retryCnt + 1
            UerrR = UerrR + 1
            Call USB_Close_ReOpen()
            ' Drains any late reply to the failed attempt, so it is not taken as the answer to the
            ' resent command.
            Call ReadDataViaBulkTransfer()

        Loop
        UsbSndGetRep = ercd

    End Function

    '=========================================================================================================================
    Public Function UsbGetRep(ByVal wt_tim As Integer) As Short

        Dim St_tim As Integer

        ' Absolute tick deadline. The loop body runs at least once, so a read is always tried even
        ' with a zero wait.
        St_tim = GetTickCount() + wt_tim

        Do

            If ReadDataViaBulkTransfer() = True Then
                erf = 0
                Exit Do
            End If
            ' Each poll costs up to 50 ms of read timeout plus this 10 ms pause.
            Call WaitH(10)
            erf = 1
        Loop Until GetTickCount() >= St_tim
        ' Returns 0 when a reply was read and 1 when the deadline passed first. erf is left with
        ' the same value.
        UsbGetRep = erf

    End Function


    '=========================================================================================================================
    Private Sub MyConCommInit()

    End Sub

    '==================================================================================================================

    Private Sub USB_Close_ReOpen()

        ' OpenFlag is cleared first, so FindMyDevice performs a full search instead of returning
        ' early.
        OpenFlag = False
        myWinUsbDevice.CloseDeviceHandle()
        ' Waits one second while still pumping window messages, giving the device time before it
        ' is searched for again.
        Call WaitH(1000)
        OpenFlag = FindMyDevice()
        Call WaitH(10)

    End Sub

    '===========================================================================================================================
    Dim pstart As Integer
    Public Sub WaitH(ByRef tw As Long)

        ' pstart is a module-level field, so each call overwrites the start time kept by any WaitH
        ' still waiting further down the stack.
        pstart = GetTickCount()
Wh1:
        If (GetTickCount() - pstart) < tw Then
            ' Keeps the UI responsive during the busy wait. Event handlers can run here and
            ' re-enter this module.
            Application.DoEvents()
            GoTo Wh1
        End If

    End Sub
    '==========================================================================================================================
    Private Sub DspErrMs(ByRef mess As String)

        ' Shows the message and then ends the whole application with End.
        MsgBox(mess & vbCrLf & "Stop to RUN !")
        End

    End Sub

    '==========================================================================================================================
    Private Sub PlaySound()

        Dim wsound As String
        wsound = "ATNsound.wav"
        ' Flag 1 plays the sound asynchronously. The file name is relative, so it is resolved
        ' against the current directory.
        Call sndPlaySound(wsound, 1)

    End Sub

End Module
