Imports PelnoVia
Imports Simon_MobileAppWebsocketVBHandler

Namespace Services

    ''' <summary>
    ''' Sends new values of the cache's data points to the host.
    ''' </summary>
    Public Class DataKonfigPushService

        Private ReadOnly _Cache As clsCacheBase
        Private ReadOnly _WebsocketSender As IWebsocketSender
        Private ReadOnly _Logger As ILogger

        Public Sub New(cache As clsCacheBase, websocketSender As IWebsocketSender, logger As ILogger)
            _Cache = cache
            _WebsocketSender = websocketSender
            _Logger = logger
        End Sub

        ''' <summary>
        ''' Sends value for the data point named dataKonfigName. False, with a log line, when the cache
        ''' has no such data point or sending fails.
        ''' </summary>
        Public Function PushValue(dataKonfigName As String, value As String) As Boolean
            Try
                Dim dataKonfig As clsDataKonfig = Nothing
                If String.IsNullOrEmpty(dataKonfigName) OrElse Not _Cache.NewDKCacheDictionary.TryGetValue(dataKonfigName, dataKonfig) Then
                    _Logger?.LogInfo($"Data point '{dataKonfigName}' is not in the cache, nothing sent.")
                    Return False
                End If
                _WebsocketSender.PostDKToWebsocket(dataKonfig, value)
                Return True
            Catch ex As Exception
                _Logger?.LogError(ex)
                Return False
            End Try
        End Function

    End Class

End Namespace
