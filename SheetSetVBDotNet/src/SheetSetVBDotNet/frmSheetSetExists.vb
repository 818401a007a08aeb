' Dialog offering overwrite, two merge choices and cancel for a sheet set that already exists.
' Each of the four handlers only closes the form, so these handlers record no choice.
Namespace SheetSetVBDotNet
Public Class frmSheetSetExists
    Private Sub cmdOverwrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOverwrite.Click
        Close()
    End Sub

    Private Sub cmdMerge_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMerge.Click
        Close()
    End Sub


    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Close()
    End Sub

    Private Sub cmdMerge2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMerge2.Click
        Close()
    End Sub
End Class
End Namespace
