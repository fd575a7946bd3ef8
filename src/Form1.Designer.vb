<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.lblSQLStatus = New System.Windows.Forms.Label()
        Me.cmdStartStop = New System.Windows.Forms.Button()
        Me.cmdRestart = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblSQLStatus
        '
        Me.lblSQLStatus.AutoSize = True
        Me.lblSQLStatus.Location = New System.Drawing.Point(12, 9)
        Me.lblSQLStatus.Name = "lblSQLStatus"
        Me.lblSQLStatus.Size = New System.Drawing.Size(159, 13)
        Me.lblSQLStatus.TabIndex = 0
        Me.lblSQLStatus.Text = "ACT7 Current Status:  Unknown"
        '
        'cmdStartStop
        '
        Me.cmdStartStop.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdStartStop.Location = New System.Drawing.Point(12, 44)
        Me.cmdStartStop.Name = "cmdStartStop"
        Me.cmdStartStop.Size = New System.Drawing.Size(220, 70)
        Me.cmdStartStop.TabIndex = 1
        Me.cmdStartStop.Text = "&Start"
        Me.cmdStartStop.UseVisualStyleBackColor = True
        '
        'cmdRestart
        '
        Me.cmdRestart.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRestart.Location = New System.Drawing.Point(12, 131)
        Me.cmdRestart.Name = "cmdRestart"
        Me.cmdRestart.Size = New System.Drawing.Size(220, 70)
        Me.cmdRestart.TabIndex = 2
        Me.cmdRestart.Text = "&Restart"
        Me.cmdRestart.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(244, 213)
        Me.Controls.Add(Me.cmdRestart)
        Me.Controls.Add(Me.cmdStartStop)
        Me.Controls.Add(Me.lblSQLStatus)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Act! SQL Start/Stop"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblSQLStatus As System.Windows.Forms.Label
    Friend WithEvents cmdStartStop As System.Windows.Forms.Button
    Friend WithEvents cmdRestart As System.Windows.Forms.Button

End Class
