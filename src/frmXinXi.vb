' Loads the first row of the XinXi table through an OleDb reader and fills the text boxes, the
' optional company panel and four picture boxes from it. Picture file names are copied into the
' shared modMain.Pic array, and images are read from the bin folder under modMain.GetSysPath. A
' picture box gets a Tag only when its image loads. That Tag is what the double-click handler
' passes to FrmBrowPic, and hovering outlines the box with lbPicSel.
Imports System.Data.OleDb

Public Class frmXinXi

    Public Sub New()
        MyBase.New()

        '该调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        '在 InitializeComponent() 调用之后添加任何初始化

    End Sub

    ''' <summary>
    ''' The four picture boxes share this handler, and sender is late-bound. lbPicSel is placed one
    ''' pixel up and left of the hovered box, so a box at Top 20, Left 40 puts the label at 19, 39.
    ''' </summary>
    Private Sub picJieTu_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles picJieTu0.MouseEnter, picJieTu3.MouseEnter, picJieTu2.MouseEnter, picJieTu1.MouseEnter

        With lbPicSel
            .Top = sender.top - 1
            .Left = sender.left - 1
            .Visible = True
        End With
    End Sub


    Private Sub picJieTu_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles picJieTu0.MouseLeave, picJieTu3.MouseLeave, picJieTu2.MouseLeave, picJieTu1.MouseLeave

        lbPicSel.Visible = False
    End Sub

    ''' <summary>
    ''' Untagged boxes are skipped, so only boxes whose image loaded open a viewer. The viewer
    ''' receives the box's index string ("0" to "3") as its own Tag.
    ''' </summary>
    Private Sub picJieTu_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles picJieTu3.DoubleClick, picJieTu2.DoubleClick, picJieTu1.DoubleClick, picJieTu0.DoubleClick

        If sender.Tag <> "" Then
            With New FrmBrowPic
                .Tag = sender.Tag
                .TopMost = True
                .Show()
            End With
        End If
    End Sub

    Private Sub frmXinXi_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim Con As OleDbConnection
        Dim i As Integer
        Dim rsXinXi As OleDbDataReader
        Dim sResult As String
        Dim sPath As String
        Dim sSql As String

        sPath = modMain.GetSysPath

        Con = modMain.clsAccCN.AccessLink
        sSql = "SELECT BianHao, CHanPin, MoKuai, RiQi, MingCHeng, SHuoMing, LeiXing, XingZHi, XianSHi, GongSiMingCHeng, GongSiDiZHi, GongSiWangZHi, GongSiCHuanZHen, GongSiLianXiRen, GongSiDianHua, GongSiSHouJi, GongSiYouXiang, GongSiTouSu, GongSiLOGO, Pic0, Pic1, Pic2, Pic3 FROM XinXi"

        ' The query has no ORDER BY or WHERE, and only the first row returned is read.
        rsXinXi = modMain.clsAccCN.GetDROle(sSql, Con)

        ' The loop builds column names "Pic0" upward from this bound. The bound therefore has to
        ' stay within the four Pic columns the query selects.
        Dim iColn As Integer = modMain.Pic.GetUpperBound(0)

        If rsXinXi.Read Then
            txtBianHao.Text = rsXinXi.Item("BianHao").ToString
            txtXingZHi.Text = Trim(rsXinXi.Item("XingZHi").ToString)
            txtLeiXing.Text = Trim(rsXinXi.Item("LeiXing").ToString)
            txtCHanPin.Text = rsXinXi.Item("CHanPin").ToString
            txtMoKuai.Text = rsXinXi.Item("MoKuai").ToString
            txtRiQi.Text = rsXinXi.Item("RiQi").ToString
            txtMingCHeng.Text = rsXinXi.Item("MingCHeng").ToString
            ' A stored "//" becomes a line break, so "a//b" shows as two lines.
            txtSHuoMing.Text = Replace(rsXinXi.Item("SHuoMing").ToString, "//", vbCrLf)

            For i = 0 To iColn
                modMain.Pic(i) = Trim(rsXinXi.Item("Pic" & i).ToString)
            Next

            '显示公司信息
            sResult = Trim(rsXinXi.Item("XianSHi").ToString)
            ' Only the exact trimmed value "1" fills and shows plGS. Any other value leaves the
            ' panel untouched.
            Select Case sResult
                Case "1"
                    lbGSMingCHeng.Text = Trim(rsXinXi.Item("GongSiMingCHeng").ToString)
                    lbDiZHi.Text = Trim(rsXinXi.Item("GongSiDiZHi").ToString)
                    lbWangZHi.Text = Trim(rsXinXi.Item("GongSiWangZHi").ToString)
                    lbCHuanZHen.Text = Trim(rsXinXi.Item("GongSiCHuanZHen").ToString)
                    lbLianXiRen.Text = Trim(rsXinXi.Item("GongSiLianXiRen").ToString)
                    lbDianHua.Text = Trim(rsXinXi.Item("GongSiDianHua").ToString)
                    lbSHouJi.Text = Trim(rsXinXi.Item("GongSiSHouJi").ToString)
                    lbYouXiang.Text = Trim(rsXinXi.Item("GongSiYouXiang").ToString)
                    ' The logo comes from a fixed file bin/LOGO, not from the GongSiLOGO column.
                    ' Dir returns "" when the file is missing, which skips the load.
                    sResult = sPath & "bin/LOGO"
                    If Dir(sResult) <> "" Then
                        picLogo.Image = Image.FromFile(sResult)
                    End If
                    plGS.Visible = True
            End Select
        End If
        ' Both the reader and the connection are closed before the image loop. The loop only needs
        ' the file names already saved in modMain.Pic.
        rsXinXi.Close()
        Con.Close()

        '显示图片
        For i = 0 To iColn
            sResult = modMain.GetSysPath & "bin/" & modMain.Pic(i)
            ' An image is loaded only when its name is non-empty and the file exists.
            If (modMain.Pic(i) <> "") And (Dir(sResult) <> "") Then
                ' Setting Tag here is what enables the double-click handler for that box.
                Select Case i
                    Case 0
                        picJieTu0.Image = Image.FromFile(sResult)
                        picJieTu0.Tag = "0"
                    Case 1
                        picJieTu1.Image = Image.FromFile(sResult)
                        picJieTu1.Tag = "1"
                    Case 2
                        picJieTu2.Image = Image.FromFile(sResult)
                        picJieTu2.Tag = "2"
                    Case 3
                        picJieTu3.Image = Image.FromFile(sResult)
                        picJieTu3.Tag = "3"
                End Select
            End If
        Next


    End Sub

    Private Sub btClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btClose.Click
        Me.Close()
    End Sub

    Private Sub picJieTu0_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picJieTu0.Click

    End Sub
End Class
