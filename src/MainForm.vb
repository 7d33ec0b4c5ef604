' Runs a Windows Forms control panel that serves a folder of ogg/mp3 audio to TCP clients.
' Starting checks the folder, binds a listening socket on the chosen address and port, and runs a
' background accept thread that gives each client socket to a Server object on its own thread.
' Shared values such as ArrConnections, NumConnections, DoStop and EncoderThread link the form to
' the connection threads. Stopping sets DoStop, closes the socket, aborts the accept thread, then
' waits for the encoder thread and all connections to finish. Timers refresh the client list and
' delete stream files in tmp_streams that are older than an hour.
Option Explicit On 

Imports System.IO
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets

Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The accept thread sets this as its first act, and StartServer polls it to learn whether the
    ''' thread actually started.
    ''' </summary>
    Dim ThreadAcceptRunning As Boolean = False
    ''' <summary>
    ''' Listening socket; closing it from the stop path makes the blocking Accept throw, which ends
    ''' the accept loop.
    ''' </summary>
    Dim ss As Socket
    Dim sock As Socket
    Dim ThreadAccept As Thread
    Dim CurrentIP As String
    Dim Currentport As String
    Dim CurrentDir As String

    ''' <summary>
    ''' Windows Forms dialogs such as the folder browser need a single-threaded apartment.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(New MainForm())
    End Sub

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Returns True only if the accept thread reports running within the polling window; on every
    ''' failure path it shows a message and returns False.
    ''' </summary>
    Public Function StartServer() As Boolean

        Try

            Dim i As Integer
            For i = 0 To UBound(ArrConnections)
                ' A value of 1 marks a slot as free, and the display timer lists only slots
                ' holding 0.
                ArrConnections(i).NotConnected = 1
            Next

            countfiles = 0
            EncodingS = True
            NewEncode = True
            NumConnections = 0
            TotalConnections = 0
            TotalConnectionsMultiplier = 0
            DoStop = False
            ' Clears stream files left from an earlier run; delete errors are ignored so that one
            ' locked file does not block startup.
            For Each filename As String In Directory.GetFiles(Application.StartupPath & "\tmp_streams", "*.mp3")
                Try
                    File.Delete(filename)
                Catch ex As Exception
                End Try
            Next filename

            Try
                If Directory.Exists(txtDir.Text) Then
                    ' The list only checks that at least one ogg or mp3 exists; UBound of an empty
                    ' array is -1.
                    Dim CurrentAudioFiles() As String = GetAllFiles(txtDir.Text, "*.*", "*.ogg;*.mp3", True, False)
                    If UBound(CurrentAudioFiles) < 0 Then
                        MsgBox("No Audio Files Found")
                        Return False
                    End If
                Else
                    MsgBox("No Audio Files Found")
                    Return False
                End If
            Catch
                MsgBox("No Audio Files Found")
                Return False
            End Try

            ' The settings are copied into fields, so the accept thread and the open button use
            ' the values fixed at start even if the boxes are edited later.
            CurrentIP = Me.Comboip.SelectedItem.ToString
            Dim ipAddress As IPAddress = IPAddress.Parse(CurrentIP)
            Currentport = Me.TxtPort.Text
            CurrentDir = txtDir.Text
            Dim serverEndPoint As New IPEndPoint(ipAddress, Int32.Parse(Currentport))
            ss = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            ss.Bind(serverEndPoint)
            ' Up to 20 pending connections can queue before Accept takes them.
            ss.Listen(20)

            ThreadAccept = New Thread(New ThreadStart(AddressOf ThreadAcceptRun))
            ThreadAccept.Priority = ThreadPriority.BelowNormal

            ThreadAccept.IsBackground = True
            ThreadAccept.Start()
            Dim i2 As Integer
            ' Waits up to 96 × 50 ms, about 4.8 s, for the accept thread to set its flag.
            For i2 = 0 To 95
                If ThreadAcceptRunning = True Then Exit For
                Thread.Sleep(50)
            Next i2
            If ThreadAcceptRunning = True Then
                Return True
            Else
                MsgBox("Could not start server. Check Port and IP")
                Return False
            End If
        Catch
            ' Releases the port if binding or listening failed part way.
            If Not ss Is Nothing Then ss.Close()
            MsgBox("Could not start server. Check Port and IP")
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Each accepted client gets its own Server on a below-normal background thread, so open
    ''' connections do not keep the process alive when the form exits.
    ''' </summary>
    Private Sub ThreadAcceptRun()
        ThreadAcceptRunning = True
        While DoStop = False
            Dim sock As Socket
            Try
                ' Blocks until a client connects; DoStop alone cannot wake it, so the loop ends
                ' only when ss is closed and Accept throws.
                sock = Me.ss.Accept()
                Dim nw As New Server(sock, CurrentDir, Me.TxtName.Text)
                Dim cs As New Thread(New ThreadStart(AddressOf nw.HandleConnection))
                cs.IsBackground = True
                cs.Priority = ThreadPriority.BelowNormal

                cs.Start()
            Catch
                Exit While

            End Try
        End While

    End Sub
    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Makes relative paths resolve against the executable's folder.
        Directory.SetCurrentDirectory(Application.StartupPath)
        Environment.CurrentDirectory = Application.StartupPath
        CmdStart.Text = "Start Server"
        cmdopen.Enabled = False
        If Not Directory.Exists(Application.StartupPath & "\tmp_streams") Then Directory.CreateDirectory(Application.StartupPath & "\tmp_streams")

        For Each filename As String In Directory.GetFiles(Application.StartupPath & "\tmp_streams", "*.mp3")
            Try
                File.Delete(filename)
            Catch ex As Exception
            End Try
        Next filename

        Dim winId As Int32
        winId = Me.Handle.ToInt32()

        ' BASS is initialised on device 0 at 44100 Hz with this window's handle, and the form
        ' closes if that fails.
        If Bass.BASS_Init(0, 44100, Bass.Bass_Device.BASS_DEVICE_NORMAL, winId, 0) <> Bass.BassBool.BassTrue Then
            MsgBox("Cannot initialize audio library")
            Me.Close()
            Exit Sub
        End If
        ' Lists every address the host name resolves to, plus loopback, and preselects the first
        ' one.
        Dim iph As IPHostEntry = Dns.GetHostByName(Dns.GetHostName)
        Dim i As Integer
        For i = 0 To UBound(ArrConnections)
            ArrConnections(i).NotConnected = 1
        Next
        For i = 0 To iph.AddressList.GetUpperBound(0)
            Comboip.Items.Add(iph.AddressList(i).ToString)
        Next
        Comboip.Items.Add("127.0.0.1")
        Comboip.SelectedIndex = 0

    End Sub

    Private Sub CmdBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CmdBrowse.Click
        FB1.Description = "Music Folder:"
        Dim result As DialogResult
        result = FB1.ShowDialog

        If result = DialogResult.OK Then
            txtDir.Text = FB1.SelectedPath
        End If

    End Sub

    Private Sub cmdopen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdopen.Click
        ' A random number is appended to the path so each open uses a different URL.
        ' Outside Windows the URL goes to the desktop's opener, xdg-open.
        Dim url As String = "http://" & CurrentIP & ":" & Currentport & "/stream" & Trim(CStr(CInt(Rnd() * (1000000000))))
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then Process.Start(url) Else Process.Start("xdg-open", url)
    End Sub

    Private Sub CmdStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CmdStart.Click
        ' The button caption doubles as the record of whether the server is running.
        If Me.CmdStart.Text <> "Stop Server" Then
            If StartServer() Then
                cmdopen.Enabled = True
                Me.CmdStart.Text = "Stop Server"
            Else

            End If


        Else

            ' Gives the accept loop a second to notice the flag before its socket is closed.
            DoStop = True

            Thread.Sleep(1000)


            Try
                If Not sock Is Nothing Then
                    sock.Close()
                    sock = Nothing
                End If

                ' Closing the listener breaks the blocking Accept call.
                If Not ss Is Nothing Then
                    ss.Close()
                    ss = Nothing
                End If

            Catch

            End Try
            Thread.Sleep(1000)
            ' Abort is a fallback in case the thread is still alive, and then the code polls for
            ' up to 901 × 100 ms, about 90 s.
            ThreadAccept.Abort()
            Dim i4 As Integer = 0
            For i4 = 0 To 900
                Thread.Sleep(100)
                If ThreadAccept.IsAlive = False Then Exit For
            Next i4
            ' A loop that finishes without Exit For leaves i4 at 901, so a value of 900 or more
            ' means the thread never stopped.
            If i4 >= 900 Then
                MsgBox("Could not Stop Server")
                Exit Sub
            End If
            ' The encoder thread gets the same 90 s wait and is released only once it has ended.
            If Not EncoderThread Is Nothing Then
                For i4 = 0 To 900
                    Thread.Sleep(100)
                    If EncoderThread.IsAlive = False Then Exit For
                Next i4
                If i4 < 900 Then
                    EncoderThread = Nothing
                Else
                    MsgBox("Could not Stop Server")
                    Exit Sub
                End If
            End If
            ' Waits until the connection count drops to zero or below.
            For i4 = 0 To 900
                Thread.Sleep(100)
                If NumConnections <= 0 Then Exit For
            Next i4
            If i4 >= 900 Then
                MsgBox("Could not Stop Server")
                Exit Sub
            End If


            ' This is reached only after all three waits succeed; otherwise the caption stays
            ' "Stop Server" so that Stop can be tried again.
            Me.CmdStart.Text = "Start Server"
            CmdStart.Enabled = True
            cmdopen.Enabled = False

        End If
    End Sub

    Private Sub TimerUpdateDisplay_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerUpdateDisplay.Tick

        ' The label and the list are hidden while no client is connected.
        If NumConnections = 0 Then
            If Me.lblConnections.Visible = True Then
                Me.lblConnections.Visible = False
                Me.TxtConnects.Visible = False
            End If

        Else
            If Me.lblConnections.Visible = False Then
                Me.lblConnections.Visible = True
                Me.TxtConnects.Visible = True
            End If
        End If

        Me.lblConnections.Text = "Connections: " & NumConnections.ToString


        Dim intpos As Integer
        Dim i As Integer
        Dim strConnectionList As String
        For i = 0 To UBound(ArrConnections)
            If ArrConnections(i).NotConnected = 0 Then


                Dim ElapsedSeconds As Long
                Dim strnum As String
                ' The elapsed seconds are added to a fixed midnight base date and formatted as
                ' hh:mm:ss; for example, 3725 s gives 01:02:05. Only the Hour part is shown, so
                ' times wrap after 24 hours.
                ElapsedSeconds = DateDiff(DateInterval.Second, ArrConnections(i).StartedTime, Now())


                Dim basedate As Date = New Date(2000, 1, 1, 0, 0, 0)
                Dim basedate2 As Date = DateAdd(DateInterval.Second, ElapsedSeconds, basedate)

                strnum = Microsoft.VisualBasic.Right("00" & basedate2.Hour.ToString, 2) & ":" & _
                Microsoft.VisualBasic.Right("00" & basedate2.Minute.ToString, 2) & ":" & _
                Microsoft.VisualBasic.Right("00" & basedate2.Second.ToString, 2)


                ' intpos counts the rows already added, so a newline goes only between entries.
                If intpos > 0 Then strConnectionList = strConnectionList & vbNewLine
                strConnectionList = strConnectionList & ArrConnections(i).IPADD & "   -   " & strnum
                intpos = intpos + 1
            End If
        Next
        ' The text box is assigned only when the list differs, so TextChanged and a redraw happen
        ' only on real changes.
        If strConnectionList <> Me.TxtConnects.Text Then
            Me.TxtConnects.Text = strConnectionList
        End If
    End Sub

    Private Sub MainForm_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        ' Deletes any remaining stream files on exit, skipping files that are still locked.
        For Each filename As String In Directory.GetFiles(Application.StartupPath & "\tmp_streams", "*.mp3")
            Try
                File.Delete(filename)
            Catch ex As Exception
            End Try
        Next filename


    End Sub

    Private Sub TimerCleanup_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerCleanup.Tick
        For Each filename As String In Directory.GetFiles(Application.StartupPath & "\tmp_streams", "*.mp3")
            Dim thisfile As New FileInfo(filename)


            ' Deletes files last written more than an hour ago; a locked file is skipped and tried
            ' again on the next tick.
            If DateAdd(DateInterval.Hour, 1, thisfile.LastWriteTime) < Now() Then
                Try
                    File.Delete(filename)
                Catch ex As Exception
                End Try

            End If

        Next filename
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ss.Close()

    End Sub

    Private Sub TxtConnects_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TxtConnects.TextChanged

    End Sub
End Class
