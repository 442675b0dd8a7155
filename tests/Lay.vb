Imports System.Reflection
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Lays out the files that the program finds beside its executable (here the test host) and the
''' platform's folder above it, and removes them after each test.
''' </summary>
Public MustInherit Class Lay
    Implements IDisposable
    Protected Shared ReadOnly Top As String = FindTop(AppDomain.CurrentDomain.BaseDirectory)
    Protected Shared ReadOnly ToolBin As String = Path.Combine(Application.StartupPath, "bin")
    Protected Shared ReadOnly PlatformBin As String = Path.Combine(Path.GetDirectoryName(Application.StartupPath), "bin")

    Protected Sub New()
        Clear()
        Copy(Path.Combine(Top, "src", "bin"), ToolBin)
        GALDAREN.modMain.SysDBName = "/bin/Config.TST"
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        For Each Shown As Form In Application.OpenForms.Cast(Of Form).ToList()
            Shown.Dispose()
        Next
        Clear()
    End Sub

    Private Shared Sub Clear()
        For Each Folder As String In New String() {ToolBin, PlatformBin}
            If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        Next
    End Sub

    Private Shared Function FindTop(ByVal Folder As String) As String
        Do Until Directory.Exists(Path.Combine(Folder, "stubs"))
            Folder = Path.GetDirectoryName(Folder.TrimEnd("/"c))
        Loop
        Return Folder
    End Function

    Protected Shared Sub Copy(ByVal Source As String, ByVal Target As String)
        Directory.CreateDirectory(Target)
        For Each Found As String In Directory.GetFiles(Source)
            File.Copy(Found, Path.Combine(Target, Path.GetFileName(Found)), True)
        Next
    End Sub

    '## Runs a statement on an SQLite file and returns the first column of the first row.
    Protected Shared Function Sql(ByVal DBFile As String, ByVal Text As String, ByVal ParamArray Values() As Object) As String
        Using Cn As New SqliteConnection("Data Source=" & DBFile), Cmd As New SqliteCommand(Text, Cn)
            Cn.Open()
            For Each Value As Object In Values
                Cmd.Parameters.Add(New SqliteParameter With {.Value = Value})
            Next
            Return Convert.ToString(Cmd.ExecuteScalar())
        End Using
    End Function

    '## Raises a control's event as the user's action would, e.g. Raise(lbMsg, "DoubleClick").
    Protected Shared Sub Raise(ByVal Target As Control, ByVal EventName As String, Optional ByVal Args As EventArgs = Nothing)
        Target.GetType().GetMethod("On" & EventName, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Target, New Object() {If(Args, EventArgs.Empty)})
    End Sub
End Class

''' <summary>
''' Answers the modal windows that a job opens, as its user would: a timer on the UI thread clicks
''' Yes (or OK) in a message box, chooses the file Choose in a file dialog and closes a form whose
''' type is named in CloseForm. Said holds each message box's text and each form closed.
''' </summary>
Public Class Answerer
    Implements IDisposable
    Private WithEvents Clock As New Timer With {.Interval = 100}
    Public Choose, CloseForm As String
    Public ReadOnly Said As New List(Of String)

    Public Sub New()
        Clock.Start()
    End Sub

    Private Sub Clock_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Clock.Tick
        For Each Shown As Form In Application.OpenForms.Cast(Of Form).ToList()
            Dim Buttons As IEnumerable(Of Button) = Shown.Controls.OfType(Of Button)()
            Select Case Shown.GetType().Name
                Case "MessageBoxForm"
                    Said.Add(CStr(Shown.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Shown)))
                    Buttons.First(Function(b) b.Text = "Yes" OrElse b.Text = "OK").PerformClick()
                Case "DialogForm"
                    Shown.Controls.OfType(Of ComboBox).First(Function(c) c.Text.StartsWith("UFData.")).Text = Choose
                    Buttons.First(Function(b) b.Text = "Open").PerformClick()
                Case CloseForm
                    Said.Add(CloseForm)
                    Shown.Close()
            End Select
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Clock.Dispose()
    End Sub
End Class
