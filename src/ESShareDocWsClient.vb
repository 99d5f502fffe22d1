Imports WebSocket4Net
Imports SuperSocket.ClientEngine
Imports System.Threading
Imports System.Security.Authentication
Imports Newtonsoft.Json


''' <summary>
''' Client side of a per-workbook coordination exchange over one WebSocket. Callers go OnCaseOpen,
''' then OnCaseOpenEnd, then any number of OnCaseSaveBegin rounds each followed by OnCaseSaveEnd or
''' OnCaseSaveCancel, then OnCaseClose. Replies arrive on the socket's event thread and reach the
''' blocked caller through wsData and wsWaitEvent.
''' </summary>
Public Class ESShareDocWsClient
    Private wsClient As WebSocket = Nothing

    ''' <summary>
    ''' Each Set releases one WaitOne and the event resets itself. Handlers only Set while
    ''' readyRevData is true, so a message arriving when nobody waits cannot leave the event
    ''' signalled for a later request.
    ''' </summary>
    Private wsWaitEvent As EventWaitHandle = New AutoResetEvent(False)
    ''' <summary>
    ''' Holds the last decoded reply, or OpError when sending, decrypting, decoding or the socket
    ''' failed. Handlers always write it before calling Set, so the woken caller reads this round's
    ''' value.
    ''' </summary>
    Private wsData As ShareDocData


    ''' <summary>
    ''' Newtonsoft serializes these as their numeric values, so the numbers, not the declared order,
    ''' are what both ends must agree on. Lock and Unlock are the server's answers to the Begin
    ''' requests.
    ''' </summary>
    Public Enum OpType
        OpError = -1

        OpUnknow = 0
        OpOpenXlBookBegin = 1
        OpOpenXlBookEnd = 2
        OpSaveXlBookBegin = 3
        OpSaveXlBookCancel = 6
        OpSaveXlBookEnd = 4
        OpCloseXlBook = 5

        OpXlBookLock = 21
        OpXlBookUnlock = 22
    End Enum

    ''' <summary>
    ''' Every message in both directions is this structure serialized whole to JSON and then
    ''' encrypted. When DB is left empty, sendWsDataToServer fills it in.
    ''' </summary>
    Public Structure ShareDocData
        Dim Op As OpType
        Dim RcId As String
        Dim SesId As String
        Dim SesToken As String

        Dim Created As Date
        Dim RcUpdId As Integer
        Dim XlBookUpdStack As String

        Dim DB As String
    End Structure

    Public Enum Enum_DataFormat
        DataFormatIsJson = 1
    End Enum

    Public Enum Enum_TransDataType
        DataIsShareDocData = 1
    End Enum


    Structure TransData
        Dim TransDataType As Enum_TransDataType
        Dim Encoded As Boolean
        Dim Ziped As Boolean
        Dim Data As String
        Dim DataFormat As Enum_DataFormat
    End Structure

    Private Const crypt_key = "CRYPT_KEY_PLACEHOLDER"
    ''' <summary>
    ''' Starts the progress thread and opens the socket, then polls once a second while pumping
    ''' Windows messages. The poll ends only when onWebsSocketOpend or onWSError clears
    ''' ws_connecting, so there is no timeout here. Any earlier progress thread is aborted first so
    ''' only one counter runs.
    ''' </summary>
    Private Sub connect2Server()
        If (doWebSocketOpenThread Is Nothing) Then
        Else
            doWebSocketOpenThread.Abort()
        End If
        ws_connecting = True
        doWebSocketOpenThread = New Thread(AddressOf doWebSocketOpenBG)
        doWebSocketOpenThread.IsBackground = True
        doWebSocketOpenThread.Start()

        ' The outcome is not taken from this call. The loop below waits for the Opened or Error
        ' handler to clear ws_connecting.
        wsClient.Open()
        While ws_connecting
            Thread.Sleep(1000)
            System.Windows.Forms.Application.DoEvents()
        End While


    End Sub

    ''' <summary>
    ''' Repeats open-begin requests until the server answers Unlock, which returns True. On Lock it
    ''' sleeps a second and asks again. On OpUnknow or OpError it returns False when retry4ever is
    ''' True, otherwise it asks again. Any other op, such as a relayed OpSaveXlBookEnd, matches no
    ''' branch and also leads to a new request. OnCaseOpen passes True; onWSClosed passes False.
    ''' </summary>
    Private Function syncXlBook(retry4ever As Boolean) As Boolean
        While True
            ' Reset each round so the branches below see only what a handler writes for this
            ' request.
            wsData.Op = OpType.OpUnknow
            Dim opEx As ShareDocData = New ShareDocData()
            With opEx
                .Op = OpType.OpOpenXlBookBegin
                .RcId = rcId
                .SesId = sesId
                .SesToken = sesToken
                .Created = System.DateTime.Now
                .XlBookUpdStack = ""
                ' The flag is raised before sending, so a reply that arrives at once still finds
                ' it and signals the event.
                readyRevData = True
                Me.sendWsDataToServer(opEx)
            End With

            ' Blocks this thread without a timeout. Every reply, send failure and socket error
            ' path signals it.
            wsWaitEvent.WaitOne()

            If wsData.Op = OpType.OpXlBookUnlock Then
                showDebugMsg("可以打开表单")
                SetBookLocked(False)
                Return True
            ElseIf wsData.Op = OpType.OpXlBookLock Then
                showDebugMsg("表单被锁，等一会打开")
                SetBookLocked(True)
                Thread.Sleep(1000)
            ElseIf wsData.Op = OpType.OpUnknow OrElse wsData.Op = OpType.OpError Then
                If retry4ever Then
                    Return False
                Else
                    Continue While
                End If
            End If
        End While
    End Function

    ''' <summary>The case's book takes the lock state the server answered.</summary>
    Private Sub SetBookLocked(ByVal locked As Boolean)
        ' The lookup is by rcId. When no case matches, the lock state is simply not recorded.
        Dim book As CaseBook = SharedState.XlMain.FindCaseByKey(rcId)
        If book IsNot Nothing Then book.SetIsLocked(locked)
    End Sub

    ''' <summary>
    ''' rcId, sesId and sesToken are stored by OnCaseOpen and reused by every later message. Only
    ''' the open-begin request sends the session id and token; the other requests send them empty.
    ''' </summary>
    Dim rcId As String
    Dim sesId As String
    Dim sesToken As String
    ''' <summary>
    ''' Receives the row id, update id and update stack whenever the server relays an
    ''' OpSaveXlBookEnd.
    ''' </summary>
    Dim applyUpdStack As UpdateStackHandler(Of String, Integer, String)

    Public errNumber As Integer = 0
    Public errDesc As String = ""

    ''' <summary>
    ''' Handlers are attached before connect2Server so the Opened or Error event that ends its wait
    ''' cannot be missed. The result is False when the socket did not open, when syncXlBook gives
    ''' up, or on any exception.
    ''' </summary>
    Public Function OnCaseOpen(shareDocServer As String, rcId As String, sesId As String, sesToken As String, applyUpdStack As UpdateStackHandler(Of String, Integer, String)) As Boolean
        Try
            Dim rtn As Boolean = False
            Me.rcId = rcId
            Me.sesId = sesId
            Me.sesToken = sesToken
            Me.applyUpdStack = applyUpdStack

            ' Plain ws scheme with a fixed /ws path, so shareDocServer supplies only the host and
            ' optional port.
            wsClient = New WebSocket4Net.WebSocket("ws://" & shareDocServer & "/ws")
            AddHandler wsClient.Opened, AddressOf onWebsSocketOpend
            AddHandler wsClient.MessageReceived, AddressOf onWsMessageReveived
            AddHandler wsClient.Error, AddressOf onWSError
            wsClient.NoDelay = True
            AddHandler wsClient.Closed, AddressOf onWSClosed
            connect2Server()

            ' connect2Server returns after either Opened or Error. After an Error the state is not
            ' Open and the open fails here.
            If wsClient.State <> WebSocketState.Open Then
                Return rtn
            End If

            rtn = Me.syncXlBook(True)
            Return rtn

        Catch ex As Exception
            ESCore3.Public.CesDebug.UnitTest_DEBUG("OnCaseOpen:" & ex.Message, "ces_cax_log.txt", True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Tells the server the workbook finished opening. Setting reOpenDone enables the automatic
    ''' reconnect in onWSClosed. Nothing is sent if the socket is not open.
    ''' </summary>
    Public Sub OnCaseOpenEnd()
        Try
            If wsClient.State <> WebSocketState.Open Then
                Exit Sub
            End If
            Dim opEx As ShareDocData = New ShareDocData()
            With opEx
                .Op = OpType.OpOpenXlBookEnd
                .RcId = rcId
                .SesId = ""
                .SesToken = ""
                .Created = System.DateTime.Now
                .XlBookUpdStack = ""
                Me.sendWsDataToServer(opEx)
                Me.reOpenDone = True
            End With
        Catch ex As Exception
            ESCore3.Public.CesDebug.UnitTest_DEBUG("OnCaseOpenEnd error:" & ex.Message, "ces_cax_log.txt", True)
        End Try

    End Sub

    Dim doWebSocketOpenThread As Thread
    ''' <summary>
    ''' Shows a connecting message numbered 1, 2, 3 and so on, one per second, until ws_connecting
    ''' is cleared.
    ''' </summary>
    Private Sub doWebSocketOpenBG()
        Dim i As Integer = 1
        While Me.ws_connecting
            showDebugMsg("连接中..." & i.ToString)
            i += 1
            Thread.Sleep(1000)
            System.Windows.Forms.Application.DoEvents()
        End While
    End Sub

    ''' <summary>
    ''' True from the start of a connect attempt until Opened or Error fires.
    ''' </summary>
    Private ws_connecting As Boolean = False
    ''' <summary>
    ''' True only while a caller is blocked on wsWaitEvent. Whoever signals the event clears it.
    ''' </summary>
    Private readyRevData As Boolean = False
    ''' <summary>
    ''' True between OnCaseOpenEnd and OnCaseClose. Only then does a closed socket trigger a
    ''' reconnect.
    ''' </summary>
    Private reOpenDone As Object = False
    ''' <summary>
    ''' Loops through the label until the server answers Unlock. Lock and OpError wait a second
    ''' before asking again; any other op asks again immediately. Each pass rechecks the socket, so
    ''' a dropped connection ends the loop with False.
    ''' </summary>
    Public Function OnCaseSaveBegin() As Boolean
        Try
