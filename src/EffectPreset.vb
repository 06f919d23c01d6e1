''' <summary>Exchange object that expresses the "effect type + parameter values" needed for snapshot processing in efficient mode.
''' Loading a preset rebuilds the effects in the chain to match the recorded Type in order, setting Parameters as properties.
''' Only plain values are passed, never engine references.</summary>
Public Class EffectPreset
    ''' <summary>Effect category. "Parametric" / "GraphicEq" / "Filter" / "Reverb" /
    ''' "PitchShift" / "Chorus" / "Vocoder" / "FreqShifter".</summary>
    Public Property Type As String
    ''' <summary>Optional label the user gives to each slot (empty string allowed).</summary>
    Public Property Name As String
    ''' <summary>Bypass (ON/OFF) flag.</summary>
    Public Property Bypassed As Boolean
    ''' <summary>Property name → value. The keys vary by effect type.
    ''' e.g., Filter is Kind/CutoffHz/Resonance, GraphicEq is Band31..Band16000.</summary>
    Public Property Parameters As Dictionary(Of String, Object)
End Class
