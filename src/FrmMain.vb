Imports SQLDMO
Imports System.Data.SqlClient
Imports System.Data.OleDb

Partial Public Class frmMain

    ''' <summary>
    ''' Registers the tool with the platform and reports the outcome in lbMsg. Negative results are
    ''' failures shown in ErrColor, and 1 to 3 are successes shown in OKColor. Any other return
    ''' value leaves the label untouched.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        '该调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        '在 InitializeComponent() 调用之后添加任何初始化
        Dim clsGJ As New clsGongJu.clsGongJu
        ' The platform registration check takes the full executable path, so its result depends on
        ' where the tool is run from.
        Select Case clsGJ.PingTaiZHuCe(Application.ExecutablePath, "BELBELIX", "-1")
            Case -1
                lbMsg.ForeColor = ErrColor
                lbMsg.Text = "工具注册文件不存在，不能够完成注册。"
            Case -2
                lbMsg.ForeColor = ErrColor
                lbMsg.Text = "没有安装平台，不能完成注册。"
            Case -3
                lbMsg.ForeColor = ErrColor
                lbMsg.Text = "工具注册文件编号不正确，不能完成注册。"
            Case -4
                lbMsg.ForeColor = ErrColor
                lbMsg.Text = "工具版本和维护通平台版本不符，不能完成注册。"
            Case -5
                lbMsg.ForeColor = ErrColor
                lbMsg.Text = "工具信息读取失败，不能完成注册。"
            Case -6
                lbMsg.ForeColor = ErrColor
                lbMsg.Text = "维护通平台信息读取失败，不能完成注册。"
            Case -7
                lbMsg.ForeColor = ErrColor
                lbMsg.Text = "发生异常错误，工具注册失败。"
            Case 1
                lbMsg.ForeColor = OKColor
                lbMsg.Text = "工具注册成功。"
            Case 2
                lbMsg.ForeColor = OKColor
                lbMsg.Text = "工具注册信息更新成功。"
            Case 3
                lbMsg.ForeColor = OKColor
                lbMsg.Text = "工具注册成功。但无法复制公司LOGO文件。"
        End Select

    End Sub

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment on the UI thread for clipboard, dialogs and
    ''' COM controls.
    ''' </summary>
    <STAThread()> _
    Shared Sub Main()
        Application.Run(New frmMain)
    End Sub

    Private Sub btQuXiao_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btQuXiao.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Server and user must be non-empty, but the password may be blank. Login is tested against
    ''' master, and only a successful connection leads to saving the settings and opening the tool
    ''' form.
    ''' </summary>
    Private Sub btQueDing_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btQueDing.Click
        If txtServer.Text = "" Then
            lbMsg.ForeColor = Color.Red
            lbMsg.Text = "请录入服务器名称！"
            txtServer.Focus()
        ElseIf txtUser.Text = "" Then
            lbMsg.ForeColor = Color.Red
            lbMsg.Text = "请录入服务器用户名！"
            txtUser.Focus()
        Else
            clsCN.DBServer = txtServer.Text
            clsCN.DBUser = txtUser.Text
            clsCN.DBPass = txtPass.Text
            ' The master database is only used to prove that the server and credentials work. The
            ' test connection is closed straight away.
            clsCN.DBName = "master"
            Dim MSqlCn As SqlClient.SqlConnection
            MSqlCn = clsCN.ConnSQL
            ' On failure, the else branch shows clsCN.ErrMsg to explain why.
            If IsNothing(MSqlCn) = False Then
                MSqlCn.Close()
                Dim OleCN As OleDbConnection
                clsAccCN.DBName = SysDBName
                clsAccCN.DBPass = SysDBPass
                OleCN = clsAccCN.AccessLink()

                Dim sSQL As String
                ' Single quotes are doubled so that values such as O'Neil stay inside their SQL
                ' literals. There is no WHERE clause, so every XinXi row receives these values.
                sSQL = "UPDATE XinXi SET DBServer = '" & Replace(clsCN.DBServer, "'", "''") & "', DBUser = '" & Replace(clsCN.DBUser, "'", "''") & "', DBPass = '" & Replace(clsCN.DBPass, "'", "''") & "', ZHangTao = '" & Replace(ZHangTaoHao, "'", "''") & "', NianDu = '" & Replace(NianDu, "'", "''") & "'"
                clsAccCN.ExecSQLOle(sSQL, OleCN)
                OleCN.Close()

                lbMsg.ForeColor = OKColor
                lbMsg.Text = "正常登录"
                Dim myfrmGJ As New frmGongJu
                ' The modal call blocks here until frmGongJu closes.
                myfrmGJ.ShowDialog()
            Else
                lbMsg.ForeColor = ErrColor
                lbMsg.Text = "数据库连接错误。" & clsCN.ErrMsg
                txtServer.Focus()
            End If
        End If


    End Sub

    ''' <summary>
    ''' Loads the form from the Access settings file next to the executable. It fills in the last
    ''' saved server, user and password, or defaults if none are stored.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '取得工具名称
        MyName = Replace(Application.ExecutablePath, ".exe", "")
        ' Mid is 1-based while LastIndexOf is 0-based, so +2 starts just after the separator. For
        ' example, C:\t\abc has its last backslash at index 4, and Mid from 6 yields abc.
        MyName = Mid(MyName, MyName.LastIndexOf(IO.Path.DirectorySeparatorChar) + 2)
        Me.Text = MyName

        Dim ACCESSCN As OleDbConnection
        Dim XinXiDR As OleDbDataReader
        Dim sSQL As String

        '初始化系统数据库
        Dim sMyName As String = Application.ExecutablePath
        ' Keeps the directory including its trailing separator, turning the bare file name into a
        ' full path.
        SysDBName = Mid(sMyName, 1, sMyName.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1) & SysDBName

        ' Dir returns an empty string when the file is missing. In that case no fields are filled
        ' and no defaults are set.
        If Dir(SysDBName) = "" Then
            lbMsg.ForeColor = ErrColor
            lbMsg.Text = "工具配置文件丢失，工具无法运行。"
        Else
            clsAccCN.DBName = SysDBName
            clsAccCN.DBPass = SysDBPass
            ACCESSCN = clsAccCN.AccessLink()

            sSQL = "SELECT DBServer, DBUser, DBPass, ZHangTao, NianDu, CHanPinLei, GongSiMingCHeng FROM XinXi"
            XinXiDR = clsAccCN.GetDROle(sSQL, ACCESSCN)
            ' Only the first XinXi row is used.
            If XinXiDR.Read Then
                txtServer.Text = Trim(XinXiDR("DBServer").ToString)
                txtUser.Text = Trim(XinXiDR("DBUser").ToString)
                txtPass.Text = Trim(XinXiDR("DBPass").ToString)
                CHanPinLei = Trim(XinXiDR("CHanPinLei").ToString) & "工具"
                lbCHanPinLei.Text = CHanPinLei
                Me.Text = Me.Text & "  " & Trim(XinXiDR("GongSiMingCHeng").ToString)
            End If
            XinXiDR.Close()
            ACCESSCN.Close()

            ' Fallbacks apply only when the saved values are empty.
            If txtServer.Text = "" Then txtServer.Text = "127.0.0.1"
            If txtUser.Text = "" Then txtUser.Text = "sa"
        End If
    End Sub
End Class
