Imports OxyPlot
Imports SiMon

''' <summary>
''' A label that display math formulas
''' </summary>
Public Class MathLabel
    Inherits Label

    ''' <summary>
    ''' Registered under the name "MathString", not "Value"; bindings and styles must use that name.
    ''' </summary>
    Public Shared ReadOnly ValueProperty As DependencyProperty =
        DependencyProperty.Register("MathString", GetType(String),
                                    GetType(MathLabel), New PropertyMetadata("", AddressOf OnMathStringChanged))

    ''' <summary>
    ''' The string to display, an underline notation is expected (e.g. D23_(S2)
    ''' </summary>
    Public Property MathString As String
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(value As String)
            SetValue(ValueProperty, value)
        End Set
    End Property

    Private Shared Sub OnMathStringChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, MathLabel).DisplayAsLabelWithSub()
    End Sub

    Private Sub DisplayAsLabelWithSub()

        ' MathString must not be Nothing; the empty default gives an empty TextBlock.
        Dim valString = MathString

        Dim tb As New TextBlock

        For Iterator = 0 To valString.Length - 1
            Dim run = New Run With {.Text = valString(Iterator),
                                        .FontFamily = FontFamily
                                       }

            ' Guards the look-ahead so the last character is read without indexing past the end.
            If valString.Length > Iterator + 1 Then

                If valString(Iterator + 1) = "_"c Then
                    tb.Inlines.Add(New Run With {.Text = valString(Iterator), .FontFamily = FontFamily})
                    run.BaselineAlignment = BaselineAlignment.Subscript
                    ' Subscripts use 70% of the label's FontSize, e.g. 14 gives 9.8.
                    run.FontSize = 0.7 * FontSize

                    'if following a string with '(' make also the bracket subscript and add everything until the closing ')
                    If valString.Length > Iterator + 2 AndAlso valString(Iterator + 2) = "("c Then

                        ' Changing Iterator inside the For moves where the next pass starts; Next
                        ' still adds one.
                        Iterator += 2 'Set iterator two higher so that next run is at the position of '('
                        'Iterate over the item until you find a ')'
                        While Iterator < valString.Length

                            run = New Run With {.Text = valString(Iterator),
                                                .FontFamily = FontFamily,
                                                .BaselineAlignment = BaselineAlignment.Subscript,
                                                .FontSize = 0.7 * FontSize
                                               }
                            tb.Inlines.Add(run)

                            ' Without a closing ')' the rest of the string stays subscript.
                            If valString(Iterator) = ")"c Then Exit While
                            Iterator += 1
                        End While
                        ' The bracket runs were already added inside the loop, so the add below is
                        ' skipped.
                        Continue For

                    Else
                        Iterator += If(valString.Length > Iterator + 2, 2, 1) 'Set iterator two higher so that next run is at the position after '_'
                        run = New Run With {.Text = valString(Iterator),
                                            .FontFamily = FontFamily,
                                            .BaselineAlignment = BaselineAlignment.Subscript,
                                            .FontSize = 0.7 * FontSize
                                           }
                    End If
                End If
            End If
            tb.Inlines.Add(run)

        Next
        Content = tb
    End Sub

End Class
