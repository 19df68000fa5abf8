' Caches value/date data for one data configuration, keyed by the settings hash of each diagram,
' so diagrams whose settings hash alike share one entry. clsDKDiagramData replaces, merges or
' appends data into clsDiagramDataRange objects, always under one lock. Readers get a copy of the
' list through GetData or the live range object through GetDataRange. Each range keeps from/to
' bounds, taken from arguments, from the minimum and maximum dates in the data, or from
' Date.MinValue and Date.MaxValue when there is no data.
Imports PelnoVia

Public Class clsDKDiagramData

  Public ReadOnly DKSName As String
  Public ReadOnly DK As clsDataKonfig
  Public ReadOnly DiagramHashData As Dictionary(Of Integer, clsDiagramDataRange)

  Sub New(dk As clsDataKonfig)
    Me.DK = dk
    DKSName = dk.sName
    DiagramHashData = New Dictionary(Of Integer, clsDiagramDataRange)
  End Sub

  ''' <summary>
  ''' Guards every access to DiagramHashData; a range handed out by GetDataRange is outside its
  ''' protection once returned.
  ''' </summary>
  Private ReadOnly _DataLock As New Object

  ''' <summary>
  ''' Throws away any earlier data for the diagram's hash. The list passed in becomes the stored
  ''' list itself and is sorted in place, so the caller's list is reordered. Errors are logged, not
  ''' thrown.
  ''' </summary>
  Public Sub ReplaceDataItems(diagram As simonDiagramm2,
                              newData As List(Of clsValueDate),
                              Optional fromDate As Date? = Nothing,
                              Optional toDate As Date? = Nothing)
    Try
      ' With an empty list and no bounds given, the range spans Date.MinValue to Date.MaxValue.
      Dim startDate = If(fromDate.HasValue, fromDate.Value, GetMinDate(newData))
      Dim endDate = If(toDate.HasValue, toDate.Value, GetMaxDate(newData))
      Dim newRange = New clsDiagramDataRange(startDate, endDate, newData, True)

      Dim diagramHash As Integer = diagram.DiagramSettings.SettingsHash
      SyncLock _DataLock
        If DiagramHashData.ContainsKey(diagramHash) Then
          DiagramHashData(diagramHash) = newRange
        Else
          DiagramHashData.Add(diagramHash, newRange)
        End If
      End SyncLock
    Catch ex As Exception
      LogError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Unlike ReplaceDataItems this has no Try, so errors reach the caller, and duplicates between
  ''' old and new data are kept.
  ''' </summary>
  Public Sub UpdateDataItems(diagram As simonDiagramm2,
                             newData As List(Of clsValueDate),
                             Optional fromDate As Date? = Nothing,
                             Optional toDate As Date? = Nothing)

    Dim diagramHash As Integer = diagram.DiagramSettings.SettingsHash
    SyncLock _DataLock
      Dim startDate As Date
      Dim endDate As Date
      Dim newRange As clsDiagramDataRange = Nothing
      If DiagramHashData.ContainsKey(diagramHash) Then
        Dim currDataRange = DiagramHashData(diagramHash)
        Dim combinedData = New List(Of clsValueDate)
        combinedData.AddRange(currDataRange.Data)
        combinedData.AddRange(newData)
        ' A bound that is given also filters the merged items. Example: stored 10:00 and 11:00,
        ' new 12:00, fromDate 10:30, no toDate; the result keeps 11:00 and 12:00, with bounds
        ' 10:30 to 12:00.
        startDate = If(fromDate.HasValue, fromDate.Value, GetMinDate(combinedData))
        endDate = If(toDate.HasValue, toDate.Value, GetMaxDate(combinedData))
        Dim mergedData = If(fromDate.HasValue, combinedData.Where(Function(x) startDate <= x.Datum), combinedData)
        mergedData = If(toDate.HasValue, mergedData.Where(Function(x) x.Datum <= endDate), mergedData)
        newRange = New clsDiagramDataRange(startDate, endDate, mergedData.ToList, True)

        DiagramHashData(diagramHash) = newRange
      Else
        startDate = If(fromDate.HasValue, fromDate.Value, GetMinDate(newData))
        endDate = If(toDate.HasValue, toDate.Value, GetMaxDate(newData))
        ' With no earlier entry, the caller's list is stored and sorted as it is, without
        ' filtering.
        newRange = New clsDiagramDataRange(startDate, endDate, newData, True)

        DiagramHashData.Add(diagramHash, newRange)
      End If
    End SyncLock

  End Sub

  ''' <summary>
  ''' Appends without sorting or recomputing bounds, so Data may lose date order and FromDate/ToDate
  ''' stay as they were. A new entry gets the open range MinValue to MaxValue.
  ''' </summary>
  Public Sub AddSingleDataItem(diagram As simonDiagramm2, dataItem As clsValueDate)
    SyncLock _DataLock
      Dim diagramHash = diagram.DiagramSettings.SettingsHash
      If DiagramHashData.ContainsKey(diagramHash) Then
        DiagramHashData(diagramHash).AddData(dataItem)
      Else
        Dim newRange As New clsDiagramDataRange(Date.MinValue, Date.MaxValue, New List(Of clsValueDate) From {dataItem})
        DiagramHashData(diagramHash) = newRange
      End If
    End SyncLock
  End Sub

  Public Function GetData(diagram As simonDiagramm2) As List(Of clsValueDate)
    SyncLock _DataLock
      Dim diagramHash As Integer = diagram.DiagramSettings.SettingsHash
      If DiagramHashData.ContainsKey(diagramHash) Then
        ' This returns a copy of the stored list, so later additions do not show up in it.
        Return New List(Of clsValueDate)(DiagramHashData(diagramHash).Data)
      End If
      Return New List(Of clsValueDate)
    End SyncLock
  End Function

  ''' <summary>
  ''' Returns the stored object itself, so changes made through it alter the cache without the lock;
  ''' Nothing when absent, unlike GetData's empty list.
  ''' </summary>
  Public Function GetDataRange(diagram As simonDiagramm2) As clsDiagramDataRange
    SyncLock _DataLock
      Dim diagramHash As Integer = diagram.DiagramSettings.SettingsHash
      If DiagramHashData.ContainsKey(diagramHash) Then
        Return DiagramHashData(diagramHash)
      End If
      Return Nothing
    End SyncLock
  End Function

  Public Sub ClearAllData()
    SyncLock _DataLock
      DiagramHashData.Clear()
    End SyncLock
  End Sub

  ''' <summary>
  ''' An unknown hash is a no-op.
  ''' </summary>
  Public Sub ClearDataForHash(hashValue As Integer)
    SyncLock _DataLock
      If DiagramHashData.ContainsKey(hashValue) Then
        DiagramHashData.Remove(hashValue)
      End If
    End SyncLock
  End Sub

  Private Function GetMinDate(itemList As List(Of clsValueDate)) As Date
    ' These sentinels make an empty list's range cover all dates.
    If itemList Is Nothing OrElse itemList.Count = 0 Then Return Date.MinValue
    Return itemList.Min(Function(x) x.Datum)
  End Function

  Private Function GetMaxDate(itemList As List(Of clsValueDate)) As Date
    If itemList Is Nothing OrElse itemList.Count = 0 Then Return Date.MaxValue
    Return itemList.Max(Function(x) x.Datum)
  End Function

  ''' <summary>
  ''' Both ends are inclusive, and a missing bound is treated as open.
  ''' </summary>
  Private Function ApplyRangeFilter(data As List(Of clsValueDate), Optional fromDate As Date? = Nothing, Optional toDate As Date? = Nothing) As List(Of clsValueDate)
    Return data.Where(Function(x) (If(fromDate, Date.MinValue) <= x.Datum AndAlso x.Datum <= If(toDate, Date.MaxValue))).ToList
  End Function

End Class

''' <summary>
''' Holds one sorted-or-appended list of values plus its date bounds, which change only through the
''' constructor or UpdateRange.
''' </summary>
Public Class clsDiagramDataRange

  Private _FromDate As Date
  Private _ToDate As Date

  Public Property FromDate As Date
    Get
      Return _FromDate
    End Get
    Private Set(value As Date)
      _FromDate = value
    End Set
  End Property

  Public Property ToDate As Date
    Get
      Return _ToDate
    End Get
    Private Set(value As Date)
      _ToDate = value
    End Set
  End Property

  Public ReadOnly Data As List(Of clsValueDate)

  Public CurrentlyInUse As Boolean = False

  ''' <summary>
  ''' Keeps the reference to the given list rather than a copy.
  ''' </summary>
  Sub New(fromDate As Date, toDate As Date, data As List(Of clsValueDate), Optional orderData As Boolean = False)
    Me.FromDate = fromDate
    Me.ToDate = toDate
    Me.Data = data
    If orderData Then Me.OrderData()
  End Sub

  ''' <summary>
  ''' By default neither sorts nor updates the bounds.
  ''' </summary>
  Public Sub AddData(data As List(Of clsValueDate), Optional updateRange As Boolean = False, Optional orderData As Boolean = False)
    Me.Data.AddRange(data)
    If orderData = True Then Me.OrderData()
    If updateRange = True Then Me.UpdateRange()
  End Sub

  Public Sub AddData(dataItem As clsValueDate, Optional updateRange As Boolean = False, Optional orderData As Boolean = False)
    Me.Data.Add(dataItem)
    If orderData = True Then Me.OrderData()
    If updateRange = True Then Me.UpdateRange()
  End Sub

  ''' <summary>
  ''' Rebuilds the same list instance, since Data is ReadOnly and other holders keep the reference;
  ''' OrderBy is stable, so equal dates keep insertion order.
  ''' </summary>
  Private Sub OrderData()
    Dim ordered = Me.Data.OrderBy(Function(x) x.Datum).ToList
    Me.Data.Clear()
    Me.Data.AddRange(ordered)
  End Sub

  ''' <summary>
  ''' Min and Max throw on an empty list, e.g. AddData with an empty list on an empty range and
  ''' updateRange set.
  ''' </summary>
  Private Sub UpdateRange()

    Me.FromDate = Data.Min(Function(x) x.Datum)
    Me.ToDate = Data.Max(Function(x) x.Datum)
  End Sub


End Class
