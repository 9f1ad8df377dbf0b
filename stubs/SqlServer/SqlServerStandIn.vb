' Stand-in for Microsoft SQL Server, the program's host, which cannot be had here.
' A console program that speaks enough TDS 7.4 on a loopback port for System.Data.SqlClient:
' prelogin (no encryption), login checked against the login and password it was started with,
' SQL batches and sp_executesql calls with NVARCHAR parameters. It answers the two statements
' the program sends, from a data folder: each <name>.mdf there is a database, in FULL recovery
' when a <name>.ldf sits beside it and in SIMPLE recovery otherwise.
'   SELECT DATABASEPROPERTYEX(<db>, 'Recovery')       the recovery model, NULL for no such database
'   BACKUP DATABASE <db> TO DISK = <file> [WITH ... STATS = n]   copies the .mdf to <file>
'   BACKUP LOG <db> TO DISK = <file>                  copies the .ldf to <file>, refused for SIMPLE
' Anything else is refused with an error.
' Usage: SqlServerStandIn.exe <port> <login> <password> <data folder>
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

Module SqlServerStandIn
    Private Const TokenError As Byte = &HAA
    Private Const TokenInfo As Byte = &HAB
    Private Const DoneError As UShort = 2
    Private Const DoneCount As UShort = &H10
    Private expectedLogin As String
    Private expectedPassword As String
    Private dataFolder As String

    Sub Main(ByVal args As String())
        expectedLogin = args(1)
        expectedPassword = args(2)
        dataFolder = args(3)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on port " & args(0) & ", data in " & dataFolder)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    ' The reply to one request, sent as tabular-result packets.
    Private Class Reply
        Public ReadOnly Body As New IO.BinaryWriter(New IO.MemoryStream)
        Private ReadOnly stream As IO.Stream
        Private packetId As Byte = 1

        Public Sub New(ByVal stream As IO.Stream)
            Me.stream = stream
        End Sub

        Public Sub Send(ByVal last As Boolean)
            Dim data As Byte() = CType(Body.BaseStream, IO.MemoryStream).ToArray()
            Body.BaseStream.SetLength(0)
            Dim offset As Integer = 0
            Do
                Dim size As Integer = Math.Min(4000, data.Length - offset)
                Dim packet(size + 7) As Byte
                packet(0) = 4
                packet(1) = If(last AndAlso offset + size = data.Length, 1, 0)
                packet(2) = CByte((size + 8) >> 8)
                packet(3) = CByte((size + 8) And 255)
                packet(6) = packetId
                packetId = CByte((packetId + 1) Mod 256)
                Array.Copy(data, offset, packet, 8, size)
                stream.Write(packet, 0, packet.Length)
                offset += size
            Loop While offset < data.Length
        End Sub

        Public Sub Message(ByVal token As Byte, ByVal number As Integer, ByVal severity As Byte, ByVal text As String)
            Dim server As String = Environment.MachineName
            Body.Write(token)
            Body.Write(CUShort(4 + 1 + 1 + 2 + text.Length * 2 + 1 + server.Length * 2 + 1 + 4))
            Body.Write(number)
            Body.Write(CByte(1))
            Body.Write(severity)
            Body.Write(CUShort(text.Length))
            Body.Write(Encoding.Unicode.GetBytes(text))
            BVarChar(server)
            BVarChar("")
            Body.Write(1)
        End Sub

        Public Sub BVarChar(ByVal text As String)
            Body.Write(CByte(text.Length))
            Body.Write(Encoding.Unicode.GetBytes(text))
        End Sub

        Public Sub EnvChange(ByVal type As Byte, ByVal value As String)
            Body.Write(CByte(&HE3))
            Body.Write(CUShort(1 + 1 + value.Length * 2 + 1))
            Body.Write(type)
            BVarChar(value)
            Body.Write(CByte(0))
        End Sub

        Public Sub Done(ByVal status As UShort, ByVal rows As Long)
            Body.Write(CByte(&HFD))
            Body.Write(status)
            Body.Write(CUShort(0))
            Body.Write(rows)
        End Sub
    End Class

    Private Sub Serve(ByVal client As TcpClient)
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Do
                    Dim type As Byte
                    Dim data As Byte() = ReadMessage(stream, type)
                    If data Is Nothing Then Exit Do
                    Dim reply As New Reply(stream)
                    Select Case type
                        Case &H12
                            PreLogin(reply)
                        Case &H10
                            If Not LogIn(data, reply) Then
                                reply.Send(True)
                                Exit Do
                            End If
                        Case 1
                            Dim headers As Integer = BitConverter.ToInt32(data, 0)
                            Execute(Encoding.Unicode.GetString(data, headers, data.Length - headers), New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase), reply)
                        Case 3
                            Rpc(data, reply)
                        Case Else
                            ' An attention message (type 6, which SqlClient sends to cancel a
                            ' command or on a timeout) gets this error here, rather than the DONE
                            ' with the attention bit that SQL Server sends, so a cancelled command
                            ' does not end as SqlClient expects.
                            reply.Message(TokenError, 50000, 16, "The SQL Server stand-in does not support TDS messages of type " & type & ".")
                            reply.Done(DoneError, 0)
                    End Select
                    reply.Send(True)
                Loop
            End Using
        Catch ex As Exception
            Console.WriteLine("Connection ended: " & ex.Message)
        End Try
    End Sub

    Private Function ReadMessage(ByVal stream As IO.Stream, ByRef type As Byte) As Byte()
        Dim message As New IO.MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadExactly(stream, header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadExactly(stream, body) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadExactly(ByVal stream As IO.Stream, ByVal buffer As Byte()) As Boolean
        Dim offset As Integer = 0
        Do While offset < buffer.Length
            Dim count As Integer = stream.Read(buffer, offset, buffer.Length - offset)
            If count = 0 Then Return False
            offset += count
        Loop
        Return True
    End Function

    ' Options VERSION, ENCRYPTION (not supported), INSTOPT and MARS, then their values.
    Private Sub PreLogin(ByVal reply As Reply)
        reply.Body.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                     16, 0, 0, 0, 0, 0, 2, 0, 0})
    End Sub

    Private Function LogIn(ByVal data As Byte(), ByVal reply As Reply) As Boolean
        Dim user As String = Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, 40), BitConverter.ToUInt16(data, 42) * 2)
        Dim secret(BitConverter.ToUInt16(data, 46) * 2 - 1) As Byte
        Array.Copy(data, BitConverter.ToUInt16(data, 44), secret, 0, secret.Length)
        For i As Integer = 0 To secret.Length - 1
            Dim b As Integer = secret(i) Xor &HA5
            secret(i) = CByte(((b << 4) Or (b >> 4)) And 255)
        Next
        ' The login name is compared case-sensitively here, whereas SQL Server compares login
        ' names by the server collation, which is usually case-insensitive.
        If user <> expectedLogin OrElse Encoding.Unicode.GetString(secret) <> expectedPassword Then
            reply.Message(TokenError, 18456, 14, "Login failed for user '" & user & "'.")
            reply.Done(DoneError, 0)
            Return False
        End If
        ' Always reports master as the current database, ignoring any database named in the login,
        ' where SQL Server would switch to that database or refuse the login.
        reply.EnvChange(1, "master")
        reply.EnvChange(4, "4096")
        reply.Body.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
        Dim program As String = "SQL Server stand-in"
        reply.Body.Write(CByte(&HAD))
        reply.Body.Write(CUShort(1 + 4 + 1 + program.Length * 2 + 4))
        reply.Body.Write(New Byte() {1, &H74, 0, 0, 4})
        reply.BVarChar(program)
        reply.Body.Write(New Byte() {16, 0, 0, 0})
        reply.Done(0, 0)
        Return True
    End Function

    ' An sp_executesql call: the statement, the parameter list, then the parameters by name.
    Private Sub Rpc(ByVal data As Byte(), ByVal reply As Reply)
        Dim position As Integer = BitConverter.ToInt32(data, 0)
        Dim nameLength As Integer = BitConverter.ToUInt16(data, position)
        Dim procedure As String
        If nameLength = &HFFFF Then
            procedure = If(BitConverter.ToUInt16(data, position + 2) = 10, "sp_executesql", "procedure id " & BitConverter.ToUInt16(data, position + 2))
            position += 4
        Else
            procedure = Encoding.Unicode.GetString(data, position + 2, nameLength * 2)
            position += 2 + nameLength * 2
        End If
        position += 2
        Dim values As New List(Of String)
        Dim parameters As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Try
            Do While position < data.Length
                Dim name As String = Encoding.Unicode.GetString(data, position + 1, data(position) * 2)
                position += 1 + data(position) * 2 + 1
                Dim value As String = ReadValue(data, position)
                values.Add(value)
                If name <> "" Then parameters(name) = value
            Loop
        Catch ex As NotSupportedException
            reply.Message(TokenError, 50000, 16, ex.Message)
            reply.Done(DoneError, 0)
            Return
        End Try
        If procedure.ToLowerInvariant() <> "sp_executesql" OrElse values.Count = 0 Then
            reply.Message(TokenError, 2812, 16, "The SQL Server stand-in does not support the stored procedure '" & procedure & "'.")
            reply.Done(DoneError, 0)
        Else
            Execute(values(0), parameters, reply)
        End If
    End Sub

    ' One NVARCHAR parameter value.
    Private Function ReadValue(ByVal data As Byte(), ByRef position As Integer) As String
        If data(position) <> &HE7 OrElse BitConverter.ToUInt16(data, position + 1) = &HFFFF Then
            Throw New NotSupportedException("The SQL Server stand-in takes only NVARCHAR parameters up to 4000 characters.")
        End If
        Dim length As Integer = BitConverter.ToUInt16(data, position + 8)
        position += 10
        If length = &HFFFF Then Return Nothing
        position += length
        Return Encoding.Unicode.GetString(data, position - length, length)
    End Function

    ' A parameter, a quoted string, a bracketed or a plain name.
    Private Function Argument(ByVal token As String, ByVal parameters As Dictionary(Of String, String)) As String
        If token.StartsWith("@") Then Return If(parameters.ContainsKey(token), parameters(token), Nothing)
        If token.StartsWith("[") Then Return token.Substring(1, token.Length - 2)
        If token.EndsWith("'") Then Return token.Substring(token.IndexOf("'"c) + 1, token.Length - token.IndexOf("'"c) - 2).Replace("''", "'")
        Return token
    End Function

    Private Const NamePattern As String = "(@\w+|\[[^\]]+\]|N?'(?:[^']|'')*'|\w+)"

    Private Sub Execute(ByVal sql As String, ByVal parameters As Dictionary(Of String, String), ByVal reply As Reply)
        Dim recovery As Match = Regex.Match(sql, "^\s*SELECT\s+DATABASEPROPERTYEX\s*\(\s*" & NamePattern & "\s*,\s*N?'Recovery'\s*\)\s*;?\s*$", RegexOptions.IgnoreCase)
        Dim backupStatement As Match = Regex.Match(sql, "^\s*BACKUP\s+(DATABASE|LOG)\s+" & NamePattern & "\s+TO\s+DISK\s*=\s*" & NamePattern & "(?:\s+WITH\s+(.*?))?\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If recovery.Success Then
            Dim model As String = RecoveryModel(Argument(recovery.Groups(1).Value, parameters))
            ' The column is declared as NVARCHAR here, where SQL Server's DATABASEPROPERTYEX
            ' returns a sql_variant.
            reply.Body.Write(New Byte() {&H81, 1, 0, 0, 0, 0, 0, 1, 0, &HE7, 0, 1, 9, 4, &HD0, 0, &H34, 0})
            reply.Body.Write(CByte(&HD1))
            If model Is Nothing Then
                reply.Body.Write(CUShort(&HFFFF))
            Else
                reply.Body.Write(CUShort(model.Length * 2))
                reply.Body.Write(Encoding.Unicode.GetBytes(model))
            End If
            reply.Done(DoneCount, 1)
        ElseIf backupStatement.Success Then
            Dim stats As Match = Regex.Match(backupStatement.Groups(4).Value, "\bSTATS\s*(?:=\s*(\d+))?", RegexOptions.IgnoreCase)
            Backup(backupStatement.Groups(1).Value.ToUpperInvariant(), Argument(backupStatement.Groups(2).Value, parameters), Argument(backupStatement.Groups(3).Value, parameters),
                   If(Not stats.Success, 0, If(stats.Groups(1).Success, CInt(stats.Groups(1).Value), 10)), reply)
        Else
            reply.Message(TokenError, 50000, 16, "The SQL Server stand-in does not support this statement: " & sql)
            reply.Done(DoneError, 0)
        End If
    End Sub

    Private Function RecoveryModel(ByVal database As String) As String
        If database Is Nothing OrElse Not IO.File.Exists(IO.Path.Combine(dataFolder, database & ".mdf")) Then Return Nothing
        Return If(IO.File.Exists(IO.Path.Combine(dataFolder, database & ".ldf")), "FULL", "SIMPLE")
    End Function

    Private Sub Backup(ByVal kind As String, ByVal database As String, ByVal disk As String, ByVal stats As Integer, ByVal reply As Reply)
        Dim model As String = RecoveryModel(database)
        If model Is Nothing Then
            reply.Message(TokenError, 911, 16, "Database '" & database & "' does not exist. Make sure that the name is entered correctly.")
        ElseIf kind = "LOG" AndAlso model = "SIMPLE" Then
            reply.Message(TokenError, 4208, 16, "The statement BACKUP LOG is not allowed while the recovery model is SIMPLE. Use BACKUP DATABASE or change the recovery model using ALTER DATABASE.")
        Else
            Try
                Dim bytes As Byte() = IO.File.ReadAllBytes(IO.Path.Combine(dataFolder, database & If(kind = "LOG", ".ldf", ".mdf")))
                ' File.Create overwrites any file already at this path, whereas SQL Server by
                ' default (NOINIT) appends the new backup set to an existing backup file. Options
                ' in WITH other than STATS are ignored. A relative path is taken from this
                ' program's working folder, where SQL Server takes it from its default backup
                ' folder.
                Using target As IO.FileStream = IO.File.Create(disk)
                    Dim written As Integer = 0
                    For percent As Integer = stats To If(stats > 0, 100, -1) Step Math.Max(stats, 1)
                        Dim upTo As Integer = CInt(CLng(bytes.Length) * percent \ 100)
                        target.Write(bytes, written, upTo - written)
                        written = upTo
                        reply.Message(TokenInfo, 3211, 0, percent & " percent processed.")
                        reply.Send(False)
                    Next
                    target.Write(bytes, written, bytes.Length - written)
                End Using
                reply.Message(TokenInfo, 3014, 0, "BACKUP " & kind & " successfully processed " & (bytes.Length + 8191) \ 8192 & " pages.")
                reply.Done(0, 0)
                Return
            Catch ex As Exception
                reply.Message(TokenError, 3201, 16, "Cannot open backup device '" & disk & "'. " & ex.Message)
            End Try
        End If
        reply.Message(TokenError, 3013, 16, "BACKUP " & kind & " is terminating abnormally.")
        reply.Done(DoneError, 0)
    End Sub
End Module
