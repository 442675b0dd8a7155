Imports GALDAREN

''' <summary>
''' Login and repair against the SQL Server stand-in, started for each test on a free port through
''' stubs/net, which the repair window itself calls to stop and start the service.
''' </summary>
Public Class RepairTests
    Inherits Lay
    ''' <summary>
    ''' Each test instance works in its own temporary directory named by a fresh GUID, so the
    ''' settings, catalog and database files of one test never meet those of another.
    ''' </summary>
    Private ReadOnly Data As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Private ReadOnly Server As String
    Private ReadOnly Mdf As String = Path.Combine(Data, "UFData.mdf")
    Private ReadOnly Ldf As String = Path.Combine(Data, "UFData.LDF")

    Public Sub New()
        ' Binding to port 0 lets the system pick an unused loopback port. The port is read back
        ' and the listener stopped at once, so the service can bind it.
        Dim Free As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        Free.Start()
        Server = "127.0.0.1," & CType(Free.LocalEndpoint, System.Net.IPEndPoint).Port
        Free.Stop()
        Directory.CreateDirectory(Data)
        ' The password written here is the one the login test treats as correct. The restart test
        ' rewrites this file with another password.
        File.WriteAllText(Path.Combine(Data, "settings"), "Port=" & Server.Split(","c)(1) & vbLf & "Login=sa" & vbLf & "Password=pw" & vbLf)
        ' The test that picks files expects UFDATA_001 to come back as the name from this data
        ' file. The repair tests compare both files with this exact text afterwards.
        File.WriteAllText(Mdf, "PRIMARY FILE OF DATABASE UFDATA_001" & vbLf & "rows")
        File.WriteAllText(Ldf, "log of UFDATA_001")
        ' Both variables are set before the service is started, so the net process launched here,
        ' and the one the repair window launches, inherit them.
        Environment.SetEnvironmentVariable("MSSQL_STANDIN", Data)
        ' PATH is process-wide, so without this check every test instance would put one more stubs
        ' entry in front. The ":" separator is the Unix form.
        If Not Environment.GetEnvironmentVariable("PATH").StartsWith(Path.Combine(Top, "stubs")) Then
            Environment.SetEnvironmentVariable("PATH", Path.Combine(Top, "stubs") & ":" & Environment.GetEnvironmentVariable("PATH"))
        End If
        Service("start")
        ' clsCN's shared connection now points at master with the same login as settings. ExecSQL
        ' and the form logins in these tests use it.
        clsCN.DBServer = Server
        clsCN.DBUser = "sa"
        clsCN.DBPass = "pw"
        clsCN.DBName = "master"
    End Sub

    Public Overrides Sub Dispose()
        ' Some tests stop the service themselves. Stopping only while the pid file exists avoids a
        ' second stop, and it comes before the directory holding the service's files is deleted.
        If File.Exists(Path.Combine(Data, "pid")) Then Service("stop")
        Directory.Delete(Data, True)
        MyBase.Dispose()
    End Sub

    Private Shared Sub Service(ByVal Verb As String)
        ' WaitForExit makes the service's state change before the test goes on.
        Diagnostics.Process.Start("net", Verb & " mssqlserver").WaitForExit()
    End Sub

    '## The catalog's status of a database, or Nothing.
    Private Function Status(ByVal Name As String) As String
        ' Each catalog line is a name and a status separated by a tab. Only the first matching
        ' line counts.
        Return File.ReadAllLines(Path.Combine(Data, "catalog")).Select(Function(l) l.Split(ControlChars.Tab)).Where(Function(f) f(0) = Name).Select(Function(f) f(1)).FirstOrDefault()
    End Function

    '## A repair window given the data file, the log file and UFDATA_001, after 确定, answered Yes.
    Private Function Repair() As frmGongJu
        Dim Form As New frmGongJu
        ' The Answerer is disposed as soon as the click returns. The form itself is returned still
        ' shown, so callers can read lbMsg and the button.
        Using User As New Answerer
            Form.Show()
            Form.txtUFDataMDF.Text = Mdf
            Form.txtUFDataLDF.Text = Ldf
            Form.txtMingCHeng.Text = "UFDATA_001"
            Form.btQueDing.PerformClick()
        End Using
        Return Form
    End Function

    <Fact>
    Public Sub Login_ChecksTheBoxesAndSavesTheSettingsThenOpensTheRepairWindow()
        Using Form As New frmMain, User As New Answerer With {.CloseForm = "frmGongJu"}
            Form.Show()
            Form.txtServer.Text = ""
            Form.btQueDing.PerformClick()
            Assert.Equal("请录入服务器名称！", Form.lbMsg.Text)
            Form.txtServer.Text = Server
            Form.txtUser.Text = ""
            Form.btQueDing.PerformClick()
            Assert.Equal("请录入服务器用户名！", Form.lbMsg.Text)
            Form.txtUser.Text = "sa"
            ' A wrong password reaches the server, so the label holds a fixed prefix followed by
            ' the server's own login error.
            Form.txtPass.Text = "wrong"
            Form.btQueDing.PerformClick()
            Assert.StartsWith("数据库连接错误。Login failed for user 'sa'.", Form.lbMsg.Text)

            Form.txtPass.Text = "pw"
            Form.btQueDing.PerformClick()
            Assert.Equal("正常登录", Form.lbMsg.Text)
            Assert.Equal({"frmGongJu"}, User.Said)
            Dim Config As String = Path.Combine(ToolBin, "Config.TST")
            ' Config.TST's XinXi row must hold exactly what was typed, joined here with '|' for
            ' one comparison.
            Assert.Equal(Server & "|sa|pw", Sql(Config, "SELECT DBServer || '|' || DBUser || '|' || DBPass FROM XinXi"))

            Service("stop")
            Form.btQueDing.PerformClick()
            Assert.StartsWith("数据库连接错误。", Form.lbMsg.Text)
            Assert.NotEqual("数据库连接错误。", Form.lbMsg.Text)
        End Using
    End Sub

    <Fact>
    Public Sub PickFiles_FillTheOtherFileAndTheDatabaseName()
        ' Choose is the file the Answerer picks in the file dialog.
        Using Form As New frmGongJu, User As New Answerer With {.Choose = Mdf}
            Form.Show()
            Form.btUFDataMDF.PerformClick()
            Assert.Equal({Mdf, Ldf, "UFDATA_001"}, {Form.txtUFDataMDF.Text, Form.txtUFDataLDF.Text, Form.txtMingCHeng.Text})
        End Using
        Using Form As New frmGongJu, User As New Answerer With {.Choose = Ldf}
            Form.Show()
            Form.btUFDataLDF.PerformClick()
            ' Picking the log file fills in the data file beside it with an upper-case extension:
            ' .../UFData.LDF gives .../UFData.MDF, not Mdf's ".mdf".
            Assert.Equal({Path.Combine(Data, "UFData.MDF"), Ldf}, {Form.txtUFDataMDF.Text, Form.txtUFDataLDF.Text})
            ' A file that is no primary file leaves the name empty.
            User.Choose = Ldf
            Form.btUFDataMDF.PerformClick()
            Assert.Equal({Ldf, ""}, {Form.txtUFDataMDF.Text, Form.txtMingCHeng.Text})
            ' With the service stopped the name stays empty too.
            Service("stop")
            User.Choose = Mdf
            Form.btUFDataMDF.PerformClick()
            Assert.Equal({Mdf, ""}, {Form.txtUFDataMDF.Text, Form.txtMingCHeng.Text})
        End Using
    End Sub

    <Fact>
    Public Sub Repair_ChecksTheBoxesThenSwapsTheFilesAndRunsTheScript()
        Using Form As New frmGongJu, User As New Answerer
            Form.Show()
            ' Each row holds the data file, log file, name and expected message. Paths ending in
            ' "x" do not exist, and only the last row gets past every check to the repair.
            For Each Step_ As String() In {
                    New String() {"", "", "", "请录入数据库数据文件(.mdf)。"},
                    New String() {Mdf & "x", "", "", "录入的数据库数据文件不存在，请重新录入。"},
                    New String() {Mdf, "", "", "请录入数据库日志文件(.ldf)。"},
                    New String() {Mdf, Ldf & "x", "", "录入的数据库日志文件不存在，请重新录入。"},
                    New String() {Mdf, Ldf, "", "请录入置疑数据库名称。"},
                    New String() {Mdf, Ldf, "UFDATA_001", "数据库置疑已经修复。"}}
                Form.txtUFDataMDF.Text = Step_(0)
                Form.txtUFDataLDF.Text = Step_(1)
                Form.txtMingCHeng.Text = Step_(2)
                Form.btQueDing.PerformClick()
                Assert.Equal(Step_(3), Form.lbMsg.Text)
            Next
            ' Only the valid row prompts, in this order: once before the service is stopped and
            ' once after it is started.
            Assert.Equal({"请确认数据库服务已经停止。", "请确认数据库服务已经启动。"}, User.Said)
            ' After a successful repair the button stays disabled, so the same window cannot run
            ' it twice.
            Assert.False(Form.btQueDing.Enabled)
            Assert.Equal("PRIMARY FILE OF DATABASE UFDATA_001" & vbLf & "rows", File.ReadAllText(Mdf))
            Assert.Equal("log of UFDATA_001", File.ReadAllText(Ldf))
            ' No file ending in "~1" may be left, and the contents above must be unchanged. The
            ' repair has to put both files back even after moving them.
            Assert.Empty(Directory.GetFiles(Data, "*~1"))
            Assert.Equal("16", Status("UFDATA_001"))
            Raise(Form.lbMsg, "DoubleClick")
            ' DoEvents lets the double-click handler's message box run before Said is read.
            Application.DoEvents()
            Assert.Equal("数据库置疑已经修复。", User.Said.Last())
        End Using

        ' The database is in the catalog now: creating it again fails and the files are put back.
        Assert.Equal("建立同名数据库失败。", Repair().lbMsg.Text)
        ' The label shows only a short message, while ErrMsg keeps the server's full reason.
        Assert.Contains("Database 'UFDATA_001' already exists.", clsCN.ErrMsg)
        Assert.Equal({"PRIMARY FILE OF DATABASE UFDATA_001" & vbLf & "rows", "log of UFDATA_001"}, {File.ReadAllText(Mdf), File.ReadAllText(Ldf)})
        Assert.Empty(Directory.GetFiles(Data, "*~1"))
    End Sub

    <Fact>
    Public Sub Repair_WhoseScriptFails_ShowsTheServersReason()
        ' With this content the server's script fails. The label shows the server's text in
        ' modMain.ErrColor.
        File.WriteAllText(Mdf, "damaged")
        Dim Form As frmGongJu = Repair()
        Assert.StartsWith(Mdf & " is not a primary database file.", Form.lbMsg.Text)
        Assert.Equal(modMain.ErrColor, Form.lbMsg.ForeColor)
    End Sub

    <Fact>
    Public Sub Repair_WhoseServiceRefusesTheLoginAfterTheRestart_ShowsTheReason()
        ' The service's password changes while clsCN still holds "pw", so the login after the
        ' restart is refused. The button still ends disabled.
        File.WriteAllText(Path.Combine(Data, "settings"), "Port=" & Server.Split(","c)(1) & vbLf & "Login=sa" & vbLf & "Password=changed" & vbLf)
        Dim Form As frmGongJu = Repair()
        Assert.StartsWith("Login failed for user 'sa'.", Form.lbMsg.Text)
        Assert.False(Form.btQueDing.Enabled)
    End Sub

    <Fact>
    Public Sub ScriptFile_PutsEachValueInPlaceAndRunsTheBatchesUpToTheFirstThatFails()
        Assert.True(clsCN.ExecSQL("CREATE DATABASE [a] ON PRIMARY (NAME = 'a', FILENAME = '" & Data & "/a.mdf') LOG ON (NAME = 'a_log', FILENAME = '" & Data & "/a.ldf')"))
        Assert.True(clsCN.ExecSQL("CREATE DATABASE [b] ON PRIMARY (NAME = 'b', FILENAME = '" & Data & "/b.mdf') LOG ON (NAME = 'b_log', FILENAME = '" & Data & "/b.ldf')"))
        Dim Script As String = Path.Combine(Data, "script.sql")
        ' Separators appear as "go" with spaces and as "GO". Traced: &&A&& becomes a, so status 7
        ' is set on a; "&&A&&x" becomes ax, which fails. The batch for b never runs, so b keeps
        ' 16.
        File.WriteAllText(Script, "sp_configure 'allow updates', 1" & vbCrLf & " go " & vbCrLf & "RECONFIGURE" & vbCrLf & "GO" & vbCrLf &
            "UPDATE sysdatabases SET status = 7 WHERE name = '&&A&&'" & vbCrLf & "GO" & vbCrLf &
            "UPDATE sysdatabases SET status = 8 WHERE name = '&&A&&x'" & vbCrLf & "GO" & vbCrLf &
            "UPDATE sysdatabases SET status = 9 WHERE name = '&&B&&'" & vbCrLf)
        Assert.False(clsCN.ExecSQLFileWithValue(Script, {"&&A&&", "&&B&&"}, {"a", "b"}))
        Assert.Contains("Database 'ax' does not exist.", clsCN.ErrMsg)
        Assert.Equal({"7", "16"}, {Status("a"), Status("b")})
    End Sub
End Class
