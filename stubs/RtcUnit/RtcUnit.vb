' Stand-in, not the device: a plain stand-in for the USB RTC unit. Plugged in, it listens on
' loopback and leaves a registration file named by the unit's interface GUID in the temp folder,
' which stubs/WinUsb finds. It answers each command that ends in CR, keeping what is set.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Main keeps the unit plugged in until Enter is pressed. Plug publishes the listener's port and
''' runs Serve on a background thread, which serves one connection at a time through Answer. Unplug
''' stops the listener, and the socket exception that follows ends Serve. S and F keep one byte per
''' three-character address in separate tables, while T, M and Y keep the trigger mode, time and
''' date.
''' </summary>
Public Class RtcUnit

    Public Shared ReadOnly RegistrationFile As String =
        Path.Combine(Path.GetTempPath(), New Guid("{41835AAB-100C-4e7f-9734-CF2B841EA0E1}").ToString("B"))

    Private ReadOnly switchStatus As New Dictionary(Of String, Long), shiftDip As New Dictionary(Of String, Long)
    Private triggerMode As Long
    Private time As String = DateTime.Now.ToString("HHmmss"), day As String = DateTime.Now.ToString("yyMMdd")
    Private listener As TcpListener
    Private connection As Socket

    Public Shared Sub Main()
        Dim unit As New RtcUnit
        unit.Plug()
        Console.WriteLine("The RTC unit stand-in is plugged in. Press Enter to unplug it.")
        Console.ReadLine()
        unit.Unplug()
    End Sub

    Public Sub Plug()
        listener = New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        File.WriteAllText(RegistrationFile, "127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port)
        Dim serving As New Thread(AddressOf Serve) With {.IsBackground = True}
        serving.Start()
    End Sub

    Public Sub Unplug()
        File.Delete(RegistrationFile)
        listener.Stop()
        If connection IsNot Nothing Then connection.Close()
    End Sub

    ' One connection after another, until the unit is unplugged.
    Private Sub Serve()
        Try
            Do
                connection = listener.AcceptSocket()
                Try
                    Dim command As New StringBuilder, received(63) As Byte, count As Integer
                    Do
                        count = connection.Receive(received)
                        For i As Integer = 0 To count - 1
                            If received(i) <> 13 Then command.Append(ChrW(received(i))) : Continue For
                            Dim reply As String = Answer(command.ToString())
                            command.Clear()
                            If reply IsNot Nothing Then connection.Send(Encoding.ASCII.GetBytes(reply & vbCr))
                        Next
                    Loop While count > 0
                Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                End Try
                connection.Close()
            Loop
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        End Try
    End Sub

    ' Nothing for a command the unit does not know: it ignores it.
    Private Function Answer(ByVal command As String) As String
        If command = "SE" Then Return "SE"
        Dim data As String = Mid(command, 2)
        Select Case Left(command, 1)
            Case "S", "F"
                If data.Length < 3 Then Return Nothing
                Dim table As Dictionary(Of String, Long) = If(Left(command, 1) = "S", switchStatus, shiftDip)
                Dim address As String = data.Substring(0, 3)
                If data.Length > 3 Then table(address) = CLng(Val("&H" & data.Substring(3))) And &HFF
                Dim kept As Long = 0
                table.TryGetValue(address, kept)
                Return kept.ToString("X2")
            Case "T"
                If data <> "" Then triggerMode = CLng(Val("&H" & data))
                Return If(triggerMode = 0, "T0", "T1")
            Case "M"
                If data <> "" Then time = data
                Return time
            Case "Y"
                If data <> "" Then day = data
                Return day
            Case "N"
                Return day & time
        End Select
        Return Nothing
    End Function

End Class
