''' <summary>
''' The main window: three input boxes, a reply box and one button per job of USB_RTCsetter.
''' </summary>
Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' swBox is read as hex (its text is prefixed with "&amp;H"), noBox as decimal and dataBox as
    ''' raw text, so typing 1A and 3 passes 26 and 3 to the job.
    ''' </summary>
    Private ReadOnly swBox As New TextBox, noBox As New TextBox, dataBox As New TextBox
    Private ReadOnly replyBox As New TextBox With {.ReadOnly = True, .Width = 200}
    ''' <summary>
    ''' The panel fills the form and holds every label, box and button, which flow left to right and
    ''' wrap at the form's width.
    ''' </summary>
    Private ReadOnly panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill}

    Public Sub New()

        Text = "USB RTC setter"
        ClientSize = New Size(520, 260)
        Controls.Add(panel)
        panel.Controls.AddRange({New Label With {.Text = "SW (hex)", .AutoSize = True}, swBox,
                                 New Label With {.Text = "No", .AutoSize = True}, noBox,
                                 New Label With {.Text = "Data", .AutoSize = True}, dataBox,
                                 New Label With {.Text = "Reply", .AutoSize = True}, replyBox})
        ' The breaks after dataBox and replyBox put the three inputs on one row and the reply on
        ' the next, with the buttons flowing after them.
        panel.SetFlowBreak(dataBox, True)
        panel.SetFlowBreak(replyBox, True)

        ' Open, Close, Write and Check error call Subs that return nothing, so each lambda returns
        ' OpenFlag instead; the reply box then shows whether the device is open after the call.
        AddButton("Open", Function()
                              USB_Open()
                              Return OpenFlag
                          End Function)
        AddButton("Close", Function()
                               USB_Close()
                               Return OpenFlag
                           End Function)
        AddButton("Check unit", Function() CheckPeripheral())
        AddButton("Check OS", Function() Check_OS_XpOrLater())
        ' Each Get and Set reads the boxes again on every click, so the current box contents are
        ' used rather than the contents when the form was built.
        AddButton("Get SW", Function() Get_SW(Val("&H" & swBox.Text), Val(noBox.Text)))
        AddButton("Set SW", Function() Set_SW(Val("&H" & swBox.Text), Val(noBox.Text), dataBox.Text))
        AddButton("Get SFT", Function() Get_SFT(Val("&H" & swBox.Text), Val(noBox.Text)))
        AddButton("Set SFT", Function() Set_SFT(Val("&H" & swBox.Text), Val(noBox.Text), dataBox.Text))
        AddButton("Get trigger", Function() Get_STM())
        AddButton("Set trigger", Function() Set_STM(dataBox.Text))
        AddButton("Register SW", Function() Regist_SW())
        AddButton("Get time", Function() Get_Time())
        AddButton("Set time", Function() Set_Time(dataBox.Text))
        AddButton("Get day", Function() Get_Day())
        AddButton("Set day", Function() Set_Day(dataBox.Text))
        AddButton("Get day+time", Function() Get_DayTime())
        AddButton("Write", Function()
                               USB_Write(dataBox.Text)
                               Return OpenFlag
                           End Function)
        AddButton("Read", Function() USB_Read())
        AddButton("Check error", Function()
                                     CheckInvalidHandle()
                                     Return OpenFlag
                                 End Function)

    End Sub

    ''' <summary>
    ''' The job returns Object, so any function result can be shown: CStr turns a Boolean into True
    ''' or False and shows a string reply as it is.
    ''' </summary>
    Private Sub AddButton(ByVal caption As String, ByVal job As Func(Of Object))

        Dim jobButton As New Button With {.Text = caption, .AutoSize = True}
        ' Each click runs the job captured for this button and replaces the reply box text with
        ' the result, so only the latest reply is shown.
        AddHandler jobButton.Click, Sub() replyBox.Text = CStr(job())
        panel.Controls.Add(jobButton)

    End Sub

    ''' <summary>
    ''' The device is opened as soon as the form loads, so commands can be sent without pressing
    ''' Open first.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        USB_Open()
    End Sub

    ''' <summary>
    ''' The device is closed whenever the form closes, including when Close was never pressed.
    ''' </summary>
    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        USB_Close()
    End Sub

End Class
