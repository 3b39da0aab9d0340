<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWhatsAppWait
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
        Me.components = New System.ComponentModel.Container()
        Me.lblMsg = New System.Windows.Forms.Label()
        Me.lblAction = New System.Windows.Forms.Label()
        Me.pnlSpinner = New System.Windows.Forms.Panel()
        Me.tmrSpinner = New System.Windows.Forms.Timer(Me.components)
        Me.btnPaste = New System.Windows.Forms.Button()
        Me.lblCloseX = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblMsg
        '
        Me.lblMsg.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblMsg.Font = New System.Drawing.Font("Segoe UI Semibold", 13.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMsg.ForeColor = System.Drawing.Color.White
        Me.lblMsg.Location = New System.Drawing.Point(0, 0)
        Me.lblMsg.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(408, 40)
        Me.lblMsg.TabIndex = 0
        Me.lblMsg.Text = "PREPARING WHATSAPP SHARE..."
        Me.lblMsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblAction
        '
        Me.lblAction.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblAction.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAction.ForeColor = System.Drawing.Color.LightGray
        Me.lblAction.Location = New System.Drawing.Point(0, 40)
        Me.lblAction.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblAction.Name = "lblAction"
        Me.lblAction.Size = New System.Drawing.Size(408, 35)
        Me.lblAction.TabIndex = 3
        Me.lblAction.Text = "WhatsApp is loading in the background..."
        Me.lblAction.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlSpinner
        '
        Me.pnlSpinner.Location = New System.Drawing.Point(158, 104)
        Me.pnlSpinner.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.pnlSpinner.Name = "pnlSpinner"
        Me.pnlSpinner.Size = New System.Drawing.Size(93, 92)
        Me.pnlSpinner.TabIndex = 5
        '
        'tmrSpinner
        '
        Me.tmrSpinner.Interval = 30
        '
        'btnPaste
        '
        Me.btnPaste.BackColor = System.Drawing.Color.FromArgb(CType(CType(37, Byte), Integer), CType(CType(211, Byte), Integer), CType(CType(102, Byte), Integer))
        Me.btnPaste.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.btnPaste.FlatAppearance.BorderSize = 0
        Me.btnPaste.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnPaste.Font = New System.Drawing.Font("Segoe UI Black", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPaste.ForeColor = System.Drawing.Color.White
        Me.btnPaste.Location = New System.Drawing.Point(0, 214)
        Me.btnPaste.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnPaste.Name = "btnPaste"
        Me.btnPaste.Size = New System.Drawing.Size(408, 63)
        Me.btnPaste.TabIndex = 6
        Me.btnPaste.Text = "PASTE NOW (ENTER)"
        Me.btnPaste.UseVisualStyleBackColor = False
        '
        'lblCloseX
        '
        Me.lblCloseX.AutoSize = True
        Me.lblCloseX.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCloseX.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCloseX.ForeColor = System.Drawing.Color.DimGray
        Me.lblCloseX.Location = New System.Drawing.Point(375, 10)
        Me.lblCloseX.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCloseX.Name = "lblCloseX"
        Me.lblCloseX.Size = New System.Drawing.Size(20, 21)
        Me.lblCloseX.TabIndex = 7
        Me.lblCloseX.Text = "X"
        '
        'frmWhatsAppWait
        '
        Me.AcceptButton = Me.btnPaste
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer), CType(CType(30, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(408, 277)
        Me.Controls.Add(Me.lblCloseX)
        Me.Controls.Add(Me.btnPaste)
        Me.Controls.Add(Me.pnlSpinner)
        Me.Controls.Add(Me.lblAction)
        Me.Controls.Add(Me.lblMsg)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Name = "frmWhatsAppWait"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblMsg As Label
    Friend WithEvents lblAction As Label
    Friend WithEvents pnlSpinner As Panel
    Friend WithEvents tmrSpinner As Timer
    Friend WithEvents btnPaste As Button
    Friend WithEvents lblCloseX As Label
End Class
