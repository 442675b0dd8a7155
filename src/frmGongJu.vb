' Repairs a SQL Server database marked suspect by re-attaching its own data and log files through
' a create-and-swap sequence. The user picks the .mdf and .ldf files, and each picker fills in the
' other path; the MDF picker also reads the database name from the file. The confirm button checks
' the three inputs, stores them in the form fields and then runs the repair. The repair renames
' the originals aside, creates an empty database of the same name at the same paths, stops the
' service, swaps the originals back over the new files, restarts the service and runs a repair
' script. Progress and errors are shown in lbMsg.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.IO

Public Class frmGongJu
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Set by btQueDing_Click only after they pass its checks, then read by XiuFu, so XiuFu relies
    ''' on all three being filled and the two files existing.
    ''' </summary>
    Dim UFDataMDF As String
    Dim UFDataLDF As String
    Dim MingCHeng As String
    Dim ErrMSG As String

    Private Sub lbMsg_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbMsg.DoubleClick
        ' Lets a message that the label cuts off be read in full.
        MsgBox(lbMsg.Text, MsgBoxStyle.Information, "提示")
    End Sub

    ''' <summary>
    ''' Checks in order: the MDF path is given, then it exists, then the same for the LDF path, then
    ''' a name is given. The first failure is reported and its box focused, and XiuFu is not run.
    ''' </summary>
    Private Sub btQueDing_Click(sender As Object, e As EventArgs) Handles btQueDing.Click
        UFDataMDF = Trim(txtUFDataMDF.Text)
        If UFDataMDF = "" Then
            lbMsg.ForeColor = ErrColor
            lbMsg.Text = "请录入数据库数据文件(.mdf)。"
            txtUFDataMDF.Focus()
            Return
        End If
        ' Dir returns an empty string when no file matches the path.
        If Dir(UFDataMDF) = "" Then
            lbMsg.ForeColor = ErrColor
            lbMsg.Text = "录入的数据库数据文件不存在，请重新录入。"
            txtUFDataMDF.Focus()
            Return
        End If
        UFDataLDF = Trim(txtUFDataLDF.Text)
        If UFDataLDF = "" Then
            lbMsg.ForeColor = ErrColor
            lbMsg.Text = "请录入数据库日志文件(.ldf)。"
            txtUFDataLDF.Focus()
            Return
        End If
        If Dir(UFDataLDF) = "" Then
            lbMsg.ForeColor = ErrColor
            lbMsg.Text = "录入的数据库日志文件不存在，请重新录入。"
            txtUFDataLDF.Focus()
            Return
        End If
        MingCHeng = Trim(txtMingCHeng.Text)
        If MingCHeng = "" Then
            lbMsg.ForeColor = Color.Red
            lbMsg.Text = "请录入置疑数据库名称。"
            txtMingCHeng.Focus()
            Return
        End If
        XiuFu()
    End Sub

    Private Sub btUFDataMDF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btUFDataMDF.Click
        ofdUFDB.FileName = "UFData.mdf"
        ofdUFDB.Filter = "MDF文件(*.mdf)|*.mdf"
        If ofdUFDB.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtUFDataMDF.Text = ofdUFDB.FileName
            If txtUFDataLDF.Text = "" Then
                ' Derives the log path by replacing the last three characters, so
                ' D:\Data\UFData.mdf becomes D:\Data\UFData.LDF; a log path already typed is kept.
                txtUFDataLDF.Text = txtUFDataMDF.Text.Substring(0, txtUFDataMDF.Text.Length - 3) & "LDF"
            End If
        End If
        ' Runs even when the dialog was cancelled, so a path already in the box is still read.
        If Trim(txtUFDataMDF.Text) = "" Then
            Return
        End If
        If Dir(txtUFDataMDF.Text) = "" Then
            Return
        End If
        Dim dbCN As SqlClient.SqlConnection
        Dim dR As SqlDataReader
        ' Asks the server to read the primary file's header; single quotes in the path are doubled
        ' so it stays one string literal.
        Dim dbcc As String = "dbcc checkprimaryfile (N'" & Replace(txtUFDataMDF.Text, "'", "''") & "', 2)"
        dbCN = clsCN.ConnSQL
        ' Any error while reading the file is swallowed, leaving the name box as it was so the
        ' name can be typed by hand.
        Try
            dR = clsCN.GetDR(dbcc, dbCN)
            If dR.Read Then
                ' Column 1 of the first returned row is taken as the database name.
                txtMingCHeng.Text = Trim(dR(1).ToString)
            End If
            dR.Close()
        Catch ex As Exception

        End Try
        ' Closed after the Try so the connection is released whether or not the read failed.
        If Not dbCN Is Nothing Then dbCN.Close()
    End Sub

    Private Sub btUFDataLDF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btUFDataLDF.Click
        ofdUFDB.FileName = "UFData.ldf"
        ofdUFDB.Filter = "LDF文件(*.ldf)|*.ldf"
        If ofdUFDB.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtUFDataLDF.Text = ofdUFDB.FileName
            If txtUFDataMDF.Text = "" Then
                ' The same derivation in reverse: D:\Data\UFData.ldf becomes D:\Data\UFData.MDF.
                txtUFDataMDF.Text = txtUFDataLDF.Text.Substring(0, txtUFDataLDF.Text.Length - 3) & "MDF"
            End If
        End If
    End Sub

    Private Sub btQuXiao_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btQuXiao.Click
        Me.Close()
    End Sub

    Private Sub btHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btHelp.Click
        Dim frm As New frmXinXi
        frm.Show()
    End Sub

    Private Sub XiuFu()
        Dim dbCN As SqlClient.SqlConnection

        lbMsg.ForeColor = Color.Black
        lbMsg.Text = "正在备份数据库文件..."
        ' Refresh repaints at once, since the UI thread stays busy until XiuFu returns.
        lbMsg.Refresh()
        ' The originals are renamed first so that CREATE DATABASE can put fresh files at the same
        ' paths. These "~1" copies are what gets put back later. If the log file cannot be renamed
        ' or creation fails, they are put back at once; if the user cancels, the originals stay
        ' under the "~1" names.
        File.Move(UFDataMDF, UFDataMDF & "~1")
        Try
            File.Move(UFDataLDF, UFDataLDF & "~1")
        Catch ex As Exception
            File.Move(UFDataMDF & "~1", UFDataMDF)
            lbMsg.ForeColor = ErrColor
            lbMsg.Text = ex.Message
            Return
        End Try
        lbMsg.ForeColor = OKColor
        lbMsg.Text = "数据库文件备份成功。"

        Dim I As Integer = UFDataMDF.LastIndexOf(IO.Path.DirectorySeparatorChar)
        Dim dbPath As String = UFDataMDF.Substring(0, I)

        Dim Field(), Values(), dbSqlFile As String
        Dim MsgResult As MsgBoxResult
        Dim sqlADB As String
        ' Builds a database with the suspect one's name whose files land at the original paths.
        ' Those paths are free now that the originals were renamed. Brackets are doubled inside
        ' the bracketed name and quotes inside each literal; a name UF gives logical files UF and
        ' UF_log.
        sqlADB = "CREATE DATABASE [" & Replace(MingCHeng, "]", "]]") & "] ON PRIMARY (NAME = '" & Replace(MingCHeng, "'", "''") & "', FILENAME = '" & Replace(UFDataMDF, "'", "''") & "')  LOG ON (NAME = '" & Replace(MingCHeng, "'", "''") & "_log', FILENAME = '" & Replace(UFDataLDF, "'", "''") & "')"
        lbMsg.ForeColor = Color.Black
        lbMsg.Text = "正在建立新数据库..."
        lbMsg.Refresh()
        dbCN = clsCN.ConnSQL
        If clsCN.ExecSQL(sqlADB) Then
            lbMsg.ForeColor = OKColor
            lbMsg.Text = "建立同名数据库成功。"
            lbMsg.Refresh()
        Else
            lbMsg.ForeColor = ErrColor
            lbMsg.Text = "建立同名数据库失败。"
            lbMsg.Refresh()
            File.Move(UFDataMDF & "~1", UFDataMDF)
            File.Move(UFDataLDF & "~1", UFDataLDF)
            Return
        End If
        ' The service has to be down before the swap, so that the server lets go of the new files
        ' before they are deleted.
        Call StopCn()
        MsgResult = MsgBox("请确认数据库服务已经停止。", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Information, "提示")
        If MsgResult = MsgBoxResult.Cancel Then
            Exit Sub
        End If
        ' Answering No repeats the stop and the question until the user answers Yes or Cancel.
        Do While MsgResult = MsgBoxResult.No
            Call StopCn()
            MsgResult = MsgBox("请确认数据库服务已经停止。", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Information, "提示")
            If MsgResult = MsgBoxResult.Cancel Then
                Exit Sub
            End If
        Loop
        lbMsg.ForeColor = OKColor
        lbMsg.Text = "正在替换原来的数据库文件..."
        lbMsg.Refresh()
        ' Removes the empty files just created and puts the originals back at the paths the server
        ' now has registered for this name.
        File.Delete(UFDataMDF)
        File.Delete(UFDataLDF)
        File.Move(UFDataMDF & "~1", UFDataMDF)
        File.Move(UFDataLDF & "~1", UFDataLDF)
        lbMsg.ForeColor = OKColor
        lbMsg.Text = "替换原来的数据库文件完成。"
        lbMsg.Refresh()

        Call StartCN()
        MsgResult = MsgBox("请确认数据库服务已经启动。", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Information, "提示")
        If MsgResult = MsgBoxResult.Cancel Then
            Exit Sub
        End If
        ' The same confirmation loop as for stopping, re-running the start on each No.
        Do While MsgResult = MsgBoxResult.No
            Call StartCN()
            MsgResult = MsgBox("请确认数据库服务已经启动。", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Information, "提示")
            If MsgResult = MsgBoxResult.Cancel Then
                Exit Sub
            End If
        Loop

        ' Opens a new connection, since the restart drops the earlier one.
        dbCN = clsCN.ConnSQL
        lbMsg.ForeColor = OKColor
        lbMsg.Text = "正在修复数据库..."
        lbMsg.Refresh()
        ' One placeholder and one value at matching indexes are handed to the script runner: the
        ' marker &&ZHiYiDBName&& paired with the database name.
        Values = New String(0) {}
        Field = New String(0) {}
        Values(0) = "&&ZHiYiDBName&&"
        Field(0) = MingCHeng
        ' The repair script is read from bin/ZHiYi.sql under the folder GetSysPath returns.
        dbSqlFile = GetSysPath() & "bin/ZHiYi.sql"
        If clsCN.ExecSQLFileWithValue(dbSqlFile, Values, Field) Then
            lbMsg.ForeColor = OKColor
            lbMsg.Text = "数据库置疑已经修复。"
        Else
            lbMsg.ForeColor = ErrColor
            lbMsg.Text = clsCN.ErrMsg
        End If
        If Not dbCN Is Nothing Then dbCN.Close()
        ' Disabled once the sequence has run to its end, whatever the script returned, so it is
        ' not repeated on the same files.
        btQueDing.Enabled = False
    End Sub

    Private Sub StopCn()
        lbMsg.ForeColor = Color.Black
        lbMsg.Text = "正在停止数据库服务..."
        lbMsg.Refresh()
        ' Shell starts net stop without waiting for it to finish, so the two-second pause and the
        ' user's later confirmation are what give the service time to stop.
        Shell("net stop mssqlserver")
        System.Threading.Thread.Sleep(2000)
        lbMsg.ForeColor = Color.Black
        lbMsg.Text = "数据库服务已经停止。"
        lbMsg.Refresh()
    End Sub

    Private Sub StartCN()
        lbMsg.ForeColor = Color.Black
        lbMsg.Text = "正在启动数据库服务..."
        lbMsg.Refresh()
        ' The same pattern as StopCn, with a longer four-second pause.
        Shell("net start mssqlserver")
        System.Threading.Thread.Sleep(4000)
        lbMsg.ForeColor = Color.Black
        lbMsg.Text = "数据库服务已经启动。"
        lbMsg.Refresh()
    End Sub

    Private Sub frmGongJu_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
