' Hosts the form that runs a Bluetooth serial-port server and passes what it receives to other
' programs through files. On first activation, it creates the running marker, stores the shared
' directory path in two registry settings keys and starts the rfcomm service. Each block the
' service raises is appended to the shared output file while a lock file exists. The block is
' echoed to the text box in debug mode, and then key events are sent. Closing the form removes the
' running marker and waits for the receive thread to end.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.Win32

Public Class ServerGUI

#Region "SingleDeclarations"
    Private Declare Sub SystemIdleTimerReset Lib "coredll" ()
    Private Enum PowerState As Integer
        PwrDeviceUnspecified = -1
        D0 = 0
        D1 = 1
        D2 = 2
        D3 = 3
        D4 = 4
    End Enum

    Private Declare Sub DevicePowerNotify Lib "coredll" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef pvDevice As String, ByVal deviceState As PowerState, ByVal deviceFlags As Integer)

    Private Declare Sub keybd_event Lib "coredll" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As Integer)

    ''' <summary>
    ''' WithEvents routes rfcomm's events to the Handles clauses below; DataReceived is raised on
    ''' rfcomm's receive thread, not the UI thread.
    ''' </summary>
    Private WithEvents rfcommClass As New rfcomm
    Private WithEvents ipcout As New ipc
    ''' <summary>
    ''' Set on the first Activated event so that later activations, such as regaining focus, don't
    ''' start the service a second time.
    ''' </summary>
    Dim started As Boolean
    Dim debugMode As Boolean

#End Region

    Public Shared Sub Main()
        Application.Run(My.Forms.ServerGUI)
    End Sub

#Region "MultiThreadAddToTextBoxDelegate"
    Private Delegate Sub MyDelegate(ByVal txt As String)
    ''' <summary>
    ''' The receive thread reaches this through rfcommClass_DataReceived; off the UI thread it
    ''' re-invokes itself with Control.Invoke, which waits until the UI thread has appended the
    ''' text.
    ''' </summary>
    Public Sub addTXT(ByVal txt As String)
        If txtInfo.InvokeRequired Then
            txtInfo.Invoke(New MyDelegate(AddressOf addTXT), New Object() {txt})
        Else
            txtInfo.Text += txt
        End If
    End Sub
#End Region

    Private Sub mnuExit_Click(ByVal sender As Object, ByVal E As EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs on the receive thread: the lock file is created before the append and deleted after it,
    ''' so it exists for the whole write to ipcout.txt.
    ''' </summary>
    Private Sub rfcommClass_DataReceived(ByVal data() As Byte) Handles rfcommClass.DataReceived
        ipcout.LockFile(True)
        If debugMode Then
            ' ASCII decoding turns any byte above 127 into '?' in the echo only; the bytes written
            ' to the file are passed unchanged.
            addTXT(System.Text.Encoding.ASCII.GetChars(data))
        End If
        ipcout.sendMsg(data)
        ipcout.LockFile()
        WakeUp()
    End Sub

    ''' <summary>
    ''' Raised from CreateService when the radio is off, before any receive thread exists, so only
    ''' the running marker needs removing.
    ''' </summary>
    Private Sub rfcommClass_NoBluetooth() Handles rfcommClass.NoBluetooth
        ipcout.running(False)
        MsgBox("No Bluetooth!", MsgBoxStyle.OkOnly, "Error")
        Me.Close()
    End Sub

    Private Sub ServerGUI_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        If started Then Exit Sub
        started = True

        'announce running status & path of shared directory
        ipcout.running(True)

        ' Both keys get the same shared directory path, ending with the directory separator.
        Registry.SetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\PDADLM\Settings", "RFCOMM_Path", ipcout.ipcPath)
        Registry.SetValue("HKEY_CURRENT_USER\Software\VB and VBA Program Settings\DallenoPDA\Settings", "RFCOMM_Path", ipcout.ipcPath)
        ' CreateService can raise NoBluetooth synchronously, which closes the form from inside
        ' this handler.
        rfcommClass.CreateService()
    End Sub

    Private Sub mnuOptionsAbout_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuOptionsAbout.Click

        Dim strVersion As String = Me.GetType().Assembly.GetName().Version.ToString()
        MsgBox("Bluetooth RFCOMM Server " & vbCrLf & strVersion & vbCrLf & "(C)2008 Northwind Labs", MsgBoxStyle.Information, "About RFCOMM Server")

    End Sub

    ''' <summary>
    ''' rfcomm.Close pumps messages until the receive thread has cleared threadRunning, so closing
    ''' waits for the loop to exit.
    ''' </summary>
    Private Sub ServerGUI_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ipcout.running(False)
        rfcommClass.Close()
    End Sub

    Private Sub ServerGUI_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    Private Sub mnuOptionsDebug_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuOptionsDebug.Click
        Select Case MsgBox("Switch on Debugging?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Debug")
            Case MsgBoxResult.Cancel : Exit Sub
            Case MsgBoxResult.No : debugMode = False
            Case MsgBoxResult.Yes
                debugMode = True
        End Select

        ' DebugTestMsg keeps pumping messages on the UI thread while it waits for the first sample
        ' block to be taken.
        If MsgBox("simulate an example BLob?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then DebugTestMsg()

    End Sub

    ''' <summary>
    ''' Called after every received block: sends two events for the same key code, first with flags
    ''' 0, then with flags &amp;H2.
    ''' </summary>
    Public Sub WakeUp()
        keybd_event(&H10, 0, 0, 0)
        keybd_event(&H10, 0, &H2, 0)
    End Sub

    ''' <summary>
    ''' Injects two sample blocks through the normal receive path. While the receive thread runs, it
    ''' waits until the first block is taken, because the second assignment would otherwise overwrite
    ''' it. It does not wait for the second block.
    ''' </summary>
    Public Sub DebugTestMsg()
        Dim s As String

        s = "[BLob ""1.00""]" & vbCrLf
        s &= "[Connect ""MFT Emulator 4321 987654321""]" & vbCrLf
        s &= "[/BLob]" & vbCrLf
        rfcommClass.dataInjection = s
        Do Until rfcommClass.dataInjection = "" Or Not rfcommClass.threadRunning
            Application.DoEvents()
        Loop

        s = "[BLob ""1.00""]" & vbCrLf
        s &= "[ORIGIN ""MFT Emulator 4321 987654321""]" & vbCrLf
        s &= "[DESCRIPTIVE_VAR ""VOLTAGE=250""]" & vbCrLf
        s &= "[RESULT_TYPE ""Insulation"" ""Insulation L-E"" ""Insulation 250V L-E""]" & vbCrLf
        s &= "[RESULT_VALUE "">099.9""]" & vbCrLf
        s &= "[RESULT_UNIT ""Mohm""]" & vbCrLf
        s &= "[/BLob]" & vbCrLf
        rfcommClass.dataInjection = s

    End Sub


End Class
