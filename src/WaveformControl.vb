' Renders an array of float samples as a connected line across the control's full width, drawing
' directly in OnRender. Samples and Stroke are dependency properties registered with
' AffectsRender, so assigning either one invalidates the visual and triggers a redraw. Changing
' elements of the same array in place does not call SetValue, so it does not trigger a redraw.
' Each sample takes one evenly spaced x step, and values are clamped to ±1 around the vertical
' midline.
Imports System.Windows
Imports System.Windows.Media

''' <summary>Draws a simple center-baseline mono waveform from Samples (FrameworkElement + OnRender, no external libraries).
''' Returns a flat line for null or empty arrays.</summary>
Public Class WaveformControl
    Inherits FrameworkElement

    Public Shared ReadOnly SamplesProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Samples), GetType(Single()), GetType(WaveformControl),
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender))

    Public Shared ReadOnly StrokeProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Stroke), GetType(Brush), GetType(WaveformControl),
            New FrameworkPropertyMetadata(Brushes.Lime, FrameworkPropertyMetadataOptions.AffectsRender))

    Public Property Samples As Single()
        Get
            Return CType(GetValue(SamplesProperty), Single())
        End Get
        Set(v As Single())
            SetValue(SamplesProperty, v)
        End Set
    End Property

    Public Property Stroke As Brush
        Get
            Return CType(GetValue(StrokeProperty), Brush)
        End Get
        Set(v As Brush)
            SetValue(StrokeProperty, v)
        End Set
    End Property

    Protected Overrides Sub OnRender(dc As DrawingContext)
        MyBase.OnRender(dc)

        Dim w = ActualWidth, h = ActualHeight
        ' Before layout the size is zero, so nothing is drawn.
        If w <= 0 OrElse h <= 0 Then Exit Sub

        Dim data = Samples
        If data Is Nothing OrElse data.Length = 0 Then
            ' No data: draw a center-baseline flat line
            dc.DrawLine(New Pen(Stroke, 1), New Point(0, h / 2), New Point(w, h / 2))
            Exit Sub
        End If

        Dim n = data.Length, midY = h / 2.0, linePen = New Pen(Stroke, 1)
        ' Sample i is placed at x = i * stepX, so the last sample lands on the right edge. For
        ' example, 101 samples at 200 px gives 2 px per sample. With a single sample the loop
        ' never runs, so no line is drawn.
        Dim stepX = If(n > 1, w / (n - 1), w)
        ' For example, h = 100 gives amp = 48, so a sample of 0.5 is drawn at y = 50 - 24 = 26.
        Dim amp = h / 2.0 - 2 ' Amplitude ±1.0 → ±amp (reserve a 2px margin)

        ' WPF's y axis grows downward, so subtracting puts positive samples above the midline.
        Dim prev = New Point(0, midY - Math.Max(-1.0, Math.Min(1.0, data(0))) * amp)
        For i = 1 To n - 1
            Dim x = i * stepX
            Dim y = midY - Math.Max(-1.0, Math.Min(1.0, data(i))) * amp
            dc.DrawLine(linePen, prev, New Point(x, y))
            prev = New Point(x, y)
        Next
    End Sub
End Class
