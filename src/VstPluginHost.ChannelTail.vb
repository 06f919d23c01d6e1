Friend Partial Class VstPluginHost

    ''' <summary>
    ''' Zeroes count samples of one plugin channel buffer from offset on, so a short last chunk does
    ''' not hand the plugin the previous chunk's samples. It reaches the buffer the same three ways
    ''' as CopyChannelIntoBufferSegment.
    ''' </summary>
    Private Sub ZeroChannelTail(bufferObj As Object, offset As Integer, count As Integer)
        If bufferObj Is Nothing Then Exit Sub
        Try
            Dim sampleArray = FindSampleArray(bufferObj)
            If sampleArray IsNot Nothing Then
                Array.Clear(sampleArray, offset, count)
                Exit Sub
            End If

            Dim ptr As IntPtr = IntPtr.Zero
            Dim bufSize As Integer = 0
            Dim canWrite As Boolean = False
            If TryGetDirectBufferInfo(bufferObj, ptr, bufSize, canWrite) Then
                If canWrite Then
                    ' Single samples are 4 bytes wide; clamped to the buffer's own size field.
                    For i = offset To Math.Min(offset + count, bufSize) - 1
                        Runtime.InteropServices.Marshal.WriteInt32(ptr, i * 4, 0)
                    Next
                End If
                Exit Sub
            End If

            For i = offset To offset + count - 1
                If Not TrySetSampleByIndexer(bufferObj, i, 0.0F) Then Exit For
            Next
        Catch ex As Exception
            AddDebug("ZeroTail ex: " & ex.Message)
        End Try
    End Sub

End Class