CHECK_SERVER_STATE:
            If wsClient.State <> WebSocketState.Open Then
                Return False
            End If

            Dim opEx As ShareDocData = New ShareDocData
            With opEx
                .Op = OpType.OpSaveXlBookBegin
                .RcId = rcId
                .SesId = ""
                .SesToken = ""
                .Created = System.DateTime.Now
                .XlBookUpdStack = ""
                readyRevData = True
                Me.sendWsDataToServer(opEx)
                ' If the send throws, sendWsDataToServer writes OpError and signals the event, so
                ' this returns at once and the OpError branch retries.
                wsWaitEvent.WaitOne()
                If wsData.Op = OpType.OpXlBookUnlock Then
                    showDebugMsg("可以保存，开始保存{0}")
                    SetBookLocked(False)
                    Return True
                ElseIf wsData.Op = OpType.OpXlBookLock Then
                    showDebugMsg("表单被锁，等一会重新请求保存")
                    SetBookLocked(True)
                    Thread.Sleep(1000)
                    GoTo CHECK_SERVER_STATE
                ElseIf wsData.Op = OpType.OpError Then
                    showDebugMsg("发送出错了，等一会重新请求保存")
                    Thread.Sleep(1000)
                    GoTo CHECK_SERVER_STATE
                Else
                    showDebugMsg("未处理的op：" & wsData.Op)
                    GoTo CHECK_SERVER_STATE
                End If

            End With

        Catch ex As Exception
            ESCore3.Public.CesDebug.UnitTest_DEBUG("OnCaseSaveBegin error:" & ex.Message, "ces_cax_log.txt", True)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' If the socket is closed, it reopens it and spins with a 1 ms sleep until it is open or an
    ''' Error clears ws_connecting. The cancel is then sent whether or not that succeeded, and no
    ''' reply is awaited.
    ''' </summary>
    Public Sub OnCaseSaveCancel()
        Dim i As Integer
        Try
            If wsClient.State <> WebSocketState.Open Then
                ws_connecting = True
                wsClient.Open()
                i = 1
                While ws_connecting AndAlso wsClient.State <> WebSocketState.Open
                    showDebugMsg("连接中..." & i)
                    Math.Max(Interlocked.Increment(i), i - 1)
                    Thread.Sleep(1)
                End While
            End If
            Dim opEx As ShareDocData = New ShareDocData
            With opEx
                .Op = OpType.OpSaveXlBookCancel
                .RcId = rcId
                .SesId = ""
                .SesToken = ""
                .Created = System.DateTime.Now
                Me.sendWsDataToServer(opEx)
            End With
        Catch ex As Exception
            ESCore3.Public.CesDebug.UnitTest_DEBUG("OnCaseSaveEnd error:" & ex.Message, "ces_cax_log.txt", True)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same reconnect spin as OnCaseSaveCancel. updId and updStack go out as RcUpdId and
    ''' XlBookUpdStack. When the same op comes back from the server, onWsMessageReveived hands those
    ''' fields to applyUpdStack.
    ''' </summary>
    Public Sub OnCaseSaveEnd(updId As Integer, updStack As String)
        Dim i As Integer
        Try
            If wsClient.State <> WebSocketState.Open Then
                ws_connecting = True
                wsClient.Open()
                i = 1
                While ws_connecting AndAlso wsClient.State <> WebSocketState.Open
                    showDebugMsg("连接中..." & i)
                    Math.Max(Interlocked.Increment(i), i - 1)
                    Thread.Sleep(1)
                End While
            End If
            Dim opEx As ShareDocData = New ShareDocData
            With opEx
                .Op = OpType.OpSaveXlBookEnd
                .RcId = rcId
                .SesId = ""
                .SesToken = ""
                .Created = System.DateTime.Now
                .RcUpdId = updId
                .XlBookUpdStack = updStack
                Me.sendWsDataToServer(opEx)
            End With
        Catch ex As Exception
            ESCore3.Public.CesDebug.UnitTest_DEBUG("OnCaseSaveEnd error:" & ex.Message, "ces_cax_log.txt", True)
        End Try
    End Sub

    ''' <summary>
    ''' reOpenDone is cleared before Close so the Closed event this causes does not start a
    ''' reconnect. The one-second pause comes between sending the close message and closing the
    ''' socket.
    ''' </summary>
    Public Sub OnCaseClose()
        Try
            Me.reOpenDone = False
            If wsClient.State <> WebSocketState.Open Then
                Exit Sub
            End If
            Dim opEx As ShareDocData = New ShareDocData
            With opEx
                .Op = OpType.OpCloseXlBook
                .RcId = rcId
                .SesId = ""
                .SesToken = ""
                .Created = System.DateTime.Now
                .XlBookUpdStack = ""
                Me.sendWsDataToServer(opEx)
                Thread.Sleep(1000)
                wsClient.Close()
            End With
        Catch ex As Exception
            ESCore3.Public.CesDebug.UnitTest_DEBUG("OnCaseClose error:" & ex.Message, "ces_cax_log.txt", True)
        End Try

    End Sub

    ''' <summary>
    ''' Fills in DB, serializes to JSON, encrypts with SM4 under crypt_key and sends the result as
    ''' text. The structure is passed ByVal, so the DB default changes only this copy.
    ''' </summary>
    Private Sub sendWsDataToServer(sdd As ESShareDocWsClient.ShareDocData)
        Try
            If String.IsNullOrEmpty(sdd.DB) Then
                sdd.DB = SharedState.ConnectionState.db
            End If

            Dim x As String = JsonConvert.SerializeObject(sdd)
            Dim s4 = DBHelper.EncryptSM4(x, crypt_key)
            Me.wsClient.Send(s4)
            Dim logData As ShareDocData = sdd
            ' The logged copy shows a non-empty token as asterisks and keeps an empty one as it
            ' is. It is a separate value-type copy, so the data already sent is unaffected.
            logData.SesToken = If(String.IsNullOrEmpty(logData.SesToken), logData.SesToken, "***")
            Me.showDebugMsg("客户端发送数据:" & JsonConvert.SerializeObject(logData))
        Catch ex As Exception
            ESCore3.Public.CesDebug.UnitTest_DEBUG("sendWsDataToServer error:" & ex.Message, "ces_cax_log.txt", True)
            ' The failure reaches a waiting caller as OpError, the same way a failed reply does.
            wsData.Op = OpType.OpError
            If readyRevData Then
                readyRevData = False
                wsWaitEvent.Set()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Clearing ws_connecting ends both connect2Server's wait and the progress thread.
    ''' </summary>
    Private Sub onWebsSocketOpend(ByVal sender As Object, ByVal e As System.EventArgs)
        If ws_connecting Then
            ws_connecting = False
        End If
        showDebugMsg("WebSocket 连接成功！" & wsClient.State.ToString)


    End Sub

    ''' <summary>
    ''' Decrypts and decodes each message and stores it in wsData, whatever its op. Only
    ''' OpSaveXlBookEnd, Lock and Unlock wake a waiter. An empty decryption result or any exception
    ''' becomes OpError and also wakes it; other ops are stored without waking anyone.
    ''' </summary>
    Private Sub onWsMessageReveived(ByVal sender As Object, ByVal e As MessageReceivedEventArgs)
        Try
            showDebugMsg(String.Format("WebSocket 回复数据:{0}！", e.Message))
            Dim s4 = DBHelper.DecryptSM4(e.Message, crypt_key)
            If String.IsNullOrEmpty(s4) Then
                wsData.Op = OpType.OpError
                If readyRevData Then
                    readyRevData = False
                    wsWaitEvent.Set()
                End If
                Exit Sub
            End If

            Dim x As ShareDocData = JsonConvert.DeserializeObject(Of ShareDocData)(s4)
            wsData = x

            If x.Op = OpType.OpSaveXlBookEnd Then
                showDebugMsg("从服务端返回：别人保存了。")
                Try
                    ' BeginInvoke runs the update on a thread-pool thread, so this socket handler
                    ' does not wait for the workbook to be updated.
                    applyUpdStack.BeginInvoke(x.RcId, x.RcUpdId, x.XlBookUpdStack, Nothing, Nothing)
                Catch ex As Exception

                End Try

                ' A waiter woken here sees OpSaveXlBookEnd. syncXlBook then asks again, and
                ' OnCaseSaveBegin retries immediately.
                If readyRevData Then
                    readyRevData = False
                    wsWaitEvent.Set()
                End If
                Exit Sub
            ElseIf x.Op = OpType.OpXlBookUnlock OrElse x.Op = OpType.OpXlBookLock Then
                If readyRevData Then
                    readyRevData = False
                    wsWaitEvent.Set()
                End If

                Exit Sub
            End If

        Catch ex As Exception
            wsData.Op = OpType.OpError
            ESCore3.Public.CesDebug.UnitTest_DEBUG("MessageReceived error:" & ex.Message, "ces_cax_log.txt", True)
            ' Jumps out of the Catch to the shared wake-up below, so the waiting caller is not
            ' left blocked.
            GoTo JUMP1
        End Try
        Exit Sub

JUMP1:
        If readyRevData Then
            readyRevData = False
            wsWaitEvent.Set()
        End If
    End Sub

    ''' <summary>
    ''' Ends a pending connect with the socket not open and wakes any waiter with OpError.
    ''' </summary>
    Private Sub onWSError(ByVal sender As Object, ByVal e As ErrorEventArgs)
        Try
            showDebugMsg(String.Format("WebSocket 出错了:{0}！", e.Exception.Message))
            wsData.Op = OpType.OpError
            If ws_connecting Then
                ws_connecting = False
            End If
            If readyRevData Then
                readyRevData = False
                wsWaitEvent.Set()
            End If
        Catch ex As Exception
            ESCore3.Public.CesDebug.UnitTest_DEBUG("WsError:" & ex.Message, "ces_cax_log.txt", True)
        End Try
    End Sub

    Dim doWebSocketReConnect As Thread
    ''' <summary>
    ''' While reOpenDone is set, reconnects on a new thread and joins it, so this handler blocks
    ''' until connect2Server returns. Once open, it repeats the open handshake: syncXlBook(False)
    ''' keeps asking until Unlock, then it sends OpOpenXlBookEnd.
    ''' </summary>
    Private Sub onWSClosed(ByVal sender As Object, ByVal e As EventArgs)
        Try
            showDebugMsg("WebSocket 关闭了")
            If reOpenDone Then
                If doWebSocketReConnect Is Nothing Then
                Else
                    doWebSocketReConnect.Abort()
                End If
                doWebSocketReConnect = New Thread(AddressOf connect2Server)
                doWebSocketReConnect.IsBackground = True
                doWebSocketReConnect.Start()

                doWebSocketReConnect.Join()
                If wsClient.State = WebSocketState.Open Then
                    '重置同步
                    Call Me.syncXlBook(False)
                    Dim opEx As ShareDocData = New ShareDocData()
                    With opEx
                        .Op = OpType.OpOpenXlBookEnd
                        .RcId = rcId
                        .SesId = ""
                        .SesToken = ""
                        .Created = System.DateTime.Now
                        .XlBookUpdStack = ""
                        Me.sendWsDataToServer(opEx)

                    End With

                End If
            End If

        Catch ex As Exception
            ESCore3.Public.CesDebug.UnitTest_DEBUG("WsClosed error:" & ex.Message, "ces_cax_log.txt", True)
        End Try

    End Sub
    ''' <summary>
    ''' All exceptions from the display call are swallowed, so a failure to show a message never
    ''' interrupts the exchange.
    ''' </summary>
    Private Sub showDebugMsg(str As String)
        Try
            EsXlUI.CMControl.ShowDebugMsg(str)
        Catch ex As Exception

        End Try
    End Sub

End Class
