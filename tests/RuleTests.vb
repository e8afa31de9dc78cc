Public Class RuleTests

    <Fact>
    Public Sub LockFileDeletesOnlyItsOwnLock()
        Dim lock As String = Folder & "ipcout.lock"
        File.Create(lock).Close()
        Dim mine As New ipc
        ' The lock already exists but mine did not create it, so LockFile() must leave it in
        ' place.
        mine.LockFile()
        Assert.True(File.Exists(lock))
        File.Delete(lock)
        ' With True, LockFile creates the lock, and mine now owns it, so the next plain call
        ' removes it.
        mine.LockFile(True)
        Assert.True(File.Exists(lock))
        mine.LockFile()
        Assert.False(File.Exists(lock))
    End Sub

    <Fact>
    Public Sub NoRadioRaisesNoBluetoothAndStartsNoThread()
        Dim port As Integer = FreePort()
        Dim link As New rfcomm
        Dim raised As Boolean
        AddHandler link.NoBluetooth, Sub() raised = True
        Environment.SetEnvironmentVariable("BLUETOOTH_RADIO", "Off")
        Try
            link.CreateService()
        Finally
            Environment.SetEnvironmentVariable("BLUETOOTH_RADIO", Nothing)
        End Try
        Assert.True(raised)
        ' The pause gives a wrongly started thread time to show up in threadRunning.
        Threading.Thread.Sleep(200)
        Assert.False(link.threadRunning)
        ' No listener was started, so a connection to the port must be refused.
        Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", port))
    End Sub

    <Fact>
    Public Sub CloseWithoutClientEndsTheReceiveThread()
        FreePort()
        Dim link As New rfcomm
        link.CreateService()
        Assert.True(WaitFor(Function() link.threadRunning))
        link.Close()
        ' There is no wait here, so Close must end the thread before it returns.
        Assert.False(link.threadRunning)
    End Sub

    <Fact>
    Public Sub NewClientReplacesTheCurrentOne()
        Dim port As Integer = FreePort()
        Dim link As New rfcomm
        Dim received As String = ""
        AddHandler link.DataReceived, Sub(data) received &= Encoding.ASCII.GetString(data)
        link.CreateService()
        Try
            Using first As New TcpClient("127.0.0.1", port)
                Send(first, "1")
                Assert.True(WaitFor(Function() received = "1"))
                Using second As New TcpClient("127.0.0.1", port)
                    first.ReceiveTimeout = 5000
                    ' A Read of 0 bytes means the service closed the first client once the second
                    ' arrived. The timeout turns a hang into a failure.
                    Assert.Equal(0, first.GetStream().Read(New Byte(0) {}, 0, 1))
                    Send(second, "2")
                    Assert.True(WaitFor(Function() received = "12"))
                End Using
            End Using
        Finally
            link.Close()
        End Try
    End Sub

    <Fact>
    Public Sub InjectedTextIsClearedThenRaisedAsAscii()
        FreePort()
        Dim link As New rfcomm
        Dim got() As Byte = Nothing
        Dim injectionLeft As String = Nothing
        AddHandler link.DataReceived, Sub(data)
                                          injectionLeft = link.dataInjection
                                          got = data
                                      End Sub
        link.CreateService()
        Try
            ' Omega is outside ASCII, so it arrives as "?" (&H3F). "250 " arrives as
            ' &H32,&H35,&H30,&H20.
            link.dataInjection = "250 " & ChrW(&H3A9)
            Assert.True(WaitFor(Function() got IsNot Nothing))
            ' The handler already sees dataInjection emptied, so the text is cleared before the
            ' event is raised.
            Assert.Equal("", injectionLeft)
            Assert.Equal(New Byte() {&H32, &H35, &H30, &H20, &H3F}, got)
        Finally
            link.Close()
        End Try
    End Sub
End Class
