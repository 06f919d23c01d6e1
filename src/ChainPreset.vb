' Bundles effect presets with two decibel master gains and an intensity, default 1.
Imports System.Collections.Generic

Public Class ChainPreset
    Public Property Effects As List(Of EffectPreset)
    Public Property MasterGainDb As Single
    Public Property MasterOutputGainDb As Single
    Public Property Intensity As Single = 1.0F
End Class
