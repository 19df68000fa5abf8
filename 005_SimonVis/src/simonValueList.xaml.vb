Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports PelnoVia

''' <summary>
''' Interaktionslogik für simonValueList.xaml
''' </summary>
Partial Public Class simonValueList
    Inherits SimonControlBase


    ''' <summary>
    ''' The changed callback is empty and the list is only fetched in Loaded. A later change to
    ''' TargetDataKonfigs does not reload the values.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigsProperty As DependencyProperty =
        DependencyProperty.Register(
        "TargetDataKonfigs",
        GetType(String),
        GetType(simonValueList),
        New FrameworkPropertyMetadata("",
            FrameworkPropertyMetadataOptions.AffectsRender,
            AddressOf TargetDataKonfigsChanged))

    Private m_TargetDataKonfigs As String

    ''' <summary>
    ''' Bestimmte Anzahl letzter DataKonfigs, die in einem ValueListWert angezeigt werden sollen. 
    ''' Format: {DataKonfig,Anzahl} oder {DataKonfig,Anzahl|*}
    ''' Angabe von Anzahl oder * geht nur, wenn das neue Format mit Hochkommata benutzt wird.
    ''' </summary>
    ''' <returns>Die auszuwertenden DatenKonfigs mit ggf. Anzahl an letzten Werten.</returns>
    Public Property TargetDataKonfigs() As String
        Get
            Return DirectCast(GetValue(TargetDataKonfigsProperty), String)
        End Get
        Set(value As String)
            SetValue(TargetDataKonfigsProperty, value)
        End Set
    End Property

    Private Shared Sub TargetDataKonfigsChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Sub wird intern benötigt
    End Sub


    ''' <summary>
    ''' Sets the maximum number of last values from a DataKonfig, which will be shown in one ValueListValue. 
    ''' Sometimes you want to show for instance the last 100 values of a DataKonfig in one ValueListValue. In this case
    ''' the max length of a ValueListValue may not be enough. The property will be overruled, if you set the parameter
    ''' in TargetDataKonfigs. There is a format parameter, so it is possible to set this property in the config file
    ''' and do not have to parameterize TargetDataKonfigs: {DataKonfig,Number}.
    ''' </summary>
    Public Property NumberOfLastValues() As Integer
        Get
            Return DirectCast(GetValue(NumberOfLastValuesProperty), Integer)
        End Get
        Set(value As Integer)
            SetValue(NumberOfLastValuesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The default of 1 means only the latest value is requested when nothing else is configured.
    ''' </summary>
    Public Shared ReadOnly NumberOfLastValuesProperty As DependencyProperty =
        DependencyProperty.Register(
        "NumberOfLastValues",
        GetType(Integer),
        GetType(simonValueList),
        New FrameworkPropertyMetadata(1))

    ''' <summary>
    ''' Returns the DataKonfig and how many last values to request. "A|5" gives ("A", 5), "A|*"
    ''' gives ("A", 999), and "A|" or "A|x" gives ("A", 1). Plain "A" with NumberOfLastValues 20
    ''' gives ("A", 20). Plain "A" with 0 or 1000 gives ("A", 1).
    ''' </summary>
    Private Function EvaluateDataKonfigAndLastValue() As (String, Integer)
        Dim myDataKonfig As String
        Dim myLastValue As Integer = 1
        If TargetDataKonfigs.Contains("|") Then
            ' Only the first two parts are read. In "A|5|x" everything after the second pipe is
            ' ignored.
            Dim myDKandLastValue = TargetDataKonfigs.Split("|")
            myDataKonfig = myDKandLastValue(0)
            Dim myParameterPart = myDKandLastValue(1)
            If Not String.IsNullOrWhiteSpace(myParameterPart) Then
                If myParameterPart.Equals("*") Then
                    myLastValue = 999
                Else
                    Dim myNumberOfLastValue As Integer = 0
                    ' A parsed number is used as it stands, without the 1..999 check of the
                    ' property path, so "A|5000" requests 5000.
                    If Int32.TryParse(myParameterPart, myNumberOfLastValue) Then
                        myLastValue = myNumberOfLastValue
                    End If
                End If
            End If
        Else
            myDataKonfig = TargetDataKonfigs
            If 0 < NumberOfLastValues AndAlso NumberOfLastValues <= 999 Then
                myLastValue = NumberOfLastValues
            End If
        End If

        Return (myDataKonfig, myLastValue)
    End Function

    Private Sub userControl_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles userControl.MouseLeftButtonUp
        Try
            ' A plain click does nothing. Only Ctrl+click shows the configured DataKonfigs as
            ' info.
            If Keyboard.IsKeyDown(Key.LeftCtrl) Or Keyboard.IsKeyDown(Key.RightCtrl) Then
                Dim myInfoText As String = "DataKonfig: " & TargetDataKonfigs
                Dim myMousePos = PointToScreen(Mouse.GetPosition(Me))
                ShowSimonInfoWithText(myInfoText, myMousePos)
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This is Async Sub so the server request runs via Task.Run off the UI thread. After the
    ''' Await, execution resumes on the UI thread, where lbDK and lstMain may be touched. Loaded can
    ''' fire again when the control re-enters the visual tree, and each time starts a new request.
    ''' </summary>
    Private Async Sub userControl_Loaded(sender As Object, e As RoutedEventArgs) Handles userControl.Loaded
        Try
            ' With empty or whitespace TargetDataKonfigs, neither the label nor the ItemsSource is
            ' set.
            If Not String.IsNullOrWhiteSpace(TargetDataKonfigs) Then
                Dim myCache = CacheInstance
                Dim mySender = myCache.WebsocketSender
                Dim myEvaluation = EvaluateDataKonfigAndLastValue()
                Dim myDataKonfig As String = myEvaluation.Item1
                Dim myLastValue As Integer = myEvaluation.Item2
                Dim myListOfValues As New ObservableCollection(Of clsWertMig)
                Dim myDataKonfigItem As clsDataKonfig = Nothing
                ' A DataKonfig missing from the cache sends no request. The label shows the raw
                ' name between dollar signs, and the list gets an empty collection.
                If myCache.NewDKCacheDictionary.TryGetValue(myDataKonfig, myDataKonfigItem) Then
                    lbDK.Content = myDataKonfigItem.bez
                    Dim myListOfValue = Await Task.Run(Function() mySender.RequestValueListAndWaitForAnswer(myDataKonfig, myLastValue, System.Threading.CancellationToken.None))
                    ' A Nothing answer keeps the empty collection, so ItemsSource is never set to
                    ' Nothing here.
                    If myListOfValue IsNot Nothing Then
                        myListOfValues = New ObservableCollection(Of clsWertMig)(myListOfValue)
                    End If
                Else
                    lbDK.Content = $"${myDataKonfig}$"
                End If
                lstMain.ItemsSource = myListOfValues
            End If
        Catch ex As Exception
            ' Exceptions must be caught inside an Async Sub, since they cannot reach a caller.
            ' Errors from the server request also land here.
            LogError(ex)
        End Try

    End Sub

End Class
