' Stand-in for the BASS audio library and its BASSenc encoding add-on, native Windows DLLs that no
' registry here serves. It holds only the members this program calls. Decoding is handed on to
' NLayer (MP3) and NVorbis (Ogg Vorbis); an encoder is the command line's program, fed a WAV stream
' of 16-bit PCM on its standard input. Handles are numbers from 1, and 0 means failure.
Public Class Bass
    Public Enum BassBool
        BassFalse = 0
        BassTrue = 1
    End Enum

    Public Enum Bass_Device
        BASS_DEVICE_NORMAL = 0
    End Enum

    Public Enum PlayingMode
        Stopped = 0
        Playing = 1
    End Enum

    <Flags()> Public Enum StreamCreateFile
        BASS_STREAM_PRESCAN = 1
        BASS_STREAM_DECODE = 2
    End Enum

    Public Structure BASS_CHANNELINFO
        Public chan As Integer
    End Structure

    Private Class Channel
        Public Mp3 As NLayer.MpegFile
        Public Ogg As NVorbis.VorbisReader
        Public Rate As Integer
        Public Chans As Integer
        Public Active As Boolean = True
        Public Encoder As Process
    End Class

    Private Shared Channels As New Dictionary(Of Integer, Channel)
    Private Shared LastHandle As Integer = 0

    ''' <summary>
    ''' Nothing is played, so there is no output device to open.
    ''' </summary>
    Public Shared Function BASS_Init(ByVal device As Integer, ByVal freq As Integer, ByVal flags As Bass_Device, ByVal win As Integer, ByVal clsid As Integer) As BassBool
        Return BassBool.BassTrue
    End Function

    ''' <summary>
    ''' Opens a .ogg file as Ogg Vorbis and any other as MP3. Every channel only decodes, so the
    ''' flags change nothing.
    ''' </summary>
    Public Shared Function BASS_StreamCreateFile(ByVal mem As BassBool, ByVal file As String, ByVal offset As Long, ByVal length As Long, ByVal flags As StreamCreateFile) As Integer
        Dim c As New Channel
        Try
            If LCase(IO.Path.GetExtension(file)) = ".ogg" Then
                c.Ogg = New NVorbis.VorbisReader(file)
                c.Rate = c.Ogg.SampleRate
                c.Chans = c.Ogg.Channels
            Else
                c.Mp3 = New NLayer.MpegFile(file)
                c.Rate = c.Mp3.SampleRate
                c.Chans = c.Mp3.Channels
            End If
        Catch
            Return 0
        End Try
        If c.Rate <= 0 OrElse c.Chans <= 0 Then Return 0
        LastHandle += 1
        Channels(LastHandle) = c
        Return LastHandle
    End Function

    Public Shared Function BASS_ChannelGetInfo(ByVal handle As Integer, ByRef info As BASS_CHANNELINFO) As BassBool
        Dim c As Channel = Nothing
        If Not Channels.TryGetValue(handle, c) Then Return BassBool.BassFalse
        info.chan = c.Chans
        Return BassBool.BassTrue
    End Function

    ''' <summary>
    ''' Fills the array that buffer starts with whole sample frames of 16-bit little-endian PCM, up
    ''' to length bytes, and returns the byte count; 0 once the file is decoded to its end.
    ''' </summary>
    Public Shared Function BASS_ChannelGetData(ByVal handle As Integer, ByRef buffer As Byte, ByVal length As Integer) As Integer
        Dim c As Channel = Channels(handle)
        Dim samples(length \ (2 * c.Chans) * c.Chans - 1) As Single
        Dim n As Integer
        If c.Ogg Is Nothing Then
            n = c.Mp3.ReadSamples(samples, 0, samples.Length)
        Else
            n = c.Ogg.ReadSamples(samples, 0, samples.Length)
        End If
        If n <= 0 Then
            c.Active = False
            Return 0
        End If

        Dim pcm(n - 1) As Short
        For i As Integer = 0 To n - 1
            pcm(i) = CShort(Math.Max(-32768.0F, Math.Min(32767.0F, samples(i) * 32767.0F)))
        Next
        Dim bytes(2 * n - 1) As Byte
        System.Buffer.BlockCopy(pcm, 0, bytes, 0, bytes.Length)
        System.Runtime.CompilerServices.Unsafe.CopyBlock(buffer, bytes(0), CUInt(bytes.Length))
        Return bytes.Length
    End Function

    Public Shared Function BASS_ChannelIsActive(ByVal handle As Integer) As PlayingMode
        Dim c As Channel = Nothing
        If Channels.TryGetValue(handle, c) AndAlso c.Active Then Return PlayingMode.Playing
        Return PlayingMode.Stopped
    End Function

    Public Shared Function BASS_ChannelStop(ByVal handle As Integer) As BassBool
        Dim c As Channel = Nothing
        If Not Channels.TryGetValue(handle, c) Then Return BassBool.BassFalse
        c.Active = False
        Return BassBool.BassTrue
    End Function

    Public Shared Function BASS_StreamFree(ByVal handle As Integer) As BassBool
        Dim c As Channel = Nothing
        If Not Channels.TryGetValue(handle, c) Then Return BassBool.BassFalse
        Channels.Remove(handle)
        If c.Mp3 IsNot Nothing Then c.Mp3.Dispose()
        If c.Ogg IsNot Nothing Then c.Ogg.Dispose()
        Return BassBool.BassTrue
    End Function

    ''' <summary>
    ''' Starts the command line's program, its first word, with the rest as its arguments, and
    ''' writes a WAV header to its standard input. The data length is unknown, so it is given as
    ''' the largest and the encoder reads on to the end of its input. Returns the channel's handle.
    ''' </summary>
    Public Shared Function BASS_Encode_Start(ByVal handle As Integer, ByVal cmdline As String, ByVal flags As Integer, ByVal proc As Integer, ByVal user As Integer) As Integer
        Dim c As Channel = Nothing
        If Not Channels.TryGetValue(handle, c) Then Return 0
        Dim parts() As String = cmdline.Split(New Char() {" "c}, 2)
        Dim info As New ProcessStartInfo(parts(0), If(parts.Length > 1, parts(1), ""))
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        Try
            c.Encoder = Process.Start(info)
        Catch
            Return 0
        End Try

        Dim w As New IO.BinaryWriter(c.Encoder.StandardInput.BaseStream)
        w.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
        w.Write(UInteger.MaxValue)
        w.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
        w.Write(16)
        w.Write(CShort(1))
        w.Write(CShort(c.Chans))
        w.Write(c.Rate)
        w.Write(c.Rate * 2 * c.Chans)
        w.Write(CShort(2 * c.Chans))
        w.Write(CShort(16))
        w.Write(Text.Encoding.ASCII.GetBytes("data"))
        w.Write(UInteger.MaxValue)
        w.Flush()
        Return handle
    End Function

    Public Shared Function BASS_Encode_Write(ByVal handle As Integer, ByRef buffer As Byte, ByVal length As Integer) As BassBool
        Dim c As Channel = Nothing
        If Not Channels.TryGetValue(handle, c) OrElse c.Encoder Is Nothing Then Return BassBool.BassFalse
        Dim bytes(length - 1) As Byte
        System.Runtime.CompilerServices.Unsafe.CopyBlock(bytes(0), buffer, CUInt(length))
        c.Encoder.StandardInput.BaseStream.Write(bytes, 0, length)
        Return BassBool.BassTrue
    End Function

    ''' <summary>
    ''' Closes the encoder's input and waits until it has finished its output.
    ''' </summary>
    Public Shared Function BASS_Encode_Stop(ByVal handle As Integer) As BassBool
        Dim c As Channel = Nothing
        If Not Channels.TryGetValue(handle, c) OrElse c.Encoder Is Nothing Then Return BassBool.BassFalse
        c.Encoder.StandardInput.Close()
        c.Encoder.WaitForExit()
        c.Encoder = Nothing
        Return BassBool.BassTrue
    End Function
End Class
