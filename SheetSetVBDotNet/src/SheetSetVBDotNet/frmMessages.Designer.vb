Namespace SheetSetVBDotNet
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMessages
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
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.txText = New System.Windows.Forms.TextBox()
        Me.cmdYesToAll = New System.Windows.Forms.Button()
        Me.cmdNoToAll = New System.Windows.Forms.Button()
        Me.cmdYes = New System.Windows.Forms.Button()
        Me.cmdNo = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(583, 343)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(124, 37)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'txText
        '
        Me.txText.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txText.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txText.Location = New System.Drawing.Point(12, 14)
        Me.txText.Multiline = True
        Me.txText.Name = "txText"
        Me.txText.ReadOnly = True
        Me.txText.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txText.Size = New System.Drawing.Size(694, 319)
        Me.txText.TabIndex = 1
        Me.txText.Text = "Messages"
        '
        'cmdYesToAll
        '
        Me.cmdYesToAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdYesToAll.Location = New System.Drawing.Point(21, 343)
        Me.cmdYesToAll.Name = "cmdYesToAll"
        Me.cmdYesToAll.Size = New System.Drawing.Size(124, 37)
        Me.cmdYesToAll.TabIndex = 2
        Me.cmdYesToAll.Text = "Yes To All"
        Me.cmdYesToAll.UseVisualStyleBackColor = True
        Me.cmdYesToAll.Visible = False
        '
        'cmdNoToAll
        '
        Me.cmdNoToAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdNoToAll.Location = New System.Drawing.Point(160, 343)
        Me.cmdNoToAll.Name = "cmdNoToAll"
        Me.cmdNoToAll.Size = New System.Drawing.Size(124, 37)
        Me.cmdNoToAll.TabIndex = 3
        Me.cmdNoToAll.Text = "No To All"
        Me.cmdNoToAll.UseVisualStyleBackColor = True
        Me.cmdNoToAll.Visible = False
        '
        'cmdYes
        '
        Me.cmdYes.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdYes.Location = New System.Drawing.Point(301, 343)
        Me.cmdYes.Name = "cmdYes"
        Me.cmdYes.Size = New System.Drawing.Size(124, 37)
        Me.cmdYes.TabIndex = 4
        Me.cmdYes.Text = "Yes"
        Me.cmdYes.UseVisualStyleBackColor = True
        Me.cmdYes.Visible = False
        '
        'cmdNo
        '
        Me.cmdNo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdNo.Location = New System.Drawing.Point(442, 343)
        Me.cmdNo.Name = "cmdNo"
        Me.cmdNo.Size = New System.Drawing.Size(124, 37)
        Me.cmdNo.TabIndex = 5
        Me.cmdNo.Text = "No"
        Me.cmdNo.UseVisualStyleBackColor = True
        Me.cmdNo.Visible = False
        '
        'frmMessages
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(719, 392)
        Me.Controls.Add(Me.cmdNo)
        Me.Controls.Add(Me.cmdYes)
        Me.Controls.Add(Me.cmdNoToAll)
        Me.Controls.Add(Me.cmdYesToAll)
        Me.Controls.Add(Me.txText)
        Me.Controls.Add(Me.cmdOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MinimumSize = New System.Drawing.Size(735, 250)
        Me.Name = "frmMessages"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Title"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cmdOK As Button
    Public WithEvents txText As TextBox
    Friend WithEvents cmdYesToAll As Button
    Friend WithEvents cmdNoToAll As Button
    Friend WithEvents cmdYes As Button
    Friend WithEvents cmdNo As Button
End Class
End Namespace
