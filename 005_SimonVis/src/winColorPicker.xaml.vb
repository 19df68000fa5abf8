' Exposes a nullable Color as a WPF dependency property on the window and repeats each change as a
' PropertyChanged notification, so listeners of either mechanism see it. Setting Color goes
' through SetValue, which calls the shared ColorChanged callback, which raises PropertyChanged on
' that instance.
Imports System.Windows
Imports System.Windows.Media
Imports System.Runtime.CompilerServices
Imports System.ComponentModel

Public Class winColorPicker
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The default is Transparent, and AffectsRender makes WPF redraw the window whenever the value
    ''' changes.
    ''' </summary>
    Public Shared ReadOnly ColorProperty As DependencyProperty = DependencyProperty.Register(NameOf(Color), GetType(Color?), GetType(winColorPicker), New FrameworkPropertyMetadata(System.Windows.Media.Colors.Transparent, FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf ColorChanged)))

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property Color As Color?
        Get
            Return GetValue(ColorProperty)
        End Get
        Set(value As Color?)
            SetValue(ColorProperty, value)
        End Set
    End Property

    Private Shared Sub ColorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If d IsNot Nothing Then
            If TypeOf d Is winColorPicker Then
                Dim sender As winColorPicker = CType(d, winColorPicker)
                ' Raised under the name "Color", so the notification names the property rather
                ' than this callback.
                sender.RaisePropertyChanged(NameOf(Color))
            End If
        End If
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
