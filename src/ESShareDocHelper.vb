' Keeps one share-doc WebSocket client per open case, keyed by rcId, and relays case lifecycle
' events to it. UseShareDoc loads the share-doc setting once and gates registration. OnCaseOpen
' registers a client. OnCaseOpenEnd, OnCaseSaveBegin, OnCaseSaveCancel and AsynOnCaseSaveEnd
' forward to the registered client, and OnCaseClose closes and unregisters it. Events for an rcId
' with no client are ignored.
Imports ESCore3.Public
Imports ESClient10.WSGateAddress
Imports ESCore3.Public.CommonFunc
Imports ESCore3.Public.cesErr

Public Class ESShareDocHelper

    ''' <summary>
    ''' Maps rcId to its live client. An entry is added only after that client's OnCaseOpen
    ''' succeeded.
    ''' </summary>
    Private _webSocketClients As New Dictionary(Of String, ESShareDocWsClient)
    Private ReadOnly _clientsLock As New Object
    Private _shareDocSetting As ESShareDocSetting

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The setting is cached after the first successful load. If the repository returns Nothing,
    ''' the field stays Nothing, this call returns False, and the next call queries again.
    ''' </summary>
    Public Function UseShareDoc() As Boolean
        If _shareDocSetting Is Nothing Then
            Dim repo As New ESSysSettingRepo
            repo.Connect(SharedState.ConnectionState, "", "")
            _shareDocSetting = repo.GetShareDocSetting
            If _shareDocSetting Is Nothing Then
                Return False
            End If
        End If
        Return _shareDocSetting.UseShareDoc
    End Function

    Public Function OnCaseOpen(rcId As String, applyUpdStack As PubDelegate.UpdateStackHandler(Of String, Integer, String)) As Boolean
        Try
            If Not UseShareDoc() Then
                Return False
            End If
            ' If a client is already registered for rcId, that same object is closed, unregistered
            ' and then reopened below; otherwise the fresh client is used. The lock is not held
            ' during the open call.
            Dim webSocketClient As New ESShareDocWsClient
            SyncLock _clientsLock
                If _webSocketClients.ContainsKey(rcId) Then
                    webSocketClient = _webSocketClients(rcId)
                    webSocketClient.OnCaseClose()
                    _webSocketClients.Remove(rcId)
                End If
            End SyncLock
            Dim shareDocServerUrl = _shareDocSetting.GetShareDocServerUrl(SharedState.ConnectionState)
            ' A client that fails to open is closed and never registered, so later events for rcId
            ' find nothing and are ignored.
            If Not webSocketClient.OnCaseOpen(shareDocServerUrl, rcId, SharedState.ConnectionState.loginInfo.sesId,
                                                  SharedState.ConnectionState.loginInfo.authToken, applyUpdStack) Then
                webSocketClient.OnCaseClose()
                Return False
            End If
            SyncLock _clientsLock
                _webSocketClients.Add(rcId, webSocketClient)
            End SyncLock
            Return True
        Catch ex As Exception
            ' Any exception is logged to ces_cax_log.txt and reported as False.
            CesDebug.UnitTest_DEBUG(ex.ToString, "ces_cax_log.txt", True, "")
            Return False
        End Try
    End Function

    Public Sub OnCaseOpenEnd(rcId As String)
        If Not _webSocketClients.ContainsKey(rcId) Then
            Return
        End If
        Dim webSocketClient = _webSocketClients(rcId)
        If webSocketClient Is Nothing Then
            Return
        End If
        webSocketClient.OnCaseOpenEnd()
    End Sub

    Public Function OnCaseSaveBegin(rcId As String) As Boolean
        If Not _webSocketClients.ContainsKey(rcId) Then
            Return False
        End If
        Dim webSocketClient = _webSocketClients(rcId)
        ' Returns the client's answer. An unregistered rcId yields False.
        If webSocketClient.OnCaseSaveBegin Then
            Return True
        End If
        Return False
    End Function

    Public Sub OnCaseSaveCancel(rcId As String)
        If Not _webSocketClients.ContainsKey(rcId) Then
            Return
        End If
        Dim webSocketClient = _webSocketClients(rcId)
        webSocketClient.OnCaseSaveCancel()
    End Sub

    ''' <summary>
    ''' Looks up the client under _clientsLock because it runs on the thread started by
    ''' AsynOnCaseSaveEnd. An unknown rcId returns without doing anything.
    ''' </summary>
    Private Sub OnCaseSaveEnd(rcId As String, updId As Integer, updStack As String)
        Dim webSocketClient As ESShareDocWsClient = Nothing
        SyncLock _clientsLock
            If Not _webSocketClients.TryGetValue(rcId, webSocketClient) Then
                Return
            End If
        End SyncLock
        webSocketClient.OnCaseSaveEnd(updId, updStack)
    End Sub

    Public Sub AsynOnCaseSaveEnd(rcId As String, updId As Integer, updStack As String)
        Dim d As New PubDelegate.UpdateStackHandler(Of String, Integer, String)(AddressOf OnCaseSaveEnd)
        ' BeginInvoke queues OnCaseSaveEnd on a thread-pool thread, so this method returns before
        ' the client is notified.
        d.BeginInvoke(rcId, updId, updStack, Nothing, Nothing)
    End Sub

    Public Sub OnCaseClose(rcId As String)
        Try
            SyncLock _clientsLock
                If Not _webSocketClients.ContainsKey(rcId) Then
                    Return
                End If
                Dim webSocketClient = _webSocketClients(rcId)
                If webSocketClient Is Nothing Then
                    Return
                End If
                ' The entry is removed only after OnCaseClose returns. If closing throws, the
                ' exception is swallowed and the client stays registered. Returning inside
                ' SyncLock still releases the lock.
                webSocketClient.OnCaseClose()
                _webSocketClients.Remove(rcId)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub


End Class
