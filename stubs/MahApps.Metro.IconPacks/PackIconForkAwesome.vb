' Draws the bold first letter of the Kind name in Foreground, centred, at 80% of the smaller side,
' where the MahApps control draws the Kind's vector glyph.
Imports System.Globalization

''' <summary>
''' Stand-in for MahApps.Metro.IconPacks.PackIconForkAwesome. The real glyph outlines are not at hand,
''' so the icon draws the initial of its Kind's name in Foreground, scaled to its size.
''' </summary>
Public Class PackIconForkAwesome
    Inherits Control

    Public Shared ReadOnly KindProperty As DependencyProperty = DependencyProperty.Register(NameOf(Kind), GetType(PackIconForkAwesomeKind), GetType(PackIconForkAwesome),
        New FrameworkPropertyMetadata(PackIconForkAwesomeKind.Database, FrameworkPropertyMetadataOptions.AffectsRender))

    Public Property Kind As PackIconForkAwesomeKind
        Get
            Return GetValue(KindProperty)
        End Get
        Set(value As PackIconForkAwesomeKind)
            SetValue(KindProperty, value)
        End Set
    End Property

    Protected Overrides Function MeasureOverride(constraint As Size) As Size
        Return New Size(16, 16)
    End Function

    Protected Overrides Sub OnRender(dc As DrawingContext)
        Dim size As Double = Math.Min(ActualWidth, ActualHeight)
        If size <= 0 Then Exit Sub
        Dim glyph As New FormattedText(Kind.ToString().Substring(0, 1), CultureInfo.CurrentUICulture, FlowDirection.LeftToRight,
                                       New Typeface(FontFamily, FontStyles.Normal, FontWeights.Bold, FontStretches.Normal),
                                       size * 0.8, If(Foreground, Brushes.Black), VisualTreeHelper.GetDpi(Me).PixelsPerDip)
        dc.DrawText(glyph, New Point((ActualWidth - glyph.Width) / 2, (ActualHeight - glyph.Height) / 2))
    End Sub
End Class
