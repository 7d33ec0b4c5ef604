Option Explicit On

Module Module1
    Public EncoderThread As Threading.Thread
    Public DoStop As Boolean = False

    Public NumConnections As Integer = 0
    Public TotalConnections As Integer = 0
    Public TotalConnectionsMultiplier As Integer = 0
    Public StartPlayListPosition As Integer = 0
    ''' <summary>
    ''' There are 5001 slots, indexes 0 to 5000. Load and StartServer set NotConnected to 1 in all of
    ''' them, so unused slots count as closed.
    ''' </summary>
    Public ArrConnections(5000) As Connections
    ''' <summary>
    ''' Index of the current temp file, cycling from 0 to 6. The encoder and clients read it, and
    ''' the master client advances it.
    ''' </summary>
    Public countfiles As Integer = 0
    ''' <summary>
    ''' Starts True so clients wait for 100000 bytes before sending the first track.
    ''' </summary>
    Public EncodingS As Boolean = True
    ''' <summary>
    ''' Starts True so the encoder begins the first track without waiting for a client.
    ''' </summary>
    Public NewEncode As Boolean = True

    ''' <summary>
    ''' Returns the files matching each ";"-separated pattern in this folder, then those of the
    ''' subfolders, recursively. A file matching two patterns is listed twice. Folders named like
    ''' "System Volume" are skipped with their files. Without a folder pattern, every subfolder is
    ''' searched.
    ''' </summary>
    Public Function GetAllFiles(ByVal dirInfo As String, ByVal dirPattern As String, ByVal filePattern As String, Optional ByVal incdirs As Boolean = True, Optional ByVal doesleep As Boolean = False) As String()
        If LCase(dirPattern) Like "*ystem volume*" Then Return Nothing
        If LCase(dirInfo) Like "*ystem volume*" Then Return New String() {}

        Dim hasdirpat As Boolean = dirPattern Is Nothing = False
        Dim hasfilepat As Boolean = filePattern Is Nothing = False

        If hasdirpat AndAlso dirPattern.Length = 0 Then dirPattern = "*.*"
        If hasfilepat AndAlso filePattern.Length = 0 Then filePattern = "*.*"

        Dim alFiles As New ArrayList
        Dim alDirs As New ArrayList

        If hasfilepat Then
            For Each fileName As String In filePattern.Split(";"c)
                If doesleep Then System.Threading.Thread.Sleep(10)
                alFiles.AddRange(IO.Directory.GetFiles(dirInfo, fileName))
            Next
        End If

        If hasdirpat Then
            For Each dirName As String In IO.Directory.GetDirectories(dirInfo, dirPattern)
                If doesleep Then System.Threading.Thread.Sleep(10)
                alDirs.Add(dirName)
            Next
        End If

        For Each dirName As String In IO.Directory.GetDirectories(dirInfo, If(hasdirpat, dirPattern, "*.*"))
            If incdirs Then
                If doesleep Then System.Threading.Thread.Sleep(10)
                alFiles.AddRange(GetAllFiles(dirName, dirPattern, filePattern, True, doesleep))
            End If
        Next

        Return alFiles.ToArray(GetType(String))
    End Function

    Public Structure Connections
        Public StartedTime As Date
        Public IPADD As String
        Public Alive
        Public ConnectionNumber As Integer
        Public ConnectionNumberMultiplier As Integer
        ''' <summary>
        ''' This is 0 while the client is connected and 1 after it leaves.
        ''' </summary>
        Public NotConnected As Integer
    End Structure

   
End Module
