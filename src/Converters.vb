' Provides WPF binding converters: a boolean-to-Visibility converter, a boolean-to-brush selector,
' a boolean inverter, and a multi-value converter that turns a negative dB value and a track width
' into a bar width. In the boolean converters, inputs that are not Boolean count as False. The
' last three return themselves from ProvideValue, so XAML can use them inline as markup
' extensions. BoolToVisibilityConverter has no ProvideValue and has to be declared as a resource.
Imports System
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Markup   ' MarkupExtension
Imports System.Windows.Media    ' Brush, SolidColorBrush

Public Class BoolToVisibilityConverter
   Implements IValueConverter

   Public Property Collapse As Boolean = True
   Public Property Invert As Boolean = False

   Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object _
      Implements IValueConverter.Convert
      Dim vis As Boolean = False
      If TypeOf value Is Boolean Then vis = CBool(value)
      If Invert Then vis = Not vis
      If vis Then Return Visibility.Visible
      ' Collapse chooses between Collapsed, which frees layout space, and Hidden, which keeps it.
      Return If(Collapse, Visibility.Collapsed, Visibility.Hidden)
   End Function

   Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object _
      Implements IValueConverter.ConvertBack
      If TypeOf value Is Visibility Then
         ' Only Visible maps back to True; Hidden and Collapsed both give False.
         Return CType(value, Visibility) = Visibility.Visible
      End If
      Return False
   End Function
End Class

Public Class BoolToBrush
    Inherits MarkupExtension
    Implements IValueConverter

   ''' <summary>
   ''' Each instance builds its own brushes from these initializers, and both can be replaced from
   ''' XAML.
   ''' </summary>
   Public Property TrueBrush As Brush = New SolidColorBrush(Color.FromRgb(&H0, &HC8, &H53))
   Public Property FalseBrush As Brush = New SolidColorBrush(Color.FromRgb(&HE5, &H39, &H35))

   Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
      Return Me
   End Function

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim b = False
        If TypeOf value Is Boolean Then b = CBool(value)
        If Not b Then
            Return FalseBrush
        End If
        Return TrueBrush
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' DoNothing tells the binding engine to leave the source unchanged.
        Return Binding.DoNothing
    End Function
End Class

Public Class InverseBoolConverter
    Inherits MarkupExtension
    Implements IValueConverter

   Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
      Return Me
   End Function

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim b = False
      If TypeOf value Is Boolean Then b = CBool(value)
      Return Not b
   End Function

   Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
      Dim b = False
      If TypeOf value Is Boolean Then b = CBool(value)
      ' Negates like Convert, so a two-way binding round-trips the inverted value.
      Return Not b
    End Function
End Class

Public Class NegativeDbToWidthConverter
   Inherits MarkupExtension
   Implements IMultiValueConverter

   ' Min Db för full bar (t.ex. -24)
   Public Property MinDb As Double = -24.0

   Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
      Return Me
   End Function

   Public Function Convert(values As Object(), targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
      If values Is Nothing OrElse values.Length < 2 Then Return 0.0

      Dim gr As Double = 0
      ' TryParse leaves gr at 0 when parsing fails, and positive values are forced to 0, so only
      ' reductions widen the bar.
      If values(0) IsNot Nothing AndAlso Double.TryParse(values(0).ToString(), gr) AndAlso gr > 0 Then gr = 0 ' endast negativa värden

      Dim trackW As Double = 0
      If values(1) IsNot Nothing Then Double.TryParse(values(1).ToString(), trackW)
      If trackW <= 0 Then Return 0.0

      Dim range = Math.Abs(MinDb) ' t.ex. 24.0
      ' A MinDb at or near zero would divide by zero below, so the range falls back to 24.
      If range <= 0.0001 Then range = 24.0

      ' 0 → 0 bredd; MinDb → full trackbredd
      Dim t = Math.Min(1.0, Math.Abs(gr) / range)
      ' Example: gr -6, MinDb -24 and a track of 200 give t = 0.25 and a width of 50; anything
      ' beyond MinDb is capped at the full width.
      Return trackW * t
   End Function

   Public Function ConvertBack(value As Object, targetTypes As Type(), parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
      Return New Object() {Binding.DoNothing, Binding.DoNothing}
   End Function
End Class
