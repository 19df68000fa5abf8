' Options panel that binds a diagram settings object as its DataContext and writes date-chooser
' changes back into it. When a chooser raises DateChanged, its DateIdentifier selects whether the
' from date or the to date is updated. The new parameter string is stored, and the matching
' HasBeenSet flag is set only when that string is not empty or whitespace. The flyout and
' display-date properties raise change notifications for bindings.
Option Explicit On
Option Strict On


Partial Public Class simonDiagramLimitOptions
    Inherits OptionBase

#Region "Private Fields"


    ''' <summary>
    ''' Stays False while InitializeComponent runs, so DateChanged events raised during loading,
    ''' before the DataContext is set, are ignored.
    ''' </summary>
    Private _Initialised As Boolean = False


#End Region ' Private Fields

#Region "Constructor"

    Public Sub New(settings As clsDiagramSettings)
        Me.InitializeComponent()
        Me.DataContext = settings
        Me._Initialised = True

    End Sub


#End Region ' Constructor

#Region "Properties"

    Private _IsXLimitFlyoutOpen As Boolean

    Public Property IsXLimitFlyoutOpen As Boolean
        Get
            Return Me._IsXLimitFlyoutOpen
        End Get
        Set(value As Boolean)
            Me._IsXLimitFlyoutOpen = value
            Call RaisePropertyChanged(NameOf(IsXLimitFlyoutOpen))
        End Set
    End Property

    Private _DisplayFromDate As String

    Public Property DisplayFromDate As String
        Get
            Return Me._DisplayFromDate
        End Get
        Set(value As String)
            Me._DisplayFromDate = value
            Call RaisePropertyChanged(NameOf(DisplayFromDate))
        End Set
    End Property


    Private _DisplayToDate As String

    Public Property DisplayToDate As String
        Get
            Return Me._DisplayToDate
        End Get
        Set(value As String)
            Me._DisplayToDate = value
            Call RaisePropertyChanged(NameOf(DisplayToDate))
        End Set
    End Property

#End Region ' Properties


#Region "Events & EventHandlers"

    Private Sub simonDateChooser_DateChanged(sender As Object, e As DateChangedEventArgs)

        Try

            If Me._Initialised = False Then Return

            If sender Is Nothing OrElse TypeOf sender Is simonDateChooser = False Then Return

            Dim chooser = CType(sender, simonDateChooser)
            Dim changedDate = CType(chooser.DateIdentifier, DateIdentifier)

            ' The DataContext is re-read here rather than taken from the constructor argument, so
            ' a context assigned later is the one updated. A context of any other type makes the
            ' handler return without changes.
            If Me.DataContext Is Nothing OrElse TypeOf Me.DataContext Is clsDiagramSettings = False Then Return
            Dim settings = CType(Me.DataContext, clsDiagramSettings)

            Select Case changedDate
                Case DateIdentifier.FromDate
                    settings.FromDateString = e.NewParameterString
                    ' For a cleared chooser, an empty or blank string is still stored, but the
                    ' flag drops to False. Identifiers other than FromDate and ToDate match no
                    ' case and change nothing.
                    settings.FromDateHasBeenSet = Not String.IsNullOrWhiteSpace(e.NewParameterString)
                Case DateIdentifier.ToDate
                    settings.ToDateString = e.NewParameterString
                    settings.ToDateHasBeenSet = Not String.IsNullOrWhiteSpace(e.NewParameterString)
            End Select

        Catch ex As Exception
            Call Logging.LogError(ex)
        End Try

    End Sub '/simonDateChooser_DateChanged


#End Region ' Events & EventHandlers

End Class '/simonDiagramLimitOptions
