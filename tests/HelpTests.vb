Imports GALDAREN

''' <summary>
''' The help window as 帮助 opens it and the screenshot browser as a double-click opens it, over
''' screenshots of widths 10, 30 and 40 in Pic0, Pic2 and Pic3, with Pic1's file missing.
''' </summary>
Public Class HelpTests
    Inherits Lay
    ''' <summary>
    ''' This is the tool's copy of Config.TST, which Lay copies into ToolBin; Sql writes to it
    ''' directly as SQLite.
    ''' </summary>
    Private ReadOnly Config As String = Path.Combine(ToolBin, "Config.TST")

    Public Sub New()
        ' Each screenshot is 10 pixels high and its width is unique, so a box's Image.Width shows
        ' which file it holds.
        For Each Width As Integer In {10, 30, 40}
            Using Shot As New Drawing.Bitmap(Width, 10)
                Shot.Save(Path.Combine(ToolBin, "s" & Width & ".png"), Drawing.Imaging.ImageFormat.Png)
            End Using
        Next
        ' Pic1 names a file that is never created. The 'a//b' value shows up as "a", a line break
        ' and "b" in the form's description box, as the first test asserts.
        Sql(Config, "UPDATE XinXi SET Pic0 = 's10.png', Pic1 = 'missing.png', Pic2 = 's30.png', Pic3 = 's40.png', SHuoMing = 'a//b'")
    End Sub

    Private Shared Function Help() As frmXinXi
        ' Single throws if the help button opened no frmXinXi or more than one.
        Call New frmMain().Show()
        Dim Tool As New frmGongJu
        Tool.Show()
        Tool.btHelp.PerformClick()
        Return Application.OpenForms.OfType(Of frmXinXi).Single()
    End Function

    Private Shared Function Width(ByVal Box As PictureBox) As Integer
        ' Zero stands for an empty box, as for the missing Pic1.
        Return If(Box.Image Is Nothing, 0, Box.Image.Width)
    End Function

    <Fact>
    Public Sub Help_ShowsTheToolsInformationCompanyAndScreenshots()
        Dim Form As frmXinXi = Help()
        Assert.Equal({"BELBELIX", "免费", "修复", "SQL Server", "数据库", "2026-12-16", "数据库置疑修复", "a" & vbCrLf & "b"},
                     {Form.txtBianHao.Text, Form.txtXingZHi.Text, Form.txtLeiXing.Text, Form.txtCHanPin.Text, Form.txtMoKuai.Text, Form.txtRiQi.Text, Form.txtMingCHeng.Text, Form.txtSHuoMing.Text})
        Assert.Equal({10, 0, 30, 40}, {Width(Form.picJieTu0), Width(Form.picJieTu1), Width(Form.picJieTu2), Width(Form.picJieTu3)})

        Raise(Form.picJieTu2, "MouseEnter")
        ' The selection frame sits one pixel above and to the left of the hovered screenshot.
        Assert.Equal({Form.picJieTu2.Left - 1, Form.picJieTu2.Top - 1}, {Form.lbPicSel.Left, Form.lbPicSel.Top})
        Assert.True(Form.lbPicSel.Visible)
        Raise(Form.picJieTu2, "MouseLeave")
        Assert.False(Form.lbPicSel.Visible)

        Form.TabControl1.SelectedTab = Form.tbGongSi
        Assert.True(Form.plGS.Visible)
        Assert.Equal("示例公司", Form.lbGSMingCHeng.Text)
        Assert.NotNull(Form.picLogo.Image)
    End Sub

    <Fact>
    Public Sub Help_HidesTheCompanyUnlessXianSHiIsOne()
        Sql(Config, "UPDATE XinXi SET XianSHi = '0'")
        Dim Form As frmXinXi = Help()
        Form.TabControl1.SelectedTab = Form.tbGongSi
        Assert.False(Form.plGS.Visible)
        Assert.Null(Form.picLogo.Image)
    End Sub

    <Fact>
    Public Sub Browser_OpensTheScreenshotDoubleClickedAndStepsOverMissingFiles()
        Dim Form As frmXinXi = Help()
        Raise(Form.picJieTu2, "DoubleClick")
        Dim Browser As FrmBrowPic = Application.OpenForms.OfType(Of FrmBrowPic).Single()
        Assert.Equal(30, Width(Browser.picJieTu))
        ' Starting on Pic2 (30), "priod" skips the missing Pic1 to reach 10, "next" skips it again
        ' to reach 30, "last" gives 40, "first" gives 10 and "next" gives 30. Buttons are found by
        ' their Tag.
        For Each Step_ As Object() In {New Object() {"priod", 10}, New Object() {"next", 30}, New Object() {"last", 40}, New Object() {"first", 10}, New Object() {"next", 30}}
            Dim Pressed As ToolBarButton = Browser.tbMain.Buttons.Cast(Of ToolBarButton).Single(Function(b) CStr(b.Tag) = CStr(Step_(0)))
            Raise(Browser.tbMain, "ButtonClick", New ToolBarButtonClickEventArgs(Pressed))
            Assert.Equal(CInt(Step_(1)), Width(Browser.picJieTu))
        Next
        Raise(Browser.tbMain, "ButtonClick", New ToolBarButtonClickEventArgs(Browser.tbbtClose))
        Assert.True(Browser.IsDisposed)

        ' Double-clicking the box whose file is missing opens no browser.
        Raise(Form.picJieTu1, "DoubleClick")
        Assert.Empty(Application.OpenForms.OfType(Of FrmBrowPic))
        Raise(Form.picJieTu3, "DoubleClick")
        Browser = Application.OpenForms.OfType(Of FrmBrowPic).Single()
        Assert.Equal(40, Width(Browser.picJieTu))
        Raise(Browser.picJieTu, "DoubleClick")
        Assert.True(Browser.IsDisposed)
    End Sub

    <Fact>
    Public Sub Browser_OpensOnAScreenshotGoneSinceTheHelpWindowShowedItAndStepsOverEmptySlots()
        ' Pic1 is blanked and s30.png is deleted after the help window loaded it. The browser
        ' opens with no image, and "priod" steps over the blank slot to Pic0.
        Sql(Config, "UPDATE XinXi SET Pic1 = ''")
        Dim Form As frmXinXi = Help()
        File.Delete(Path.Combine(ToolBin, "s30.png"))
        Raise(Form.picJieTu2, "DoubleClick")
        Dim Browser As FrmBrowPic = Application.OpenForms.OfType(Of FrmBrowPic).Single()
        Assert.Null(Browser.picJieTu.Image)
        Raise(Browser.tbMain, "ButtonClick", New ToolBarButtonClickEventArgs(Browser.tbMain.Buttons.Cast(Of ToolBarButton).Single(Function(b) CStr(b.Tag) = "priod")))
        Assert.Equal(10, Width(Browser.picJieTu))
    End Sub
End Class
