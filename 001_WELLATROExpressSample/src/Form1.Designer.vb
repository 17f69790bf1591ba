Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents cmbX4 As System.Windows.Forms.ComboBox
    Friend WithEvents label1 As System.Windows.Forms.Label
    Friend WithEvents lblExpression As System.Windows.Forms.Label
    Friend WithEvents lblX4 As System.Windows.Forms.Label
    Friend WithEvents lblX3 As System.Windows.Forms.Label
    Friend WithEvents lblX2 As System.Windows.Forms.Label
    Friend WithEvents lblX1 As System.Windows.Forms.Label
    Friend WithEvents lblVariables As System.Windows.Forms.Label
    Friend WithEvents txtX5last As System.Windows.Forms.TextBox
    Friend WithEvents txtX5first As System.Windows.Forms.TextBox
    Friend WithEvents txtX3 As System.Windows.Forms.TextBox
    Friend WithEvents txtX2 As System.Windows.Forms.TextBox
    Friend WithEvents txtX1 As System.Windows.Forms.TextBox
    Friend WithEvents txtResult As System.Windows.Forms.TextBox
    Friend WithEvents txtExpression As System.Windows.Forms.TextBox
    Friend WithEvents btnCalculate As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.cmbX4 = New System.Windows.Forms.ComboBox
        Me.label1 = New System.Windows.Forms.Label
        Me.lblExpression = New System.Windows.Forms.Label
        Me.lblX4 = New System.Windows.Forms.Label
        Me.lblX3 = New System.Windows.Forms.Label
        Me.lblX2 = New System.Windows.Forms.Label
        Me.lblX1 = New System.Windows.Forms.Label
        Me.lblVariables = New System.Windows.Forms.Label
        Me.txtX5last = New System.Windows.Forms.TextBox
        Me.txtX5first = New System.Windows.Forms.TextBox
        Me.txtX3 = New System.Windows.Forms.TextBox
        Me.txtX2 = New System.Windows.Forms.TextBox
        Me.txtX1 = New System.Windows.Forms.TextBox
        Me.txtResult = New System.Windows.Forms.TextBox
        Me.txtExpression = New System.Windows.Forms.TextBox
        Me.btnCalculate = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'cmbX4
        '
        Me.cmbX4.DisplayMember = "true"
        Me.cmbX4.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbX4.Items.AddRange(New Object() {"true", "false"})
        Me.cmbX4.Location = New System.Drawing.Point(120, 164)
        Me.cmbX4.Name = "cmbX4"
        Me.cmbX4.Size = New System.Drawing.Size(136, 21)
        Me.cmbX4.TabIndex = 31
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(16, 194)
        Me.label1.Name = "label1"
        Me.label1.TabIndex = 29
        Me.label1.Text = "x5 (CustomerData)"
        '
        'lblExpression
        '
        Me.lblExpression.AutoSize = True
        Me.lblExpression.Location = New System.Drawing.Point(16, 14)
        Me.lblExpression.Name = "lblExpression"
        Me.lblExpression.Size = New System.Drawing.Size(63, 16)
        Me.lblExpression.TabIndex = 16
        Me.lblExpression.Text = "Expression:"
        '
        'lblX4
        '
        Me.lblX4.AutoSize = True
        Me.lblX4.Location = New System.Drawing.Point(16, 168)
        Me.lblX4.Name = "lblX4"
        Me.lblX4.Size = New System.Drawing.Size(68, 16)
        Me.lblX4.TabIndex = 25
        Me.lblX4.Text = "x4 (Boolean)"
        '
        'lblX3
        '
        Me.lblX3.AutoSize = True
        Me.lblX3.Location = New System.Drawing.Point(16, 144)
        Me.lblX3.Name = "lblX3"
        Me.lblX3.Size = New System.Drawing.Size(56, 16)
        Me.lblX3.TabIndex = 23
        Me.lblX3.Text = "x3 (String)"
        '
        'lblX2
        '
        Me.lblX2.AutoSize = True
        Me.lblX2.Location = New System.Drawing.Point(16, 118)
        Me.lblX2.Name = "lblX2"
        Me.lblX2.Size = New System.Drawing.Size(76, 16)
        Me.lblX2.TabIndex = 21
        Me.lblX2.Text = "x2 (DateTime)"
        '
        'lblX1
        '
        Me.lblX1.AutoSize = True
        Me.lblX1.Location = New System.Drawing.Point(16, 94)
        Me.lblX1.Name = "lblX1"
        Me.lblX1.Size = New System.Drawing.Size(63, 16)
        Me.lblX1.TabIndex = 19
        Me.lblX1.Text = "x1 (Double)"
        '
        'lblVariables
        '
        Me.lblVariables.AutoSize = True
        Me.lblVariables.Location = New System.Drawing.Point(16, 68)
        Me.lblVariables.Name = "lblVariables"
        Me.lblVariables.Size = New System.Drawing.Size(55, 16)
        Me.lblVariables.TabIndex = 18
        Me.lblVariables.Text = "Variables:"
        '
        'txtX5last
        '
        Me.txtX5last.Location = New System.Drawing.Point(264, 188)
        Me.txtX5last.Name = "txtX5last"
        Me.txtX5last.Size = New System.Drawing.Size(136, 20)
        Me.txtX5last.TabIndex = 30
        Me.txtX5last.Text = ""
        '
        'txtX5first
        '
        Me.txtX5first.Location = New System.Drawing.Point(120, 188)
        Me.txtX5first.Name = "txtX5first"
        Me.txtX5first.Size = New System.Drawing.Size(136, 20)
        Me.txtX5first.TabIndex = 26
        Me.txtX5first.Text = ""
        '
        'txtX3
        '
        Me.txtX3.Location = New System.Drawing.Point(120, 138)
        Me.txtX3.Name = "txtX3"
        Me.txtX3.Size = New System.Drawing.Size(136, 20)
        Me.txtX3.TabIndex = 24
        Me.txtX3.Text = ""
        '
        'txtX2
        '
        Me.txtX2.Location = New System.Drawing.Point(120, 114)
        Me.txtX2.Name = "txtX2"
        Me.txtX2.Size = New System.Drawing.Size(136, 20)
        Me.txtX2.TabIndex = 22
        Me.txtX2.Text = ""
        '
        'txtX1
        '
        Me.txtX1.Location = New System.Drawing.Point(120, 88)
        Me.txtX1.Name = "txtX1"
        Me.txtX1.Size = New System.Drawing.Size(136, 20)
        Me.txtX1.TabIndex = 20
        Me.txtX1.Text = ""
        '
        'txtResult
        '
        Me.txtResult.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.txtResult.Location = New System.Drawing.Point(264, 230)
        Me.txtResult.Name = "txtResult"
        Me.txtResult.ReadOnly = True
        Me.txtResult.Size = New System.Drawing.Size(240, 20)
        Me.txtResult.TabIndex = 28
        Me.txtResult.Text = ""
        '
        'txtExpression
        '
        Me.txtExpression.Location = New System.Drawing.Point(16, 30)
        Me.txtExpression.Name = "txtExpression"
        Me.txtExpression.Size = New System.Drawing.Size(488, 20)
        Me.txtExpression.TabIndex = 17
        Me.txtExpression.Text = ""
        '
        'btnCalculate
        '
        Me.btnCalculate.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnCalculate.Location = New System.Drawing.Point(16, 230)
        Me.btnCalculate.Name = "btnCalculate"
        Me.btnCalculate.Size = New System.Drawing.Size(240, 20)
        Me.btnCalculate.TabIndex = 27
        Me.btnCalculate.Text = "Evaluate Expression"
        '
        'Form1
        '
        Me.AcceptButton = Me.btnCalculate
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(520, 285)
        Me.Controls.Add(Me.cmbX4)
        Me.Controls.Add(Me.label1)
        Me.Controls.Add(Me.lblExpression)
        Me.Controls.Add(Me.lblX4)
        Me.Controls.Add(Me.lblX3)
        Me.Controls.Add(Me.lblX2)
        Me.Controls.Add(Me.lblX1)
        Me.Controls.Add(Me.lblVariables)
        Me.Controls.Add(Me.txtX5last)
        Me.Controls.Add(Me.txtX5first)
        Me.Controls.Add(Me.txtX3)
        Me.Controls.Add(Me.txtX2)
        Me.Controls.Add(Me.txtX1)
        Me.Controls.Add(Me.txtResult)
        Me.Controls.Add(Me.txtExpression)
        Me.Controls.Add(Me.btnCalculate)
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.ResumeLayout(False)

    End Sub

End Class
