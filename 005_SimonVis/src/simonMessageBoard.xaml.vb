' Declares a control with a TargetSystem string dependency property; the property's change
' callback and the delete label's click handler have empty bodies, so neither setting the property
' nor clicking changes anything beyond the re-render.
Imports System.Windows
Imports System.Windows.Input

Class simonMessageBoard
    Inherits SimonControlBase


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

    End Sub
#Region "Properties"
    Private m_TargetSystem As String


#Region "TargetSystem"

    ''' <summary>
    ''' Defaults to an empty string; AffectsRender makes WPF re-render the control whenever the
    ''' value changes.
    ''' </summary>
    Public Shared ReadOnly TargetSystemProperty As DependencyProperty =
    DependencyProperty.Register("TargetSystem", GetType(String), GetType(simonMessageBoard),
    New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender,
    New PropertyChangedCallback(AddressOf TargetSystemChanged)))

    Public Property TargetSystem() As String
        Get
            Return CStr(GetValue(TargetSystemProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TargetSystemProperty, value)
        End Set
    End Property
#End Region

#End Region

    Private Shared Sub TargetSystemChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub
#Region "Mouse Handling"


    Private Sub lbDel_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles lbDel.MouseLeftButtonUp

    End Sub


#End Region

End Class
