Imports System.Data.OleDb

Namespace clsGongJu

    Public Class clsGongJu

        '## 向维护通平台注册工具。
        '   sLuJing：工具程序的路径；sBianHao：工具编号；sBanBen：要求的平台版本，"-1" 为任意版本。
        '   工具的注册文件是工具目录下的 bin/Config.TST；平台装在工具目录的上一级目录，其 bin/Config.TST 是平台库。
        '   返回：1 注册成功，2 更新成功，3 注册成功但 LOGO 未复制；
        '   -1 工具注册文件不存在，-2 没有安装平台，-3 编号不正确，-4 版本不符，-5 工具信息读取失败，-6 平台信息读取失败，-7 异常。
        Public Function PingTaiZHuCe(ByVal sLuJing As String, ByVal sBianHao As String, ByVal sBanBen As String) As Integer
            Try
                Dim clsThis As New clsSystem.clsSystem
                ' For example, sLuJing "/opt/pt/tool/run.exe" gives "/opt/pt/tool/". The next line
                ' drops the trailing separator and takes the folder above, "/opt/pt/". A path with
                ' no separator gives "", so the Substring throws and the call returns -7.
                Dim sGongJuPath As String = clsThis.GetFilePath(sLuJing)
                Dim sPingTaiPath As String = clsThis.GetFilePath(sGongJuPath.Substring(0, sGongJuPath.Length - 1))
                Dim clsGJCN As New clsConn.clsConn
                Dim clsPTCN As New clsConn.clsConn
                Dim CN As OleDbConnection
                Dim DR As OleDbDataReader
                Dim sGJBianHao, sMingCHeng, sPTBanBen As String
                Dim iResult As Integer

                clsGJCN.DBName = sGongJuPath & "bin/Config.TST"
                clsGJCN.DBPass = SysDBPass
                ' Dir returns "" when no file matches the path.
                If Dir(clsGJCN.DBName) = "" Then Return -1
                clsPTCN.DBName = sPingTaiPath & "bin/Config.TST"
                clsPTCN.DBPass = SysDBPass
                If Dir(clsPTCN.DBName) = "" Then Return -2

                Try
                    CN = clsGJCN.AccessLink()
                    DR = clsGJCN.GetDROle("SELECT BianHao, MingCHeng FROM XinXi", CN)
                    ' The result of Read is ignored, so an empty XinXi table makes the field
                    ' access throw, and that ends as -5.
                    DR.Read()
                    sGJBianHao = Trim(DR("BianHao").ToString)
                    sMingCHeng = Trim(DR("MingCHeng").ToString)
                    DR.Close()
                    CN.Close()
                Catch ex As Exception
                    Return -5
                End Try
                If sGJBianHao <> sBianHao Then Return -3

                Try
                    CN = clsPTCN.AccessLink()
                    DR = clsPTCN.GetDROle("SELECT BanBen FROM XinXi", CN)
                    DR.Read()
                    sPTBanBen = Trim(DR("BanBen").ToString)
                    DR.Close()
                Catch ex As Exception
                    CN.Close()
                    Return -6
                End Try
                ' "-1" skips the check; any other value must equal the platform's BanBen exactly
                ' after trimming.
                If sBanBen <> "-1" And sBanBen <> sPTBanBen Then
                    CN.Close()
                    Return -4
                End If

                ' CN is still open from the version read. An update that touches zero rows means
                ' the tool is not registered yet, so it is inserted and the result is 1; otherwise
                ' the result is 2.
                If clsPTCN.ExecSQLOle("UPDATE GongJu SET MingCHeng = ?, LuJing = ? WHERE BianHao = ?", CN, sMingCHeng, sLuJing, sBianHao) = 0 Then
                    clsPTCN.ExecSQLOle("INSERT INTO GongJu (BianHao, MingCHeng, LuJing) VALUES (?, ?, ?)", CN, sBianHao, sMingCHeng, sLuJing)
                    iResult = 1
                Else
                    iResult = 2
                End If
                CN.Close()

                Try
                    ' The platform's LOGO overwrites the tool's. If the copy fails, the result is
                    ' 3 even after an update, and the database change stays.
                    IO.File.Copy(sPingTaiPath & "bin/LOGO", sGongJuPath & "bin/LOGO", True)
                Catch ex As Exception
                    Return 3
                End Try
                Return iResult
            Catch ex As Exception
                Return -7
            End Try
        End Function

    End Class

End Namespace
