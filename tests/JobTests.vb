<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Steps the tests share: a free port for the Bluetooth stand-in, a started server window, the
''' shared folder's log, and waiting with the message loop running.
''' </summary>
Friend Module Server
    ''' <summary>
    ''' Each file name below is joined straight onto this path, and the registry test expects the
    ''' server to publish exactly this string as RFCOMM_Path.
    ''' </summary>
    Public ReadOnly Folder As String = New ipc().ipcPath

    ''' <summary>
    ''' Checks the condition every 10 ms for up to 10 seconds, running Application.DoEvents between
    ''' checks so a window shown on this thread can handle its messages; it returns False on timeout
    ''' instead of throwing, so callers wrap it in Assert.True.
    ''' </summary>
    Public Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim deadline As Date = Date.Now.AddSeconds(10)
        Do Until condition()
            If Date.Now > deadline Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Points RFCOMM_PORT at a free port and returns it.
    ''' </summary>
    Public Function FreePort() As Integer
        ' Port 0 makes the system pick an unused port, and the probe is stopped so the server can
        ' bind that port itself.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Environment.SetEnvironmentVariable("RFCOMM_PORT", FreePort.ToString())
    End Function

    ''' <summary>
    ''' Empties the log, shows a server window and waits until its activation has set it up.
    ''' </summary>
    Public Function StartServer() As ServerGUI
        ' Removing both files first means the wait below can only succeed on a marker made by this
        ' window; File.Delete does not throw when the file is absent.
        File.Delete(Folder & "ipcout.txt")
        File.Delete(Folder & "rfcomm.run")
        Dim gui As New ServerGUI
        gui.Show()
        Assert.True(WaitFor(Function() File.Exists(Folder & "rfcomm.run")), "the window was not activated")
        Return gui
    End Function

    ''' <summary>
    ''' The log's text, or "" while it is missing or being written.
    ''' </summary>
    Public Function Log() As String
        ' FileNotFoundException derives from IOException, so a missing log and one locked
        ' mid-write both read as "" and WaitFor simply checks again.
        Try
            Return File.ReadAllText(Folder & "ipcout.txt")
        Catch ex As IOException
            Return ""
        End Try
    End Function

    Public Sub Send(ByVal client As TcpClient, ByVal text As String)
        ' Passing text.Length as the byte count works because ASCII encoding yields one byte per
        ' character.
        client.GetStream().Write(Encoding.ASCII.GetBytes(text), 0, text.Length)
    End Sub
End Module

Public Class JobTests
    ''' <summary>
    ''' This is the key under which VB's SaveSetting stores values, so the server's setting writes
    ''' land here.
    ''' </summary>
    Private Const Settings As String = "HKEY_CURRENT_USER\Software\VB and VBA Program Settings\"

    <Fact>
    Public Sub StartAnnouncesTheFolderAndListens()
        ' The values are blanked first, so the asserts below prove that starting the server wrote
        ' them.
        Registry.SetValue(Settings & "PDADLM\Settings", "RFCOMM_Path", "")
        Registry.SetValue(Settings & "DallenoPDA\Settings", "RFCOMM_Path", "")
        Dim port As Integer = FreePort()
        Dim gui As ServerGUI = StartServer()
        Try
            Assert.Equal(Folder, Registry.GetValue(Settings & "PDADLM\Settings", "RFCOMM_Path", ""))
            Assert.Equal(Folder, Registry.GetValue(Settings & "DallenoPDA\Settings", "RFCOMM_Path", ""))
            Using client As New TcpClient("127.0.0.1", port)
                Assert.True(client.Connected)
            End Using
        Finally
            gui.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ReceivedBlocksAreAppendedAndUnlocked()
        Dim port As Integer = FreePort()
        Dim gui As ServerGUI = StartServer()
        Try
            Using client As New TcpClient("127.0.0.1", port)
                ' Each block arrives as its own CRLF-terminated line, and the log must match it
                ' exactly, with nothing added.
                Send(client, "[BLob ""1.00""]" & vbCrLf)
                Assert.True(WaitFor(Function() Log() = "[BLob ""1.00""]" & vbCrLf))
                Send(client, "[/BLob]" & vbCrLf)
                Assert.True(WaitFor(Function() Log() = "[BLob ""1.00""]" & vbCrLf & "[/BLob]" & vbCrLf))
                ' After the write the server is expected to remove the lock file it created.
                Assert.True(WaitFor(Function() Not File.Exists(Folder & "ipcout.lock")))
            End Using
        Finally
            gui.Close()
        End Try
    End Sub

    <Fact>
    Public Sub DebugSampleBlocksReachTheLog()
        ' The port is not needed here; the call only keeps the listener from reusing a port left
        ' by an earlier test.
        FreePort()
        Dim gui As ServerGUI = StartServer()
        Try
            gui.DebugTestMsg()
            ' The test waits on the last lines first, then checks the start, since the sample
            ' blocks reach the log over time.
            Assert.True(WaitFor(Function() Log().EndsWith("[RESULT_UNIT ""Mohm""]" & vbCrLf & "[/BLob]" & vbCrLf)))
            Assert.StartsWith("[BLob ""1.00""]" & vbCrLf & "[Connect ""MFT Emulator 4321 987654321""]", Log())
        Finally
            gui.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ExitRemovesTheMarkerAndDropsTheClient()
        Dim port As Integer = FreePort()
        Dim gui As ServerGUI = StartServer()
        Using client As New TcpClient("127.0.0.1", port)
            Send(client, "A")
            Assert.True(WaitFor(Function() Log() = "A"))
            gui.Close()
            ' This is checked right after Close, without waiting, so closing the window must
            ' remove the marker before Close returns.
            Assert.False(File.Exists(Folder & "rfcomm.run"))
            client.ReceiveTimeout = 5000
            ' A read of 0 bytes means the server closed the connection; the timeout makes the read
            ' throw instead of hanging if it did not.
            Assert.Equal(0, client.GetStream().Read(New Byte(0) {}, 0, 1))
        End Using
    End Sub
End Class
