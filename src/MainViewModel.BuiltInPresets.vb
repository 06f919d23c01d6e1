Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Interop
Imports Microsoft.Win32
Imports NAudio.CoreAudioApi

Partial Public Class MainViewModel
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Rebuilds the effect chain from scratch for the built-in preset named by key. The current
    ''' effect objects are snapshotted and Effects is emptied. The single matching Case then
    ''' constructs fresh effects through AddEffect in chain order and sets MasterOut.GainDb. For
    ''' keys starting with "All Effects", every new stage is then bypassed, and four follow-up calls
    ''' finish the change on the completed chain. A key must equal a Case label to build anything.
    ''' </summary>
    Private Sub ApplyBuiltInPreset(key As String)
        ' This guard runs before anything is changed. A null preset list or an unlisted key
        ' returns with the current chain, master gain and engine untouched. A key that passes here
        ' but matches no Case below still clears the chain. PushChainToEngine then runs with an
        ' empty Effects list and MasterOut.GainDb unchanged.
        If BuiltInPresets Is Nothing OrElse Not BuiltInPresets.Contains(key) Then Return

        ' ToList copies the effects before Effects.Clear runs. A lazy Select over Effects would
        ' only be enumerated after the clear and would yield nothing, so ReleaseRemovedEffects
        ' would get no old effects. The list holds the effect objects, not their view models,
        ' because the clear removes those view models from Effects.
        Dim oldEffects = Effects.Select(Function(vm) vm.Effect).ToList()

        ' Clearing before the Select lets each Case start from an empty list, so the first
        ' AddEffect of a case becomes item 0 of the new chain. There is no Try here. If a
        ' constructor or AddEffect throws partway through a Case, the exception leaves the method
        ' with Effects holding only the stages added so far, and the closing calls after the
        ' Select do not run.
        Effects.Clear()

        ' Every case builds new effect objects in call order. Each case starts with High Pass and
        ' ends with Limiter, and no setting from the previous chain carries over. A stage a preset
        ' leaves out is absent from the chain, not bypassed.
        Select Case key
            ' Both neutral keys share this branch. It adds 16 stages, more than any other case. It
            ' is also the only case that builds a PhaserEffect or a TremoloEffect, so those two
            ' stages reach the chain only here, and there they end bypassed by the prefix check
            ' after the Select.
            Case "All Effects (Neutral)", "All Effects (Neutral - Light)"
                ' Contains is ordinal and case-sensitive, so only "Light" with this exact casing
                ' sets the flag. The flag reaches only the Phaser; every other stage is built the
                ' same for both neutral keys.
                Dim lightCpu = key.Contains("Light")
                ' The 20 Hz cutoff is the lowest High Pass in any case. The other cases range from
                ' 60 Hz (ASMR Whisper) up to 600 Hz (Megaphone).
                AddEffect(New HighPassEffect() With {.CutoffHz = 20}, "High Pass", False)
                ' ReductionDb 0 with Ratio 1 applies no gain change whatever the threshold.
                AddEffect(New NoiseReductionEffect() With {
                        .ThresholdDb = -80,
                        .ReductionDb = 0,
                        .Ratio = 1,
                        .HysteresisDb = 0,
                        .AttackMs = 5,
                        .ReleaseMs = 120
                    }, "Noise Reduction", False)
                AddEffect(New AutoTuneEffect() With {.Amount = 0}, "AutoTune", False)
                ' EqualizerEffect and DeEsserEffect keep their own defaults here. The other
                ' neutral stages have their pass-through values set explicitly.
                AddEffect(New EqualizerEffect(), "Equalizer", False)
                ' De-Esser stages are built in six cases: this one, Podcast, DefaultFreePreset,
                ' Streamer Talk, Bedroom Pop Airy and K-Pop Shine. This branch sets nothing on it
                ' and Podcast sets its full band and ratio. The other four change ThresholdDb
                ' alone, to -28 or -30 dB.
                AddEffect(New DeEsserEffect(), "De-Esser", False)
                ' Ratio 1 with a 0 dB threshold and no makeup leaves level unchanged: a signal 6
                ' dB over threshold comes out 6 / 1 = 6 dB over. Likewise Wet 0 with Dry 1, and
                ' Mix 0, pass only the dry signal. The 20 Hz high pass and the 20 kHz low pass sit
                ' at the edges of the audible band.
                AddEffect(New CompressorEffect() With {.ThresholdDb = 0, .Ratio = 1, .AttackMs = 10, .ReleaseMs = 100, .MakeupDb = 0}, "Compressor", False)
                AddEffect(New DistortionEffect() With {.Mix = 0, .OutputDb = 0}, "Saturation", False)
                ' Only this branch and Robot Whisper build a VocoderEffect. Robot Whisper sets Mix
                ' 0.8, Bands 24 and StereoWidth 0.6. Here only Mix is given, so Bands and
                ' StereoWidth stay at VocoderEffect's defaults.
                AddEffect(New VocoderEffect() With {.Mix = 0}, "Vocoder", False)
                AddEffect(New DoublerEffect() With {.Wet = 0, .Dry = 1}, "Doubler", False)
                AddEffect(New PhaserEffect() With {.Mix = 0, .LightCpu = lightCpu}, "Phaser", False)
                AddEffect(New ChorusEffect() With {.Wet = 0, .Dry = 1}, "Chorus", False)
                AddEffect(New TremoloEffect() With {.Mix = 0, .Depth = 0}, "Tremolo", False)
                AddEffect(New DelayEffect() With {.Wet = 0, .Dry = 1}, "Delay", False)
                AddEffect(New ReverbEffect() With {.Wet = 0, .Dry = 1}, "Reverb", False)
                AddEffect(New LowPassEffect() With {.CutoffHz = 20000}, "Low Pass", False)
                ' CeilingDb 0 is a linear peak of 10^(0/20) = 1.0, the highest Limiter ceiling in
                ' any case.
                AddEffect(New LimiterEffect() With {.CeilingDb = 0, .ReleaseMs = 100}, "Limiter", False)
                ' Every case sets master gain back to 0 dB, so any master gain set before a preset
                ' is applied does not carry over.
                MasterOut.GainDb = 0
            Case "Podcast / Clean Vocal"
                AddEffect(New HighPassEffect() With {.CutoffHz = 80}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                ' HighGainDb 1.5 is a factor of 10^(1.5/20) ≈ 1.19 on the high band, while low and
                ' mid stay at 0 dB. The band frequencies sit log2(1200/120) ≈ 3.3 and
                ' log2(6000/1200) ≈ 2.3 octaves apart. Across this method, HighFreq runs from 4000
                ' Hz (Broadcast Radio, Lo-Fi Phone) to 12000 Hz (Bedroom Pop Airy).
                AddEffect(New EqualizerEffect() With {.LowGainDb = 0, .MidGainDb = 0, .HighGainDb = 1.5, .LowFreq = 120, .MidFreq = 1200, .HighFreq = 6000}, "Equalizer", False)
                ' Podcast is the only case that sets the De-Esser's Ratio, MaxReductionDb and
                ' band, and its -35 dB threshold is the lowest De-Esser threshold anywhere. The
                ' 4500–10000 Hz band spans log2(10000/4500) ≈ 1.15 octaves. The 14000 Hz Low Pass
                ' later in this chain lies above its top edge.
                AddEffect(New DeEsserEffect() With {.ThresholdDb = -35, .Ratio = 6, .MaxReductionDb = -10, .LowFreqHz = 4500, .HighFreqHz = 10000}, "De-Esser", False)
                ' With Ratio 3 above -18 dB, a -9 dB peak sits 9 dB over the threshold and comes
                ' out 3 dB over, at -15 dB. MakeupDb 3 then lifts it to -12 dB, still under the
                ' Limiter's -1 dB ceiling.
                AddEffect(New CompressorEffect() With {.ThresholdDb = -18, .Ratio = 3, .AttackMs = 5, .ReleaseMs = 80, .MakeupDb = 3}, "Compressor", False)
                AddEffect(New LowPassEffect() With {.CutoffHz = 14000}, "Low Pass", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.25, .Damping = 0.2, .Wet = 0.08, .Dry = 1, .Width = 0.4}, "Reverb", False)
                ' CeilingDb -1 is a linear peak of 10^(-1/20) ≈ 0.891. The -0.8 ceilings elsewhere
                ' allow about 0.912, -1.5 allows about 0.841, and -2 allows about 0.794.
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 100}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Rock Vocal"
                AddEffect(New HighPassEffect() With {.CutoffHz = 100}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = -1, .MidGainDb = 2, .HighGainDb = 2.5, .LowFreq = 120, .MidFreq = 1600, .HighFreq = 7000}, "Equalizer", False)
                ' Saturation precedes Compressor here, so the compressor works on the saturated
                ' signal; Gravel Arena Rock puts the pair the other way round. DriveDb 6 and
                ' OutputDb -3 sum to +3 dB, a factor of about 10^(3/20) ≈ 1.41.
                AddEffect(New DistortionEffect() With {.DriveDb = 6, .OutputDb = -3, .Mix = 0.4, .ToneHz = 8000}, "Saturation", False)
                ' With Ratio 4 above -20 dB, a -8 dB peak sits 12 dB over and leaves 3 dB over, at
                ' -17 dB. MakeupDb 3 brings it to -14 dB. The 10 ms attack is slower than the 2 ms
                ' used by Rap Vocal Punch and Metal Core.
                AddEffect(New CompressorEffect() With {.ThresholdDb = -20, .Ratio = 4, .AttackMs = 10, .ReleaseMs = 120, .MakeupDb = 3}, "Compressor", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.5, .Damping = 0.3, .Wet = 0.15, .Dry = 1, .Width = 0.7}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 120}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Pop Vocal Tight"
                AddEffect(New HighPassEffect() With {.CutoffHz = 90}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = -0.5, .MidGainDb = 1.5, .HighGainDb = 3, .LowFreq = 120, .MidFreq = 1800, .HighFreq = 8000}, "Equalizer", False)
                AddEffect(New CompressorEffect() With {.ThresholdDb = -22, .Ratio = 4.5, .AttackMs = 3, .ReleaseMs = 90, .MakeupDb = 4}, "Compressor", False)
                AddEffect(New ChorusEffect() With {.RateHz = 0.8, .DepthMs = 4, .DelayMs = 8, .Wet = 0.15, .Dry = 1, .Feedback = 0.1, .Width = 0.6}, "Chorus", False)
                ' 280 ms is one beat at 60000 / 280 ≈ 214.3 BPM, or an eighth note at about 107.1
                ' BPM. Every delay in this method with PingPong True uses 230 ms or more, and
                ' every one with PingPong False uses 140 ms or less.
                AddEffect(New DelayEffect() With {.TimeMs = 280, .Feedback = 0.25, .Wet = 0.12, .Dry = 1, .PingPong = True}, "Delay", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.45, .Damping = 0.35, .Wet = 0.18, .Dry = 1, .Width = 0.8}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 120}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Rap Vocal Punch"
                AddEffect(New HighPassEffect() With {.CutoffHz = 120}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = -1.5, .MidGainDb = 2.5, .HighGainDb = 1, .LowFreq = 150, .MidFreq = 1500, .HighFreq = 9000}, "Equalizer", False)
                AddEffect(New DistortionEffect() With {.DriveDb = 9, .OutputDb = -6, .Mix = 0.25, .ToneHz = 9000}, "Saturation", False)
                ' With Ratio 5 above -24 dB, a -4 dB peak sits 20 dB over and leaves 4 dB over, at
                ' -20 dB. MakeupDb 5 lifts it to -15 dB. At 48000 Hz, the 2 ms attack spans 0.002
                ' × 48000 = 96 frames.
                AddEffect(New CompressorEffect() With {.ThresholdDb = -24, .Ratio = 5, .AttackMs = 2, .ReleaseMs = 70, .MakeupDb = 5}, "Compressor", False)
                ' 360 ms is one beat at 60000 / 360 ≈ 166.7 BPM. The Reverb after it has Wet 0.08,
                ' shared with Podcast and Megaphone; only Metal Core, at 0.06, is drier.
                AddEffect(New DelayEffect() With {.TimeMs = 360, .Feedback = 0.22, .Wet = 0.14, .Dry = 1, .PingPong = True}, "Delay", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.35, .Damping = 0.3, .Wet = 0.08, .Dry = 1, .Width = 0.7}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 100}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Choir Ambient"
                AddEffect(New HighPassEffect() With {.CutoffHz = 80}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = 0, .MidGainDb = -1, .HighGainDb = 1, .LowFreq = 120, .MidFreq = 1000, .HighFreq = 6000}, "Equalizer", False)
                ' With Ratio 2 above -16 dB, a -6 dB peak sits 10 dB over and leaves 5 dB over, at
                ' -11 dB. MakeupDb 2 raises it to -9 dB. A 15 ms attack is the longest Compressor
                ' attack in any case, shared with Grunge Raw Room, Jazz Lounge and Cathedral.
                AddEffect(New CompressorEffect() With {.ThresholdDb = -16, .Ratio = 2, .AttackMs = 15, .ReleaseMs = 200, .MakeupDb = 2}, "Compressor", False)
                ' DepthMs 8 is the deepest Chorus setting in this method; the other chorus presets
                ' use 3 to 6 ms.
                AddEffect(New ChorusEffect() With {.RateHz = 0.6, .DepthMs = 8, .DelayMs = 10, .Wet = 0.2, .Dry = 1, .Feedback = 0.05, .Width = 0.5}, "Chorus", False)
                ' PreDelayMs is set only in some presets; where it is left out, ReverbEffect's
                ' default applies. Dry is 1 in every preset, so changing a reverb's depth means
                ' changing Wet alone.
                AddEffect(New ReverbEffect() With {.RoomSize = 0.8, .Damping = 0.4, .Wet = 0.36, .Dry = 1, .Width = 0.9, .PreDelayMs = 25}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 150}, "Limiter", False)
                MasterOut.GainDb = 0
            ' EDM Lead is the only case with no Compressor. Like Trap Adlibs, LoFi Vintage and
            ' Robot Whisper, it also has no Equalizer, so after Saturation the Limiter is its only
            ' dynamics stage.
            Case "EDM Lead"
                AddEffect(New HighPassEffect() With {.CutoffHz = 100}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                ' Scale and PitchQuality are not set here, so they keep AutoTuneEffect's defaults.
                ' Only the four chromatic presets set them explicitly.
                AddEffect(New AutoTuneEffect() With {.Amount = 0.9, .SpeedMs = 15, .ToleranceCents = 4, .Humanize = 0.1}, "AutoTune", False)
                AddEffect(New DistortionEffect() With {.DriveDb = 8, .OutputDb = -4, .Mix = 0.5, .ToneHz = 12000}, "Saturation", False)
                ' RateHz 1 is one modulation cycle per second, the fastest Chorus in any case. The
                ' slowest are LoFi Vintage and Dream Echo at 0.4 Hz, which is 2.5 s per cycle.
                AddEffect(New ChorusEffect() With {.RateHz = 1, .DepthMs = 6, .DelayMs = 8, .Wet = 0.25, .Dry = 1, .Feedback = 0.1, .Width = 0.8}, "Chorus", False)
                AddEffect(New DelayEffect() With {.TimeMs = 320, .Feedback = 0.35, .Wet = 0.22, .Dry = 1, .PingPong = True}, "Delay", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.6, .Damping = 0.4, .Wet = 0.22, .Dry = 1, .Width = 0.9}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 120}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Acoustic Warm"
                AddEffect(New HighPassEffect() With {.CutoffHz = 70}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = 1, .MidGainDb = -1, .HighGainDb = 1.5, .LowFreq = 100, .MidFreq = 800, .HighFreq = 7000}, "Equalizer", False)
                ' With Ratio 2.5 above -18 dB, a -8 dB peak sits 10 dB over and leaves 4 dB over,
                ' at -14 dB. MakeupDb 2 lifts it to -12 dB. The Equalizer ahead of it adds 1 dB at
                ' 100 Hz and removes 1 dB at 800 Hz, so the compressor sees that tilted signal.
                AddEffect(New CompressorEffect() With {.ThresholdDb = -18, .Ratio = 2.5, .AttackMs = 10, .ReleaseMs = 120, .MakeupDb = 2}, "Compressor", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.4, .Damping = 0.3, .Wet = 0.15, .Dry = 1, .Width = 0.7}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 120}, "Limiter", False)
                MasterOut.GainDb = 0
            ' Broadcast Radio and Lo-Fi Phone, together with Streamer Talk, are the only cases
            ' with no Reverb stage. This chain ends Compressor, Low Pass at 5000 Hz, Limiter.
            Case "Broadcast Radio"
                AddEffect(New HighPassEffect() With {.CutoffHz = 120}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = 2, .MidGainDb = 1, .HighGainDb = -1, .LowFreq = 150, .MidFreq = 1000, .HighFreq = 4000}, "Equalizer", False)
                ' With Ratio 6 above -26 dB, a -8 dB peak sits 18 dB over and leaves 3 dB over, at
                ' -23 dB. MakeupDb 6 lifts it to -17 dB, still under this preset's -1.5 dB Limiter
                ' ceiling.
                AddEffect(New CompressorEffect() With {.ThresholdDb = -26, .Ratio = 6, .AttackMs = 2, .ReleaseMs = 80, .MakeupDb = 6}, "Compressor", False)
                AddEffect(New LowPassEffect() With {.CutoffHz = 5000}, "Low Pass", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1.5, .ReleaseMs = 80}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "ASMR Whisper"
                AddEffect(New HighPassEffect() With {.CutoffHz = 60}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = -2, .MidGainDb = -1, .HighGainDb = 4, .LowFreq = 120, .MidFreq = 1500, .HighFreq = 10000}, "Equalizer", False)
                ' Ratio 1.8 is the gentlest Compressor ratio apart from the neutral 1, and the
                ' steepest is Megaphone's 8. With a -28 dB threshold, a -10 dB peak sits 18 dB
                ' over and leaves 10 dB over, at -18 dB; MakeupDb 6 lifts it to -12 dB. The 250 ms
                ' release is the longest of any case.
                AddEffect(New CompressorEffect() With {.ThresholdDb = -28, .Ratio = 1.8, .AttackMs = 10, .ReleaseMs = 250, .MakeupDb = 6}, "Compressor", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.35, .Damping = 0.4, .Wet = 0.2, .Dry = 1, .Width = 0.8, .PreDelayMs = 10}, "Reverb", False)
                ' Low Pass follows Reverb here, while in Podcast it precedes it. In this order the
                ' reverb output is also cut above 16 kHz.
                AddEffect(New LowPassEffect() With {.CutoffHz = 16000}, "Low Pass", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -2, .ReleaseMs = 150}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "LoFi Vintage"
                ' With a 180 Hz High Pass and a 3800 Hz Low Pass, the pass band spans
                ' log2(3800/180) ≈ 4.4 octaves. Only Lo-Fi Phone (400–3400 Hz, about 3.1 octaves)
                ' and Megaphone (600–4500 Hz, about 2.9) bound the signal more narrowly.
                AddEffect(New HighPassEffect() With {.CutoffHz = 180}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                ' Unlike most presets, Low Pass comes before Saturation here. Harmonics the
                ' saturation adds above 3800 Hz are therefore not removed by this filter.
                AddEffect(New LowPassEffect() With {.CutoffHz = 3800}, "Low Pass", False)
                AddEffect(New DistortionEffect() With {.DriveDb = 4, .OutputDb = -2, .Mix = 0.35, .ToneHz = 6000}, "Saturation", False)
                AddEffect(New ChorusEffect() With {.RateHz = 0.4, .DepthMs = 5, .DelayMs = 6, .Wet = 0.2, .Dry = 1, .Feedback = 0.05, .Width = 0.3}, "Chorus", False)
                ' The Compressor follows Chorus here. Every other case that has both puts the
                ' Compressor first, so only this chain compresses the chorused signal.
                AddEffect(New CompressorEffect() With {.ThresholdDb = -18, .Ratio = 3, .AttackMs = 5, .ReleaseMs = 120, .MakeupDb = 2}, "Compressor", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.3, .Damping = 0.5, .Wet = 0.12, .Dry = 1, .Width = 0.6}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -2, .ReleaseMs = 120}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Metal Core"
                AddEffect(New HighPassEffect() With {.CutoffHz = 140}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = -2, .MidGainDb = 3, .HighGainDb = 1, .LowFreq = 150, .MidFreq = 2000, .HighFreq = 9000}, "Equalizer", False)
                ' HardClip is set only here and in Megaphone, and PreEmphasis only in Industrial
                ' Shout and Megaphone. Every other Saturation keeps DistortionEffect's defaults
                ' for both.
                AddEffect(New DistortionEffect() With {.DriveDb = 12, .OutputDb = -8, .Mix = 0.5, .ToneHz = 9000, .HardClip = True}, "Saturation", False)
                ' With Ratio 6 above -24 dB, a -6 dB peak sits 18 dB over and leaves 3 dB over, at
                ' -21 dB. MakeupDb 6 lifts it to -15 dB. The Saturation before it has DriveDb 12
                ' and OutputDb -8, which sum to +4 dB.
                AddEffect(New CompressorEffect() With {.ThresholdDb = -24, .Ratio = 6, .AttackMs = 2, .ReleaseMs = 90, .MakeupDb = 6}, "Compressor", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.25, .Damping = 0.4, .Wet = 0.06, .Dry = 1, .Width = 0.6}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -0.8, .ReleaseMs = 120}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Country Bright"
                AddEffect(New HighPassEffect() With {.CutoffHz = 90}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = -1, .MidGainDb = 1, .HighGainDb = 3, .LowFreq = 120, .MidFreq = 1500, .HighFreq = 10000}, "Equalizer", False)
                AddEffect(New CompressorEffect() With {.ThresholdDb = -20, .Ratio = 3, .AttackMs = 5, .ReleaseMs = 120, .MakeupDb = 4}, "Compressor", False)
                ' 110 ms falls among the short delays, all of which have PingPong False. Only Punk
                ' Garage, at 90 ms, is shorter.
                AddEffect(New DelayEffect() With {.TimeMs = 110, .Feedback = 0.15, .Wet = 0.12, .Dry = 1, .PingPong = False}, "Delay", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.35, .Damping = 0.3, .Wet = 0.14, .Dry = 1, .Width = 0.7}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 120}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "R&B Smooth"
                AddEffect(New HighPassEffect() With {.CutoffHz = 100}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                ' Amount 0.6 is the lowest nonzero AutoTune Amount in any case, and SpeedMs 40 is
                ' the largest SpeedMs. The chromatic presets sit at the other end, with SpeedMs 1
                ' in three of them.
                AddEffect(New AutoTuneEffect() With {.Amount = 0.6, .SpeedMs = 40, .ToleranceCents = 7, .Humanize = 0.4}, "AutoTune", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = 0.5, .MidGainDb = 1.5, .HighGainDb = 2, .LowFreq = 120, .MidFreq = 1000, .HighFreq = 9000}, "Equalizer", False)
                ' With Ratio 3.5 above -22 dB, a -8 dB peak sits 14 dB over and leaves 4 dB over,
                ' at -18 dB. MakeupDb 4 lifts it to -14 dB.
                AddEffect(New CompressorEffect() With {.ThresholdDb = -22, .Ratio = 3.5, .AttackMs = 6, .ReleaseMs = 120, .MakeupDb = 4}, "Compressor", False)
                AddEffect(New DelayEffect() With {.TimeMs = 320, .Feedback = 0.28, .Wet = 0.16, .Dry = 1, .PingPong = True}, "Delay", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.5, .Damping = 0.35, .Wet = 0.2, .Dry = 1, .Width = 0.85}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 120}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Ballad Hall"
                AddEffect(New HighPassEffect() With {.CutoffHz = 80}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = 0, .MidGainDb = 0.5, .HighGainDb = 2, .LowFreq = 120, .MidFreq = 1200, .HighFreq = 9000}, "Equalizer", False)
                AddEffect(New CompressorEffect() With {.ThresholdDb = -20, .Ratio = 2.5, .AttackMs = 8, .ReleaseMs = 180, .MakeupDb = 3}, "Compressor", False)
                ' 380 ms is one beat at 60000 / 380 ≈ 157.9 BPM.
                AddEffect(New DelayEffect() With {.TimeMs = 380, .Feedback = 0.3, .Wet = 0.18, .Dry = 1, .PingPong = True}, "Delay", False)
                ' Wet 0.46 against Dry 1 is 20·log10(0.46) ≈ -6.7 dB relative to the dry level.
                ' Only Cathedral, at 0.55, sets a higher Wet. RoomSize 0.9 is second only to
                ' Cathedral's 0.95.
                AddEffect(New ReverbEffect() With {.RoomSize = 0.9, .Damping = 0.4, .Wet = 0.46, .Dry = 1, .Width = 0.95, .PreDelayMs = 35}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 140}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Trap Adlibs"
                AddEffect(New HighPassEffect() With {.CutoffHz = 140}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                ' ToleranceCents 0 with Amount 1 corrects every deviation fully. R&B Smooth sets 7
                ' cents and Humanize 0.4 for a looser result. Scale still comes from the
                ' AutoTuneEffect default here.
                AddEffect(New AutoTuneEffect() With {.Amount = 1, .SpeedMs = 10, .ToleranceCents = 0, .Humanize = 0}, "AutoTune", False)
                AddEffect(New CompressorEffect() With {.ThresholdDb = -24, .Ratio = 4, .AttackMs = 3, .ReleaseMs = 90, .MakeupDb = 5}, "Compressor", False)
                ' 420 ms is one beat at 60000 / 420 ≈ 142.9 BPM, the longest delay time after
                ' Dream Echo's 480 ms. Feedback 0.4 is likewise second only to Dream Echo's 0.45.
                AddEffect(New DelayEffect() With {.TimeMs = 420, .Feedback = 0.4, .Wet = 0.22, .Dry = 1, .PingPong = True}, "Delay", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.55, .Damping = 0.35, .Wet = 0.18, .Dry = 1, .Width = 0.9}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -0.8, .ReleaseMs = 120}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Doubled Metal Wail"
                AddEffect(New HighPassEffect() With {.CutoffHz = 100}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = -1.5, .MidGainDb = 2.5, .HighGainDb = 3, .LowFreq = 150, .MidFreq = 2500, .HighFreq = 8000}, "Equalizer", False)
                AddEffect(New CompressorEffect() With {.ThresholdDb = -20, .Ratio = 4, .AttackMs = 8, .ReleaseMs = 120, .MakeupDb = 3}, "Compressor", False)
                ' Doubler presets set Wet but never Dry, so Dry stays at DoublerEffect's default;
                ' only the neutral case sets Dry = 1. Voices is 2 here and 1 in Industrial Shout
                ' and Grunge Raw Room.
                AddEffect(New DoublerEffect() With {.Voices = 2, .DelayMs = 22, .DetuneCents = 10, .Width = 0.85, .Wet = 0.6}, "Doubler", False)
                ' The 120 ms delay with PingPong False sits between the Doubler and a Reverb with
                ' 20 ms pre-delay, so three time-based stages run in a row here.
                AddEffect(New DelayEffect() With {.TimeMs = 120, .Feedback = 0.15, .Wet = 0.18, .Dry = 1, .PingPong = False}, "Delay", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.7, .Damping = 0.3, .Wet = 0.32, .Dry = 1, .Width = 0.9, .PreDelayMs = 20}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 120}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Industrial Shout"
                AddEffect(New HighPassEffect() With {.CutoffHz = 250}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = -3, .MidGainDb = 4, .HighGainDb = 1, .LowFreq = 200, .MidFreq = 1800, .HighFreq = 6000}, "Equalizer", False)
                ' DriveDb 16 is a factor of 10^(16/20) ≈ 6.31 and OutputDb -10 one of about 0.316,
                ' summing to +6 dB. Only Megaphone's DriveDb 22 is higher, and its PreEmphasis 0.4
                ' is above the 0.3 set here.
                AddEffect(New DistortionEffect() With {.DriveDb = 16, .OutputDb = -10, .Mix = 0.6, .ToneHz = 5000, .PreEmphasis = 0.3}, "Saturation", False)
                ' With Ratio 6 above -26 dB, a -8 dB peak sits 18 dB over and leaves 3 dB over, at
                ' -23 dB. MakeupDb 8.5 lifts it to -14.5 dB.
                AddEffect(New CompressorEffect() With {.ThresholdDb = -26, .Ratio = 6, .AttackMs = 2, .ReleaseMs = 80, .MakeupDb = 8.5}, "Compressor", False)
                AddEffect(New LowPassEffect() With {.CutoffHz = 7000}, "Low Pass", False)
                AddEffect(New DoublerEffect() With {.Voices = 1, .DelayMs = 15, .DetuneCents = 6, .Width = 0.5, .Wet = 0.35}, "Doubler", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.3, .Damping = 0.6, .Wet = 0.15, .Dry = 1, .Width = 0.6, .PreDelayMs = 5}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 100}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Hard-Tuned R&B"
                AddEffect(New HighPassEffect() With {.CutoffHz = 100}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                ' AddEffect returns the added item, and IsExpanded is set only on the AutoTune
                ' stage of four presets: this one, Hard-Tuned Dance Hook, K-Pop Shine and Robot
                ' Whisper. The AutoTune in EDM Lead, R&B Smooth and Trap Adlibs keeps its default
                ' IsExpanded.
                AddEffect(New AutoTuneEffect() With {.Scale = "Chromatic", .Amount = 1, .SpeedMs = 1, .ToleranceCents = 0, .Humanize = 0, .PitchQuality = AutoTuneEffect.PitchMode.LowLatency}, "AutoTune", False).IsExpanded = True
                AddEffect(New EqualizerEffect() With {.LowGainDb = -1, .MidGainDb = 1, .HighGainDb = 2.5, .LowFreq = 120, .MidFreq = 1200, .HighFreq = 9000}, "Equalizer", False)
                AddEffect(New CompressorEffect() With {.ThresholdDb = -22, .Ratio = 4, .AttackMs = 4, .ReleaseMs = 100, .MakeupDb = 4}, "Compressor", False)
                AddEffect(New ChorusEffect() With {.RateHz = 0.6, .DepthMs = 3, .DelayMs = 10, .Wet = 0.12, .Dry = 1, .Feedback = 0.05, .Width = 0.7}, "Chorus", False)
                ' 230 ms is one beat at 60000 / 230 ≈ 260.9 BPM, or an eighth note at about 130.4
                ' BPM. This is the shortest of the PingPong delays.
                AddEffect(New DelayEffect() With {.TimeMs = 230, .Feedback = 0.2, .Wet = 0.14, .Dry = 1, .PingPong = True}, "Delay", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.5, .Damping = 0.35, .Wet = 0.2, .Dry = 1, .Width = 0.85, .PreDelayMs = 15}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 120}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Hard-Tuned Dance Hook"
                AddEffect(New HighPassEffect() With {.CutoffHz = 120}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New AutoTuneEffect() With {.Scale = "Chromatic", .Amount = 1, .SpeedMs = 1, .ToleranceCents = 0, .Humanize = 0, .PitchQuality = AutoTuneEffect.PitchMode.LowLatency}, "AutoTune", False).IsExpanded = True
                AddEffect(New EqualizerEffect() With {.LowGainDb = -1.5, .MidGainDb = 0.5, .HighGainDb = 3.5, .LowFreq = 150, .MidFreq = 1500, .HighFreq = 10000}, "Equalizer", False)
                ' With Ratio 4 above -22 dB, a -6 dB peak sits 16 dB over and leaves 4 dB over, at
                ' -18 dB. MakeupDb 5.5 lifts it to -12.5 dB.
                AddEffect(New CompressorEffect() With {.ThresholdDb = -22, .Ratio = 4, .AttackMs = 3, .ReleaseMs = 90, .MakeupDb = 5.5}, "Compressor", False)
                AddEffect(New ChorusEffect() With {.RateHz = 0.8, .DepthMs = 4, .DelayMs = 8, .Wet = 0.18, .Dry = 1, .Feedback = 0.1, .Width = 0.8}, "Chorus", False)
                ' 375 ms is one beat at 60000 / 375 = 160 BPM. The 480 ms delay in Dream Echo is
                ' one beat at 125 BPM, and 320 ms is one beat at 187.5 BPM.
                AddEffect(New DelayEffect() With {.TimeMs = 375, .Feedback = 0.25, .Wet = 0.18, .Dry = 1, .PingPong = True}, "Delay", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.6, .Damping = 0.3, .Wet = 0.26, .Dry = 1, .Width = 0.95, .PreDelayMs = 20}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 120}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Nasal Alt-Rock"
                AddEffect(New HighPassEffect() With {.CutoffHz = 140}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                ' MidGainDb 5 is a factor of 10^(5/20) ≈ 1.78 at 1500 Hz, and LowGainDb -3 about
                ' 0.71 at 180 Hz. Lo-Fi Phone also boosts its mid by 5 dB, and only Megaphone
                ' boosts its mid more, by 8 dB.
                AddEffect(New EqualizerEffect() With {.LowGainDb = -3, .MidGainDb = 5, .HighGainDb = 1, .LowFreq = 180, .MidFreq = 1500, .HighFreq = 7000}, "Equalizer", False)
                AddEffect(New DistortionEffect() With {.DriveDb = 8, .OutputDb = -4, .Mix = 0.3, .ToneHz = 6000}, "Saturation", False)
                AddEffect(New CompressorEffect() With {.ThresholdDb = -20, .Ratio = 4, .AttackMs = 6, .ReleaseMs = 110, .MakeupDb = 3}, "Compressor", False)
                ' DetuneCents 12 is a pitch ratio of 2^(12/1200) ≈ 1.0070, the widest detune of
                ' any Doubler here. The others range from 5 to 10 cents.
                AddEffect(New DoublerEffect() With {.Voices = 2, .DelayMs = 25, .DetuneCents = 12, .Width = 0.9, .Wet = 0.45}, "Doubler", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.45, .Damping = 0.4, .Wet = 0.18, .Dry = 1, .Width = 0.8, .PreDelayMs = 12}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 120}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Gravel Arena Rock"
                AddEffect(New HighPassEffect() With {.CutoffHz = 90}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = 1, .MidGainDb = 2, .HighGainDb = 3, .LowFreq = 120, .MidFreq = 1200, .HighFreq = 8000}, "Equalizer", False)
                AddEffect(New CompressorEffect() With {.ThresholdDb = -24, .Ratio = 5, .AttackMs = 5, .ReleaseMs = 100, .MakeupDb = 5}, "Compressor", False)
                ' Here the Compressor comes before Saturation, the reverse of Rock Vocal, so the
                ' saturation receives an already compressed signal.
                AddEffect(New DistortionEffect() With {.DriveDb = 6, .OutputDb = -3, .Mix = 0.25, .ToneHz = 9000}, "Saturation", False)
                AddEffect(New DoublerEffect() With {.Voices = 2, .DelayMs = 18, .DetuneCents = 8, .Width = 1.0, .Wet = 0.55}, "Doubler", False)
                AddEffect(New DelayEffect() With {.TimeMs = 140, .Feedback = 0.12, .Wet = 0.1, .Dry = 1, .PingPong = False}, "Delay", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.55, .Damping = 0.35, .Wet = 0.22, .Dry = 1, .Width = 0.9, .PreDelayMs = 18}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -0.8, .ReleaseMs = 120}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Grunge Raw Room"
                AddEffect(New HighPassEffect() With {.CutoffHz = 80}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = 0, .MidGainDb = 2, .HighGainDb = -1, .LowFreq = 120, .MidFreq = 1000, .HighFreq = 7000}, "Equalizer", False)
                AddEffect(New DistortionEffect() With {.DriveDb = 10, .OutputDb = -6, .Mix = 0.35, .ToneHz = 7000}, "Saturation", False)
                ' MakeupDb 0 makes this the only non-neutral Compressor with no makeup gain. With
                ' Ratio 3 above -18 dB, a -6 dB peak sits 12 dB over and leaves 4 dB over, at -14
                ' dB, and stays there.
                AddEffect(New CompressorEffect() With {.ThresholdDb = -18, .Ratio = 3, .AttackMs = 15, .ReleaseMs = 150, .MakeupDb = 0}, "Compressor", False)
                AddEffect(New DoublerEffect() With {.Voices = 1, .DelayMs = 30, .DetuneCents = 5, .Width = 0.6, .Wet = 0.3}, "Doubler", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.35, .Damping = 0.5, .Wet = 0.16, .Dry = 1, .Width = 0.7, .PreDelayMs = 8}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 120}, "Limiter", False)
                MasterOut.GainDb = 0
            ' DefaultFreePreset is a constant label, and Select Case runs only the first Case that
            ' matches. If its value ever equals one of the literal labels above, this branch is
            ' never reached.
            Case DefaultFreePreset
                ' The default free chain has seven stages: High Pass, Noise Reduction, Equalizer,
                ' De-Esser, Compressor, Reverb and Limiter. It has no AutoTune, Saturation,
                ' modulation or delay stage.
                AddEffect(New HighPassEffect() With {.CutoffHz = 90}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = -1, .MidGainDb = 0.5, .HighGainDb = 2, .LowFreq = 150, .MidFreq = 2500, .HighFreq = 10000}, "Equalizer", False)
                AddEffect(New DeEsserEffect() With {.ThresholdDb = -28}, "De-Esser", False)
                AddEffect(New CompressorEffect() With {.ThresholdDb = -20, .Ratio = 2.5, .AttackMs = 8, .ReleaseMs = 120, .MakeupDb = 2}, "Compressor", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.3, .Damping = 0.5, .Wet = 0.1, .Dry = 1, .Width = 0.7, .PreDelayMs = 10}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 120}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Streamer Talk"
                AddEffect(New HighPassEffect() With {.CutoffHz = 100}, "High Pass", False)
                ' Apart from the neutral case, this is the only preset that overrides
                ' NoiseReductionEffect settings; the rest use its defaults. Only ThresholdDb and
                ' Ratio are changed, and this preset adds no reverb, delay or modulation stage.
                AddEffect(New NoiseReductionEffect() With {.ThresholdDb = -45, .Ratio = 3}, "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = 1, .MidGainDb = 2, .HighGainDb = 1.5, .LowFreq = 120, .MidFreq = 2800, .HighFreq = 9000}, "Equalizer", False)
                AddEffect(New DeEsserEffect() With {.ThresholdDb = -30}, "De-Esser", False)
                ' With Ratio 4 above -24 dB, a -8 dB peak sits 16 dB over and leaves 4 dB over, at
                ' -20 dB. MakeupDb 7 lifts it to -13 dB.
                AddEffect(New CompressorEffect() With {.ThresholdDb = -24, .Ratio = 4, .AttackMs = 3, .ReleaseMs = 80, .MakeupDb = 7}, "Compressor", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 100}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Jazz Lounge"
                AddEffect(New HighPassEffect() With {.CutoffHz = 70}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = 1.5, .MidGainDb = -1, .HighGainDb = -1, .LowFreq = 120, .MidFreq = 1500, .HighFreq = 7000}, "Equalizer", False)
                AddEffect(New CompressorEffect() With {.ThresholdDb = -18, .Ratio = 2, .AttackMs = 15, .ReleaseMs = 180, .MakeupDb = 2}, "Compressor", False)
                ' Mix 0.1 is the smallest nonzero Saturation Mix in any case, and Megaphone's 0.7
                ' the largest. DriveDb 3 and OutputDb -1 sum to +2 dB.
                AddEffect(New DistortionEffect() With {.DriveDb = 3, .OutputDb = -1, .Mix = 0.1, .ToneHz = 7000}, "Saturation", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.4, .Damping = 0.6, .Wet = 0.2, .Dry = 1, .Width = 0.7, .PreDelayMs = 15}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 140}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Bedroom Pop Airy"
                AddEffect(New HighPassEffect() With {.CutoffHz = 110}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                ' HighFreq 12000 is the highest Equalizer high band in the method, boosted by 4
                ' dB, a factor of about 1.58.
                AddEffect(New EqualizerEffect() With {.LowGainDb = -2, .MidGainDb = -1, .HighGainDb = 4, .LowFreq = 200, .MidFreq = 800, .HighFreq = 12000}, "Equalizer", False)
                AddEffect(New DeEsserEffect() With {.ThresholdDb = -30}, "De-Esser", False)
                AddEffect(New CompressorEffect() With {.ThresholdDb = -22, .Ratio = 3.5, .AttackMs = 6, .ReleaseMs = 120, .MakeupDb = 4}, "Compressor", False)
                AddEffect(New DoublerEffect() With {.Voices = 2, .DelayMs = 18, .DetuneCents = 6, .Width = 0.7, .Wet = 0.3}, "Doubler", False)
                AddEffect(New ChorusEffect() With {.RateHz = 0.5, .DepthMs = 3, .DelayMs = 10, .Wet = 0.1, .Dry = 1, .Feedback = 0.05, .Width = 0.8}, "Chorus", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.45, .Damping = 0.2, .Wet = 0.22, .Dry = 1, .Width = 0.9, .PreDelayMs = 25}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 120}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "K-Pop Shine"
                AddEffect(New HighPassEffect() With {.CutoffHz = 120}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                ' This is the only chromatic AutoTune with Amount below 1 and a nonzero
                ' ToleranceCents. 5 cents is a pitch ratio of 2^(5/1200) ≈ 1.0029.
                AddEffect(New AutoTuneEffect() With {.Scale = "Chromatic", .Amount = 0.7, .SpeedMs = 20, .ToleranceCents = 5, .Humanize = 0.2, .PitchQuality = AutoTuneEffect.PitchMode.LowLatency}, "AutoTune", False).IsExpanded = True
                AddEffect(New EqualizerEffect() With {.LowGainDb = -1.5, .MidGainDb = 1, .HighGainDb = 4, .LowFreq = 150, .MidFreq = 2000, .HighFreq = 11000}, "Equalizer", False)
                AddEffect(New DeEsserEffect() With {.ThresholdDb = -28}, "De-Esser", False)
                ' With Ratio 4 above -24 dB, a -8 dB peak sits 16 dB over and leaves 4 dB over, at
                ' -20 dB. MakeupDb 8 lifts it to -12 dB.
                AddEffect(New CompressorEffect() With {.ThresholdDb = -24, .Ratio = 4, .AttackMs = 3, .ReleaseMs = 90, .MakeupDb = 8}, "Compressor", False)
                AddEffect(New DoublerEffect() With {.Voices = 2, .DelayMs = 15, .DetuneCents = 5, .Width = 0.8, .Wet = 0.3}, "Doubler", False)
                AddEffect(New DelayEffect() With {.TimeMs = 250, .Feedback = 0.2, .Wet = 0.12, .Dry = 1, .PingPong = True}, "Delay", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.5, .Damping = 0.3, .Wet = 0.2, .Dry = 1, .Width = 0.9, .PreDelayMs = 20}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 110}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Soul Plate"
                AddEffect(New HighPassEffect() With {.CutoffHz = 80}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = 1, .MidGainDb = 1, .HighGainDb = 1.5, .LowFreq = 150, .MidFreq = 1000, .HighFreq = 8000}, "Equalizer", False)
                AddEffect(New CompressorEffect() With {.ThresholdDb = -20, .Ratio = 3, .AttackMs = 10, .ReleaseMs = 150, .MakeupDb = 3}, "Compressor", False)
                AddEffect(New DistortionEffect() With {.DriveDb = 4, .OutputDb = -2, .Mix = 0.15, .ToneHz = 9000}, "Saturation", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.55, .Damping = 0.25, .Wet = 0.26, .Dry = 1, .Width = 0.85, .PreDelayMs = 30}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 140}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Punk Garage"
                AddEffect(New HighPassEffect() With {.CutoffHz = 150}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = -2, .MidGainDb = 4, .HighGainDb = 2, .LowFreq = 200, .MidFreq = 2000, .HighFreq = 6000}, "Equalizer", False)
                ' DriveDb 14 and OutputDb -8 sum to +6 dB, the same net as Industrial Shout. Of
                ' the Saturation stages, only Industrial Shout and Megaphone drive harder.
                AddEffect(New DistortionEffect() With {.DriveDb = 14, .OutputDb = -8, .Mix = 0.45, .ToneHz = 6500}, "Saturation", False)
                AddEffect(New CompressorEffect() With {.ThresholdDb = -22, .Ratio = 6, .AttackMs = 2, .ReleaseMs = 70, .MakeupDb = 5}, "Compressor", False)
                ' 90 ms is the shortest delay time in any case.
                AddEffect(New DelayEffect() With {.TimeMs = 90, .Feedback = 0.1, .Wet = 0.12, .Dry = 1, .PingPong = False}, "Delay", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.25, .Damping = 0.5, .Wet = 0.1, .Dry = 1, .Width = 0.6, .PreDelayMs = 5}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 100}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Robot Whisper"
                AddEffect(New HighPassEffect() With {.CutoffHz = 100}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New AutoTuneEffect() With {.Scale = "Chromatic", .Amount = 1, .SpeedMs = 1, .ToleranceCents = 0, .Humanize = 0, .PitchQuality = AutoTuneEffect.PitchMode.LowLatency}, "AutoTune", False).IsExpanded = True
                AddEffect(New CompressorEffect() With {.ThresholdDb = -22, .Ratio = 4, .AttackMs = 4, .ReleaseMs = 100, .MakeupDb = 6.5}, "Compressor", False)
                ' The Vocoder follows AutoTune and Compressor, so it receives pitch-corrected,
                ' compressed input. The Chorus, Delay and Reverb after it then process the vocoded
                ' mix.
                AddEffect(New VocoderEffect() With {.Mix = 0.8, .Bands = 24, .StereoWidth = 0.6}, "Vocoder", False)
                AddEffect(New ChorusEffect() With {.RateHz = 0.7, .DepthMs = 4, .DelayMs = 10, .Wet = 0.15, .Dry = 1, .Feedback = 0.1, .Width = 0.9}, "Chorus", False)
                AddEffect(New DelayEffect() With {.TimeMs = 300, .Feedback = 0.25, .Wet = 0.15, .Dry = 1, .PingPong = True}, "Delay", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.5, .Damping = 0.3, .Wet = 0.2, .Dry = 1, .Width = 0.9, .PreDelayMs = 20}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 120}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Cathedral"
                AddEffect(New HighPassEffect() With {.CutoffHz = 100}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = -1, .MidGainDb = 0, .HighGainDb = 1, .LowFreq = 150, .MidFreq = 1000, .HighFreq = 8000}, "Equalizer", False)
                AddEffect(New CompressorEffect() With {.ThresholdDb = -18, .Ratio = 2, .AttackMs = 15, .ReleaseMs = 200, .MakeupDb = 1}, "Compressor", False)
                ' Wet 0.55 against Dry 1 is 20·log10(0.55) ≈ -5.2 dB, the wettest Reverb in the
                ' method. RoomSize 0.95 and PreDelayMs 45 are also the largest values set, and 45
                ' ms at 48000 Hz spans 0.045 × 48000 = 2160 frames.
                AddEffect(New ReverbEffect() With {.RoomSize = 0.95, .Damping = 0.45, .Wet = 0.55, .Dry = 1, .Width = 1.0, .PreDelayMs = 45}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 160}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Stadium Anthem"
                AddEffect(New HighPassEffect() With {.CutoffHz = 100}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = -1, .MidGainDb = 2, .HighGainDb = 3, .LowFreq = 150, .MidFreq = 2200, .HighFreq = 9000}, "Equalizer", False)
                AddEffect(New CompressorEffect() With {.ThresholdDb = -22, .Ratio = 4, .AttackMs = 5, .ReleaseMs = 110, .MakeupDb = 4}, "Compressor", False)
                ' Width 1.0 is the widest Doubler setting, shared only with Gravel Arena Rock.
                AddEffect(New DoublerEffect() With {.Voices = 2, .DelayMs = 20, .DetuneCents = 9, .Width = 1.0, .Wet = 0.5}, "Doubler", False)
                AddEffect(New DelayEffect() With {.TimeMs = 140, .Feedback = 0.15, .Wet = 0.14, .Dry = 1, .PingPong = False}, "Delay", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.8, .Damping = 0.35, .Wet = 0.38, .Dry = 1, .Width = 1.0, .PreDelayMs = 30}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 130}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Dream Echo"
                AddEffect(New HighPassEffect() With {.CutoffHz = 120}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = -2, .MidGainDb = -1, .HighGainDb = 3, .LowFreq = 200, .MidFreq = 700, .HighFreq = 10000}, "Equalizer", False)
                AddEffect(New CompressorEffect() With {.ThresholdDb = -20, .Ratio = 3, .AttackMs = 8, .ReleaseMs = 150, .MakeupDb = 3}, "Compressor", False)
                AddEffect(New ChorusEffect() With {.RateHz = 0.4, .DepthMs = 6, .DelayMs = 12, .Wet = 0.25, .Dry = 1, .Feedback = 0.15, .Width = 0.9}, "Chorus", False)
                ' Feedback 0.45 is the highest in any case. Taken as an amplitude factor per
                ' repeat, that is 20·log10(0.45) ≈ -6.9 dB, so the third repeat is at 0.45³ ≈
                ' 0.091. Wet 0.3 is also the highest Delay Wet.
                AddEffect(New DelayEffect() With {.TimeMs = 480, .Feedback = 0.45, .Wet = 0.3, .Dry = 1, .PingPong = True}, "Delay", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.85, .Damping = 0.3, .Wet = 0.4, .Dry = 1, .Width = 1.0, .PreDelayMs = 20}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 150}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Lo-Fi Phone"
                AddEffect(New HighPassEffect() With {.CutoffHz = 400}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                ' LowGainDb -6 is a factor of 10^(-6/20) ≈ 0.50 at 200 Hz, shared only with
                ' Megaphone, and MidGainDb 5 is about 1.78.
                AddEffect(New EqualizerEffect() With {.LowGainDb = -6, .MidGainDb = 5, .HighGainDb = -3, .LowFreq = 200, .MidFreq = 1500, .HighFreq = 4000}, "Equalizer", False)
                AddEffect(New DistortionEffect() With {.DriveDb = 10, .OutputDb = -6, .Mix = 0.35, .ToneHz = 4000}, "Saturation", False)
                ' With Ratio 5 above -24 dB, a -4 dB peak sits 20 dB over and leaves 4 dB over, at
                ' -20 dB. MakeupDb 9 lifts it to -11 dB.
                AddEffect(New CompressorEffect() With {.ThresholdDb = -24, .Ratio = 5, .AttackMs = 3, .ReleaseMs = 80, .MakeupDb = 9}, "Compressor", False)
                ' The 400 Hz High Pass and this 3400 Hz Low Pass roughly bracket the classic
                ' 300–3400 Hz telephone band. The +5 dB mid boost at 1500 Hz falls inside it.
                AddEffect(New LowPassEffect() With {.CutoffHz = 3400}, "Low Pass", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 100}, "Limiter", False)
                MasterOut.GainDb = 0
            Case "Megaphone"
                AddEffect(New HighPassEffect() With {.CutoffHz = 600}, "High Pass", False)
                AddEffect(New NoiseReductionEffect(), "Noise Reduction", False)
                AddEffect(New EqualizerEffect() With {.LowGainDb = -6, .MidGainDb = 8, .HighGainDb = -2, .LowFreq = 300, .MidFreq = 1800, .HighFreq = 5000}, "Equalizer", False)
                ' DriveDb 22 is a factor of about 12.6 and OutputDb -14 one of about 0.20, summing
                ' to +8 dB. Both are the extremes of any Saturation here, as is Mix 0.7.
                AddEffect(New DistortionEffect() With {.DriveDb = 22, .OutputDb = -14, .Mix = 0.7, .ToneHz = 4500, .HardClip = True, .PreEmphasis = 0.4}, "Saturation", False)
                ' With Ratio 8 above -26 dB, a -10 dB peak is 16 dB over the threshold and comes
                ' out 2 dB over, at -24 dB. MakeupDb 11 then raises it to -13 dB before the Low
                ' Pass and Limiter.
                AddEffect(New CompressorEffect() With {.ThresholdDb = -26, .Ratio = 8, .AttackMs = 1, .ReleaseMs = 60, .MakeupDb = 11}, "Compressor", False)
                ' The 4500 Hz cutoff matches the Saturation's ToneHz and lies log2(4500/600) ≈ 2.9
                ' octaves above the 600 Hz High Pass.
                AddEffect(New LowPassEffect() With {.CutoffHz = 4500}, "Low Pass", False)
                AddEffect(New ReverbEffect() With {.RoomSize = 0.2, .Damping = 0.6, .Wet = 0.08, .Dry = 1, .Width = 0.5, .PreDelayMs = 5}, "Reverb", False)
                AddEffect(New LimiterEffect() With {.CeilingDb = -1, .ReleaseMs = 100}, "Limiter", False)
                MasterOut.GainDb = 0
        End Select

        ' The bypass runs after the Select and matches on an ordinal prefix rather than per case.
        ' Any key starting with "All Effects" therefore ends fully bypassed, whatever chain its
        ' case builds. The pass-through values set in that case are what each effect holds if its
        ' Bypassed flag is later cleared.
        If key.StartsWith("All Effects", StringComparison.Ordinal) Then
            ' Effects now holds only the view models AddEffect returned in the Case above, so the
            ' loop touches no stage of the old chain. For either neutral key that is all 16
            ' stages.
            For Each vm In Effects
                vm.Bypassed = True
            Next
        End If

        ' These four calls run once, after the case has filled Effects and after the "All Effects"
        ' bypass, so each works on the finished new chain. ReleaseRemovedEffects gets the snapshot
        ' taken before the clear, and the engine update comes last.
        RebuildIntensityTargets(False)
        ' -1 lies outside the 0-based indexes of the new chain.
        MarkPedalActive(-1)
        ' Each Case constructs its effects with New, so no object in oldEffects reappears in the
        ' new chain. Every snapshotted effect is therefore one the chain no longer holds. When the
        ' first guard returns, this call never runs and nothing is released.
        ReleaseRemovedEffects(oldEffects)
        PushChainToEngine()
    End Sub

End Class
