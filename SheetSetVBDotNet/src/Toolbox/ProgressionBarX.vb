Namespace Toolbox
''' <summary>
''' A progress window: a message, a bar from 0 to 100, the elapsed time (lbTime, with its caption
''' Label1) and a Cancel button that DisableCancel turns off. DisplayForm is the window that the caller shows.
''' </summary>
Public Class ProgressionBarX
    Public ReadOnly Property DisplayForm As Form
    Private ReadOnly lbMessage As New Label With {.Name = "lbMessage", .Left = 10, .Top = 10, .Width = 400, .Height = 45}
    Private ReadOnly pbProgress As New ProgressBar With {.Name = "pbProgress", .Left = 10, .Top = 60, .Width = 400, .Height = 20}
    Private ReadOnly Label1 As New Label With {.Name = "Label1", .Text = "Elapsed time:", .Left = 10, .Top = 90, .Width = 90}
    Private ReadOnly lbTime As New Label With {.Name = "lbTime", .Left = 100, .Top = 90, .Width = 100}
    Private ReadOnly cmdCancel As New Button With {.Name = "cmdCancel", .Text = "Cancel", .Left = 330, .Top = 90, .Width = 80}
    Private ReadOnly started As Date = Date.Now

    Public Sub New(owner As Form)
        DisplayForm = New Form With {.Text = My.Application.Info.ProductName, .Width = 440, .Height = 160, .FormBorderStyle = FormBorderStyle.FixedToolWindow,
                                     .StartPosition = FormStartPosition.CenterScreen, .TopMost = True, .Owner = owner, .ShowInTaskbar = False}
        DisplayForm.Controls.AddRange({lbMessage, pbProgress, Label1, lbTime, cmdCancel})
    End Sub

    Public Property DisableCancel As Boolean
        Get
            Return Not cmdCancel.Enabled
        End Get
        Set(value As Boolean)
            cmdCancel.Enabled = Not value
        End Set
    End Property

    ''' <summary>Shows the message and the value (held between 0 and 100).</summary>
    Public Sub Running(message As String, value As Integer)
        lbMessage.Text = message
        pbProgress.Value = Math.Max(0, Math.Min(100, value))
        lbTime.Text = (Date.Now - started).ToString("hh\:mm\:ss")
        DisplayForm.Refresh()
        Application.DoEvents()
    End Sub

    Public Sub Close()
        DisplayForm.Close()
    End Sub
End Class
End Namespace
