Namespace Toolbox
''' <summary>
''' Message boxes that can be held back: between Lock and Release, Show only collects the messages,
''' and Release shows them together in one box.
''' </summary>
Public Class MessageBoxX
    Private Shared collected As List(Of String)
    Private Shared collectedIcon As MessageBoxIcon

    ''' <summary>Starts collecting; with append False, messages collected before are dropped.</summary>
    Public Shared Sub Lock(append As Boolean)
        If collected Is Nothing OrElse Not append Then collected = New List(Of String)
        If Not append Then collectedIcon = MessageBoxIcon.None
    End Sub

    ''' <summary>Shows the message, or collects it while locked. The flags pick the icon.</summary>
    Public Shared Sub Show(message As String, isError As Boolean, isWarning As Boolean, isInformation As Boolean)
        Dim icon = If(isError, MessageBoxIcon.Error, If(isWarning, MessageBoxIcon.Warning, If(isInformation, MessageBoxIcon.Information, MessageBoxIcon.None)))
        If collected IsNot Nothing Then
            collected.Add(message)
            If collectedIcon = MessageBoxIcon.None OrElse icon = MessageBoxIcon.Error Then collectedIcon = icon
        Else
            MessageBox.Show(message, My.Application.Info.ProductName, MessageBoxButtons.OK, icon)
        End If
    End Sub

    ''' <summary>Stops collecting and shows what was collected, if anything, in front of owner.</summary>
    Public Shared Sub Release(owner As IWin32Window)
        If collected Is Nothing Then Return
        Dim messages = collected
        collected = Nothing
        If messages.Count > 0 Then MessageBox.Show(owner, String.Join(vbCrLf, messages), My.Application.Info.ProductName, MessageBoxButtons.OK, collectedIcon)
    End Sub
End Class
End Namespace
