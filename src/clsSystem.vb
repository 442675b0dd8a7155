Namespace clsSystem

    Public Class clsSystem
        '## 路径的目录部分，以分隔符结尾。
        Public Function GetFilePath(ByVal sPath As String) As String
            ' Returns "" when there is no separator, since LastIndexOfAny gives -1.
            Return sPath.Substring(0, sPath.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
        End Function
    End Class

End Namespace
