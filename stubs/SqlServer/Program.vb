' Stand-in for SQL Server: a small TDS server on 127.0.0.1 that speaks as much of the protocol as
' Mono's System.Data.SqlClient needs (PRELOGIN without encryption, LOGIN7, SQL batches) and runs,
' on a catalog of databases kept in its data folder, the statements that GALDAREN sends.
' Usage: SqlServer.exe DATAFOLDER. DATAFOLDER/settings holds Port=, Login= and Password= lines
' (1433, sa and an empty password when missing); DATAFOLDER/catalog holds the databases, a line
' each: name, status, data file and log file, split by tabs; DATAFOLDER/pid names the process.
' A data file is a text file whose first line is "PRIMARY FILE OF DATABASE name".
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Private DataDir As String
    Private Settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Catalog As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
    Private AllowUpdates, AllowUpdatesPending As Integer
    Private Const PrimaryMark As String = "PRIMARY FILE OF DATABASE "
    Private Const Quoted As String = "N?'((?:[^']|'')*)'"

    Sub Main(ByVal args() As String)
        DataDir = args(0)
        Settings("Port") = "1433"
        Settings("Login") = "sa"
        Settings("Password") = ""
        If File.Exists(Path.Combine(DataDir, "settings")) Then
            For Each sLine As String In File.ReadAllLines(Path.Combine(DataDir, "settings"))
                If sLine.Contains("=") Then Settings(sLine.Split("="c)(0).Trim()) = sLine.Substring(sLine.IndexOf("="c) + 1).Trim()
            Next
        End If
        If File.Exists(Path.Combine(DataDir, "catalog")) Then
            For Each sLine As String In File.ReadAllLines(Path.Combine(DataDir, "catalog"))
                Dim Fields() As String = sLine.Split(ControlChars.Tab)
                If Fields.Length = 4 Then Catalog(Fields(0)) = New String() {Fields(1), Fields(2), Fields(3)}
            Next
        End If
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(Settings("Port")))
        Listener.Start()
        File.WriteAllText(Path.Combine(DataDir, "pid"), Diagnostics.Process.GetCurrentProcess().Id.ToString())
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim Worker As New Thread(Sub() Serve(Client))
            Worker.IsBackground = True
            Worker.Start()
        Loop
    End Sub

    Private Sub SaveCatalog()
        Dim Lines As New List(Of String)
        For Each Entry As KeyValuePair(Of String, String()) In Catalog
            Lines.Add(Entry.Key & ControlChars.Tab & String.Join(ControlChars.Tab, Entry.Value))
        Next
        File.WriteAllLines(Path.Combine(DataDir, "catalog"), Lines)
    End Sub

    '## One connection: pre-login, login, then SQL batches until the client closes.
    Private Sub Serve(ByVal Client As TcpClient)
        Dim Net As NetworkStream = Client.GetStream()
        Dim Version As Integer = &H74000004
        Try
            Do
                Dim PacketType As Integer
                Dim Data() As Byte = ReadMessage(Net, PacketType)
                If Data Is Nothing Then Exit Do
                Dim Reply As New Tokens
                Select Case PacketType
                    Case &H12 ' PRELOGIN: version, no encryption, instance ok, thread id, no MARS
                        Reply.Bytes(0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF)
                        Reply.Bytes(8, 0, 7, &HD0, 0, 0, 2, 0, 0, 0, 0, 0, 0)
                    Case &H10
                        Version = BitConverter.ToInt32(Data, 4)
                        If Not Login(Data, Reply, Version) Then
                            SendMessage(Net, Reply.ToArray())
                            Exit Do
                        End If
                    Case &H1
                        Dim Offset As Integer = If(Version >= &H72000000, BitConverter.ToInt32(Data, 0), 0)
                        Run(Encoding.Unicode.GetString(Data, Offset, Data.Length - Offset), Reply)
                    Case Else
                        Reply.Done(0, 0)
                End Select
                SendMessage(Net, Reply.ToArray())
            Loop
        Catch ex As IOException
        Finally
            Client.Close()
        End Try
    End Sub

    Private Function Login(ByVal Data() As Byte, ByVal Reply As Tokens, ByVal Version As Integer) As Boolean
        Dim sUser As String = Encoding.Unicode.GetString(LoginField(Data, 40))
        Dim Password() As Byte = LoginField(Data, 44)
        For i As Integer = 0 To Password.Length - 1
            Dim b As Integer = Password(i) Xor &HA5
            Password(i) = CByte(((b << 4) And &HF0) Or (b >> 4))
        Next
        Dim sDatabase As String = Encoding.Unicode.GetString(LoginField(Data, 68))
        If sDatabase = "" Then sDatabase = "master"
        ' Only the single login from settings is accepted, unlike SQL Server, which checks against
        ' its own logins.
        If sUser <> Settings("Login") Or Encoding.Unicode.GetString(Password) <> Settings("Password") Then
            Reply.Message(&HAA, 18456, 14, "Login failed for user '" & sUser & "'.")
            Reply.Done(2, 0)
            Return False
        End If
        If String.Compare(sDatabase, "master", True) <> 0 And Not Catalog.ContainsKey(sDatabase) Then
            Reply.Message(&HAA, 4060, 11, "Cannot open database """ & sDatabase & """ requested by the login. The login failed.")
            Reply.Done(2, 0)
            Return False
        End If
        Reply.EnvChange(1, sDatabase)
        Reply.Message(&HAB, 5701, 0, "Changed database context to '" & sDatabase & "'.")
        Reply.Bytes(&HAD)
        Dim Ack As New Tokens
        Ack.Bytes(1, (Version >> 24) And &HFF, (Version >> 16) And &HFF, (Version >> 8) And &HFF, Version And &HFF)
        Ack.BVarChar("Microsoft SQL Server")
        Ack.Bytes(8, 0, 7, &HD0)
        Reply.Word(Ack.ToArray().Length)
        Reply.Bytes(Ack.ToArray())
        Reply.EnvChange(4, "4096")
        Reply.Done(0, 0)
        Return True
    End Function

    '## The bytes of one of LOGIN7's variable fields, found through its offset and length in characters.
    Private Function LoginField(ByVal Data() As Byte, ByVal At As Integer) As Byte()
        Dim Field(BitConverter.ToUInt16(Data, At + 2) * 2 - 1) As Byte
        Array.Copy(Data, BitConverter.ToUInt16(Data, At), Field, 0, Field.Length)
        Return Field
    End Function

    '## Runs one batch, a single statement, on the catalog and the files it names.
    Private Sub Run(ByVal sBatch As String, ByVal Reply As Tokens)
        ' A batch is taken as one statement, unlike SQL Server, which runs any number per batch.
        ' Only the patterns below are recognised, and any other text gets error 102 naming its
        ' first word.
        Dim sSQL As String = sBatch.Trim().TrimEnd(";"c).Trim()
        Dim M As Match
        SyncLock Catalog
            M = Regex.Match(sSQL, "^CREATE\s+DATABASE\s+(?:\[((?:[^\]]|\]\])+)\]|(\w+))\s+ON\s+PRIMARY\s*\(\s*NAME\s*=\s*'(?:[^']|'')*'\s*,\s*FILENAME\s*=\s*" & Quoted & "\s*\)\s*LOG\s+ON\s*\(\s*NAME\s*=\s*'(?:[^']|'')*'\s*,\s*FILENAME\s*=\s*" & Quoted & "\s*\)$", RegexOptions.IgnoreCase)
            If M.Success Then
                Dim sName As String = M.Groups(1).Value.Replace("]]", "]") & M.Groups(2).Value
                Dim sData As String = M.Groups(3).Value.Replace("''", "'")
                Dim sLog As String = M.Groups(4).Value.Replace("''", "'")
                If Catalog.ContainsKey(sName) Then
                    Reply.Message(&HAA, 1801, 16, "Database '" & sName & "' already exists. Choose a different database name.")
                    Reply.Done(2, 0)
                    Return
                End If
                For Each sFile As String In New String() {sData, sLog}
                    If File.Exists(sFile) Then
                        Reply.Message(&HAA, 5170, 16, "Cannot create file '" & sFile & "' because it already exists. Change the file path or the file name, and retry the operation.")
                    ElseIf Not Directory.Exists(Path.GetDirectoryName(sFile)) Then
                        Reply.Message(&HAA, 5123, 16, "CREATE FILE encountered operating system error 3(The system cannot find the path specified.) while attempting to open or create the physical file '" & sFile & "'.")
                    Else
                        Continue For
                    End If
                    Reply.Message(&HAA, 1802, 16, "CREATE DATABASE failed. Some file names listed could not be created. Check related errors.")
                    Reply.Done(2, 0)
                    Return
                Next
                ' Creating a database writes only these two one-line text files, unlike SQL
                ' Server, which builds real data and log files.
                File.WriteAllText(sData, PrimaryMark & sName & vbLf)
                File.WriteAllText(sLog, "LOG FILE OF DATABASE " & sName & vbLf)
                Catalog(sName) = New String() {"16", sData, sLog}
                SaveCatalog()
                Reply.Done(0, 0)
                Return
            End If

            M = Regex.Match(sSQL, "^DBCC\s+CHECKPRIMARYFILE\s*\(\s*" & Quoted & "\s*,\s*2\s*\)$", RegexOptions.IgnoreCase)
            If M.Success Then
                Dim sName As String = PrimaryName(M.Groups(1).Value.Replace("''", "'"), Reply)
                If sName IsNot Nothing Then
                    Reply.Columns("property", "value")
                    Reply.Row("Database name", sName)
                    ' The version row is the same fixed value whatever the file holds.
                    Reply.Row("Database version", "539")
                    Reply.Done(&H10, 2)
                End If
                Return
            End If

            M = Regex.Match(sSQL, "^(?:EXEC(?:UTE)?\s+)?sp_configure\s+'allow updates'\s*,\s*([01])$", RegexOptions.IgnoreCase)
            If M.Success Then
                Reply.Message(&HAB, 15457, 0, "Configuration option 'allow updates' changed from " & AllowUpdatesPending & " to " & M.Groups(1).Value & ". Run the RECONFIGURE statement to install.")
                AllowUpdatesPending = CInt(M.Groups(1).Value)
                Reply.Done(0, 0)
                Return
            End If

            If Regex.IsMatch(sSQL, "^RECONFIGURE(\s+WITH\s+OVERRIDE)?$", RegexOptions.IgnoreCase) Then
                AllowUpdates = AllowUpdatesPending
                Reply.Done(0, 0)
                Return
            End If

            M = Regex.Match(sSQL, "^UPDATE\s+(?:master\.dbo\.|master\.\.)?sysdatabases\s+SET\s+status\s*=\s*(\d+)\s+WHERE\s+name\s*=\s*" & Quoted & "$", RegexOptions.IgnoreCase)
            If M.Success Then
                Dim sName As String = M.Groups(2).Value.Replace("''", "'")
                If AllowUpdates = 0 Then
                    Reply.Message(&HAA, 259, 16, "Ad hoc updates to system catalogs are not allowed.")
                ElseIf Not Catalog.ContainsKey(sName) Then
                    Reply.Message(&HAA, 911, 16, "Database '" & sName & "' does not exist. Make sure that the name is entered correctly.")
                Else
                    Catalog(sName)(0) = M.Groups(1).Value
                    SaveCatalog()
                    Reply.Done(&H10, 1)
                    Return
                End If
                Reply.Done(2, 0)
                Return
            End If

            ' CHECKDB here only checks that the primary file exists and starts with the marker
            ' line, and then it always reports zero errors.
            M = Regex.Match(sSQL, "^DBCC\s+CHECKDB\s*\(\s*" & Quoted & "\s*\)$", RegexOptions.IgnoreCase)
            If M.Success Then
                Dim sName As String = M.Groups(1).Value.Replace("''", "'")
                If Not Catalog.ContainsKey(sName) Then
                    Reply.Message(&HAA, 2520, 16, "Could not find database '" & sName & "'. The database either does not exist, or was dropped before a statement tried to use it.")
                    Reply.Done(2, 0)
                ElseIf PrimaryName(Catalog(sName)(1), Reply) IsNot Nothing Then
                    Reply.Message(&HAB, 8989, 0, "CHECKDB found 0 allocation errors and 0 consistency errors in database '" & sName & "'.")
                    Reply.Message(&HAB, 2528, 0, "DBCC execution completed. If DBCC printed error messages, contact your system administrator.")
                    Reply.Done(0, 0)
                End If
                Return
            End If
        End SyncLock

        Reply.Message(&HAA, 102, 15, "Incorrect syntax near '" & Regex.Match(sSQL, "^\S*").Value & "'.")
        Reply.Done(2, 0)
    End Sub

    '## The database name that a primary data file holds, or Nothing with the error in Reply.
    Private Function PrimaryName(ByVal sFile As String, ByVal Reply As Tokens) As String
        If Not File.Exists(sFile) Then
            Reply.Message(&HAA, 5120, 16, "Unable to open the physical file """ & sFile & """. Operating system error 2: ""2(The system cannot find the file specified.)"".")
        Else
            Dim sFirst As String = File.ReadAllText(sFile).Split(ControlChars.Lf)(0)
            If sFirst.StartsWith(PrimaryMark) Then Return sFirst.Substring(PrimaryMark.Length)
            Reply.Message(&HAA, 5171, 16, sFile & " is not a primary database file.")
        End If
        Reply.Done(2, 0)
        Return Nothing
    End Function

    '## A whole message: the packets' data up to the one marked end of message.
    Private Function ReadMessage(ByVal Net As Stream, ByRef PacketType As Integer) As Byte()
        Dim Message As New MemoryStream
        Dim Header(7) As Byte
        Do
            If Not ReadFully(Net, Header) Then Return Nothing
            PacketType = Header(0)
            Dim Body((Header(2) * 256 + Header(3)) - 9) As Byte
            If Not ReadFully(Net, Body) Then Return Nothing
            Message.Write(Body, 0, Body.Length)
        Loop Until (Header(1) And 1) = 1
        Return Message.ToArray()
    End Function

    Private Function ReadFully(ByVal Net As Stream, ByVal Buffer() As Byte) As Boolean
        Dim Done As Integer = 0
        While Done < Buffer.Length
            Dim n As Integer = Net.Read(Buffer, Done, Buffer.Length - Done)
            If n = 0 Then Return False
            Done += n
        End While
        Return True
    End Function

    Private Sub SendMessage(ByVal Net As Stream, ByVal Data() As Byte)
        Dim At As Integer = 0
        Do
            Dim n As Integer = Math.Min(4088, Data.Length - At)
            Dim Last As Integer = If(At + n = Data.Length, 1, 0)
            Net.Write(New Byte() {4, CByte(Last), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, 1, 0}, 0, 8)
            Net.Write(Data, At, n)
            At += n
        Loop While At < Data.Length
    End Sub

    '## The tokens of one reply, little-endian as TDS writes them.
    Private Class Tokens
        Private Buffer As New MemoryStream

        Public Sub Bytes(ByVal ParamArray Values() As Integer)
            For Each Value As Integer In Values
                Buffer.WriteByte(CByte(Value And &HFF))
            Next
        End Sub

        Public Sub Bytes(ByVal Values() As Byte)
            Buffer.Write(Values, 0, Values.Length)
        End Sub

        Public Sub Word(ByVal Value As Integer)
            Bytes(Value, Value >> 8)
        End Sub

        Public Sub Int(ByVal Value As Integer)
            Bytes(BitConverter.GetBytes(Value))
        End Sub

        Public Sub BVarChar(ByVal Text As String)
            Bytes(Text.Length)
            Bytes(Encoding.Unicode.GetBytes(Text))
        End Sub

        Public Sub EnvChange(ByVal Kind As Integer, ByVal Value As String)
            Bytes(&HE3)
            Word(3 + Value.Length * 2)
            Bytes(Kind)
            BVarChar(Value)
            Bytes(0)
        End Sub

        '## An ERROR (&HAA) or INFO (&HAB) token.
        Public Sub Message(ByVal Token As Integer, ByVal Number As Integer, ByVal Severity As Integer, ByVal Text As String)
            ' Every message names this fixed server rather than the host's own server name.
            Dim sServer As String = "STANDIN"
            Bytes(Token)
            Word(4 + 1 + 1 + 2 + Text.Length * 2 + 1 + sServer.Length * 2 + 1 + 4)
            Int(Number)
            Bytes(1, Severity)
            Word(Text.Length)
            Bytes(Encoding.Unicode.GetBytes(Text))
            BVarChar(sServer)
            Bytes(0)
            Int(1)
        End Sub

        '## COLMETADATA for nvarchar columns.
        Public Sub Columns(ByVal ParamArray Names() As String)
            Bytes(&H81)
            Word(Names.Length)
            For Each sName As String In Names
                Int(0)
                Bytes(1, 0, &HE7, &H40, &H1F, 9, 4, &HD0, 0, 0)
                BVarChar(sName)
            Next
        End Sub

        Public Sub Row(ByVal ParamArray Values() As String)
            Bytes(&HD1)
            For Each Value As String In Values
                Word(Value.Length * 2)
                Bytes(Encoding.Unicode.GetBytes(Value))
            Next
        End Sub

        Public Sub Done(ByVal Status As Integer, ByVal Count As Long)
            Bytes(&HFD)
            Word(Status)
            Word(0)
            Bytes(BitConverter.GetBytes(Count))
        End Sub

        Public Function ToArray() As Byte()
            Return Buffer.ToArray()
        End Function
    End Class
End Module
