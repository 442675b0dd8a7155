Option Strict Off
Option Explicit On

Partial Class frmGongJu
	Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmGongJu))
		Me.GroupBox1 = New System.Windows.Forms.GroupBox
		Me.lbMsg = New System.Windows.Forms.Label
		Me.btQuXiao = New System.Windows.Forms.Button
		Me.btQueDing = New System.Windows.Forms.Button
		Me.ofdUFDB = New System.Windows.Forms.OpenFileDialog
		Me.txtMingCHeng = New System.Windows.Forms.TextBox
		Me.Label3 = New System.Windows.Forms.Label
		Me.btUFDataLDF = New System.Windows.Forms.Button
		Me.txtUFDataLDF = New System.Windows.Forms.TextBox
		Me.Label2 = New System.Windows.Forms.Label
		Me.btUFDataMDF = New System.Windows.Forms.Button
		Me.txtUFDataMDF = New System.Windows.Forms.TextBox
		Me.Label1 = New System.Windows.Forms.Label
		Me.GroupBox2 = New System.Windows.Forms.GroupBox
		Me.Label4 = New System.Windows.Forms.Label
		Me.btHelp = New System.Windows.Forms.Button
		Me.GroupBox2.SuspendLayout()
		Me.SuspendLayout()
		'
		'GroupBox1
		'
		Me.GroupBox1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.GroupBox1.Location = New System.Drawing.Point(8, 240)
		Me.GroupBox1.Name = "GroupBox1"
		Me.GroupBox1.Size = New System.Drawing.Size(440, 8)
		Me.GroupBox1.TabIndex = 10
		Me.GroupBox1.TabStop = False
		'
		'lbMsg
		'
		Me.lbMsg.Location = New System.Drawing.Point(8, 224)
		Me.lbMsg.Name = "lbMsg"
		Me.lbMsg.Size = New System.Drawing.Size(440, 16)
		Me.lbMsg.TabIndex = 9
		'
		'btQuXiao
		'
		Me.btQuXiao.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.btQuXiao.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.btQuXiao.Location = New System.Drawing.Point(240, 256)
		Me.btQuXiao.Name = "btQuXiao"
		Me.btQuXiao.Size = New System.Drawing.Size(80, 24)
		Me.btQuXiao.TabIndex = 12
		Me.btQuXiao.Text = "关 闭(&X)"
		'
		'btQueDing
		'
		Me.btQueDing.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.btQueDing.Location = New System.Drawing.Point(136, 256)
		Me.btQueDing.Name = "btQueDing"
		Me.btQueDing.Size = New System.Drawing.Size(80, 24)
		Me.btQueDing.TabIndex = 11
		Me.btQueDing.Text = "确 定(&E)"
		'
		'txtMingCHeng
		'
		Me.txtMingCHeng.Location = New System.Drawing.Point(192, 192)
		Me.txtMingCHeng.Name = "txtMingCHeng"
		Me.txtMingCHeng.Size = New System.Drawing.Size(216, 21)
		Me.txtMingCHeng.TabIndex = 8
		Me.txtMingCHeng.Text = ""
		'
		'Label3
		'
		Me.Label3.Location = New System.Drawing.Point(16, 192)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(176, 16)
		Me.Label3.TabIndex = 7
		Me.Label3.Text = "请录入已破坏的数据库名称："
		'
		'btUFDataLDF
		'
		Me.btUFDataLDF.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.btUFDataLDF.Location = New System.Drawing.Point(408, 160)
		Me.btUFDataLDF.Name = "btUFDataLDF"
		Me.btUFDataLDF.Size = New System.Drawing.Size(32, 24)
		Me.btUFDataLDF.TabIndex = 6
		Me.btUFDataLDF.Text = "…"
		'
		'txtUFDataLDF
		'
		Me.txtUFDataLDF.Location = New System.Drawing.Point(88, 160)
		Me.txtUFDataLDF.Name = "txtUFDataLDF"
		Me.txtUFDataLDF.Size = New System.Drawing.Size(320, 21)
		Me.txtUFDataLDF.TabIndex = 5
		Me.txtUFDataLDF.Text = ""
		'
		'Label2
		'
		Me.Label2.Location = New System.Drawing.Point(16, 160)
		Me.Label2.Name = "Label2"
		Me.Label2.TabIndex = 4
		Me.Label2.Text = "日志文件："
		'
		'btUFDataMDF
		'
		Me.btUFDataMDF.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.btUFDataMDF.Location = New System.Drawing.Point(408, 128)
		Me.btUFDataMDF.Name = "btUFDataMDF"
		Me.btUFDataMDF.Size = New System.Drawing.Size(32, 24)
		Me.btUFDataMDF.TabIndex = 3
		Me.btUFDataMDF.Text = "…"
		'
		'txtUFDataMDF
		'
		Me.txtUFDataMDF.Location = New System.Drawing.Point(88, 128)
		Me.txtUFDataMDF.Name = "txtUFDataMDF"
		Me.txtUFDataMDF.Size = New System.Drawing.Size(320, 21)
		Me.txtUFDataMDF.TabIndex = 2
		Me.txtUFDataMDF.Text = ""
		'
		'Label1
		'
		Me.Label1.Location = New System.Drawing.Point(16, 128)
		Me.Label1.Name = "Label1"
		Me.Label1.TabIndex = 1
		Me.Label1.Text = "数据文件："
		'
		'GroupBox2
		'
		Me.GroupBox2.Controls.Add(Me.Label4)
		Me.GroupBox2.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.GroupBox2.Location = New System.Drawing.Point(8, 8)
		Me.GroupBox2.Name = "GroupBox2"
		Me.GroupBox2.Size = New System.Drawing.Size(440, 104)
		Me.GroupBox2.TabIndex = 0
		Me.GroupBox2.TabStop = False
		Me.GroupBox2.Text = "提示："
		'
		'Label4
		'
		Me.Label4.Font = New System.Drawing.Font("宋体", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
		Me.Label4.Location = New System.Drawing.Point(16, 24)
		Me.Label4.Name = "Label4"
		Me.Label4.Size = New System.Drawing.Size(416, 72)
		Me.Label4.TabIndex = 0
		Me.Label4.Text = "数据库置疑的情况比较复杂。如果数据库的数据文件(.mdf)遭到破坏，那么修复的可能性很小。数据库修复之后可能会显示只读状态，数据能够读出，但是不能正常使用。这种情况，还需要使用SQLServer企业管理器把数据导入到一个新的帐套中去。"
		'
		'btHelp
		'
		Me.btHelp.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.btHelp.Location = New System.Drawing.Point(8, 256)
		Me.btHelp.Name = "btHelp"
		Me.btHelp.Size = New System.Drawing.Size(72, 24)
		Me.btHelp.TabIndex = 13
		Me.btHelp.Text = "帮 助(&H)"
		'
		'frmGongJu
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(6, 14)
		Me.CancelButton = Me.btQuXiao
		Me.ClientSize = New System.Drawing.Size(458, 288)
		Me.Controls.Add(Me.btHelp)
		Me.Controls.Add(Me.GroupBox2)
		Me.Controls.Add(Me.txtMingCHeng)
		Me.Controls.Add(Me.txtUFDataLDF)
		Me.Controls.Add(Me.txtUFDataMDF)
		Me.Controls.Add(Me.Label3)
		Me.Controls.Add(Me.btUFDataLDF)
		Me.Controls.Add(Me.Label2)
		Me.Controls.Add(Me.btUFDataMDF)
		Me.Controls.Add(Me.Label1)
		Me.Controls.Add(Me.GroupBox1)
		Me.Controls.Add(Me.lbMsg)
		Me.Controls.Add(Me.btQuXiao)
		Me.Controls.Add(Me.btQueDing)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmGongJu"
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "数据库置疑修复"
		Me.GroupBox2.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
	Friend WithEvents lbMsg As System.Windows.Forms.Label
	Friend WithEvents btQuXiao As System.Windows.Forms.Button
	Friend WithEvents btQueDing As System.Windows.Forms.Button
	Friend WithEvents ofdUFDB As System.Windows.Forms.OpenFileDialog
	Friend WithEvents txtMingCHeng As System.Windows.Forms.TextBox
	Friend WithEvents Label3 As System.Windows.Forms.Label
	Friend WithEvents btUFDataLDF As System.Windows.Forms.Button
	Friend WithEvents txtUFDataLDF As System.Windows.Forms.TextBox
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents btUFDataMDF As System.Windows.Forms.Button
	Friend WithEvents txtUFDataMDF As System.Windows.Forms.TextBox
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
	Friend WithEvents Label4 As System.Windows.Forms.Label
	Friend WithEvents btHelp As System.Windows.Forms.Button
#End Region

End Class
