' A control that reacts to a left mouse button release in one of two ways. If either Ctrl key is
' held, it shows an info popup at the cursor containing the TargetDataKonfig string. Otherwise it
' opens a modal winSimonTextChange dialog, built from the cache, TargetDataKonfig, a new/edit flag
' taken from Typ, and a multi-line flag taken from MultiLine. showDatum can hide one row of that
' dialog. All four string properties are read only at click time, so changing them has no effect
' before the next click.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports PelnoVia

''' <summary>
''' Interaktionslogik für simonText.xaml
''' </summary>
Partial Public Class simonText
    Inherits SimonControlBase

    ''' <summary>
    ''' Registered with an empty-string default and AffectsRender; its change callback does nothing,
    ''' so the value is used only when the click handler reads it.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty =
        DependencyProperty.Register(
        "TargetDataKonfig",
        GetType(String),
        GetType(simonText),
        New FrameworkPropertyMetadata("",
            FrameworkPropertyMetadataOptions.AffectsRender,
            AddressOf TargetDataKonfigChanged))

    Public Property TargetDataKonfig As String
        Get
            Return DirectCast(GetValue(TargetDataKonfigProperty), String)
        End Get
        Set(value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Intentionally empty: nothing is recomputed on change, and the new value is picked up on the
    ''' next click.
    ''' </summary>
    Private Shared Sub TargetDataKonfigChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub

    ' Beschreibung
    '-------------
    '
    '   Funktion:
    '   ---------
    '
    '       a) Darstellung von SIMON Text-Werten
    '           Der Inhalt des Textes wird anhand der TargetDataKonfig aus dem jeweiligen Datenschema
    '           ausgeführt. Siehe hierzu Schema-Beschreibung "SimonText"

    Public Shared ReadOnly TypProperty As DependencyProperty =
    DependencyProperty.Register(
    "Typ",
    GetType(String),
    GetType(simonText),
    New FrameworkPropertyMetadata("",
    FrameworkPropertyMetadataOptions.AffectsRender,
    AddressOf TypChanged))
    Public Property Typ As String
        Get
            Return DirectCast(GetValue(TypProperty), String)
        End Get
        Set(value As String)
            SetValue(TypProperty, value)
        End Set
    End Property
    Private Shared Sub TypChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Sub wird intern benötigt
    End Sub
    Public Shared ReadOnly showDatumProperty As DependencyProperty =
    DependencyProperty.Register(
    "showDatum",
    GetType(String),
    GetType(simonText),
    New FrameworkPropertyMetadata("",
    FrameworkPropertyMetadataOptions.AffectsRender,
    AddressOf showDatumChanged))

    Public Property showDatum As String
        Get
            Return DirectCast(GetValue(showDatumProperty), String)
        End Get
        Set(value As String)
            SetValue(showDatumProperty, value)
        End Set
    End Property

    Private Shared Sub showDatumChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Sub wird intern benötigt
    End Sub

    ' Multiline
    '----------
    '
    '   - Name     : MultiLine
    '   - Datentyp : String
    '   - Defaultwert : ""
    '   - Inhalt   : Ist der Wert = "True" kann der Text auch in Multiline dargestellt werden

    Public Shared ReadOnly MultiLineProperty As DependencyProperty =
        DependencyProperty.Register(
        "MultiLine",
        GetType(String),
        GetType(simonText),
        New FrameworkPropertyMetadata("",
                                  FrameworkPropertyMetadataOptions.AffectsRender,
                                  AddressOf MultiLineChanged))

    Public Property MultiLine As String
        Get
            Return DirectCast(GetValue(MultiLineProperty), String)
        End Get
        Set(value As String)
            SetValue(MultiLineProperty, value)
        End Set
    End Property

    Private Shared Sub MultiLineChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Sub wird intern benötigt
    End Sub

    ''' <summary>
    ''' Does nothing on load; the control does all its work in the mouse handler.
    ''' </summary>
    Private Sub userControl_Loaded(sender As Object, e As RoutedEventArgs) Handles userControl.Loaded
        ' Wird nur zur Kontrolle durchlaufen
        '-----------------------------------

    End Sub

    Private Sub lbContent_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles userControl.MouseLeftButtonUp
        Try
            ' Fetched once and handed to the dialog constructor below.
            Dim myCache = CacheInstance
            ' Either Ctrl key switches to the info popup instead of the editor; Or evaluates both
            ' key checks.
            If Keyboard.IsKeyDown(Key.LeftCtrl) Or Keyboard.IsKeyDown(Key.RightCtrl) Then
                Dim myInfoText As String = "DataKonfig: " & TargetDataKonfig
                ' Converts the cursor position from control-relative to screen coordinates, so the
                ' popup appears where the user clicked.
                Dim myMousePos = PointToScreen(Mouse.GetPosition(Me))
                ShowSimonInfoWithText(myInfoText, myMousePos)
            Else

                Dim myMultiLine As Boolean = False
                ' The comparison ignores case, so "true", "True" and "TRUE" all enable multi-line;
                ' any other value, including the empty default, leaves it False.
                If UCase(MultiLine) = "TRUE" Then myMultiLine = True

                Dim myWnd As winSimonTextChange
                Dim myDataKonfig As String = TargetDataKonfig
                ' Only "NEW" in any casing passes True as the third argument. "EDIT", the empty
                ' default and any other text all pass False, so the EDIT branch behaves like Case
                ' Else. Example: Typ = "new" becomes "NEW", so True is passed.
                Select Case UCase(Typ)
                    Case "EDIT"
                        myWnd = New winSimonTextChange(myCache, myDataKonfig, False, myMultiLine)
                    Case "NEW"
                        myWnd = New winSimonTextChange(myCache, myDataKonfig, True, myMultiLine)
                    Case Else
                        myWnd = New winSimonTextChange(myCache, myDataKonfig, False, myMultiLine)
                End Select

                ' Das Design wurde angepasst, so dass das Datum entfällt
                ' Das ist aber nur der letzte Schritt vor einer ersatzlosen Streichung
                If showDatum.ToUpper = "FALSE" Then
                    ' Row 1 of the dialog's gdMain grid is collapsed to zero height only when
                    ' showDatum equals "false" in any casing; the empty default keeps the row
                    ' visible.
                    myWnd.gdMain.RowDefinitions(1).Height = New GridLength(0)
                End If
                ' ShowDialog blocks until the dialog closes, so this handler returns only after
                ' the edit is finished.
                myWnd.ShowDialog()

            End If

        Catch ex As Exception
            ' Any exception raised while building or showing the dialog is logged and swallowed,
            ' so a failed click does not propagate further.
            LogError(ex)
        End Try
    End Sub
End Class
