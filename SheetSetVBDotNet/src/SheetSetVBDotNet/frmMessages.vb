Namespace SheetSetVBDotNet
Public Class frmMessages
    Public Enum YesNoToAll
        YesToAll
        NoToAll
        Yes
        No
        Cancel
    End Enum
    ''' <summary>
    ''' The result stays Cancel if the form is closed without one of its buttons.
    ''' </summary>
    Public res As YesNoToAll = YesNoToAll.Cancel

    Public Sub YesNoToAllMode(Msg As String)
        cmdYes.Visible = True
        cmdYesToAll.Visible = True
        cmdNoToAll.Visible = True
        cmdOK.Visible = True
        cmdNo.Visible = True
        cmdOK.Text = "Cancel"
        txText.Text = Msg
        txText.BorderStyle = BorderStyle.None
        txText.ScrollBars = ScrollBars.None

        ' The form grows by the text's overflow so the message shows in full without scroll bars.
        ' It narrows no further than the buttons allow: the leftmost one stops at the text's margin.
        Dim s As Size = txText.GetPreferredSize(txText.Size)
        Height += s.Height - txText.Size.Height
        Width += Math.Max(s.Width - txText.Size.Width, txText.Left - cmdYesToAll.Left)
        ' Set, not only anchored: Mono gives a multiline text box back its last set height when
        ' the window is made, and the text would then cover the buttons.
        txText.Height = txText.Height
        Me.Text = My.Application.Info.ProductName

        FormBorderStyle = FormBorderStyle.FixedToolWindow

    End Sub
    Private Sub DismissButtonsClicked(sender As Object, e As EventArgs) Handles cmdYesToAll.Click, cmdYes.Click, cmdOK.Click, cmdNoToAll.Click, cmdNo.Click
        If sender Is cmdYesToAll Then
            res = YesNoToAll.YesToAll
        ElseIf sender Is cmdNoToAll Then
            res = YesNoToAll.NoToAll
        ElseIf sender Is cmdYes Then
            res = YesNoToAll.Yes
        ElseIf sender Is cmdNo Then
            res = YesNoToAll.No
        ElseIf (sender Is cmdOK) Then
            res = YesNoToAll.Cancel
        End If
        ' Hiding rather than closing keeps the form alive, so the caller can still read res.
        Hide()
    End Sub

End Class
End Namespace
