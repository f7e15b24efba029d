' Stand-in for SQL Server, for this machine only: listens on localhost (port 1433, or the second
' argument) and speaks as much TDS as System.Data.SqlClient under Mono uses for the installer:
' pre-login without encryption, a login with integrated security (any Kerberos token is accepted
' as a plain sign-in), "use" from ChangeDatabase, and SQL batches. Each database is a SQLite file
' in the folder given as the first argument; CREATE DATABASE makes one, script statements are
' run by SQLite, and sp_grantlogin, sp_grantdbaccess and sp_addrolemember are recorded in tables
' of the database the connection is in. What it cannot carry out goes back as a SQL error.
Module SqlServer
    Private Folder As String

    Sub Main(ByVal args As String())
        Folder = Path.GetFullPath(If(args.Length > 0, args(0), "data"))
        Directory.CreateDirectory(Folder)
        Using master As New SqliteConnection("Data Source=" & DbFile("master"))
            master.Open()
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, If(args.Length > 1, CInt(args(1)), 1433))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening, databases in " & Folder)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Threading.Thread(Sub() Serve(client))
            t.Start()
        Loop
    End Sub

    Private Function DbFile(ByVal name As String) As String
        Return Path.Combine(Folder, name & ".db")
    End Function

    Private Class SqlError
        Inherits Exception
        Public Number As Integer
        Public Sub New(ByVal number As Integer, ByVal message As String)
            MyBase.New(message)
            Me.Number = number
        End Sub
    End Class

    ' One connection: reads whole messages (packets up to the end-of-message bit) and answers each.
    Private Sub Serve(ByVal client As TcpClient)
        Dim database = "master"
        Try
            Using client
                Dim stream = client.GetStream()
                Do
                    Dim type As Integer, status As Integer
                    Dim body As New MemoryStream
                    Do
                        Dim header = ReadExactly(stream, 8)
                        If header Is Nothing Then Return
                        type = header(0)
                        status = header(1)
                        body.Write(ReadExactly(stream, header(2) * 256 + header(3) - 8))
                    Loop Until (status And 1) = 1
                    Dim data = body.ToArray()
                    Dim reply As New MemoryStream
                    Select Case type
                        Case 18 ' pre-login: version 10.0, encryption not supported
                            reply.Write({0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 255, 10, 0, 0, 0, 0, 0, 2})
                        Case 16 ' login
                            ' Every connection starts in master whatever database the login record
                            ' asks for; SQL Server would open the requested database and name it
                            ' in this change.
                            EnvChange(reply, database, "")
                            Dim prog = Encoding.Unicode.GetBytes("SQL Server stand-in")
                            reply.WriteByte(&HAD)
                            WriteUShort(reply, 10 + prog.Length)
                            reply.Write({1, &H74, 0, 0, 4, CByte(prog.Length \ 2)})
                            reply.Write(prog)
                            reply.Write({10, 0, 0, 0})
                            Done(reply, 0, 0)
                        Case 1 ' SQL batch, after its headers
                            If (status And 8) = 8 Then database = "master"
                            Dim headers = BitConverter.ToInt32(data, 0)
                            Dim sql = Encoding.Unicode.GetString(data, headers, data.Length - headers)
                            Try
                                Dim before = database
                                Dim count = Execute(sql, database)
                                If database <> before Then EnvChange(reply, database, before)
                                Done(reply, &H10, count)
                            Catch ex As Exception
                                Dim number = If(TypeOf ex Is SqlError, CType(ex, SqlError).Number, 50000)
                                ErrorToken(reply, number, ex.Message)
                                Done(reply, 2, 0)
                            End Try
                        ' Other messages, such as RPC requests or attentions, are read and dropped
                        ' with no reply, so a client waiting for one blocks; SQL Server answers
                        ' both.
                        Case Else
                            Continue Do
                    End Select
                    Send(stream, reply.ToArray())
                Loop
            End Using
        Catch ex As IOException
        End Try
    End Sub

    Private Function ReadExactly(ByVal stream As Stream, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done = 0
        While done < count
            Dim n = stream.Read(buffer, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    Private Sub Send(ByVal stream As Stream, ByVal data As Byte())
        Dim offset = 0
        Do
            Dim size = Math.Min(4088, data.Length - offset)
            Dim last = offset + size = data.Length
            stream.Write({4, If(last, 1, 0), CByte((size + 8) \ 256), CByte((size + 8) Mod 256), 0, 0, 1, 0})
            stream.Write(data, offset, size)
            offset += size
        Loop Until offset = data.Length
    End Sub

    Private Sub WriteUShort(ByVal s As Stream, ByVal value As Integer)
        s.Write(BitConverter.GetBytes(CUShort(value)))
    End Sub

    Private Sub WriteBVarChar(ByVal s As Stream, ByVal text As String)
        s.WriteByte(CByte(text.Length))
        s.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Sub EnvChange(ByVal s As Stream, ByVal newDatabase As String, ByVal oldDatabase As String)
        s.WriteByte(&HE3)
        WriteUShort(s, 3 + 2 * (newDatabase.Length + oldDatabase.Length))
        s.WriteByte(1)
        WriteBVarChar(s, newDatabase)
        WriteBVarChar(s, oldDatabase)
    End Sub

    Private Sub ErrorToken(ByVal s As Stream, ByVal number As Integer, ByVal message As String)
        Dim server = Environment.MachineName
        s.WriteByte(&HAA)
        WriteUShort(s, 4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * server.Length + 1 + 4)
        s.Write(BitConverter.GetBytes(number))
        s.Write({1, 16})
        WriteUShort(s, message.Length)
        s.Write(Encoding.Unicode.GetBytes(message))
        WriteBVarChar(s, server)
        WriteBVarChar(s, "")
        s.Write(BitConverter.GetBytes(1))
    End Sub

    Private Sub Done(ByVal s As Stream, ByVal status As Integer, ByVal count As Long)
        s.WriteByte(&HFD)
        WriteUShort(s, status)
        WriteUShort(s, 0)
        s.Write(BitConverter.GetBytes(count))
    End Sub

    ' The bracketed name in a batch that is just "<command> [name]", or Nothing.
    Private Function NameAfter(ByVal command As String, ByVal sql As String) As String
        ' Only a bracketed name matches, so an unbracketed use master goes on to SQLite and fails
        ' there, though SQL Server accepts it.
        Dim m = Regex.Match(sql, "^\s*" & command & "\s+\[((?:[^\]]|\]\])+)\]\s*;?\s*$", RegexOptions.IgnoreCase)
        Return If(m.Success, m.Groups(1).Value.Replace("]]", "]"), Nothing)
    End Function

    ' Runs one batch in the given database; "use" changes it. Returns the rows affected.
    Private Function Execute(ByVal sql As String, ByRef database As String) As Integer
        Dim name = NameAfter("use", sql)
        If name IsNot Nothing Then
            If Not File.Exists(DbFile(name)) Then Throw New SqlError(911, "Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
            database = name
            Return 0
        End If
        name = NameAfter("CREATE\s+DATABASE", sql)
        If name IsNot Nothing Then
            If File.Exists(DbFile(name)) Then Throw New SqlError(1801, "Database '" & name & "' already exists. Choose a different database name.")
            Using created As New SqliteConnection("Data Source=" & DbFile(name))
                created.Open()
            End Using
            Return 0
        End If
        Using db As New SqliteConnection("Data Source=" & DbFile(database))
            db.Open()
            ' A batch with EXEC anywhere in it is parsed only as DECLARE, SELECT @v = and EXEC
            ' statements, whereas SQL Server runs any T-SQL alongside them.
            If Regex.IsMatch(sql, "\bEXEC(UTE)?\b", RegexOptions.IgnoreCase) Then Return RunProcedures(sql, db)
            Try
                Using command As New SqliteCommand(sql, db)
                    Return Math.Max(command.ExecuteNonQuery(), 0)
                End Using
            Catch ex As SqliteException
                Throw New SqlError(50000, ex.Message)
            End Try
        End Using
    End Function

    ' The grant batches: DECLARE @v type, SELECT @v = 'text', EXEC sp_name arguments.
    Private Function RunProcedures(ByVal sql As String, ByVal db As SqliteConnection) As Integer
        Const Literal = "N?'(?:[^']|'')*'|@\w+"
        Dim statement As New Regex("\G\s*(?:DECLARE\s+@\w+\s+\w+|SELECT\s+(?<var>@\w+)\s*=\s*(?<value>" & Literal & ")|EXEC(?:UTE)?\s+(?<proc>\w+)(?:\s+(?<arg>" & Literal & ")(?:\s*,\s*(?<arg>" & Literal & "))*)?)\s*;?", RegexOptions.IgnoreCase)
        Dim variables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim position = 0
        Dim length = sql.TrimEnd().Length
        While position < length
            Dim m = statement.Match(sql, position)
            If Not m.Success OrElse m.Length = 0 Then Throw New SqlError(102, "Incorrect syntax near '" & sql.Substring(position).Trim() & "'.")
            position = m.Index + m.Length
            Dim args = m.Groups("arg").Captures.Select(Function(c) Value(c.Value, variables)).ToList()
            If m.Groups("var").Success Then
                variables(m.Groups("var").Value) = Value(m.Groups("value").Value, variables)
            ElseIf m.Groups("proc").Success Then
                RunProcedure(m.Groups("proc").Value.ToLowerInvariant(), args, db)
            End If
        End While
        Return 0
    End Function

    Private Function Value(ByVal token As String, ByVal variables As Dictionary(Of String, String)) As String
        If token.StartsWith("@") Then
            If Not variables.ContainsKey(token) Then Throw New SqlError(137, "Must declare the scalar variable """ & token & """.")
            Return variables(token)
        End If
        Return token.Substring(token.IndexOf("'"c) + 1).TrimEnd("'"c).Replace("''", "'")
    End Function

    Private Sub RunProcedure(ByVal name As String, ByVal args As List(Of String), ByVal db As SqliteConnection)
        Dim sql As String
        Select Case name
            Case "sp_grantlogin"
                ' Any name is recorded; SQL Server's sp_grantlogin fails when the Windows account
                ' cannot be found.
                sql = "CREATE TABLE IF NOT EXISTS syslogins (name TEXT PRIMARY KEY); INSERT OR IGNORE INTO syslogins VALUES ($a)"
            Case "sp_grantdbaccess"
                sql = "CREATE TABLE IF NOT EXISTS sysusers (name TEXT PRIMARY KEY); INSERT INTO sysusers VALUES ($a)"
            Case "sp_addrolemember"
                sql = "CREATE TABLE IF NOT EXISTS sysusers (name TEXT PRIMARY KEY); " & _
                    "CREATE TABLE IF NOT EXISTS sysrolemembers (role TEXT, member TEXT REFERENCES sysusers (name), PRIMARY KEY (role, member)); " & _
                    "PRAGMA foreign_keys = ON; INSERT OR IGNORE INTO sysrolemembers VALUES ($a, $b)"
            Case Else
                Throw New SqlError(2812, "Could not find stored procedure '" & name & "'.")
        End Select
        ' sp_grantdbaccess takes exactly one argument here, while SQL Server's also accepts a name
        ' to use in the database; the role given to sp_addrolemember is never checked.
        If args.Count <> If(name = "sp_addrolemember", 2, 1) Then Throw New SqlError(201, "Procedure '" & name & "' expects other parameters.")
        Try
            Using command As New SqliteCommand(sql, db)
                command.Parameters.AddWithValue("$a", args(0))
                If args.Count > 1 Then command.Parameters.AddWithValue("$b", args(1))
                command.ExecuteNonQuery()
            End Using
        Catch ex As SqliteException When ex.SqliteErrorCode = 19
            If name = "sp_grantdbaccess" Then Throw New SqlError(15023, "User, group, or role '" & args(0) & "' already exists in the current database.")
            Throw New SqlError(15410, "User or role '" & args(1) & "' does not exist in this database.")
        End Try
    End Sub
End Module
