' Stand-in for Microsoft SQL Server: the TDS side (packets, pre-login, login, tokens, requests, attention).
Imports System.Collections.Generic
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Speaks the part of TDS that SqlClient needs for SQL logins, batches, sp_executesql and basic
''' transactions; requests it does not serve are answered with error 50000 rather than handled as
''' SQL Server would.
''' </summary>
Public Class Column
    Public Name As String
    Public Kind As String ' bit, int, bigint, float, nvarchar
    Public Max As Boolean ' nvarchar(max), sent as PLP
End Class

Public Class CancelledException
    Inherits Exception
End Class

' Collects reply tokens and sends them in packets of at most PacketSize bytes. With no stream
' (setup scripts), messages are written to the console instead.
Public Class Reply
    Private ReadOnly Net As Stream
    Private Buf As New MemoryStream
    Private PacketId As Byte = 1
    Public PacketSize As Integer = 4096
    Public InProc As Boolean
    Public IsCancelled As Func(Of Boolean) = Function() False
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Sub New(net As Stream)
        Me.Net = net
    End Sub

    Private Class Tok
        Public S As New MemoryStream
        Sub B(v As Integer)
            S.WriteByte(CByte(v And &HFF))
        End Sub
        Sub U16(v As Integer)
            B(v) : B(v >> 8)
        End Sub
        Sub U32(v As Long)
            U16(CInt(v And &HFFFF)) : U16(CInt((v >> 16) And &HFFFF))
        End Sub
        Sub U64(v As Long)
            Bytes(BitConverter.GetBytes(v))
        End Sub
        Sub Bytes(b As Byte())
            S.Write(b, 0, b.Length)
        End Sub
        Sub BVarchar(t As String)
            B(t.Length) : Bytes(Encoding.Unicode.GetBytes(t))
        End Sub
        Sub UsVarchar(t As String)
            U16(t.Length) : Bytes(Encoding.Unicode.GetBytes(t))
        End Sub
        ' A token with a 2-byte length after its type byte.
        Function WithLength(type As Integer) As Byte()
            Dim body = S.ToArray()
            Dim r(body.Length + 2) As Byte
            r(0) = CByte(type) : r(1) = CByte(body.Length And &HFF) : r(2) = CByte(body.Length >> 8)
            Array.Copy(body, 0, r, 3, body.Length)
            Return r
        End Function
    End Class

    Private Sub Add(token As Byte())
        If Net Is Nothing Then Return
        Dim max = PacketSize - 8
        If Buf.Length > 0 AndAlso Buf.Length + token.Length > max Then Send(False)
        Dim pos = 0
        While token.Length - pos > max
            Buf.Write(token, pos, max) : pos += max
            Send(False)
        End While
        Buf.Write(token, pos, token.Length - pos)
    End Sub

    Private Sub Send(final As Boolean)
        Dim data = Buf.ToArray()
        Buf = New MemoryStream
        Dim p(data.Length + 7) As Byte
        p(0) = 4 : p(1) = If(final, CByte(1), CByte(0))
        p(2) = CByte((data.Length + 8) >> 8) : p(3) = CByte((data.Length + 8) And &HFF)
        p(4) = 0 : p(5) = &H34 : p(6) = PacketId : p(7) = 0
        PacketId = CByte((PacketId + 1) Mod 256)
        Array.Copy(data, 0, p, 8, data.Length)
        Net.Write(p, 0, p.Length)
        Net.Flush()
    End Sub

    ' Sends what is collected; final marks the end of the message.
    Public Sub Flush(final As Boolean)
        If Net Is Nothing Then Return
        If Buf.Length > 0 OrElse final Then Send(final)
    End Sub

    Public Sub Discard()
        Buf = New MemoryStream
    End Sub

    Public Sub Message(isError As Boolean, number As Integer, cls As Integer, text As String, Optional state As Integer = 1)
        If Net Is Nothing Then
            If isError Then Console.Error.WriteLine("Msg " & number & ", Level " & cls & ": " & text) Else Console.Error.WriteLine(text)
            Return
        End If
        Dim t As New Tok
        t.U32(number) : t.B(state) : t.B(cls) : t.UsVarchar(text)
        t.BVarchar("SQLSTANDIN") : t.BVarchar("") : t.U32(1)
        Add(t.WithLength(If(isError, &HAA, &HAB)))
    End Sub

    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        Dim t As New Tok
        t.B(type) : t.BVarchar(newValue) : t.BVarchar(oldValue)
        Add(t.WithLength(&HE3))
    End Sub

    Public Sub EnvChangeBytes(type As Integer, newValue As Byte(), oldValue As Byte())
        Dim t As New Tok
        t.B(type) : t.B(newValue.Length) : t.Bytes(newValue) : t.B(oldValue.Length) : t.Bytes(oldValue)
        Add(t.WithLength(&HE3))
    End Sub

    Public Sub LoginAck()
        Dim t As New Tok
        ' The acknowledged TDS and server version bytes are fixed, whatever version the client
        ' asked for.
        t.B(1) : t.Bytes({&H74, 0, 0, 4}) : t.BVarchar("Microsoft SQL Server") : t.Bytes({&HF, 0, 7, &HD0})
        Add(t.WithLength(&HAD))
    End Sub

    ' DONE (or DONEINPROC inside an RPC): status 1 more, 2 error, &H10 count, &H20 attention.
    Public Sub Done(status As Integer, curCmd As Integer, count As Long, Optional type As Integer = 0)
        Dim t As New Tok
        t.B(If(type <> 0, type, If(InProc, &HFF, &HFD))) : t.U16(status) : t.U16(curCmd) : t.U64(count)
        Add(t.S.ToArray())
    End Sub

    Public Sub ReturnStatus(value As Integer)
        Dim t As New Tok
        t.B(&H79) : t.U32(value)
        Add(t.S.ToArray())
    End Sub

    Public Sub Results(cols As List(Of Column), rows As List(Of Object()))
        If Net Is Nothing Then Return
        Dim t As New Tok
        t.B(&H81) : t.U16(cols.Count)
        For Each c In cols
            t.U32(0) : t.U16(1)
            Select Case c.Kind
                Case "bit" : t.Bytes({&H68, 1})
                Case "int" : t.Bytes({&H26, 4})
                Case "bigint" : t.Bytes({&H26, 8})
                Case "float" : t.Bytes({&H6D, 8})
                Case Else
                    ' Every string column goes out as nvarchar with one fixed collation and a
                    ' declared length of 8000 bytes or max, whatever the table declared.
                    t.B(&HE7) : t.U16(If(c.Max, &HFFFF, 8000)) : t.Bytes(Collation)
            End Select
            t.BVarchar(c.Name)
        Next
        Add(t.S.ToArray())
        For Each row In rows
            t = New Tok
            t.B(&HD1)
            For i = 0 To cols.Count - 1
                Dim v = row(i)
                Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
                Select Case cols(i).Kind
                    Case "bit"
                        If isNull Then t.B(0) Else t.B(1) : t.B(If(CBool(v), 1, 0))
                    Case "int"
                        If isNull Then t.B(0) Else t.B(4) : t.U32(CInt(v))
                    Case "bigint"
                        If isNull Then t.B(0) Else t.B(8) : t.U64(CLng(v))
                    Case "float"
                        If isNull Then t.B(0) Else t.B(8) : t.Bytes(BitConverter.GetBytes(CDbl(v)))
                    Case Else
                        Dim b = If(isNull, Nothing, Encoding.Unicode.GetBytes(CStr(v)))
                        If cols(i).Max Then
                            If isNull Then
                                t.U64(-1)
                            Else
                                t.U64(b.Length)
                                If b.Length > 0 Then t.U32(b.Length) : t.Bytes(b)
                                t.U32(0)
                            End If
                        ElseIf isNull Then
                            t.U16(&HFFFF)
                        Else
                            t.U16(b.Length) : t.Bytes(b)
                        End If
                End Select
            Next
            Add(t.S.ToArray())
        Next
    End Sub
End Class

' One client connection: a reader thread collects messages (and ATTENTION), the session thread answers.
Public Class Session
    Private ReadOnly Client As TcpClient
    Private ReadOnly Net As NetworkStream
    Private ReadOnly Out As Reply
    Private Eng As Engine
    Private ReadOnly Gate As New Object
    Private ReadOnly Pending As New Queue(Of Msg)
    Private Closed As Boolean
    Private Seq, AttnSeq, AckedSeq, DoneSeq, CurSeq As Integer
    Private Shared NextDescriptor As Long

    Private Class Msg
        Public Type, Status, Seq As Integer
        Public Data As Byte()
    End Class

    Public Sub New(client As TcpClient)
        Me.Client = client
        Net = client.GetStream()
        Out = New Reply(Net)
        Out.IsCancelled = AddressOf Cancelled
    End Sub

    Public Sub Start()
        Dim reader As New Thread(AddressOf ReadLoop) With {.IsBackground = True}
        reader.Start()
        Dim worker As New Thread(AddressOf Run) With {.IsBackground = True}
        worker.Start()
    End Sub

    Private Function ReadFully(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim got = 0
        While got < n
            Dim r = Net.Read(b, got, n - got)
            If r <= 0 Then Return Nothing
            got += r
        End While
        Return b
    End Function

    Private Sub ReadLoop()
        Dim data As New MemoryStream
        Dim status = 0
        Try
            Do
                Dim h = ReadFully(8)
                If h Is Nothing Then Exit Do
                Dim len = h(2) * 256 + h(3)
                Dim body = If(len > 8, ReadFully(len - 8), New Byte() {})
                If body Is Nothing Then Exit Do
                If h(0) = 6 Then
                    SyncLock Gate
                        AttnSeq = Seq
                        Monitor.PulseAll(Gate)
                    End SyncLock
                    Continue Do
                End If
                data.Write(body, 0, body.Length)
                status = status Or h(1)
                If (h(1) And 1) = 0 Then Continue Do
                SyncLock Gate
                    Seq += 1
                    Pending.Enqueue(New Msg With {.Type = h(0), .Status = status, .Data = data.ToArray(), .Seq = Seq})
                    Monitor.PulseAll(Gate)
                End SyncLock
                data = New MemoryStream
                status = 0
            Loop
        Catch ex As Exception
        End Try
        SyncLock Gate
            Closed = True
            Monitor.PulseAll(Gate)
        End SyncLock
    End Sub

    Private Function Cancelled() As Boolean
        SyncLock Gate
            Return AttnSeq >= CurSeq AndAlso AttnSeq > AckedSeq
        End SyncLock
    End Function

    Private Sub Ack()
        SyncLock Gate
            AckedSeq = AttnSeq
        End SyncLock
        Out.Discard()
        Out.InProc = False
        Out.Done(&H20, 0, 0)
        Out.Flush(True)
    End Sub

    Private Sub Run()
        Try
            Do
                Dim m As Msg = Nothing
                Dim ackOnly = False
                SyncLock Gate
                    While Pending.Count = 0 AndAlso Not Closed AndAlso Not (AttnSeq > AckedSeq AndAlso AttnSeq <= DoneSeq)
                        Monitor.Wait(Gate)
                    End While
                    If AttnSeq > AckedSeq AndAlso AttnSeq <= DoneSeq Then
                        ackOnly = True
                    ElseIf Pending.Count > 0 Then
                        m = Pending.Dequeue()
                        CurSeq = m.Seq
                    Else
                        Exit Do
                    End If
                End SyncLock
                If ackOnly Then
                    Ack()
                    Continue Do
                End If
                Try
                    If Not Handle(m) Then Exit Do
                Catch ex As CancelledException
                    Ack()
                End Try
                SyncLock Gate
                    DoneSeq = m.Seq
                End SyncLock
            Loop
        Catch ex As Exception
            If Not TypeOf ex Is IOException AndAlso Not TypeOf ex Is ObjectDisposedException Then Console.Error.WriteLine(ex.ToString())
        End Try
        If Eng IsNot Nothing Then Eng.Close()
        Client.Close()
    End Sub

    ' Answers one message; False ends the connection.
    Private Function Handle(m As Msg) As Boolean
        Dim d = m.Data
        If m.Type = &H12 Then
            ' The pre-login reply is the same bytes whatever the client sent, so none of its
            ' options are negotiated.
            Net.Write({4, 1, 0, 15, 0, 0, 1, 0, 1, 0, 6, 0, 1, &HFF, 2}, 0, 15)
            Return True
        End If
        If m.Type = &H10 Then Return Login(d)
        If Eng Is Nothing Then Return False
        If (m.Status And &H8) <> 0 Then Eng.Reset()
        Dim pos = BitConverter.ToInt32(d, 0) ' skip ALL_HEADERS
        Select Case m.Type
            Case 1
                Eng.RunBatch(Encoding.Unicode.GetString(d, pos, d.Length - pos), Nothing, Out)
            Case 3
                Rpc(d, pos)
            Case 14
                Dim req = BitConverter.ToUInt16(d, pos)
                Dim ok = False
                Select Case req
                    ' Only begin, commit and rollback transaction requests are served; save points
                    ' and other requests get error 50000.
                    Case 5 : ok = Eng.BeginTran(Out)
                    Case 7 : ok = Eng.CommitTran(Out)
                    Case 8 : ok = Eng.RollbackTran(Out)
                    Case Else : Out.Message(True, 50000, 16, "Not supported by the stand-in: transaction request " & req)
                End Select
                Out.Done(If(ok, 0, 2), 0, 0)
            Case Else
                Out.Message(True, 50000, 16, "Not supported by the stand-in: TDS message type " & m.Type)
                Out.Done(2, 0, 0)
        End Select
        Out.Flush(True)
        Return True
    End Function

    Private Function Login(d As Byte()) As Boolean
        Dim field = Function(at As Integer) Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, at), 2 * BitConverter.ToUInt16(d, at + 2))
        Dim user = field(40)
        Dim pwBytes = Encoding.Unicode.GetBytes(field(44))
        For i = 0 To pwBytes.Length - 1
            Dim b = pwBytes(i) Xor &HA5
            pwBytes(i) = CByte(((b And &HF) << 4) Or (b >> 4))
        Next
        Dim password = Encoding.Unicode.GetString(pwBytes)
        Dim database = field(68)
        ' Integrated (Windows) logins are always refused, and only the single account from the
        ' command line is accepted, its name compared without case.
        Dim integrated = (d(25) And &H80) <> 0
        Dim size = BitConverter.ToInt32(d, 8)
        If size >= 512 AndAlso size <= 32767 Then Out.PacketSize = size
        If database = "" Then database = "master"
        If integrated OrElse Not String.Equals(user, Program.Login, StringComparison.OrdinalIgnoreCase) OrElse password <> Program.Password Then
            Out.Message(True, 18456, 14, "Login failed for user '" & user & "'.")
            Out.Done(2, 0, 0)
            Out.Flush(True)
            Return False
        End If
        Dim found = Engine.FindDatabase(database)
        If found Is Nothing Then
            Out.Message(True, 4060, 11, "Cannot open database """ & database & """ requested by the login. The login failed.")
            Out.Message(True, 18456, 14, "Login failed for user '" & user & "'.")
            Out.Done(2, 0, 0)
            Out.Flush(True)
            Return False
        End If
        Eng = New Engine(found)
        Out.EnvChange(1, found, "master")
        Out.EnvChangeBytes(7, {&H9, &H4, &HD0, &H0, &H34}, {})
        Out.EnvChange(2, "us_english", "")
        Out.LoginAck()
        Out.EnvChange(4, Out.PacketSize.ToString(), "4096")
        Out.Done(0, 0, 0)
        Out.Flush(True)
        Return True
    End Function

    Public Shared Function NewDescriptor() As Byte()
        Return BitConverter.GetBytes(Interlocked.Increment(NextDescriptor))
    End Function

    ' sp_executesql: statement, declarations, then the named parameter values.
    Private Sub Rpc(d As Byte(), pos As Integer)
        Dim nameLen = BitConverter.ToUInt16(d, pos)
        ' Only sp_executesql called by its procedure id is served; a named procedure or any other
        ' id gets error 50000, so stored procedures cannot be called by RPC.
        If nameLen <> &HFFFF OrElse BitConverter.ToUInt16(d, pos + 2) <> 10 Then
            Dim what = If(nameLen = &HFFFF, "procedure id " & BitConverter.ToUInt16(d, pos + 2), Encoding.Unicode.GetString(d, pos + 2, nameLen * 2))
            Out.Message(True, 50000, 16, "Not supported by the stand-in: RPC " & what)
            Out.Done(2, 0, 0)
            Return
        End If
        pos += 6
        Dim values As New List(Of Object)
        Dim names As New List(Of String)
        Try
            While pos < d.Length
                Dim n = d(pos)
                names.Add(Encoding.Unicode.GetString(d, pos + 1, n * 2))
                pos += 1 + n * 2 + 1
                values.Add(ReadValue(d, pos))
            End While
        Catch ex As NotSupportedException
            Out.Message(True, 50000, 16, "Not supported by the stand-in: " & ex.Message)
            Out.Done(2, 0, 0)
            Return
        End Try
        Dim params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' Parameters are matched by name and pasted in as literal text, so output parameters get
        ' no value back and the return status is always 0.
        For i = 2 To values.Count - 1
            params(names(i)) = values(i)
        Next
        Out.InProc = True
        Try
            Dim ok = Eng.RunBatch(CStr(values(0)), params, Out)
            Out.ReturnStatus(0)
            Out.Done(If(ok, 0, 2), 0, 0, &HFE)
        Finally
            Out.InProc = False
        End Try
    End Sub

    ' Only nvarchar parameters of up to 4000 characters are sent: type, max length, collation, length, text.
    Private Shared Function ReadValue(d As Byte(), ByRef pos As Integer) As Object
        If d(pos) <> &HE7 OrElse BitConverter.ToUInt16(d, pos + 1) = &HFFFF Then Throw New NotSupportedException("parameter type 0x" & d(pos).ToString("X2"))
        pos += 8
        Dim n = BitConverter.ToUInt16(d, pos)
        pos += 2
        If n = &HFFFF Then Return DBNull.Value
        pos += n
        Return Encoding.Unicode.GetString(d, pos - n, n)
    End Function
End Class
