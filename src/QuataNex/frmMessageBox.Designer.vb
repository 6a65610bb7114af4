<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMessageBox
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
        Me.panDescription = New QuataNex.BufferedPanel()
        Me.panBorder_DesscriptionBottom = New QuataNex.BufferedPanel()
        Me.panBorder_DesscriptionTop = New QuataNex.BufferedPanel()
        Me.panBorder_Middle = New QuataNex.BufferedPanel()
        Me.panBorder_Bottom = New QuataNex.BufferedPanel()
        Me.panHeader_Controls = New QuataNex.BufferedPanel()
        Me.lblHeaderMessage = New System.Windows.Forms.Label()
        Me.BufferedPanel4 = New QuataNex.BufferedPanel()
        Me.BufferedPanel3 = New QuataNex.BufferedPanel()
        Me.BufferedPanel2 = New QuataNex.BufferedPanel()
        Me.BufferedPanel1 = New QuataNex.BufferedPanel()
        Me.panBorder_Top = New QuataNex.BufferedPanel()
        Me.panBorder_Left = New QuataNex.BufferedPanel()
        Me.panBorder_Right = New QuataNex.BufferedPanel()
        Me.panDescription.SuspendLayout()
        Me.panHeader_Controls.SuspendLayout()
        Me.SuspendLayout()
        '
        'panDescription
        '
        Me.panDescription.BackColor = System.Drawing.Color.FromArgb(CType(CType(254, Byte), Integer), CType(CType(175, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.panDescription.Controls.Add(Me.panBorder_DesscriptionBottom)
        Me.panDescription.Controls.Add(Me.panBorder_DesscriptionTop)
        Me.panDescription.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panDescription.Location = New System.Drawing.Point(24, 144)
        Me.panDescription.Name = "panDescription"
        Me.panDescription.Size = New System.Drawing.Size(332, 64)
        Me.panDescription.TabIndex = 36
        '
        'panBorder_DesscriptionBottom
        '
        Me.panBorder_DesscriptionBottom.BackColor = System.Drawing.Color.Transparent
        Me.panBorder_DesscriptionBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.panBorder_DesscriptionBottom.Location = New System.Drawing.Point(0, 48)
        Me.panBorder_DesscriptionBottom.Name = "panBorder_DesscriptionBottom"
        Me.panBorder_DesscriptionBottom.Size = New System.Drawing.Size(332, 16)
        Me.panBorder_DesscriptionBottom.TabIndex = 27
        '
        'panBorder_DesscriptionTop
        '
        Me.panBorder_DesscriptionTop.BackColor = System.Drawing.Color.Transparent
        Me.panBorder_DesscriptionTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.panBorder_DesscriptionTop.Location = New System.Drawing.Point(0, 0)
        Me.panBorder_DesscriptionTop.Name = "panBorder_DesscriptionTop"
        Me.panBorder_DesscriptionTop.Size = New System.Drawing.Size(332, 16)
        Me.panBorder_DesscriptionTop.TabIndex = 26
        '
        'panBorder_Middle
        '
        Me.panBorder_Middle.BackColor = System.Drawing.Color.Transparent
        Me.panBorder_Middle.Dock = System.Windows.Forms.DockStyle.Top
        Me.panBorder_Middle.Location = New System.Drawing.Point(24, 120)
        Me.panBorder_Middle.Name = "panBorder_Middle"
        Me.panBorder_Middle.Size = New System.Drawing.Size(332, 24)
        Me.panBorder_Middle.TabIndex = 35
        '
        'panBorder_Bottom
        '
        Me.panBorder_Bottom.BackColor = System.Drawing.Color.Transparent
        Me.panBorder_Bottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.panBorder_Bottom.Location = New System.Drawing.Point(24, 208)
        Me.panBorder_Bottom.Name = "panBorder_Bottom"
        Me.panBorder_Bottom.Size = New System.Drawing.Size(332, 24)
        Me.panBorder_Bottom.TabIndex = 33
        '
        'panHeader_Controls
        '
        Me.panHeader_Controls.BackColor = System.Drawing.Color.FromArgb(CType(CType(254, Byte), Integer), CType(CType(175, Byte), Integer), CType(CType(60, Byte), Integer))
        Me.panHeader_Controls.Controls.Add(Me.lblHeaderMessage)
        Me.panHeader_Controls.Controls.Add(Me.BufferedPanel4)
        Me.panHeader_Controls.Controls.Add(Me.BufferedPanel3)
        Me.panHeader_Controls.Controls.Add(Me.BufferedPanel2)
        Me.panHeader_Controls.Controls.Add(Me.BufferedPanel1)
        Me.panHeader_Controls.Dock = System.Windows.Forms.DockStyle.Top
        Me.panHeader_Controls.Location = New System.Drawing.Point(24, 24)
        Me.panHeader_Controls.Name = "panHeader_Controls"
        Me.panHeader_Controls.Size = New System.Drawing.Size(332, 96)
        Me.panHeader_Controls.TabIndex = 34
        '
        'lblHeaderMessage
        '
        Me.lblHeaderMessage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblHeaderMessage.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeaderMessage.Location = New System.Drawing.Point(16, 16)
        Me.lblHeaderMessage.Name = "lblHeaderMessage"
        Me.lblHeaderMessage.Size = New System.Drawing.Size(300, 64)
        Me.lblHeaderMessage.TabIndex = 0
        Me.lblHeaderMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'BufferedPanel4
        '
        Me.BufferedPanel4.BackColor = System.Drawing.Color.Transparent
        Me.BufferedPanel4.Dock = System.Windows.Forms.DockStyle.Left
        Me.BufferedPanel4.Location = New System.Drawing.Point(0, 16)
        Me.BufferedPanel4.Name = "BufferedPanel4"
        Me.BufferedPanel4.Size = New System.Drawing.Size(16, 64)
        Me.BufferedPanel4.TabIndex = 31
        '
        'BufferedPanel3
        '
        Me.BufferedPanel3.BackColor = System.Drawing.Color.Transparent
        Me.BufferedPanel3.Dock = System.Windows.Forms.DockStyle.Right
        Me.BufferedPanel3.Location = New System.Drawing.Point(316, 16)
        Me.BufferedPanel3.Name = "BufferedPanel3"
        Me.BufferedPanel3.Size = New System.Drawing.Size(16, 64)
        Me.BufferedPanel3.TabIndex = 30
        '
        'BufferedPanel2
        '
        Me.BufferedPanel2.BackColor = System.Drawing.Color.Transparent
        Me.BufferedPanel2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.BufferedPanel2.Location = New System.Drawing.Point(0, 80)
        Me.BufferedPanel2.Name = "BufferedPanel2"
        Me.BufferedPanel2.Size = New System.Drawing.Size(332, 16)
        Me.BufferedPanel2.TabIndex = 28
        '
        'BufferedPanel1
        '
        Me.BufferedPanel1.BackColor = System.Drawing.Color.Transparent
        Me.BufferedPanel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.BufferedPanel1.Location = New System.Drawing.Point(0, 0)
        Me.BufferedPanel1.Name = "BufferedPanel1"
        Me.BufferedPanel1.Size = New System.Drawing.Size(332, 16)
        Me.BufferedPanel1.TabIndex = 27
        '
        'panBorder_Top
        '
        Me.panBorder_Top.BackColor = System.Drawing.Color.Transparent
        Me.panBorder_Top.Dock = System.Windows.Forms.DockStyle.Top
        Me.panBorder_Top.Location = New System.Drawing.Point(24, 0)
        Me.panBorder_Top.Name = "panBorder_Top"
        Me.panBorder_Top.Size = New System.Drawing.Size(332, 24)
        Me.panBorder_Top.TabIndex = 32
        '
        'panBorder_Left
        '
        Me.panBorder_Left.BackColor = System.Drawing.Color.Transparent
        Me.panBorder_Left.Dock = System.Windows.Forms.DockStyle.Left
        Me.panBorder_Left.Location = New System.Drawing.Point(0, 0)
        Me.panBorder_Left.Name = "panBorder_Left"
        Me.panBorder_Left.Size = New System.Drawing.Size(24, 232)
        Me.panBorder_Left.TabIndex = 31
        '
        'panBorder_Right
        '
        Me.panBorder_Right.BackColor = System.Drawing.Color.Transparent
        Me.panBorder_Right.Dock = System.Windows.Forms.DockStyle.Right
        Me.panBorder_Right.Location = New System.Drawing.Point(356, 0)
        Me.panBorder_Right.Name = "panBorder_Right"
        Me.panBorder_Right.Size = New System.Drawing.Size(24, 232)
        Me.panBorder_Right.TabIndex = 30
        '
        'frmMessageBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(57, Byte), Integer), CType(CType(57, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(380, 232)
        Me.Controls.Add(Me.panDescription)
        Me.Controls.Add(Me.panBorder_Middle)
        Me.Controls.Add(Me.panBorder_Bottom)
        Me.Controls.Add(Me.panHeader_Controls)
        Me.Controls.Add(Me.panBorder_Top)
        Me.Controls.Add(Me.panBorder_Left)
        Me.Controls.Add(Me.panBorder_Right)
        Me.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "frmMessageBox"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.panDescription.ResumeLayout(False)
        Me.panHeader_Controls.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents panBorder_Middle As BufferedPanel
    Friend WithEvents panBorder_Bottom As BufferedPanel
    Friend WithEvents panHeader_Controls As BufferedPanel
    Friend WithEvents panBorder_Top As BufferedPanel
    Friend WithEvents panBorder_Left As BufferedPanel
    Friend WithEvents panBorder_Right As BufferedPanel
    Friend WithEvents panBorder_DesscriptionBottom As BufferedPanel
    Friend WithEvents panBorder_DesscriptionTop As BufferedPanel
    Friend WithEvents panDescription As BufferedPanel
    Friend WithEvents lblHeaderMessage As Label
    Friend WithEvents BufferedPanel4 As BufferedPanel
    Friend WithEvents BufferedPanel3 As BufferedPanel
    Friend WithEvents BufferedPanel2 As BufferedPanel
    Friend WithEvents BufferedPanel1 As BufferedPanel
End Class
