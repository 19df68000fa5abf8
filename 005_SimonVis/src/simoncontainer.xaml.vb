' Shows or hides content by comparing a numeric value against optional lower and upper bounds, all
' supplied as strings through dependency properties. A change of VisibilityValue runs
' VisibilityValueChanged, which reads VisibilityFrom, VisibilityTo, CollapsedInsteadOfHidden and
' Inverted and writes the outcome into VisVal. The change callbacks of the other properties do
' nothing, so their new values take effect only on the next VisibilityValue change. Releasing the
' left mouse button over the control while Ctrl is held shows a popup with its data configuration
' name and bounds.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

Public Class simonContainer
    Inherits SimonControlBase

    'Gesamtes Container wird wenn Visibility auf False ist unsichtbar gemacht.

    Public Shared ReadOnly VisValProperty As DependencyProperty =
                               DependencyProperty.Register(
                               NameOf(VisVal),
                               GetType(System.Windows.Visibility),
                               GetType(simonContainer),
                               New FrameworkPropertyMetadata(Visibility.Visible _
                                                             , FrameworkPropertyMetadataOptions.BindsTwoWayByDefault _
                                                               , New PropertyChangedCallback(AddressOf VisValChanged) _
                                            ))

    ''' <summary>
    ''' Result of the range check written by VisibilityValueChanged. A value set directly holds only
    ''' until the next VisibilityValue change.
    ''' </summary>
    Public Property VisVal() As System.Windows.Visibility
        Get
            Return CType(GetValue(VisValProperty), System.Windows.Visibility)
        End Get
        Set(ByVal value As System.Windows.Visibility)
            SetValue(VisValProperty, value)
        End Set
    End Property

    Private Shared Sub VisValChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub


    ''' <summary>
    ''' Name of the data entry behind the value. In this class it is only shown in the Ctrl+click
    ''' info popup.
    ''' </summary>
    Public Shared ReadOnly VisibilityDataKonfigProperty As DependencyProperty =
                               DependencyProperty.Register(
                               NameOf(VisibilityDataKonfig),
                               GetType(String),
                               GetType(simonContainer),
                               New FrameworkPropertyMetadata(String.Empty _
                                                             , FrameworkPropertyMetadataOptions.BindsTwoWayByDefault _
                                                             , New PropertyChangedCallback(AddressOf VisibilityDataKonfigChanged) _
                                            ))
    Public Property VisibilityDataKonfig() As String
        Get
            Return CType(GetValue(VisibilityDataKonfigProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(VisibilityDataKonfigProperty, value)
        End Set
    End Property

    Private Shared Sub VisibilityDataKonfigChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Current value as text. Changing it is the only trigger that recomputes VisVal.
    ''' </summary>
    Public Shared ReadOnly VisibilityValueProperty As DependencyProperty =
                               DependencyProperty.Register(
                               NameOf(VisibilityValue),
                               GetType(String),
                               GetType(simonContainer),
                               New FrameworkPropertyMetadata(String.Empty _
                                                             , FrameworkPropertyMetadataOptions.BindsTwoWayByDefault _
                                                             , New PropertyChangedCallback(AddressOf VisibilityValueChanged) _
                                            ))

    Public Property VisibilityValue() As String
        Get
            Return CType(GetValue(VisibilityValueProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(VisibilityValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Compares the value with the bounds inclusively and sets VisVal to Visible, or to Hidden or
    ''' Collapsed when out of range, then applies inversion. Example: with From "10" and To "20",
    ''' value "15" gives Visible and value "25" gives Hidden, or Collapsed when
    ''' CollapsedInsteadOfHidden is True. When Inverted is also True, those two results swap.
    ''' </summary>
    Private Shared Sub VisibilityValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        Try

            ' maxval is only a scratch target for the parse checks further down. The lower bound
            ' lands in minval, the upper bound in maxvis and the value itself in minvis.
            Dim maxval As Decimal = 0
            Dim minval As Decimal = 0
            Dim maxvis As Decimal = 0
            Dim minvis As Decimal = 0
            Dim setWithoutVis As Boolean = False
            Dim inv = CType(d.GetValue(InvertedProperty), Boolean)

            ' Each TryParse uses the current culture and leaves 0 on failure, so a non-numeric
            ' value compares as 0.
            Decimal.TryParse(d.GetValue(VisibilityFromProperty), minval)
            Decimal.TryParse(d.GetValue(VisibilityToProperty), maxvis)
            Decimal.TryParse(d.GetValue(VisibilityValueProperty), minvis)
            ' setWithoutVis decides between Collapsed and Hidden for every out-of-range result
            ' below.
            Boolean.TryParse(d.GetValue(CollapsedInsteadOfHiddenProperty), setWithoutVis)

            ' When both bounds are present, the control is visible only when From <= value <= To.
            ' With From "10" and To "20" it shows at 10 and at 20 but hides at 9.5.
            If Not String.IsNullOrEmpty(d.GetValue(VisibilityFromProperty)) And Not String.IsNullOrEmpty(d.GetValue(VisibilityToProperty)) Then

                If minval <= minvis And maxvis >= minvis Then
                    d.SetValue(VisValProperty, Visibility.Visible)
                Else
                    If setWithoutVis Then
                        d.SetValue(VisValProperty, Visibility.Collapsed)
                    Else
                        d.SetValue(VisValProperty, Visibility.Hidden)
                    End If
                End If

            ElseIf String.IsNullOrEmpty(d.GetValue(VisibilityFromProperty)) And String.IsNullOrEmpty(d.GetValue(VisibilityToProperty)) Then
                ' When neither bound is set there is no restriction, so the control is Visible
                ' before inversion.
                d.SetValue(VisValProperty, Visibility.Visible)
            Else

                ' When only one bound is set, the lower bound alone requires value >= From and the
                ' upper bound alone requires value <= To. The result here is provisional because
                ' of the parse check that follows.
                If Not String.IsNullOrEmpty(d.GetValue(VisibilityFromProperty)) Then
                    If minval <= minvis Then
                        d.SetValue(VisValProperty, Visibility.Visible)
                    Else
                        If setWithoutVis Then
                            d.SetValue(VisValProperty, Visibility.Collapsed)
                        Else
                            d.SetValue(VisValProperty, Visibility.Hidden)
                        End If
                    End If
                End If

                If Not String.IsNullOrEmpty(d.GetValue(VisibilityToProperty)) Then
                    If maxvis >= minvis Then
                        d.SetValue(VisValProperty, Visibility.Visible)
                    Else
                        If setWithoutVis Then
                            d.SetValue(VisValProperty, Visibility.Collapsed)
                        Else
                            d.SetValue(VisValProperty, Visibility.Hidden)
                        End If
                    End If
                End If


            End If

            ' If either bound does not parse as a decimal, including when it is empty, VisVal is
            ' forced to Visible. A single-bound case always has one empty bound, so it ends
            ' Visible here whatever the comparison above gave. For example, From "10", To empty
            ' and value "5" ends Visible.
            If Decimal.TryParse(d.GetValue(VisibilityFromProperty), maxval) = False Or Decimal.TryParse(d.GetValue(VisibilityToProperty), maxval) = False Then
                d.SetValue(VisValProperty, Visibility.Visible)
            End If


            ' Inversion reads the state just computed. Visible, whose enum value is 0, becomes
            ' Hidden or Collapsed, and Hidden or Collapsed becomes Visible.
            If inv Then
                If CByte(d.GetValue(VisValProperty)) = 0 Then
                    If setWithoutVis Then
                        d.SetValue(VisValProperty, Visibility.Collapsed)
                    Else
                        d.SetValue(VisValProperty, Visibility.Hidden)
                    End If
                Else
                    d.SetValue(VisValProperty, Visibility.Visible)
                End If

            End If

        Catch ex As Exception
            ' An exception while reading or converting the values is logged, and VisVal stays as
            ' it was when the error occurred.
            Logging.LogError(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Inclusive lower bound as text. An empty string means there is no lower bound.
    ''' </summary>
    Public Shared ReadOnly VisibilityFromProperty As DependencyProperty =
                               DependencyProperty.Register(
                               NameOf(VisibilityFrom),
                               GetType(String),
                               GetType(simonContainer),
                               New FrameworkPropertyMetadata(String.Empty _
                                                             , FrameworkPropertyMetadataOptions.BindsTwoWayByDefault _
                                                             , New PropertyChangedCallback(AddressOf VisibilityFromChanged) _
                                            ))
    Public Property VisibilityFrom() As String
        Get
            Return CType(GetValue(VisibilityFromProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(VisibilityFromProperty, value)
        End Set
    End Property

    Private Shared Sub VisibilityFromChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub


    ''' <summary>
    ''' Inclusive upper bound as text. An empty string means there is no upper bound.
    ''' </summary>
    Public Shared ReadOnly VisibilityToProperty As DependencyProperty =
                               DependencyProperty.Register(
                               NameOf(VisibilityTo),
                               GetType(String),
                               GetType(simonContainer),
                               New FrameworkPropertyMetadata(String.Empty _
                                                             , FrameworkPropertyMetadataOptions.BindsTwoWayByDefault _
                                                             , New PropertyChangedCallback(AddressOf VisibilityToChanged) _
                                            ))
    Public Property VisibilityTo() As String
        Get
            Return CType(GetValue(VisibilityToProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(VisibilityToProperty, value)
        End Set
    End Property

    Private Shared Sub VisibilityToChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' When True, out-of-range results use Collapsed, which gives up the layout space, instead of
    ''' Hidden, which keeps it.
    ''' </summary>
    Public Shared ReadOnly CollapsedInsteadOfHiddenProperty As DependencyProperty =
                               DependencyProperty.Register(
                               NameOf(CollapsedInsteadOfHidden),
                               GetType(Boolean),
                               GetType(simonContainer),
                               New FrameworkPropertyMetadata(False _
                                                             , FrameworkPropertyMetadataOptions.BindsTwoWayByDefault _
                                                             , New PropertyChangedCallback(AddressOf CollapsedInsteadOfHiddenChanged) _
                                            ))
    Public Property CollapsedInsteadOfHidden() As Boolean
        Get
            Return CType(GetValue(CollapsedInsteadOfHiddenProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(CollapsedInsteadOfHiddenProperty, value)
        End Set
    End Property


    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.


    End Sub

    Private Shared Sub CollapsedInsteadOfHiddenChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Flips the computed result as the last step of VisibilityValueChanged, so a control that
    ''' would be shown is hidden and one that would be hidden is shown.
    ''' </summary>
    Public Shared ReadOnly InvertedProperty As DependencyProperty =
                               DependencyProperty.Register(
                               NameOf(Inverted),
                               GetType(Boolean),
                               GetType(simonContainer),
                               New FrameworkPropertyMetadata(False _
                                                             , FrameworkPropertyMetadataOptions.BindsTwoWayByDefault _
                                                             , New PropertyChangedCallback(AddressOf InvertedChanged) _
                                            ))
    Public Property Inverted() As Boolean
        Get
            Return CType(GetValue(InvertedProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(InvertedProperty, value)
        End Set
    End Property

    Private Shared Sub InvertedChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

    End Sub


    ''' <summary>
    ''' Ctrl+left-click diagnostic. It builds a three-line text of DataKonfig, VisibilityFrom and
    ''' VisibilityTo and passes it, with the cursor's screen position, to the shared info popup.
    ''' Without Ctrl the click does nothing here.
    ''' </summary>
    Private Sub userControl_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles userControl.MouseLeftButtonUp

        Try


            If (Keyboard.IsKeyDown(Key.LeftCtrl) Or Keyboard.IsKeyDown(Key.RightCtrl)) Then
                Dim s As String = "DataKonfig: " & Me.VisibilityDataKonfig & Environment.NewLine & "VisibilityFrom: " & _
                    Me.VisibilityFrom & Environment.NewLine & "VisibilityTo: " & Me.VisibilityTo

                Dim pos As Point
                ' Takes the mouse position relative to this control and converts it to screen
                ' coordinates, so the popup opens at the cursor.
                pos = Me.PointToScreen(Mouse.GetPosition(Me))

                SimonVis.SimonControlBase.ShowSimonInfoWithText(s, pos)
            End If
        Catch ex As Exception
            ' A failure while building or showing the popup is only logged.
            Logging.LogError(ex)
        End Try

    End Sub
End Class
