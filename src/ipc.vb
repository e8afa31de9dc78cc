' Implements the file side of the bridge in an RFCOMM folder under the temp path, which the
' constructor creates if it is absent. rfcomm.run marks the server as running, ipcout.lock exists
' while a block is appended, and ipcout.txt collects the received bytes. Callers set the lock,
' call sendMsg, then clear the lock.
Imports System.IO
Imports System.Windows
Imports System.Runtime.InteropServices
Public Class ipc
    Public ipcPath As String = Path.Combine(Path.GetTempPath(), "RFCOMM" & Path.DirectorySeparatorChar)
    ''' <summary>
    ''' Records whether this instance created the lock file, so clearing deletes it only after this
    ''' instance set it.
    ''' </summary>
    Private _locked As Boolean
    Sub New()
        If Not Directory.Exists(ipcPath) Then
            Directory.CreateDirectory(ipcPath)
        End If
    End Sub

    Public Sub running(Optional ByVal status As Boolean = True)
        Dim path As String = Me.ipcPath & "rfcomm.run"
        Dim f As FileStream
        If status = False Then
            File.Delete(path)
            Exit Sub
        End If
        f = File.Open(path, FileMode.OpenOrCreate)
        f.Close()
    End Sub

    Public Sub LockFile(Optional ByVal status As Boolean = False)
        Dim path As String = Me.ipcPath & "ipcout.lock"
        Dim f As FileStream
        If status = False Then
            If _locked Then File.Delete(path)
            _locked = False
            Exit Sub
        End If
        If _locked = False Then
            f = File.Open(path, FileMode.OpenOrCreate)
            f.Close()
            _locked = True
        End If
    End Sub


    Sub sendMsg(ByVal msg() As Byte)
        Dim success As Boolean
        Dim f As FileStream = Nothing
        Do Until success
            Try
                f = File.Open(Me.ipcPath & "ipcout.txt", FileMode.Append)
                ' UBound + 1 is the array length, so the whole block is appended; any failure
                ' closes the stream and retries the whole append.
                f.Write(msg, 0, UBound(msg) + 1)
                f.Close()
                success = True
            Catch ex As Exception
                If f IsNot Nothing Then f.Close()
                Application.DoEvents()
                success = False 'File is locked
            End Try

        Loop

    End Sub

End Class
