Namespace Cache.DBCache

    ''' <summary>
    ''' Writes xnsystem entries through the cache's own database calls (DBWSQLExecuteNonQuery on the config connection).
    ''' </summary>
    Public Class DBXNSystem
        Private ReadOnly _cache As clsCacheBase

        Public Sub New(cache As clsCacheBase)
            _cache = cache
        End Sub

        ''' <summary>Changes the entry named bez, or inserts it with the given id when there is none.</summary>
        Public Sub AddOrChangeXNSystem(id As Long, bez As String, wert As String, nr As Long)
            Try
                Dim changed As Integer = _cache.DBWSQLExecuteNonQuery("UPDATE xnsystemconfig SET werttext = @werttext, wertnr = @wertnr WHERE bez = @bez",
                    SQLParameters:=New List(Of Common.DbParameter) From {_cache.DBWGetDBParameter("@werttext", wert), _cache.DBWGetDBParameter("@wertnr", nr), _cache.DBWGetDBParameter("@bez", bez)})
                If changed = 0 Then
                    _cache.DBWSQLExecuteNonQuery("INSERT INTO xnsystemconfig (id, bez, werttext, wertnr) VALUES (@id, @bez, @werttext, @wertnr)",
                        SQLParameters:=New List(Of Common.DbParameter) From {_cache.DBWGetDBParameter("@id", id), _cache.DBWGetDBParameter("@bez", bez), _cache.DBWGetDBParameter("@werttext", wert), _cache.DBWGetDBParameter("@wertnr", nr)})
                End If
            Catch ex As Exception
                LogError(ex, True)
            End Try
        End Sub
    End Class

End Namespace

Partial Public MustInherit Class clsCacheBase
    ''' <summary>The database side of AddOrChangeXNSystem.</summary>
    Protected ReadOnly DBXNSystem As New Cache.DBCache.DBXNSystem(Me)
End Class
