Imports System.IO
Imports System.Media
Imports System.Text

Friend NotInheritable Class WorkforceChime
    ''' <summary>
    ''' Built once as an in-memory WAV and reused for every play.
    ''' </summary>
    Private Shared ReadOnly tone As SoundPlayer = CreateTone()
    Private Shared lastPlayed As DateTime = DateTime.MinValue

    Private Shared Function CreateTone() As SoundPlayer
        Dim stream As New MemoryStream()
        Const sampleRate As Integer = 22050
        Const sampleCount As Integer = 11025
        Using writer As New BinaryWriter(stream, Encoding.ASCII, True)
            writer.Write(Encoding.ASCII.GetBytes("RIFF"))
            ' RIFF chunk size is 36 header bytes plus the data. Here 11025 samples of 16 bits make
            ' 22050 data bytes, so the value is 22086.
            writer.Write(36 + sampleCount * 2)
            writer.Write(Encoding.ASCII.GetBytes("WAVEfmt "))
            writer.Write(16)
            ' PCM, one channel, byte rate of rate times 2, block align 2 and 16 bits per sample.
            ' 11025 samples at 22050 Hz last half a second.
            writer.Write(CShort(1))
            writer.Write(CShort(1))
            writer.Write(sampleRate)
            writer.Write(sampleRate * 2)
            writer.Write(CShort(2))
            writer.Write(CShort(16))
            writer.Write(Encoding.ASCII.GetBytes("data"))
            writer.Write(sampleCount * 2)
            For sample As Integer = 0 To sampleCount - 1
                Dim time = sample / CDbl(sampleRate)
                Dim value As Double = 0
                ' Two tones, the second starting 0.16 s in. Each rises linearly over 20 ms, then
                ' decays exponentially, and the two are summed.
                For Each note As Double() In {New Double() {0, 659.25}, New Double() {0.16, 880}}
                    Dim local = time - note(0)
                    If local >= 0 Then
                        Dim envelope = Math.Min(1, local / 0.02) * Math.Exp(-local * 13)
                        value += envelope * Math.Sin(2 * Math.PI * note(1) * local)
                    End If
                Next
                ' Scaled by 2100 and clamped to the signed 16-bit range.
                writer.Write(CShort(Math.Max(-32767, Math.Min(32767, value * 2100))))
            Next
        End Using
        ' Rewound so SoundPlayer reads from the RIFF header.
        stream.Position = 0
        Return New SoundPlayer(stream)
    End Function

    Public Shared Sub Play()
        Try
            ' Calls within 3 seconds of the last accepted one are dropped. Playback is
            ' asynchronous, and any failure is swallowed so the caller is never interrupted.
            If (DateTime.UtcNow - lastPlayed).TotalSeconds < 3 Then Return
            lastPlayed = DateTime.UtcNow
            tone.Play()
        Catch
        End Try
    End Sub
End Class
