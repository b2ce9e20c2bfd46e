' A stand-in for SQL Server: speaks the TDS protocol on 127.0.0.1 to the site's SqlClient and hands
' every command to Engine, which keeps the data in a SQLite file.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program

    Private Db As Engine
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Const PacketSize As Integer = 4096

    Sub Main(ByVal Args As String())
        Dim Port As Integer = 1433
        Dim File As String = "blog.db"
        For i As Integer = 0 To Args.Length - 2
            If Args(i) = "--port" Then Port = CInt(Args(i + 1))
            If Args(i) = "--db" Then File = Args(i + 1)
        Next
        Db = New Engine(File)
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Console.WriteLine("Stand-in SQL Server on 127.0.0.1:" & Port & ", data in " & File)
        While True
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim Worker As New Thread(Sub() Serve(Client)) With {.IsBackground = True}
            Worker.Start()
        End While
    End Sub

    Private Sub Serve(ByVal Client As TcpClient)
        Using Client
            Dim Stream As NetworkStream = Client.GetStream()
            Try
                While True
                    Dim Type As Integer
                    Dim Message As Byte() = ReadMessage(Stream, Type)
                    If Message Is Nothing Then Exit While
                    Dim Reply As New MemoryStream
                    Select Case Type
                        Case &H12
                            Reply.Write(PreLogin())
                        Case &H10
                            Login(Message, Reply)
                        Case &H1
                            Dim Skip As Integer = HeadersLength(Message)
                            Answer(Reply, Function() Db.Execute(Encoding.Unicode.GetString(Message, Skip, Message.Length - Skip), Nothing), False)
                        Case &H3
                            Rpc(Message, Reply)
                        Case &H6
                            Done(Reply, &HFD, &H20, 0, 0)
                    End Select
                    Send(Stream, Reply.ToArray())
                End While
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' A message runs over packets until one has the end-of-message status bit.
    Private Function ReadMessage(ByVal Stream As Stream, ByRef Type As Integer) As Byte()
        Dim Message As New MemoryStream
        Dim Header(7) As Byte
        Do
            If Not ReadFull(Stream, Header) Then Return Nothing
            Type = Header(0)
            Dim Body((Header(2) * 256 + Header(3)) - 9) As Byte
            If Not ReadFull(Stream, Body) Then Return Nothing
            Message.Write(Body)
        Loop Until (Header(1) And 1) = 1
        Return Message.ToArray()
    End Function

    Private Function ReadFull(ByVal Stream As Stream, ByVal Buffer As Byte()) As Boolean
        Dim Got As Integer = 0
        While Got < Buffer.Length
            Dim n As Integer = Stream.Read(Buffer, Got, Buffer.Length - Got)
            If n = 0 Then Return False
            Got += n
        End While
        Return True
    End Function

    Private Sub Send(ByVal Stream As Stream, ByVal Data As Byte())
        Dim Offset As Integer = 0
        Dim Id As Byte = 1
        Do
            Dim Length As Integer = Math.Min(PacketSize - 8, Data.Length - Offset)
            Dim Last As Boolean = Offset + Length = Data.Length
            Dim Total As Integer = Length + 8
            Stream.Write({&H4, CByte(If(Last, 1, 0)), CByte(Total >> 8), CByte(Total And &HFF), 0, 0, Id, 0}, 0, 8)
            Stream.Write(Data, Offset, Length)
            Offset += Length
            Id = CByte((Id + 1) And &HFF)
            If Last Then Exit Do
        Loop
    End Sub

    ' VERSION, ENCRYPTION not supported (no TLS follows) and MARS off.
    Private Function PreLogin() As Byte()
        Return {&H0, 0, 16, 0, 6, &H1, 0, 22, 0, 1, &H4, 0, 23, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, &H2, &H0}
    End Function

    ''' <summary>
    ''' Any login is accepted here, because the user name and password in Message are never read;
    ''' SQL Server checks them. Only Message's bytes 4 to 7 are used, copied back in reverse order.
    ''' </summary>
    Private Sub Login(ByVal Message As Byte(), ByVal Reply As MemoryStream)
        Dim w As New BinaryWriter(Reply)
        w.Write(CByte(&HE3))
        w.Write(CShort(3 + Collation.Length))
        w.Write(CByte(7))
        w.Write(CByte(Collation.Length))
        w.Write(Collation)
        w.Write(CByte(0))
        Dim Name As Byte() = Encoding.Unicode.GetBytes("Stand-in SQL Server")
        w.Write(CByte(&HAD))
        w.Write(CShort(1 + 4 + 1 + Name.Length + 4))
        w.Write(CByte(1))
        w.Write({Message(7), Message(6), Message(5), Message(4)})
        w.Write(CByte(Name.Length \ 2))
        w.Write(Name)
        w.Write({CByte(16), CByte(0), CByte(0), CByte(0)})
        Done(Reply, &HFD, 0, 0, 0)
    End Sub

    Private Function HeadersLength(ByVal Message As Byte()) As Integer
        Return BitConverter.ToInt32(Message, 0)
    End Function

    ' sp_executesql (ProcID 10) or a stored procedure by name, with its parameters.
    Private Sub Rpc(ByVal Message As Byte(), ByVal Reply As MemoryStream)
        Dim r As New BinaryReader(New MemoryStream(Message))
        r.ReadBytes(HeadersLength(Message))
        Dim NameLength As Integer = r.ReadUInt16()
        Dim Proc As String = Nothing
        If NameLength = &HFFFF Then
            ' The procedure ID is read and dropped, so every call by ID runs as sp_executesql
            ' here. SQL Server runs a different system procedure for each ID.
            r.ReadUInt16()
        Else
            Proc = Encoding.Unicode.GetString(r.ReadBytes(NameLength * 2))
        End If
        r.ReadUInt16()
        Dim Params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim Unnamed As New List(Of Object)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim Name As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            ' The parameter's status flags are skipped, so an output parameter is treated as input
            ' and its value is never sent back, unlike SQL Server.
            r.ReadByte()
            Dim Value As Object = ReadValue(r)
            If Name = "" Then Unnamed.Add(Value) Else Params(Name) = Value
        End While
        If Proc Is Nothing Then
            Answer(Reply, Function() Db.Execute(CStr(Unnamed(0)), Params), True)
        Else
            Answer(Reply, Function() Db.CallProcedure(Proc, Params), True)
        End If
    End Sub

    Private Function ReadValue(ByVal r As BinaryReader) As Object
        Dim Type As Byte = r.ReadByte()
        Select Case Type
            Case &H26, &H68, &H6F
                r.ReadByte()
                Dim Length As Integer = r.ReadByte()
                Dim Data As Byte() = r.ReadBytes(Length)
                If Length = 0 Then Return DBNull.Value
                If Type = &H6F Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(Data, 0)).AddMilliseconds(BitConverter.ToUInt32(Data, 4) / 0.3).ToString("yyyy-MM-dd HH:mm:ss.fff")
                If Length = 8 Then Return BitConverter.ToInt64(Data, 0)
                If Length = 4 Then Return BitConverter.ToInt32(Data, 0)
                If Length = 2 Then Return BitConverter.ToInt16(Data, 0)
                Return Data(0)
            Case &HE7
                Dim MaxLength As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                If MaxLength <> &HFFFF Then
                    Dim Length As Integer = r.ReadUInt16()
                    If Length = &HFFFF Then Return DBNull.Value
                    Return Encoding.Unicode.GetString(r.ReadBytes(Length))
                End If
                If r.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
                Dim Text As New MemoryStream
                Do
                    Dim Chunk As Integer = r.ReadInt32()
                    If Chunk = 0 Then Exit Do
                    Text.Write(r.ReadBytes(Chunk))
                Loop
                Return Encoding.Unicode.GetString(Text.ToArray())
            Case Else
                ' Only the four encodings that WriteRows also writes are read. Any other parameter
                ' type throws an IOException, and Serve catches it and closes the connection. SQL
                ' Server would accept the parameter.
                Throw New IOException("Parameter type " & Type & " is not taken here.")
        End Select
    End Function

    ' Each result set as COLMETADATA and ROWs, then DONE (DONEINPROC inside an RPC); an error as ERROR.
    Private Sub Answer(ByVal Reply As MemoryStream, ByVal Work As Func(Of List(Of Result)), ByVal InRpc As Boolean)
        Dim Status As Integer = 0
        Try
            Dim Results As List(Of Result) = Work()
            For n As Integer = 0 To Results.Count - 1
                Dim Res As Result = Results(n)
                If Res.IsQuery Then WriteRows(Reply, Res)
                Dim More As Integer = If(InRpc OrElse n < Results.Count - 1, 1, 0)
                Done(Reply, If(InRpc, &HFF, &HFD), More Or &H10, If(Res.IsQuery, &HC1, &HC3), Res.Count)
            Next
            If Results.Count = 0 AndAlso Not InRpc Then Done(Reply, &HFD, 0, 0, 0)
        Catch ex As Exception
            Dim w As New BinaryWriter(Reply)
            Dim Text As Byte() = Encoding.Unicode.GetBytes(ex.Message)
            w.Write(CByte(&HAA))
            w.Write(CShort(4 + 1 + 1 + 2 + Text.Length + 1 + 1 + 4))
            ' Every error goes out with number 50000, state 1 and class 16 and the exception's
            ' text. SQL Server gives each error its own number and severity.
            w.Write(50000)
            w.Write(CByte(1))
            w.Write(CByte(16))
            w.Write(CShort(Text.Length \ 2))
            w.Write(Text)
            w.Write(CByte(0))
            w.Write(CByte(0))
            w.Write(1)
            Status = 2
            If Not InRpc Then Done(Reply, &HFD, Status, 0, 0)
        End Try
        If InRpc Then
            ' The return status is always 0 here, whatever the procedure body did.
            Reply.Write({&H79, 0, 0, 0, 0})
            Done(Reply, &HFE, Status, 0, 0)
        End If
    End Sub

    Private Sub Done(ByVal Reply As MemoryStream, ByVal Token As Integer, ByVal Status As Integer, ByVal Command As Integer, ByVal Count As Long)
        Dim w As New BinaryWriter(Reply)
        w.Write(CByte(Token))
        w.Write(CShort(Status))
        w.Write(CShort(Command))
        w.Write(Count)
    End Sub

    Private Sub WriteRows(ByVal Reply As MemoryStream, ByVal Res As Result)
        Dim w As New BinaryWriter(Reply)
        w.Write(CByte(&H81))
        w.Write(CShort(Res.Names.Count))
        For c As Integer = 0 To Res.Names.Count - 1
            w.Write(0)
            w.Write(CShort(1))
            Select Case Res.Types(c)
                Case ColType.Int : w.Write({CByte(&H26), CByte(4)})
                Case ColType.Bit : w.Write({CByte(&H68), CByte(1)})
                Case ColType.DateTime : w.Write({CByte(&H6F), CByte(8)})
                Case Else
                    w.Write({CByte(&HE7), CByte(&HFF), CByte(&HFF)})
                    w.Write(Collation)
            End Select
            w.Write(CByte(Res.Names(c).Length))
            w.Write(Encoding.Unicode.GetBytes(Res.Names(c)))
        Next
        For Each Row As Object() In Res.Rows
            w.Write(CByte(&HD1))
            For c As Integer = 0 To Row.Length - 1
                Dim Value As Object = Row(c)
                Dim IsNull As Boolean = Value Is DBNull.Value
                Select Case Res.Types(c)
                    Case ColType.Int
                        w.Write(CByte(If(IsNull, 0, 4)))
                        If Not IsNull Then w.Write(CInt(Value))
                    Case ColType.Bit
                        w.Write(CByte(If(IsNull, 0, 1)))
                        If Not IsNull Then w.Write(CByte(If(CLng(Value) <> 0, 1, 0)))
                    Case ColType.DateTime
                        w.Write(CByte(If(IsNull, 0, 8)))
                        If Not IsNull Then
                            Dim d As Date = Engine.ToDate(Value)
                            w.Write(CInt((d.Date - New Date(1900, 1, 1)).TotalDays))
                            w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                        End If
                    Case Else
                        If IsNull Then
                            w.Write(UInt64.MaxValue)
                        Else
                            Dim Text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(Value))
                            w.Write(CLng(Text.Length))
                            If Text.Length > 0 Then
                                w.Write(Text.Length)
                                w.Write(Text)
                            End If
                            w.Write(0)
                        End If
                End Select
            Next
        Next
    End Sub

End Module
