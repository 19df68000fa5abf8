' A control that turns changes of its RealXAML string into RefreshContent events carrying the new
' string, so a host can rebuild what it displays. When RealXAML is set, WPF calls RealXAMLChanged,
' which passes the value to RaiseRefreshContent, which raises the event. DataKonfig is kept as a
' dependency property whose change callback does nothing. Both properties default to an empty
' string and are flagged AffectsRender.
Imports System.ComponentModel
Imports System.Windows
Imports CommonExtensions

Public Class simonRefreshXAML
    Inherits SimonControlBase

    Public Event DKPropChanged(sender As Object, datakonfig As Object)

    Public Event RefreshContent As EventHandler(Of RefreshXamlChangeContentEventArgs)
    Public Shared Event UpdateMyContent(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    Private m_DataKonfig As String

    Private m_RealXAML As String

#Region "Dependency Properties"

    Public Shared ReadOnly DataKonfigProperty As DependencyProperty =
        DependencyProperty.Register("DataKonfig", GetType(String),
        GetType(simonRefreshXAML), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf DataKonfigChanged)))

    Public Property DataKonfig As String
        Get
            Return DirectCast(GetValue(DataKonfigProperty), String)
        End Get
        Set(value As String)
            SetValue(DataKonfigProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Left empty, so a DataKonfig change only triggers a re-render and raises no event.
    ''' </summary>
    Private Shared Sub DataKonfigChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    Public Shared ReadOnly RealXAMLProperty As DependencyProperty =
        DependencyProperty.Register("RealXAML", GetType(String),
        GetType(simonRefreshXAML), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf RealXAMLChanged)))

    Public Property RealXAML As String
        Get
            Return DirectCast(GetValue(RealXAMLProperty), String)
        End Get
        Set(value As String)
            SetValue(RealXAMLProperty, value)
        End Set
    End Property


    Private Shared Sub RealXAMLChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            ' WPF passes the owning object as d; the type check guards the cast below.
            If d Is Nothing OrElse Not TypeOf d Is simonRefreshXAML Then
                Return
            End If

            Dim ctrl = CType(d, simonRefreshXAML)
            Dim newContent = CStr(e.NewValue)
            ' WPF invokes this callback only when the value actually changes, so assigning the
            ' same string again raises no RefreshContent.
            ctrl.RaiseRefreshContent(newContent)
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region 'Dependency Properties
    ''' <summary>
    ''' Friend, so code in the same assembly can raise a refresh with a given string without
    ''' changing RealXAML; the args carry this control and the string.
    ''' </summary>
    Friend Sub RaiseRefreshContent(newContent As String)
        Dim tArgs = New RefreshXamlChangeContentEventArgs(Me, newContent)
        RaiseEvent RefreshContent(Me, tArgs)
    End Sub


    Private Sub UserControl_Loaded(sender As Object, e As RoutedEventArgs)

    End Sub



End Class
