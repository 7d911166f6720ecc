<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSmartExport_Dialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Lb_TimeTaken = New System.Windows.Forms.Label()
        Me.Bu_Stop = New System.Windows.Forms.Button()
        Me.Lb_CounterTest = New System.Windows.Forms.Label()
        Me.Bu_Exit = New System.Windows.Forms.Button()
        Me.la_status = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.la_exitstate = New System.Windows.Forms.Label()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Lb_TimeTaken
        '
        Me.Lb_TimeTaken.AutoSize = True
        Me.Lb_TimeTaken.BackColor = System.Drawing.Color.Transparent
        Me.Lb_TimeTaken.Location = New System.Drawing.Point(66, 33)
        Me.Lb_TimeTaken.Name = "Lb_TimeTaken"
        Me.Lb_TimeTaken.Size = New System.Drawing.Size(70, 16)
        Me.Lb_TimeTaken.TabIndex = 51
        Me.Lb_TimeTaken.Text = "TimeTaken"
        '
        'Bu_Stop
        '
        Me.Bu_Stop.Image = My.Resources.Resources.stop_10_32x32
        Me.Bu_Stop.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Bu_Stop.Location = New System.Drawing.Point(26, 78)
        Me.Bu_Stop.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.Bu_Stop.Name = "Bu_Stop"
        Me.Bu_Stop.Size = New System.Drawing.Size(108, 41)
        Me.Bu_Stop.TabIndex = 50
        Me.Bu_Stop.Text = "Interrompi"
        Me.Bu_Stop.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Bu_Stop.UseVisualStyleBackColor = True
        '
        'Lb_CounterTest
        '
        Me.Lb_CounterTest.AutoSize = True
        Me.Lb_CounterTest.BackColor = System.Drawing.Color.Transparent
        Me.Lb_CounterTest.Location = New System.Drawing.Point(66, 10)
        Me.Lb_CounterTest.Name = "Lb_CounterTest"
        Me.Lb_CounterTest.Size = New System.Drawing.Size(77, 16)
        Me.Lb_CounterTest.TabIndex = 49
        Me.Lb_CounterTest.Text = "CounterTest"
        '
        'Bu_Exit
        '
        Me.Bu_Exit.Enabled = False
        Me.Bu_Exit.Image = My.Resources.Resources.close
        Me.Bu_Exit.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Bu_Exit.Location = New System.Drawing.Point(142, 78)
        Me.Bu_Exit.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.Bu_Exit.Name = "Bu_Exit"
        Me.Bu_Exit.Size = New System.Drawing.Size(91, 41)
        Me.Bu_Exit.TabIndex = 48
        Me.Bu_Exit.Text = "  Chiudi"
        Me.Bu_Exit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.Bu_Exit.UseVisualStyleBackColor = True
        '
        'la_status
        '
        Me.la_status.Image = My.Resources.Resources.circle_blue_32x32
        Me.la_status.Location = New System.Drawing.Point(14, 6)
        Me.la_status.Name = "la_status"
        Me.la_status.Size = New System.Drawing.Size(45, 44)
        Me.la_status.TabIndex = 52
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.Controls.Add(Me.la_exitstate)
        Me.Panel1.Controls.Add(Me.la_status)
        Me.Panel1.Controls.Add(Me.Bu_Exit)
        Me.Panel1.Controls.Add(Me.Lb_TimeTaken)
        Me.Panel1.Controls.Add(Me.Lb_CounterTest)
        Me.Panel1.Controls.Add(Me.Bu_Stop)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(5, 5)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(259, 131)
        Me.Panel1.TabIndex = 53
        '
        'la_exitstate
        '
        Me.la_exitstate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.la_exitstate.BackColor = System.Drawing.Color.Transparent
        Me.la_exitstate.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.la_exitstate.Location = New System.Drawing.Point(3, 55)
        Me.la_exitstate.Name = "la_exitstate"
        Me.la_exitstate.Size = New System.Drawing.Size(253, 19)
        Me.la_exitstate.TabIndex = 53
        Me.la_exitstate.Text = "<ExitState>"
        Me.la_exitstate.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.la_exitstate.Visible = False
        '
        'frmSmartExportDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.CornflowerBlue
        Me.ClientSize = New System.Drawing.Size(269, 141)
        Me.Controls.Add(Me.Panel1)
        Me.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSmartExportDialog"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "SmartExport Progress"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Lb_TimeTaken As System.Windows.Forms.Label
    Friend WithEvents Bu_Stop As System.Windows.Forms.Button
    Friend WithEvents Lb_CounterTest As System.Windows.Forms.Label
    Friend WithEvents Bu_Exit As System.Windows.Forms.Button
    Friend WithEvents la_status As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents la_exitstate As System.Windows.Forms.Label
End Class
