' Runs a Bluetooth serial-port service and a background polling thread that serves one client at a
' time. It raises DataReceived for each chunk read and for any string placed in dataInjection. The
' flags nsOpen, threadStop and threadRunning are shared between the thread and callers without
' locking. CreateService starts the thread, and Close stops it and waits.
Imports Microsoft.WindowsMobile.SharedSource.Bluetooth
Imports System.Net.Sockets
Imports System
Public Class rfcomm

    Private ns As NetworkStream
    Private service As New BluetoothService(StandardServices.SerialPortServiceGuid)
    Public nsOpen As Boolean
   
    Private t1 As Threading.Thread
    Public threadStop As Boolean
    Public threadRunning As Boolean
    ''' <summary>
    ''' Another thread sets this; the receive thread turns it into ASCII bytes, clears it, and
    ''' raises DataReceived as if a client had sent them.
    ''' </summary>
    Public dataInjection As String = ""

    ''' <summary>
    ''' If CreateService returned early, threadRunning was never set, so the wait loop ends at once.
    ''' </summary>
    Public Sub Close()
        If nsOpen Then
            CloseService()
        Else
            threadStop = True
        End If
        Do While threadRunning
            Application.DoEvents()
        Loop
    End Sub

#Region "Bluetooth Service Methods"
    Public Sub CreateService()
        Dim rdo As New BluetoothRadio
        If rdo.BluetoothRadioMode = BluetoothRadioMode.Off Then
            RaiseEvent NoBluetooth()
            Exit Sub
        End If
        service.Start()
        t1 = New Threading.Thread(AddressOf receiveThread)
        If service.Started Then t1.Start() 'Start the connection monitoring thread
    End Sub
    Private Sub OpenConnection()
        nsOpen = True
        'Open a Stream on our Bluetooth service
        ns = service.AcceptConnection()
    End Sub
    Private Sub CloseService()
        threadStop = True
        ns.Flush()
        ns.Close()
        nsOpen = False
    End Sub

    Private Sub receiveThread()
        threadRunning = True
        Dim bt() As Byte
        Dim blength As Long
        Dim waitStart As Double
        While Not threadStop
            If Not nsOpen Then
                ' Idle wait of about 0.1 s. Timer counts seconds since midnight, so the
                ' "Timer < waitStart" test ends the wait if it wraps around.
                waitStart = Microsoft.VisualBasic.Timer
                Do
                    Application.DoEvents()
                Loop Until Microsoft.VisualBasic.Timer < waitStart Or Microsoft.VisualBasic.Timer > waitStart + 0.1
            Else
                Application.DoEvents() 'Temporary bad hack
            End If
            If dataInjection <> "" Then
                bt = Text.Encoding.ASCII.GetBytes(dataInjection)
                dataInjection = ""
                RaiseEvent DataReceived(bt)
            End If
            ' A new pending client replaces the current one; the old stream is closed before
            ' accepting.
            If service.ConnectionPending Then
                If nsOpen Then
                    ns.Close()
                    nsOpen = False
                End If
                OpenConnection()
            End If

            If nsOpen Then
                Try
                    If ns.DataAvailable Then
                        ' Reads at most 10240 bytes into a 10241-element array, then trims it; for
                        ' example, a 300-byte read leaves bt(0 to 299).
                        ReDim bt(10240)
                        blength = ns.Read(bt, 0, 10240)
                        If blength > 0 Then
                            ReDim Preserve bt(blength - 1)
                            RaiseEvent DataReceived(bt)
                        End If
                    End If
                Catch
                    ' Any read error drops the connection; the loop then idles until the next
                    ' client is pending.
                    ns.Close()
                    nsOpen = False
                End Try
            End If
        End While
        threadRunning = False
    End Sub
    Public Event DataReceived(ByVal data() As Byte)
    Public Event NoBluetooth()

#End Region

End Class
