<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmAutoClick
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents TmrFillDetails As System.Windows.Forms.Timer
	Public WithEvents tmrLoad As System.Windows.Forms.Timer
	Public WithEvents cmdAutoClick As System.Windows.Forms.Button
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.TmrFillDetails = New System.Windows.Forms.Timer(components)
		Me.tmrLoad = New System.Windows.Forms.Timer(components)
		Me.cmdAutoClick = New System.Windows.Forms.Button
		Me.SuspendLayout()
		Me.cmdAutoClick.BackColor = System.Drawing.SystemColors.Control
		Me.cmdAutoClick.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmdAutoClick.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdAutoClick.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cmdAutoClick.Location = New System.Drawing.Point(11, 4)
		Me.cmdAutoClick.Name = "cmdAutoClick"
		Me.cmdAutoClick.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmdAutoClick.Size = New System.Drawing.Size(91, 22)
		Me.cmdAutoClick.TabIndex = 0
		Me.cmdAutoClick.Text = "Auto Click"
		Me.cmdAutoClick.UseVisualStyleBackColor = False
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(115, 31)
		Me.Controls.Add(Me.cmdAutoClick)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.Location = New System.Drawing.Point(3, 29)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmAutoClick"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.ResumeLayout(False)
	End Sub
#End Region 
End Class
