' Serves each listener a continuous MP3 stream over an ICY-style HTTP response, while one
' background thread encodes the music folder into a rotation of files that every listener reads.
' HandleConnection validates the GET request, claims a slot in ArrConnections under a lock, starts
' ThreadEncode on first use, then streams the file "<countfiles>_Stream.mp3" from tmp_streams as
' it grows. ThreadEncode decodes each .ogg/.mp3 file with BASS and pipes the audio into LAME
' through EncodeStream, clearing EncodingS once a track is fully written. When the connection
' chosen by CheckIsMaster reaches the end of a finished file, it advances countfiles and sets
' NewEncode, which releases the encoder to write the next track into the next file. The loops
' check the shared DoStop flag to end.
Option Explicit On

Imports System.Net.Sockets

Public Class Server
    ''' <summary>
    ''' BASS handle of the track being encoded; 0 means the file could not be opened as a decode
    ''' stream.
    ''' </summary>
    Private Stream As Integer
    Private mySocket As Socket
    Private _Dir As String
    Private _Name As String

    ''' <summary>
    ''' Set by HandleConnection; the encoder thread started from this instance reads the same field
    ''' to name its output files.
    ''' </summary>
    Private StreamName As String
    Private StopThreads As Boolean = False
    ''' <summary>
    ''' s is the accepted client socket, dir the folder searched for tracks, and Name is sent as
    ''' icy-name.
    ''' </summary>
    Sub New(ByVal s As Socket, ByVal dir As String, ByVal Name As String)
        mySocket = s
        _Dir = dir
        _Name = Name
    End Sub

    ''' <summary>
    ''' Returns True only for the connection whose entry sorts first. Entries compare as the text
    ''' "NotConnected-|-Multiplier-|-Number", so live entries (0) come before closed ones (1).
    ''' Numbers compare digit by digit, so "10" sorts before "9". Load and StartServer mark unused
    ''' slots closed (1).
    ''' </summary>
    Public Function CheckIsMaster(ByVal ConMulti As Integer, ByVal ConNum As Integer) As Boolean
        ' One key per slot, 5001 in all, so closed slots take part in the sort too.
        Dim strArr(UBound(ArrConnections)) As String

        For i As Integer = 0 To UBound(strArr)
            strArr(i) = ArrConnections(i).NotConnected.ToString & "-|-" & ArrConnections(i).ConnectionNumberMultiplier.ToString & "-|-" & ArrConnections(i).ConnectionNumber.ToString
        Next

        Array.Sort(strArr)
        ' Parts 1 and 2 of the smallest key are the multiplier and number. Example: live keys
        ' "0-|-0-|-12" and "0-|-0-|-3" sort with "12" first, so connection 12 is master.
        Dim arr() As String = Split(strArr(0), "-|-")

        If ConMulti = CInt(arr(1)) AndAlso ConNum = CInt(arr(2)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Runs once per accepted socket and returns only after the client disconnects or DoStop is
    ''' set, so it is expected to run on its own thread.
    ''' </summary>
    Sub HandleConnection()
        Dim lStartPos As Long = 0
        Dim sGET As String
        Dim sHttpVersion As String
        Dim iStartPos As Integer = 0

        Dim OpenedFile As String = ""

        Dim bReceive(1024) As Byte
        ' Only this single receive of at most 1025 bytes is parsed, so the request line must
        ' arrive in it.
        Dim i As Integer = mySocket.Receive(bReceive, bReceive.Length, SocketFlags.None)

        Dim sBuffer As String = System.Text.Encoding.ASCII.GetString(bReceive)
        ' The search starts at index 1, and 8 characters must follow, as in "HTTP/1.1", because
        ' they are echoed back in the status line.
        iStartPos = sBuffer.IndexOf("HTTP", 1)

        If iStartPos < 0 OrElse iStartPos + 8 > sBuffer.Length Then
            mySocket.Close()
            Exit Sub
        End If

        sHttpVersion = sBuffer.Substring(iStartPos, 8)
        ' Only GET is accepted, in any letter case; anything else closes the socket.
        sGET = Mid(LCase(sBuffer), 1, 3)

        If sGET <> "get" Then
            mySocket.Close()
            Exit Sub
        End If

        ' One handler at a time claims a slot and, if it comes first, starts the encoder.
        Threading.Monitor.Enter(ArrConnections)
        ' Slot numbers wrap after the last index. Example: the 5001st connection takes slot 5000
        ' with multiplier 0, and the next takes slot 0 with multiplier 1.
        If TotalConnections > UBound(ArrConnections) Then
            TotalConnections = 0
            TotalConnectionsMultiplier += 1
        End If

        If TotalConnectionsMultiplier > 999999999 Then
            TotalConnectionsMultiplier = 0
        End If

        Dim myLocalTotCon As Integer = TotalConnections
        Dim myLocalTotConMultiplier As Integer = TotalConnectionsMultiplier
        ArrConnections(myLocalTotCon).ConnectionNumberMultiplier = myLocalTotConMultiplier
        ArrConnections(myLocalTotCon).ConnectionNumber = myLocalTotCon
        ' NotConnected 0 makes this slot live, so CheckIsMaster ranks it ahead of the closed
        ' slots.
        ArrConnections(myLocalTotCon).NotConnected = 0
        ArrConnections(myLocalTotCon).StartedTime = Now
        ArrConnections(myLocalTotCon).IPADD = CType(mySocket.RemoteEndPoint, Net.IPEndPoint).Address.ToString()

        TotalConnections += 1
        NumConnections += 1

        Dim headersSent As Boolean = False
        Dim fl As IO.FileStream = Nothing
        Dim br As IO.BinaryReader = Nothing

        Randomize()
        StreamName = Trim(CStr(CInt(Rnd() * 999999999))) & ".mp3"
        ' Every handler uses the same name, so all listeners share files such as "2_Stream.mp3".
        StreamName = "Stream.mp3"


        Dim SendFile As String = Application.StartupPath & "\tmp_streams\" & StreamName

        ' Checked inside the lock, so only the first handler creates the encoder thread.
        If EncoderThread Is Nothing Then
            EncoderThread = New System.Threading.Thread(AddressOf ThreadEncode)
            EncoderThread.IsBackground = True
            EncoderThread.Priority = System.Threading.ThreadPriority.BelowNormal
            EncoderThread.Start()
            ' The lock is still held here, so handlers that arrive during this pause wait before
            ' claiming their slots.
            Threading.Thread.Sleep(250)
        End If
        Threading.Monitor.Exit(ArrConnections)

        ' The path uses countfiles as it stands now, so a new listener joins whichever file is
        ' current.
        SendFile = Application.StartupPath & "\tmp_streams\" & countfiles.ToString() & "_" & StreamName
        ' here is the main loop

        While DoStop = False
            If mySocket.Connected = False Then
                Exit While
            End If

            'test to see if there is  a valid file
            If IO.File.Exists(SendFile) = False Then
                System.Threading.Thread.Sleep(100)
            Else
                '  we found a file
                ' check for new file 

                ' SendFile takes a new name for each track, so the file is opened again only when
                ' the name differs from the open one, and reading then starts at byte 0.
                If OpenedFile <> SendFile Then
                    ' Several handlers open the same file, and LAME is still writing to it, so
                    ' read and write sharing is required.
                    OpenedFile = SendFile

                    If Not fl Is Nothing Then
                        fl.Flush()
                        fl.Close()
                        br.Close()
                        br = Nothing
                    End If

                    fl = New IO.FileStream(SendFile, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                    br = New IO.BinaryReader(fl)

                    lStartPos = 0
                End If

                ' While encoding, reading stays 100000 bytes behind the file end. Example: length
                ' 300000 and lStartPos 150000 means data is sent; at lStartPos 210000 the handler
                ' waits 200 ms.
                If EncodingS = False OrElse fl.Length > lStartPos + 100000 Then
                    Dim bSendData(8192) As Byte

                    ' ReadBytes returns a new array of up to 8193 bytes, which replaces the one
                    ' allocated above.
                    bSendData = br.ReadBytes(8193)
                    ' An empty array has UBound -1, so nothing read means the end of a finished
                    ' file.
                    If UBound(bSendData) >= 0 Then  'we read in at least 1 byte!
                        lStartPos += UBound(bSendData) + 1

                        If headersSent = False Then
                            ' Headers go out only when the first audio bytes are ready; a failed
                            ' header send ends the loop.
                            If SendHeader(sHttpVersion, "", 0, " 200 OK") Then
                                headersSent = True
                            Else
                                Exit While
                            End If
                        End If

                        ' reset the length to what we actualy read in
                        Dim tmpbuff(UBound(bSendData)) As Byte
                        Dim res As Integer
                        Dim offset As Integer = 0
                        ' Send may accept only part of the buffer, so offset advances by the count
                        ' sent and the rest is copied again. A count of 0 leaves offset in place
                        ' until the socket reports disconnection.
                        While (offset < (UBound(bSendData) + 1))
                            ReDim tmpbuff(UBound(bSendData) - offset)

                            Dim i2 As Integer
                            For i2 = 0 To UBound(tmpbuff)
                                tmpbuff(i2) = bSendData(offset + i2)
                            Next

                            ' Send the data to our listner...
                            res = SendToBrowser(tmpbuff)
                            offset += res
                            ' One full chunk per 200 ms is about 41000 bytes per second, which is
                            ' faster than the 128 kbit/s the file is encoded at.
                            System.Threading.Thread.Sleep(200)

                            If mySocket.Connected = False Then
                                StopThreads = True
                                ' Leaves only the send loop; the checks at the end of the main
                                ' loop then end it.
                                Exit While
                            End If

                            If DoStop = True Then
                                Exit While
                            End If
                        End While
                    Else
                        ' Lame has finished encoding..
                        ' get another file :)
                        If CheckIsMaster(myLocalTotConMultiplier, myLocalTotCon) Then
                            ' Only the master rotates. countfiles runs 0 to 6: from 6 it becomes
                            ' -1 and then 0.
                            If countfiles > 5 Then
                                countfiles = -1

                            End If
                            countfiles += 1

                            ' set the new encode to start encoding 
                            NewEncode = True
                            ' EncodingS is set at once, so listeners moving to the new file wait
                            ' for the 100000-byte lead.
                            EncodingS = True
                            Threading.Thread.Sleep(100)

                        End If

                        ' Non-master listeners rebuild the name each time they reach the end.
                        ' Until the master advances countfiles the name is unchanged and the read
                        ' returns nothing again.
                        SendFile = Application.StartupPath & "\tmp_streams\" & countfiles.ToString() & "_" & StreamName

                    End If
                Else
                    System.Threading.Thread.Sleep(200)
                End If
            End If

            If DoStop Then Exit While
            If mySocket.Connected = False Then
                Exit While
            End If
        End While

        ' Close errors are ignored, because the socket may already be gone.
        Try
            mySocket.Close()
        Catch
        End Try

        If Not fl Is Nothing Then
            fl.Flush()
            fl.Close()
            br.Close()
            br = Nothing
            fl = Nothing
        End If
        StopThreads = True
        ' For these 3 seconds the slot still counts as live, so CheckIsMaster can still choose it.
        System.Threading.Thread.Sleep(3000)
        ArrConnections(myLocalTotCon).NotConnected = 1

        SyncLock ArrConnections
            NumConnections -= 1
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns True after the whole track has been fed to the encoder. It returns False if the
    ''' encoder fails to start, a write throws, or DoStop is set, and it frees EncStream on those
    ''' paths.
    ''' </summary>
    Private Function EncodeStream(ByVal EncStream As Integer, ByVal EncCmd As String) As Boolean
        Try
            ' A zero result means LAME could not be started; NewEncode is set again so the encoder
            ' thread moves on.
            If Bass.BASS_Encode_Start(EncStream, EncCmd, 0, 0, 0) = 0 Then
                NewEncode = True
                Try : Bass.BASS_StreamFree(EncStream) : Catch : End Try
                Return False
            End If
        Catch
            Try
                Bass.BASS_Encode_Stop(EncStream)
            Catch : End Try

            Try
                Bass.BASS_StreamFree(EncStream)
            Catch : End Try
            Return False
        End Try

        Dim srcBuffer(11000) As Byte
        ' A decode channel reports Playing until its data is used up, so this loop ends at the end
        ' of the track.
        While Bass.BASS_ChannelIsActive(EncStream) = Bass.PlayingMode.Playing
            If DoStop Then Exit While

            ReDim srcBuffer(6000)
            Dim srcLen As Integer
            Try
                ' srcLen holds the upper index of the bytes received, so a call returning 0 bytes
                ' gives -1.
                srcLen = Bass.BASS_ChannelGetData(EncStream, srcBuffer(0), UBound(srcBuffer) + 1) - 1

            Catch
                Try : Bass.BASS_Encode_Stop(EncStream) : Catch : End Try
                Try : Bass.BASS_StreamFree(EncStream) : Catch : End Try
            End Try


            If srcLen = -1 Then
                System.Threading.Thread.Sleep(10)
            Else
                Try
                    ' Shrinks the buffer to the bytes actually decoded, so only they are written.
                    ReDim Preserve srcBuffer(srcLen)
                Catch
                    Try : Bass.BASS_Encode_Stop(EncStream) : Catch : End Try
                    Try : Bass.BASS_StreamFree(EncStream) : Catch : End Try

                End Try
                Dim res As Long = 0

                Try
                    res = Bass.BASS_Encode_Write(EncStream, srcBuffer(0), UBound(srcBuffer) + 1)
                Catch
                    Try : Bass.BASS_Encode_Stop(EncStream) : Catch : End Try
                    Try : Bass.BASS_StreamFree(EncStream) : Catch : End Try
                    Return False
                End Try

                System.Threading.Thread.Sleep(10)
                If DoStop = True Then
                    Try : Bass.BASS_Encode_Stop(EncStream) : Catch : End Try
                    Return False
                End If
            End If

            If Bass.BASS_ChannelIsActive(EncStream) <> Bass.PlayingMode.Playing Then Exit While
        End While

        System.Threading.Thread.Sleep(100)

        Try : Bass.BASS_Encode_Stop(EncStream) : Catch : End Try
        Try : Bass.BASS_StreamFree(EncStream) : Catch : End Try
        ' The encoder is stopped here, which lets the output file be completed.
        Return True
    End Function

    ''' <summary>
    ''' Runs on the single background thread and loops over the folder until DoStop. For each track
    ''' it waits for NewEncode before encoding.
    ''' </summary>
    Private Sub ThreadEncode()

        Dim PlayListPos As Integer = 0
        While DoStop = False
            If DoStop = True Then Exit Sub

            ' The folder is searched again on each pass, so files added later join the next pass.
            For Each s As String In GetAllFiles(_Dir, "*.*", "*.ogg;*.mp3")

                ' Files are skipped until PlayListPos reaches StartPlayListPosition. Example: with
                ' 3, the first two files are skipped and the third plays. PlayListPos keeps
                ' counting across passes.
                If PlayListPos > StartPlayListPosition Then StartPlayListPosition = PlayListPos

                PlayListPos += 1
                If PlayListPos >= StartPlayListPosition Then

                    While True
                        If DoStop = True Then Exit Sub
                        ' NewEncode is set by the master listener, or by this thread after a
                        ' failure or a skipped file.
                        If NewEncode = True Then
                            NewEncode = False
                            Stream = 0
                            Dim encCmd As String

                            ' Leaves the file loop; the outer While then sees DoStop and ends.
                            If DoStop = True Then Exit For

                            ' LAME reads PCM from standard input ("-") and writes 128 kbit/s MP3
                            ' to the current rotation file. The path is quoted in case it contains
                            ' spaces, and it must match the path clients build in
                            ' HandleConnection, so it takes the platform's directory separator.
                            ' --priority is known only to Windows builds of LAME.
                            encCmd = "lame --silent " & If(Environment.OSVersion.Platform = PlatformID.Win32NT, "--priority 1 ", "") & "-S -b 128 - """ & (Application.StartupPath & "\tmp_streams\" & countfiles.ToString() & "_" & StreamName).Replace("\"c, IO.Path.DirectorySeparatorChar) & """"

                            Stream = Bass.BASS_StreamCreateFile(Bass.BassBool.BassFalse, s, 0, 0, Bass.StreamCreateFile.BASS_STREAM_PRESCAN Or Bass.StreamCreateFile.BASS_STREAM_DECODE)
                            If Stream <> 0 Then
                                ' A second handle is used only to read channel information and is
                                ' freed at once.
                                Dim stream2 As Integer = Bass.BASS_StreamCreateFile(Bass.BassBool.BassFalse, s, 0, 0, Bass.StreamCreateFile.BASS_STREAM_PRESCAN Or Bass.StreamCreateFile.BASS_STREAM_DECODE)
                                Dim valid As Boolean = False
                                Dim inf As Bass.BASS_CHANNELINFO

                                ' Only files with at least two channels are encoded; the others
                                ' are skipped at 455.
                                If Bass.BASS_ChannelGetInfo(stream2, inf) = Bass.BassBool.BassTrue Then If inf.chan >= 2 Then valid = True
                                Bass.BASS_ChannelStop(stream2)
                                Bass.BASS_StreamFree(stream2)

                                If valid Then
                                    EncodingS = True  ' signal this so that the forwarding threads should not send the stream until this is set again

                                    ' On success EncodingS is cleared, which lets listeners read
                                    ' to the end of the file. On failure NewEncode is set so the
                                    ' next file is tried without waiting.
                                    If EncodeStream(Stream, encCmd) Then
                                        EncodingS = False
                                    Else
                                        NewEncode = True
                                    End If
                                    ' delete all older streamfiles
                                    Dim ilp As Integer = 0
                                    ' Old rotation files are removed. Example: countfiles 5
                                    ' deletes files 0 to 2, and countfiles 1 deletes file 4.
                                    If countfiles > 3 Then
                                        For ilp = 0 To countfiles - 3
                                            Try
                                                If IO.File.Exists(Application.StartupPath & "\tmp_streams\" & ilp.ToString() & "_" & StreamName) Then
                                                    IO.File.Delete(Application.StartupPath & "\tmp_streams\" & ilp.ToString() & "_" & StreamName)
                                                End If
                                            Catch
                                            End Try
                                        Next
                                    Else

                                        Try
                                            If IO.File.Exists(Application.StartupPath & "\tmp_streams\" & (countfiles + 3).ToString() & "_" & StreamName) Then
                                                IO.File.Delete(Application.StartupPath & "\tmp_streams\" & (countfiles + 3).ToString() & "_" & StreamName)
                                            End If
                                        Catch
                                        End Try

                                    End If

                                    System.Threading.Thread.Sleep(100)

                                    Exit While
                                Else
                                    ' The skipped file's handle is freed, and NewEncode lets the
                                    ' next file start without waiting for a listener.
                                    Bass.BASS_StreamFree(Stream)
                                    NewEncode = True
                                    Exit While
                                End If
                            End If
                            ' Reached when the file could not be opened; the next file is tried at
                            ' once.
                            NewEncode = True
                            Exit While
                        Else
                            System.Threading.Thread.Sleep(100)
                        End If
                    End While
                End If
                System.Threading.Thread.Sleep(100)
            Next

            System.Threading.Thread.Sleep(100)
            ' After a full pass, the next pass starts again from the first file.
            StartPlayListPosition = 0

        End While
    End Sub

    ''' <summary>
    ''' Builds the ICY response headers and reports False if they were not all sent.
    ''' </summary>
    Private Function SendHeader(ByVal sHttpVersion As String, ByVal sMIMEHeader As String, ByVal iTotBytes As Integer, ByVal sStatusCode As String) As Boolean
        Dim sBuffer As String = ""

        ' Build the Shoutcast Protocol Data

        sBuffer = sBuffer & sHttpVersion & " 200" & vbCrLf
        sBuffer = sBuffer & "icy-notice1:<BR>This stream requires WinAmp or another compatible player<BR>" & vbCrLf
        sBuffer = sBuffer & "icy-notice2:VB.net ICY Server<BR>" & vbCrLf
        sBuffer = sBuffer & "icy-name:" & _Name & vbCrLf
        sBuffer = sBuffer & "icy-genre:Test" & vbCrLf
        sBuffer = sBuffer & "icy-url:http://localhost:8282" & vbCrLf
        sBuffer = sBuffer & "Content-Type:" & "audio/mpeg" & vbCrLf
        sBuffer = sBuffer & "icy-pub:0" & vbCrLf
        sBuffer = sBuffer & "icy-br:128" & vbCrLf
        ' A metadata interval of 0 tells the player that no metadata blocks are mixed into the
        ' audio.
        sBuffer = sBuffer & "icy-metaint:0" & vbCrLf & vbCrLf

        ' Send to the browser.
        Try
            Dim bSendData() As Byte = Text.Encoding.ASCII.GetBytes(sBuffer)
            ' A partial send is not retried and counts as failure.
            If SendToBrowser(bSendData) < bSendData.Length Then Return False
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' The byte count sent is discarded here.
    ''' </summary>
    Private Sub SendToBrowser(ByVal sData As String)
        SendToBrowser(System.Text.Encoding.ASCII.GetBytes(sData))
    End Sub

    ''' <summary>
    ''' Returns 0 when the socket is not connected or Send throws; the exception is swallowed.
    ''' </summary>
    Private Function SendToBrowser(ByVal bSendData() As Byte) As Integer
        Dim result As Integer
        If mySocket.Connected Then
            Try
                result = mySocket.Send(bSendData, bSendData.Length, SocketFlags.None)
            Catch
            End Try
        End If
        Return result
    End Function


End Class
