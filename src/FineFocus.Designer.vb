<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FineFocus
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FineFocus))
        Me.ASCOM = New System.Windows.Forms.Button()
        Me.LabPilote = New System.Windows.Forms.Label()
        Me.Connect = New System.Windows.Forms.Button()
        Me.GroupFoc = New System.Windows.Forms.GroupBox()
        Me.FocusOut = New System.Windows.Forms.Button()
        Me.FocusIn = New System.Windows.Forms.Button()
        Me.Properties = New System.Windows.Forms.Button()
        Me.LabPosition = New System.Windows.Forms.TextBox()
        Me.GroupPosition = New System.Windows.Forms.GroupBox()
        Me.ButStop = New System.Windows.Forms.Button()
        Me.PositionToGo = New System.Windows.Forms.TextBox()
        Me.ButtGo = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupFoc.SuspendLayout()
        Me.GroupPosition.SuspendLayout()
        Me.SuspendLayout()
        '
        'ASCOM
        '
        Me.ASCOM.Location = New System.Drawing.Point(12, 11)
        Me.ASCOM.Name = "ASCOM"
        Me.ASCOM.Size = New System.Drawing.Size(92, 23)
        Me.ASCOM.TabIndex = 0
        Me.ASCOM.Text = "Pilote ASCOM"
        Me.ASCOM.UseVisualStyleBackColor = True
        '
        'LabPilote
        '
        Me.LabPilote.AutoSize = True
        Me.LabPilote.Location = New System.Drawing.Point(9, 111)
        Me.LabPilote.Name = "LabPilote"
        Me.LabPilote.Size = New System.Drawing.Size(51, 13)
        Me.LabPilote.TabIndex = 1
        Me.LabPilote.Text = "LabPilote"
        '
        'Connect
        '
        Me.Connect.Location = New System.Drawing.Point(12, 40)
        Me.Connect.Name = "Connect"
        Me.Connect.Size = New System.Drawing.Size(92, 23)
        Me.Connect.TabIndex = 2
        Me.Connect.Text = "Connecter"
        Me.Connect.UseVisualStyleBackColor = True
        '
        'GroupFoc
        '
        Me.GroupFoc.Controls.Add(Me.FocusOut)
        Me.GroupFoc.Controls.Add(Me.FocusIn)
        Me.GroupFoc.Location = New System.Drawing.Point(113, 12)
        Me.GroupFoc.Name = "GroupFoc"
        Me.GroupFoc.Size = New System.Drawing.Size(103, 84)
        Me.GroupFoc.TabIndex = 3
        Me.GroupFoc.TabStop = False
        Me.GroupFoc.Text = "Focalisation"
        '
        'FocusOut
        '
        Me.FocusOut.Location = New System.Drawing.Point(17, 18)
        Me.FocusOut.Name = "FocusOut"
        Me.FocusOut.Size = New System.Drawing.Size(75, 23)
        Me.FocusOut.TabIndex = 1
        Me.FocusOut.Text = "Focus Out"
        Me.FocusOut.UseVisualStyleBackColor = True
        '
        'FocusIn
        '
        Me.FocusIn.Location = New System.Drawing.Point(17, 52)
        Me.FocusIn.Name = "FocusIn"
        Me.FocusIn.Size = New System.Drawing.Size(75, 23)
        Me.FocusIn.TabIndex = 0
        Me.FocusIn.Text = "Focus In"
        Me.FocusIn.UseVisualStyleBackColor = True
        '
        'Properties
        '
        Me.Properties.Location = New System.Drawing.Point(12, 69)
        Me.Properties.Name = "Properties"
        Me.Properties.Size = New System.Drawing.Size(92, 23)
        Me.Properties.TabIndex = 4
        Me.Properties.Text = "Propriétés"
        Me.Properties.UseVisualStyleBackColor = True
        '
        'LabPosition
        '
        Me.LabPosition.Location = New System.Drawing.Point(64, 23)
        Me.LabPosition.Name = "LabPosition"
        Me.LabPosition.ReadOnly = True
        Me.LabPosition.Size = New System.Drawing.Size(119, 20)
        Me.LabPosition.TabIndex = 5
        Me.LabPosition.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'GroupPosition
        '
        Me.GroupPosition.Controls.Add(Me.ButStop)
        Me.GroupPosition.Controls.Add(Me.PositionToGo)
        Me.GroupPosition.Controls.Add(Me.ButtGo)
        Me.GroupPosition.Controls.Add(Me.Label2)
        Me.GroupPosition.Controls.Add(Me.Label1)
        Me.GroupPosition.Controls.Add(Me.LabPosition)
        Me.GroupPosition.Location = New System.Drawing.Point(222, 12)
        Me.GroupPosition.Name = "GroupPosition"
        Me.GroupPosition.Size = New System.Drawing.Size(197, 112)
        Me.GroupPosition.TabIndex = 6
        Me.GroupPosition.TabStop = False
        Me.GroupPosition.Text = "Position"
        '
        'ButStop
        '
        Me.ButStop.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButStop.ForeColor = System.Drawing.Color.Red
        Me.ButStop.Location = New System.Drawing.Point(12, 80)
        Me.ButStop.Name = "ButStop"
        Me.ButStop.Size = New System.Drawing.Size(171, 23)
        Me.ButStop.TabIndex = 11
        Me.ButStop.Text = "!!! STOP !!!"
        Me.ButStop.UseVisualStyleBackColor = True
        '
        'PositionToGo
        '
        Me.PositionToGo.Location = New System.Drawing.Point(64, 54)
        Me.PositionToGo.Name = "PositionToGo"
        Me.PositionToGo.Size = New System.Drawing.Size(75, 20)
        Me.PositionToGo.TabIndex = 10
        Me.PositionToGo.Text = "0"
        Me.PositionToGo.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'ButtGo
        '
        Me.ButtGo.Location = New System.Drawing.Point(145, 53)
        Me.ButtGo.Name = "ButtGo"
        Me.ButtGo.Size = New System.Drawing.Size(38, 21)
        Me.ButtGo.TabIndex = 9
        Me.ButtGo.Text = "GO !"
        Me.ButtGo.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(9, 57)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(36, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "Aller à"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(49, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "En cours"
        '
        'FineFocus
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(423, 133)
        Me.Controls.Add(Me.GroupPosition)
        Me.Controls.Add(Me.Properties)
        Me.Controls.Add(Me.GroupFoc)
        Me.Controls.Add(Me.Connect)
        Me.Controls.Add(Me.LabPilote)
        Me.Controls.Add(Me.ASCOM)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "FineFocus"
        Me.Text = "FineFocus 1.0.6              MiteZo - 16/06/2011"
        Me.GroupFoc.ResumeLayout(False)
        Me.GroupPosition.ResumeLayout(False)
        Me.GroupPosition.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ASCOM As System.Windows.Forms.Button
    Friend WithEvents LabPilote As System.Windows.Forms.Label
    Friend WithEvents Connect As System.Windows.Forms.Button
    Friend WithEvents GroupFoc As System.Windows.Forms.GroupBox
    Friend WithEvents FocusIn As System.Windows.Forms.Button
    Friend WithEvents FocusOut As System.Windows.Forms.Button
    Friend WithEvents Properties As System.Windows.Forms.Button
    Friend WithEvents LabPosition As System.Windows.Forms.TextBox
    Friend WithEvents GroupPosition As System.Windows.Forms.GroupBox
    Friend WithEvents ButtGo As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PositionToGo As System.Windows.Forms.TextBox
    Friend WithEvents ButStop As System.Windows.Forms.Button

End Class
