Imports System.IO
Imports System.Threading
Imports PelnoVia

''' <summary>
''' Keeps the local image folder in step with the images the host announced (CachedImages): an
''' image with no file there yet gets its bytes through the sender ("requestimagebinaries") and is
''' written as &lt;folder&gt;\&lt;Orgname&gt;, the name the host's schemas use for an image.
''' </summary>
Public Module LocalImageHandler
    Public Async Function SynchronizeCachedImages(localImagePath As String, cache As clsCacheBase, sender As IViewerWebsocketSender, token As CancellationToken) As Task
        Dim missing = cache.CachedImages.Where(Function(b) Not String.IsNullOrEmpty(b.Orgname) AndAlso Not File.Exists(Path.Combine(localImagePath, Path.GetFileName(b.Orgname)))).ToList()
        If missing.Count = 0 Then Return
        If Not Await Task.Run(Function() sender.RequestImageBinariesAndWaitForAnswer(missing, token), token) Then Return
        For Each bild In missing
            If bild.Binary IsNot Nothing Then File.WriteAllBytes(Path.Combine(localImagePath, Path.GetFileName(bild.Orgname)), bild.Binary)
        Next
    End Function
End Module
