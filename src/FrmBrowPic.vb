''' <summary>
''' Shows one screenshot at a time from the file names held in Pic, and lets the user step between
''' them. Load reads a starting index from the form's Tag and shows that entry, then stores Pic's
''' upper bound in count. The toolbar buttons pass a direction word to PicShow. The shared field iAt
''' keeps the index on show between calls.
''' </summary>
Public Class FrmBrowPic

	Public Sub New()
		MyBase.New()

		'该调用是 Windows 窗体设计器所必需的。
		InitializeComponent()

	End Sub

    ''' <summary>
    ''' count is Pic's upper bound and iAt is the index on show. Both stay 0 if Load exits on an
    ''' empty Tag, so navigation then reaches only index 0.
    ''' </summary>
    Private i, count, iAt As Integer

    Private Sub picJieTu_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles picJieTu.DoubleClick
        Me.Close()
    End Sub

    Private Sub FrmBrowPic_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Me.Tag = "" Then Exit Sub
		PicShow(Me.Tag, True)
		count = Pic.GetUpperBound(0)
    End Sub

    Private Sub tbMain_ButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles tbMain.ButtonClick
        Select Case e.Button.Tag
            Case "first", "priod", "next", "last"
				PicShow(e.Button.Tag, False)
            Case "close"
                Me.Close()
        End Select
    End Sub

    '## 显示截图。
    Private Sub PicShow(ByVal str As String, ByVal bOption As Boolean)
        Dim FileName As String
        Dim clsThis As New clsSystem.clsSystem
		Dim sSysPath As String
		sSysPath = GetSysPath()
        If bOption = True Then
            ' Val turns a non-numeric Tag into 0, so that case shows entry 0. The file is loaded
            ' only if Dir finds it.
            iAt = CInt(Val(str))
			FileName = clsThis.GetFilePath(sSysPath) & "bin/" & Pic(iAt)
			If Dir(FileName) <> "" Then picJieTu.Image = System.Drawing.Image.FromFile(FileName)
        Else
            ' Kept so it can be disposed once a different image replaces it.
            Dim OldImage As System.Drawing.Image = picJieTu.Image
            Select Case str
                Case "first"
					For i = 0 To count
						FileName = clsThis.GetFilePath(sSysPath) & "bin/" & Pic(i)
                        If (Pic(i) <> "") And (Dir(FileName) <> "") Then
                            picJieTu.Image = System.Drawing.Image.FromFile(FileName)
                            iAt = i
                            Exit For
                        End If
					Next
                Case "priod"
                    ' Each direction skips empty entries and missing files. For example, with iAt
                    ' at 2 and entry 3 empty, next shows entry 4. If nothing is found, iAt and the
                    ' image stay unchanged.
                    For i = (iAt - 1) To 0 Step -1
						FileName = clsThis.GetFilePath(sSysPath) & "bin/" & Pic(i)
                        If (Pic(i) <> "") And (Dir(FileName) <> "") Then
                            picJieTu.Image = System.Drawing.Image.FromFile(FileName)
                            iAt = i
                            Exit For
                        End If
                    Next
                Case "next"
                    For i = (iAt + 1) To count
						FileName = clsThis.GetFilePath(sSysPath) & "bin/" & Pic(i)
                        If (Pic(i) <> "") And (Dir(FileName) <> "") Then
                            picJieTu.Image = System.Drawing.Image.FromFile(FileName)
                            iAt = i
                            Exit For
                        End If
                    Next
                Case "last"
					' The loop stops at iAt, so if only the current entry is valid it is loaded
					' again from disk as a new image.
					For i = count To iAt Step -1
						FileName = clsThis.GetFilePath(sSysPath) & "bin/" & Pic(i)
                        If (Pic(i) <> "") And (Dir(FileName) <> "") Then
                            picJieTu.Image = System.Drawing.Image.FromFile(FileName)
                            iAt = i
                            Exit For
                        End If
					Next
			End Select
            If Not OldImage Is Nothing AndAlso Not OldImage Is picJieTu.Image Then OldImage.Dispose()
		End If
    End Sub
End Class
