Namespace WMLayerLib

    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
    Partial Class MainWindow
        Inherits System.Windows.Forms.Form

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If disposing AndAlso components IsNot Nothing Then
                    components.Dispose()
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

        Private components As System.ComponentModel.IContainer

        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
            Me.txtName = New System.Windows.Forms.TextBox()
            Me.lstItems = New System.Windows.Forms.ListBox()
            Me.lstRows = New System.Windows.Forms.ListBox()
            Me.btnOK = New System.Windows.Forms.Button()
            Me.btnCancel = New System.Windows.Forms.Button()
            Me.SuspendLayout()
            '
            'txtName
            '
            Me.txtName.Location = New System.Drawing.Point(12, 12)
            Me.txtName.Name = "txtName"
            Me.txtName.Size = New System.Drawing.Size(560, 20)
            Me.txtName.TabIndex = 0
            '
            'lstItems
            '
            Me.lstItems.IntegralHeight = False
            Me.lstItems.Location = New System.Drawing.Point(12, 40)
            Me.lstItems.Name = "lstItems"
            Me.lstItems.Size = New System.Drawing.Size(200, 220)
            Me.lstItems.TabIndex = 1
            '
            'lstRows
            '
            Me.lstRows.IntegralHeight = False
            Me.lstRows.Location = New System.Drawing.Point(220, 40)
            Me.lstRows.Name = "lstRows"
            Me.lstRows.Size = New System.Drawing.Size(352, 220)
            Me.lstRows.TabIndex = 2
            '
            'btnOK
            '
            Me.btnOK.Location = New System.Drawing.Point(416, 270)
            Me.btnOK.Name = "btnOK"
            Me.btnOK.Size = New System.Drawing.Size(75, 25)
            Me.btnOK.TabIndex = 3
            Me.btnOK.Text = "OK"
            '
            'btnCancel
            '
            Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.btnCancel.Location = New System.Drawing.Point(497, 270)
            Me.btnCancel.Name = "btnCancel"
            Me.btnCancel.Size = New System.Drawing.Size(75, 25)
            Me.btnCancel.TabIndex = 4
            Me.btnCancel.Text = "Cancel"
            '
            'MainWindow
            '
            Me.AcceptButton = Me.btnOK
            Me.CancelButton = Me.btnCancel
            Me.ClientSize = New System.Drawing.Size(584, 307)
            Me.Controls.Add(Me.txtName)
            Me.Controls.Add(Me.lstItems)
            Me.Controls.Add(Me.lstRows)
            Me.Controls.Add(Me.btnOK)
            Me.Controls.Add(Me.btnCancel)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "MainWindow"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub
        Friend WithEvents txtName As System.Windows.Forms.TextBox
        Friend WithEvents lstItems As System.Windows.Forms.ListBox
        Friend WithEvents lstRows As System.Windows.Forms.ListBox
        Friend WithEvents btnOK As System.Windows.Forms.Button
        Friend WithEvents btnCancel As System.Windows.Forms.Button
    End Class
End Namespace
