' A list control that, once loaded, builds a GridView whose columns are named in the
' pipe-separated ColumnNames. It then adds one row for each pipe-separated key in
' TargetDataKonfigs. Each key is first passed to CacheInstance.AddToDataKCollIfNotExists, then
' looked up in NewDKCacheDictionary, and the matching object becomes the row's bound content.
' Every column's binding path is resolved against that object. The two properties are read only in
' the Loaded handler, so they need to be set before the control loads.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class simonList
    Inherits SimonControlBase

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    ''' <summary>
    ''' Holds a pipe-separated list of cache keys, one per row; for example, "A|B" gives two rows.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigsProperty As DependencyProperty = DependencyProperty.Register("TargetDataKonfigs", GetType(String), GetType(simonList), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf TargetDataKonfigsChanged)))
    Public Property TargetDataKonfigs() As String
        Get
            Return GetValue(TargetDataKonfigsProperty)
        End Get
        Set(ByVal value As String)
            SetValue(TargetDataKonfigsProperty, value)
        End Set
    End Property
    Private Shared Sub TargetDataKonfigsChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Holds pipe-separated property names of the cached objects, each used as both the column
    ''' header and the binding path.
    ''' </summary>
    Public Shared ReadOnly ColumnNamesProperty As DependencyProperty = DependencyProperty.Register("ColumnNames", GetType(String), GetType(simonList), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf ColumnNamesChanged)))
    Public Property ColumnNames() As String
        Get
            Return GetValue(ColumnNamesProperty)
        End Get
        Set(ByVal value As String)
            SetValue(ColumnNamesProperty, value)
        End Set
    End Property
    Private Shared Sub ColumnNamesChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    Private Sub userControl_Loaded(sender As Object, e As RoutedEventArgs) Handles userControl.Loaded

        Try
            'Gridview erstellen
            Dim mainview As New GridView
            mainview.AllowsColumnReorder = True

            Dim SpaltenNamen As String() = ColumnNames.Split("|")

            ' An empty ColumnNames splits into a single empty name, so it is replaced by the
            ' default columns sName, LastValue and Datum. For example, "sName|Einheit" instead
            ' gives exactly those two columns.
            If String.IsNullOrEmpty(ColumnNames) Then
                SpaltenNamen = {"sName", "LastValue", "Datum"}
            End If

            For Each SpaltenName As String In SpaltenNamen
                Dim lvc As New GridViewColumn With {.Header = SpaltenName}
                ' The column shows the row content's property of the same name; a name the object
                ' lacks leaves that cell empty rather than throwing.
                lvc.DisplayMemberBinding = New Binding With {.Path = New PropertyPath(SpaltenName)}
                mainview.Columns.Add(lvc)
            Next

            lstMain.View = mainview

            ' An empty key list adds no rows at all.
            Dim DataKonfigs As String() = If(String.IsNullOrEmpty(TargetDataKonfigs), New String() {}, TargetDataKonfigs.Split("|"))

            For Each TargetDataKonfig As String In DataKonfigs

                ' Each key has its own Try, so a failure on one key is logged and the remaining
                ' keys are still processed.
                Try
                    CacheInstance.AddToDataKCollIfNotExists(TargetDataKonfig)

                    Dim lstItem As New ListViewItem

                    Dim CurrentDKDCv As PelnoVia.clsDataKonfig = Nothing
                    If CacheInstance.NewDKCacheDictionary.TryGetValue(TargetDataKonfig, CurrentDKDCv) Then
                        ' Binding Content to the cached object lets the columns'
                        ' DisplayMemberBindings read its properties.
                        lstItem.SetBinding(ContentProperty, New Binding() With {.Source = CurrentDKDCv})
                    End If

                    lstMain.Items.Add(lstItem)
                Catch ex As Exception
                    Logging.LogError(ex)
                End Try

            Next

        Catch ex As Exception
            ' Errors while building the view are logged, and any rows added before the failure
            ' stay in the list.
            Logging.LogError(ex)

        End Try


    End Sub

End Class
