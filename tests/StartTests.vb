Imports GALDAREN

Public Class StartTests
    Inherits Lay

    <Fact>
    Public Sub Start_RegistersWithThePlatformOnceThenUpdates()
        ' Registration runs in frmMain's constructor, so lbMsg is set before the form is ever
        ' shown.
        Assert.Equal("没有安装平台，不能完成注册。", New frmMain().lbMsg.Text)
        Copy(Path.Combine(Top, "stubs", "platform", "bin"), PlatformBin)
        File.Delete(Path.Combine(ToolBin, "LOGO"))

        Assert.Equal("工具注册成功。", New frmMain().lbMsg.Text)
        Assert.Equal("工具注册信息更新成功。", New frmMain().lbMsg.Text)
        Dim Platform As String = Path.Combine(PlatformBin, "Config.TST")
        Assert.Equal("1", Sql(Platform, "SELECT COUNT(*) FROM GongJu"))
        Assert.Equal(Application.ExecutablePath, Sql(Platform, "SELECT LuJing FROM GongJu WHERE BianHao = 'BELBELIX'"))
        Assert.True(File.Exists(Path.Combine(ToolBin, "LOGO")))
    End Sub

    <Fact>
    Public Sub Load_FillsTheLoginFromConfig()
        ' The title is the executable's name, two spaces, then the company name read from the
        ' configuration.
        Dim Title As String = Path.GetFileNameWithoutExtension(Application.ExecutablePath) & "  示例公司"
        Using Form As New frmMain
            Form.Show()
            Assert.Equal({"127.0.0.1", "sa", "", "数据库工具", Title}, {Form.txtServer.Text, Form.txtUser.Text, Form.txtPass.Text, Form.lbCHanPinLei.Text, Form.Text})
        End Using

        ' The "?" placeholders take the three values in order.
        Sql(Path.Combine(ToolBin, "Config.TST"), "UPDATE XinXi SET DBServer = ?, DBUser = ?, DBPass = ?", "db1,1500", "admin", "secret")
        modMain.SysDBName = "/bin/Config.TST"
        Using Form As New frmMain
            Form.Show()
            Assert.Equal({"db1,1500", "admin", "secret"}, {Form.txtServer.Text, Form.txtUser.Text, Form.txtPass.Text})
        End Using
    End Sub

    <Fact>
    Public Sub Load_WithoutConfig_SaysTheToolCannotRun()
        File.Delete(Path.Combine(ToolBin, "Config.TST"))
        Using Form As New frmMain
            ' A missing Config.TST gives one message from the constructor and another once Load
            ' runs on Show.
            Assert.Equal("工具注册文件不存在，不能够完成注册。", Form.lbMsg.Text)
            Form.Show()
            Assert.Equal("工具配置文件丢失，工具无法运行。", Form.lbMsg.Text)
        End Using
    End Sub

    <Theory>
    <InlineData("no tool file", -1)>
    <InlineData("no platform", -2)>
    <InlineData("other number", -3)>
    <InlineData("other version", -4)>
    <InlineData("no tool information", -5)>
    <InlineData("no platform information", -6)>
    <InlineData("same version", 1)>
    <InlineData("no platform logo", 3)>
    Public Sub Registration_AnswersEachCase(ByVal Fault As String, ByVal Expected As Integer)
        Dim Root As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Dim ToolDB As String = Path.Combine(Root, "tool", "bin", "Config.TST")
        Dim PlatformDB As String = Path.Combine(Root, "bin", "Config.TST")
        ' Each case gets its own root, with the tool's bin under tool and the platform's bin at
        ' the root beside it.
        Copy(Path.Combine(Top, "src", "bin"), Path.Combine(Root, "tool", "bin"))
        Copy(Path.Combine(Top, "stubs", "platform", "bin"), Path.Combine(Root, "bin"))
        ' Each case changes one file or one argument against this setup.
        Dim Number As String = "BELBELIX", Version As String = "-1"
        Select Case Fault
            Case "no tool file" : File.Delete(ToolDB)
            Case "no platform" : File.Delete(PlatformDB)
            Case "other number" : Number = "OTHER"
            Case "other version" : Version = "1.0"
            Case "no tool information" : Sql(ToolDB, "DROP TABLE XinXi")
            Case "no platform information" : Sql(PlatformDB, "DROP TABLE XinXi")
            Case "same version" : Version = "2.0"
            Case "no platform logo" : File.Delete(Path.Combine(Root, "bin", "LOGO"))
        End Select
        Try
            Assert.Equal(Expected, New clsGongJu.clsGongJu().PingTaiZHuCe(Path.Combine(Root, "tool", "GALDAREN.exe"), Number, Version))
            ' A deleted platform database cannot be counted. Otherwise positive answers leave one
            ' GongJu row and negative ones none.
            If Expected <> -2 Then Assert.Equal(If(Expected > 0, "1", "0"), Sql(PlatformDB, "SELECT COUNT(*) FROM GongJu"))
        Finally
            ' The temporary root is removed even when an assertion fails.
            Directory.Delete(Root, True)
        End Try
    End Sub
End Class
