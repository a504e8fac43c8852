' Stand-in for SQL Server, which can't be had here: loads a T-SQL script (batches split by GO) into an
' in-memory SQLite database, keeping each CREATE PROCEDURE by its name, and answers SqlClient on
' 127.0.0.1:1433 with just enough TDS: prelogin, login, SQL batches and RPCs (sp_executesql or a procedure).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Module Server
    ReadOnly Db As New SqliteConnection("Data Source=:memory:")
    ReadOnly Procedures As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    Sub Main(args As String())
        Db.Open()
        For Each batch In Regex.Split(File.ReadAllText(args(0)), "^\s*GO\s*$", RegexOptions.Multiline)
            Dim m = Regex.Match(batch, "^\s*CREATE\s+PROC(?:EDURE)?\s+(\S+).*?\bAS\b(.*)", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            If m.Success Then
                Procedures(m.Groups(1).Value) = m.Groups(2).Value
            ElseIf batch.Trim() <> "" Then
                Call New SqliteCommand(batch, Db).ExecuteNonQuery()
            End If
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Call New Threading.Thread(Sub() Serve(client.GetStream())).Start()
        Loop
    End Sub

    ''' <summary>Answers one connection's messages until it closes.</summary>
    Sub Serve(s As NetworkStream)
        Dim r As New BinaryReader(s)
        Try
            Do
                Dim type = 0, msg As New MemoryStream
                Do
                    Dim h = r.ReadBytes(8)
                    If h.Length < 8 Then Throw New EndOfStreamException
                    Dim length = h(2) * 256 + h(3) - 8
                    type = h(0)
                    msg.Write(r.ReadBytes(length), 0, length)
                    If (h(1) And 1) = 1 Then Exit Do
                Loop
                Dim reply As New MemoryStream, w As New BinaryWriter(reply, Encoding.Unicode)
                msg.Position = 0
                Select Case type
                    Case 18 ' PRELOGIN: version, and ENCRYPTION 2 (not supported)
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
                    ' Any login is accepted without reading the LOGIN7 packet, unlike SQL Server,
                    ' which checks the user and password before it acknowledges the login.
                    Case 16 ' LOGIN7: collation, LOGINACK, DONE
                        w.Write(New Byte() {&HE3, 8, 0, 7, 5}) : w.Write(Collation) : w.Write(CByte(0))
                        w.Write(New Byte() {&HAD, 10, 0, 1, &H74, 0, 0, 4, 0, 0, 0, 0, 0})
                        Done(w, &HFD, 0, 0)
                    Case 1, 3
                        Dim q As New BinaryReader(msg, Encoding.Unicode)
                        q.ReadBytes(q.ReadInt32() - 4)
                        If type = 1 Then
                            Run(Encoding.Unicode.GetString(q.ReadBytes(msg.Length - msg.Position)), Nothing, w, &HFD)
                            Done(w, &HFD, 0, 0)
                        Else
                            Dim n = q.ReadUInt16(), sql As String = Nothing
                            ' An unknown procedure name throws here and ends the connection,
                            ' whereas SQL Server answers with an error message and keeps the
                            ' connection open.
                            If n = &HFFFF Then q.ReadUInt16() Else sql = Procedures(New String(q.ReadChars(n)))
                            q.ReadUInt16()
                            Dim values As New List(Of KeyValuePair(Of String, Object))
                            While msg.Position < msg.Length
                                Dim name = New String(q.ReadChars(q.ReadByte()))
                                q.ReadBytes(9) ' status, NVARCHAR type, max length, collation
                                Dim length = q.ReadUInt16()
                                values.Add(New KeyValuePair(Of String, Object)(name, If(length = &HFFFF, DBNull.Value, Encoding.Unicode.GetString(q.ReadBytes(length)))))
                            End While
                            If n = &HFFFF Then sql = values(0).Value : values.RemoveRange(0, 2)
                            If Run(sql, values, w, &HFF) Then w.Write(CByte(&H79)) : w.Write(0)
                            Done(w, &HFE, 0, 0)
                        End If
                End Select
                Dim bytes = reply.ToArray()
                For i = 0 To bytes.Length - 1 Step 4088
                    Dim size = Math.Min(4088, bytes.Length - i)
                    s.Write(New Byte() {4, If(i + size = bytes.Length, 1, 0), (size + 8) >> 8, (size + 8) And 255, 0, 0, 1, 0}, 0, 8)
                    s.Write(bytes, i, size)
                Next
            Loop
        Catch e As Exception ' the connection ends with its first unexpected message
            s.Close()
        End Try
    End Sub

    Sub Done(w As BinaryWriter, token As Byte, status As Short, count As Long)
        w.Write(token) : w.Write(status) : w.Write(CShort(0)) : w.Write(count)
    End Sub

    ''' <summary>Runs the SQL with its parameters and writes each result set, or the error. False on error.</summary>
    Function Run(sql As String, values As List(Of KeyValuePair(Of String, Object)), w As BinaryWriter, doneToken As Byte) As Boolean
        SyncLock Db
            Dim cmd As New SqliteCommand(sql, Db)
            If values IsNot Nothing Then
                For Each v In values
                    cmd.Parameters.AddWithValue(v.Key, v.Value)
                Next
            End If
            Try
                Using rd = cmd.ExecuteReader()
                    Do
                        If rd.FieldCount = 0 Then Continue Do
                        Dim kinds(rd.FieldCount - 1) As Byte, rows = 0L
                        w.Write(CByte(&H81)) : w.Write(CShort(rd.FieldCount))
                        For i = 0 To rd.FieldCount - 1
                            Select Case Type.GetTypeCode(rd.GetFieldType(i))
                                ' Every integer or boolean column is sent as an 8-byte integer and
                                ' every decimal as a float, unlike SQL Server, which reports each
                                ' column with its declared type.
                                Case TypeCode.Byte, TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Boolean : kinds(i) = &H26
                                Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : kinds(i) = &H6D
                                Case Else : kinds(i) = &HE7
                            End Select
                            w.Write(0) : w.Write(CShort(1)) : w.Write(kinds(i))
                            If kinds(i) = &HE7 Then w.Write(CShort(8000)) : w.Write(Collation) Else w.Write(CByte(8))
                            w.Write(CByte(rd.GetName(i).Length)) : w.Write(rd.GetName(i).ToCharArray())
                        Next
                        While rd.Read()
                            rows += 1
                            w.Write(CByte(&HD1))
                            For i = 0 To rd.FieldCount - 1
                                If rd.IsDBNull(i) Then
                                    If kinds(i) = &HE7 Then w.Write(CShort(-1)) Else w.Write(CByte(0))
                                ElseIf kinds(i) = &H26 Then
                                    w.Write(CByte(8)) : w.Write(Convert.ToInt64(rd(i)))
                                ElseIf kinds(i) = &H6D Then
                                    w.Write(CByte(8)) : w.Write(Convert.ToDouble(rd(i)))
                                Else
                                    Dim text = Convert.ToString(rd(i))
                                    w.Write(CShort(text.Length * 2)) : w.Write(text.ToCharArray())
                                End If
                            Next
                        End While
                        Done(w, doneToken, &H11, rows)
                    Loop While rd.NextResult()
                End Using
                Return True
            Catch e As SqliteException
                Dim message = e.Message
                w.Write(CByte(&HAA)) : w.Write(CShort(14 + message.Length * 2))
                ' Every error carries number 50000 and severity 16, unlike SQL Server, which sends
                ' the number and severity of the error that actually occurred.
                w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
                w.Write(CShort(message.Length)) : w.Write(message.ToCharArray())
                w.Write(0S) : w.Write(1)
                Done(w, doneToken, 2, 0)
                Return False
            End Try
        End SyncLock
    End Function
End Module
