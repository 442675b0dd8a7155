Option Strict Off
Option Explicit On
Module modMain

    '系统本地数据库的路径与名称
    '注：在此没有直接给一个软件安装后的路径，主要用来调试。采用动态获取软件安装路径的方式
    Public SysDBName As String = "/bin/Config.TST"
    '系统本地数据库的密码认证
    '注：如果你修改了本地系统库的密码，同时也应该修改本经密码，否则将不能获取系统本地库的连接
    Public SysDBPass As String = "YOUR_DB_PASSWORD"

    '本地帐册数据库的访问类
    Public clsAccCN As New clsConn.clsConn
    '系统数据库的访问类
    Public clsCN As New clsConn.clsConn
    '修复完后将会弹出一个待机画面 存储路径与显示时间，时间用分钟做单位
    Public Pic(3) As String

    '当前账套号
    Public ZHangTaoHao, NianDu As String

    '软件名称
    Public MyName As String
    Public CHanPinLei As String

    '颜色定义
    '红色的操作结果
    Public ErrColor As System.Drawing.Color = System.Drawing.Color.Red
    '黑色的操作结果
    Public OKColor As System.Drawing.Color = System.Drawing.Color.Black

    ''' <summary>
    ''' Returns the application startup folder, always ending in the directory separator.
    ''' </summary>
    Public Function GetSysPath() As String
        Dim InfoStr As String
        Dim LastChar As String

        InfoStr = System.Windows.Forms.Application.StartupPath
        LastChar = Mid(InfoStr, Len(InfoStr), 1)
        ' Adds the separator only when it is missing, so a folder that already ends in one is not
        ' doubled and callers can append file names directly.
        If LastChar <> IO.Path.DirectorySeparatorChar Then InfoStr = InfoStr & IO.Path.DirectorySeparatorChar

        GetSysPath = InfoStr

    End Function

End Module
