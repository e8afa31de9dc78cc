' Stand-in for the Windows Mobile shared-source Bluetooth library, which no registry serves and
' which needs a Bluetooth radio. It holds only the members that rfcomm.vb uses. The RFCOMM channel
' is replaced by TCP on the loopback address: the port is the setting RFCOMM_PORT (default 9001),
' and the radio reads as Off when the setting BLUETOOTH_RADIO is Off.
Imports System.Net
Imports System.Net.Sockets

Namespace Microsoft.WindowsMobile.SharedSource.Bluetooth

    Public Enum BluetoothRadioMode
        Off
        Connectable
    End Enum

    Public Class StandardServices
        ''' <summary>
        ''' UUID of the Serial Port Profile.
        ''' </summary>
        Public Shared ReadOnly SerialPortServiceGuid As New Guid("00001101-0000-1000-8000-00805F9B34FB")
    End Class

    Public Class BluetoothRadio
        Public ReadOnly Property BluetoothRadioMode As BluetoothRadioMode
            Get
                If Environment.GetEnvironmentVariable("BLUETOOTH_RADIO") = "Off" Then Return BluetoothRadioMode.Off
                Return BluetoothRadioMode.Connectable
            End Get
        End Property
    End Class

    Public Class BluetoothService
        Private _listener As TcpListener

        ''' <summary>
        ''' Over TCP the port alone names the service, so the Guid is not needed.
        ''' </summary>
        Public Sub New(ByVal serviceGuid As Guid)
        End Sub

        ''' <summary>
        ''' Listens on 127.0.0.1 at the port RFCOMM_PORT. A port that cannot be had leaves Started
        ''' False.
        ''' </summary>
        Public Sub Start()
            Dim port As String = Environment.GetEnvironmentVariable("RFCOMM_PORT")
            If String.IsNullOrEmpty(port) Then port = "9001"
            Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(port))
            Try
                listener.Start()
                _listener = listener
            Catch ex As SocketException
            End Try
        End Sub

        Public ReadOnly Property Started As Boolean
            Get
                Return _listener IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property ConnectionPending As Boolean
            Get
                Return _listener.Pending()
            End Get
        End Property

        ''' <summary>
        ''' Takes the waiting client and returns its stream; closing the stream closes the client.
        ''' </summary>
        Public Function AcceptConnection() As NetworkStream
            Return New NetworkStream(_listener.AcceptSocket(), True)
        End Function
    End Class

End Namespace
