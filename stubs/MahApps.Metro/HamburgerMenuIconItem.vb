''' <summary>
''' Stand-in for MahApps.Metro.Controls.HamburgerMenuIconItem: a HamburgerMenu entry with an icon
''' (any content, e.g. a PackIcon), a label and whether it is shown.
''' </summary>
Public Class HamburgerMenuIconItem
    Inherits DependencyObject

    ''' <summary>
    ''' Derives straight from DependencyObject, so the Tag and Command that MahApps' menu items
    ''' carry are absent here.
    ''' </summary>
    Public Shared ReadOnly IconProperty As DependencyProperty = DependencyProperty.Register(NameOf(Icon), GetType(Object), GetType(HamburgerMenuIconItem))
    Public Shared ReadOnly LabelProperty As DependencyProperty = DependencyProperty.Register(NameOf(Label), GetType(String), GetType(HamburgerMenuIconItem))
    Public Shared ReadOnly IsVisibleProperty As DependencyProperty = DependencyProperty.Register(NameOf(IsVisible), GetType(Boolean), GetType(HamburgerMenuIconItem), New PropertyMetadata(True))

    Public Property Icon As Object
        Get
            Return GetValue(IconProperty)
        End Get
        Set(value As Object)
            SetValue(IconProperty, value)
        End Set
    End Property

    Public Property Label As String
        Get
            Return GetValue(LabelProperty)
        End Get
        Set(value As String)
            SetValue(LabelProperty, value)
        End Set
    End Property

    Public Property IsVisible As Boolean
        Get
            Return GetValue(IsVisibleProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsVisibleProperty, value)
        End Set
    End Property
End Class
