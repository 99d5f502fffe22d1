' Stands in for the product's share-doc server, the ws://<server>/ws end of ESShareDocWsClient: a WebSocket relay
' on the address ShareDoc.ini names (Address=host:port). It answers a client's request to open or save a case with
' "unlocked", or "locked" while another client of the case is saving, and passes each saved update stack on to the
' other clients of the same case. Messages are the clients' SM4-encrypted JSON (ShareDoc.ini's Key= is the key).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports ESIntefaces
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Accepts each TCP connection on its own background thread, completes the WebSocket upgrade, then
''' reads joined text frames until a close frame or a dropped stream, and on exit removes the client
''' from every case it joined. All case bookkeeping in m_docs runs under one lock on that
''' dictionary, while each frame written to a client locks that client, so frames from different
''' threads do not interleave on one socket. The save lock goes to the first client asking while
''' none holds it and is freed by that client's save end, cancel, close or disconnect. A message
''' that fails to decrypt or parse is logged and skipped.
''' </summary>
Module Relay
    ' ESShareDocWsClient.OpType
    Private Const OpOpenBegin As Integer = 1, OpSaveBegin As Integer = 3, OpSaveEnd As Integer = 4, OpClose As Integer = 5
    Private Const OpSaveCancel As Integer = 6, OpLock As Integer = 21, OpUnlock As Integer = 22

    ''' <summary>The clients that have a case open and the one saving it, if any.</summary>
    Private Class Doc
        Public ReadOnly Clients As New List(Of Client)
        Public Saver As Client
    End Class

    Private Class Client
        Public Stream As Stream
        Public ReadOnly Docs As New HashSet(Of String)
    End Class

    ''' <summary>The open cases by case id.</summary>
    Private ReadOnly m_docs As New Dictionary(Of String, Doc)
    Private m_key As String = ""

    Sub Main()
        Dim address = "127.0.0.1:8790"
        Dim ini = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ShareDoc.ini")
        If File.Exists(ini) Then
            For Each line In File.ReadAllLines(ini)
                If line.StartsWith("Address=") Then address = line.Substring(8).Trim()
                If line.StartsWith("Key=") Then m_key = line.Substring(4).Trim()
            Next
        End If
        Dim hostPort = address.Split(":"c)
        Dim listener As New TcpListener(IPAddress.Parse(hostPort(0)), CInt(hostPort(1)))
        listener.Start()
        Console.WriteLine("share-doc relay on ws://" & address & "/ws")
        While True
            Dim tcp = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(tcp)) With {.IsBackground = True}
            t.Start()
        End While
    End Sub

    Private Sub Serve(ByVal tcp As TcpClient)
        Dim c As New Client With {.Stream = tcp.GetStream()}
        Try
            If Not Handshake(c.Stream) Then Return
            Dim msg = ReadMessage(c)
            While msg IsNot Nothing
                Handle(c, msg)
                msg = ReadMessage(c)
            End While
        Catch ex As IOException
        Finally
            SyncLock m_docs
                For Each k In c.Docs.ToList()
                    Leave(c, k)
                Next
            End SyncLock
            tcp.Close()
        End Try
    End Sub

    ''' <summary>Answers the client's HTTP upgrade request for /ws (RFC 6455).</summary>
    Private Function Handshake(ByVal s As Stream) As Boolean
        Dim head As New StringBuilder
        While Not head.ToString().EndsWith(vbCrLf & vbCrLf)
            Dim b = s.ReadByte()
            If b < 0 Then Return False
            head.Append(ChrW(b))
        End While
        Dim lines = head.ToString().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim key = lines.Where(Function(l) l.StartsWith("Sec-WebSocket-Key:", StringComparison.OrdinalIgnoreCase)).Select(Function(l) l.Substring(18).Trim()).FirstOrDefault()
        Dim reply As String
        If lines(0).StartsWith("GET /ws ") AndAlso key IsNot Nothing Then
            Dim accept = Convert.ToBase64String(SHA1.Create().ComputeHash(Encoding.ASCII.GetBytes(key & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")))
            reply = "HTTP/1.1 101 Switching Protocols" & vbCrLf & "Upgrade: websocket" & vbCrLf & "Connection: Upgrade" & vbCrLf & "Sec-WebSocket-Accept: " & accept & vbCrLf & vbCrLf
        Else
            reply = "HTTP/1.1 404 Not Found" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf
        End If
        Dim bytes = Encoding.ASCII.GetBytes(reply)
        s.Write(bytes, 0, bytes.Length)
        Return key IsNot Nothing AndAlso reply.StartsWith("HTTP/1.1 101")
    End Function

    ''' <summary>The next text message of the client, its frames joined; answers pings; Nothing when the client closes.</summary>
    Private Function ReadMessage(ByVal c As Client) As String
        Dim data As New MemoryStream
        Do
            Dim h = ReadBytes(c.Stream, 2)
            Dim op = h(0) And &HF
            Dim len As Long = h(1) And &H7F
            If len >= 126 Then
                Dim ext = ReadBytes(c.Stream, If(len = 126, 2, 8))
                len = 0
                For Each b In ext
                    len = len * 256 + b
                Next
            End If
            Dim mask = If((h(1) And &H80) <> 0, ReadBytes(c.Stream, 4), Nothing)
            Dim p = ReadBytes(c.Stream, CInt(len))
            If mask IsNot Nothing Then
                For i As Integer = 0 To p.Length - 1
                    p(i) = p(i) Xor mask(i Mod 4)
                Next
            End If
            Select Case op
                Case 8
                    Write(c, 8, p)
                    Return Nothing
                Case 9
                    Write(c, 10, p)
                Case 10
                Case Else
                    data.Write(p, 0, p.Length)
                    If (h(0) And &H80) <> 0 Then Return Encoding.UTF8.GetString(data.ToArray())
            End Select
        Loop
    End Function

    Private Function ReadBytes(ByVal s As Stream, ByVal n As Integer) As Byte()
        Dim buf(n - 1) As Byte
        Dim got = 0
        While got < n
            Dim k = s.Read(buf, got, n - got)
            If k = 0 Then Throw New IOException("closed")
            got += k
        End While
        Return buf
    End Function

    ''' <summary>Sends one unmasked frame (1 text, 8 close, 10 pong).</summary>
    Private Sub Write(ByVal c As Client, ByVal op As Integer, ByVal p As Byte())
        Dim f As New MemoryStream
        f.WriteByte(CByte(&H80 Or op))
        If p.Length < 126 Then
            f.WriteByte(CByte(p.Length))
        Else
            Dim n = If(p.Length < 65536, 2, 8)
            f.WriteByte(CByte(If(n = 2, 126, 127)))
            For i As Integer = n - 1 To 0 Step -1
                f.WriteByte(CByte((CLng(p.Length) >> (8 * i)) And &HFF))
            Next
        End If
        f.Write(p, 0, p.Length)
        Try
            SyncLock c
                c.Stream.Write(f.ToArray(), 0, CInt(f.Length))
            End SyncLock
        Catch ex As IOException
        End Try
    End Sub

    Private Sub Handle(ByVal c As Client, ByVal msg As String)
        Dim d As JObject
        Try
            d = JObject.Parse(DBHelper.DecryptSM4(msg, m_key))
        Catch ex As Exception
            Console.WriteLine("unreadable message: " & ex.Message)
            Return
        End Try
        Dim op = CInt(d("Op")), k = CStr(d("RcId"))
        Console.WriteLine("case " & k & ": op " & op)
        SyncLock m_docs
            Dim doc As Doc = Nothing
            If Not m_docs.TryGetValue(k, doc) Then
                doc = New Doc
                m_docs(k) = doc
            End If
            Select Case op
                Case OpOpenBegin
                    If c.Docs.Add(k) Then doc.Clients.Add(c)
                    Answer(c, d, If(doc.Saver Is Nothing OrElse doc.Saver Is c, OpUnlock, OpLock))
                Case OpSaveBegin
                    If doc.Saver Is Nothing Then doc.Saver = c
                    Answer(c, d, If(doc.Saver Is c, OpUnlock, OpLock))
                Case OpSaveCancel
                    If doc.Saver Is c Then doc.Saver = Nothing
                Case OpSaveEnd
                    If doc.Saver Is c Then doc.Saver = Nothing
                    For Each other In doc.Clients.Where(Function(x) x IsNot c)
                        Write(other, 1, Encoding.UTF8.GetBytes(msg))
                    Next
                Case OpClose
                    Leave(c, k)
            End Select
        End SyncLock
    End Sub

    Private Sub Answer(ByVal c As Client, ByVal d As JObject, ByVal op As Integer)
        Dim a = CType(d.DeepClone(), JObject)
        a("Op") = op
        a("SesToken") = ""
        a("XlBookUpdStack") = ""
        a("Created") = Date.Now
        Write(c, 1, Encoding.UTF8.GetBytes(DBHelper.EncryptSM4(a.ToString(Formatting.None), m_key)))
    End Sub

    Private Sub Leave(ByVal c As Client, ByVal k As String)
        Dim doc As Doc = Nothing
        c.Docs.Remove(k)
        If Not m_docs.TryGetValue(k, doc) Then Return
        doc.Clients.Remove(c)
        If doc.Saver Is c Then doc.Saver = Nothing
        If doc.Clients.Count = 0 Then m_docs.Remove(k)
    End Sub
End Module
