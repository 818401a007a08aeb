Namespace SheetSetVBDotNet
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmSheetSetExists
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.cmdMerge = New System.Windows.Forms.Button()
        Me.cmdOverwrite = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.lbMessage = New System.Windows.Forms.Label()
        Me.cmdMerge2 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmdMerge
        '
        Me.cmdMerge.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdMerge.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdMerge.Location = New System.Drawing.Point(156, 81)
        Me.cmdMerge.Name = "cmdMerge"
        Me.cmdMerge.Size = New System.Drawing.Size(124, 37)
        Me.cmdMerge.TabIndex = 1
        Me.cmdMerge.Text = "Merge"
        Me.cmdMerge.UseVisualStyleBackColor = True
        '
        'cmdOverwrite
        '
        Me.cmdOverwrite.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOverwrite.DialogResult = System.Windows.Forms.DialogResult.Yes
        Me.cmdOverwrite.Location = New System.Drawing.Point(15, 81)
        Me.cmdOverwrite.Name = "cmdOverwrite"
        Me.cmdOverwrite.Size = New System.Drawing.Size(124, 37)
        Me.cmdOverwrite.TabIndex = 2
        Me.cmdOverwrite.Text = "Yes,  Overwrite"
        Me.cmdOverwrite.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(565, 81)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(124, 37)
        Me.cmdCancel.TabIndex = 0
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'lbMessage
        '
        Me.lbMessage.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbMessage.Location = New System.Drawing.Point(12, 9)
        Me.lbMessage.Name = "lbMessage"
        Me.lbMessage.Size = New System.Drawing.Size(677, 69)
        Me.lbMessage.TabIndex = 9
        Me.lbMessage.Text = "Sheet Set DST File exists:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "[DSTFILE]" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Do you want to overw" &
    "rite the existing file, or do you want merge the new Sheet Set to the existing fi" &
    "le?"
        '
        'cmdMerge2
        '
        Me.cmdMerge2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdMerge2.DialogResult = System.Windows.Forms.DialogResult.Retry
        Me.cmdMerge2.Location = New System.Drawing.Point(286, 81)
        Me.cmdMerge2.Name = "cmdMerge2"
        Me.cmdMerge2.Size = New System.Drawing.Size(266, 37)
        Me.cmdMerge2.TabIndex = 10
        Me.cmdMerge2.Text = "Merge, but merge existing file to the new DST file"
        Me.cmdMerge2.UseVisualStyleBackColor = True
        '
        'frmSheetSetExists
        '
        Me.AcceptButton = Me.cmdOverwrite
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(701, 130)
        Me.Controls.Add(Me.cmdMerge2)
        Me.Controls.Add(Me.lbMessage)
        Me.Controls.Add(Me.cmdMerge)
        Me.Controls.Add(Me.cmdOverwrite)
        Me.Controls.Add(Me.cmdCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmSheetSetExists"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "SheetSet DST File Exists"
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents lbMessage As Label
    Public WithEvents cmdMerge As Button
    Public WithEvents cmdOverwrite As Button
    Public WithEvents cmdCancel As Button
    Public WithEvents cmdMerge2 As Button
End Class
End Namespace
