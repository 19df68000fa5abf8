Option Strict On
Option Explicit On
Option Infer Off


''' <summary>
''' Enthält alle Daten, um den Content des XAML-Views eines <see cref="simonRefreshXAML"/>-Steuerelements zu ändern
''' </summary>
Public Class RefreshXamlChangeContentEventArgs

  Inherits EventArgs

  ''' <summary>
  ''' Das Steuerelement, dessen Inhalt geändert werden soll
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property RefreshControl() As simonRefreshXAML

  ''' <summary>
  ''' Der neue Content
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property XamlContent() As String

  ''' <summary>
  ''' Both values are stored as passed, with no check for Nothing, so handlers must cope with a
  ''' missing control or empty XAML text.
  ''' </summary>
  Public Sub New(refreshControl As simonRefreshXAML, xamlContent As String)

    Me._RefreshControl = refreshControl
    Me._XamlContent = xamlContent

  End Sub

End Class

''' <summary>
''' Event-Argument für Text der Toast-Benachrichtigung
''' </summary>
Public Class ToastNotificationEventArgs

  Inherits EventArgs

  ''' <summary>
  ''' The text is kept as passed, including Nothing or an empty string.
  ''' </summary>
  Public Sub New(toastMessage As String)
    Me._ToastMessage = toastMessage
  End Sub

  ''' <summary>
  ''' Der Text der Toast-Benachrichtigung
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property ToastMessage() As String

End Class
