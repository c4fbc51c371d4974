' Stand-in for System.IO.Ports.SerialPort, compiled into the program when it is not built on
' Windows. Under Mono the framework's port cannot serve the program: setting ReceivedBytesThreshold
' throws, Open on a pseudo-terminal fails and DataReceived is never raised. Declared under the
' framework's namespace, this type is taken over System.dll's, so FrmMain.designer.vb stays as it
' is. It holds only the members the program calls, reads and writes the tty that PortName names,
' and raises DataReceived on a thread of its own once ReceivedBytesThreshold bytes wait.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace Global.System.IO.Ports

    Public Class SerialDataReceivedEventArgs
        Inherits EventArgs
    End Class

    Public Class SerialPort
        Inherits Component

        Private Const FIONREAD As Integer = &H541B

        <DllImport("libc", SetLastError:=True)>
        Private Shared Function ioctl(ByVal fd As Integer, ByVal request As Integer, ByRef count As Integer) As Integer
        End Function

        <DllImport("libc", SetLastError:=True)>
        Private Shared Function read(ByVal fd As Integer, ByVal buffer As Byte(), ByVal count As IntPtr) As IntPtr
        End Function

        Private tty As FileStream
        Private receiver As Thread
        Private ReadOnly received As New Queue(Of Byte)

        Public Property PortName As String
        Public Property BaudRate As Integer
        Public Property Parity As Parity
        Public Property StopBits As StopBits
        Public Property RtsEnable As Boolean
        Public Property DtrEnable As Boolean
        Public Property ReceivedBytesThreshold As Integer = 1

        Public Event DataReceived(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

        ''' <summary>Handed on to System.dll's own, which lists the tty names under Mono.</summary>
        Public Shared Function GetPortNames() As String()
            Return GetType(Parity).Assembly.GetType("System.IO.Ports.SerialPort").GetMethod("GetPortNames").Invoke(Nothing, Nothing)
        End Function

        Public Sub Open()
            If tty IsNot Nothing Then Throw New InvalidOperationException("The port is already open.")
            tty = New FileStream(PortName, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
            receiver = New Thread(AddressOf Receive) With {.IsBackground = True}
            receiver.Start(tty)
        End Sub

        Public Sub Close()
            Dim port = tty
            If port Is Nothing Then Return
            tty = Nothing
            receiver.Join()
            port.Dispose()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Close()
            MyBase.Dispose(disposing)
        End Sub

        Public Sub Write(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer)
            tty.Write(buffer, offset, count)
            tty.Flush()
        End Sub

        Public Sub DiscardInBuffer()
            SyncLock received
                Take(tty)
                received.Clear()
            End SyncLock
        End Sub

        ''' <summary>Write hands each frame to the tty at once, so nothing waits here.</summary>
        Public Sub DiscardOutBuffer()
        End Sub

        Public ReadOnly Property BytesToRead As Integer
            Get
                SyncLock received
                    Return received.Count
                End SyncLock
            End Get
        End Property

        Public Function ReadByte() As Integer
            SyncLock received
                Return received.Dequeue()
            End SyncLock
        End Function

        ''' <summary>
        ''' Moves what waits on the tty into the queue. It reads no more than FIONREAD reports, so it
        ''' never blocks: a read left blocked after Close would take the next reply.
        ''' </summary>
        Private Sub Take(ByVal port As FileStream)
            Dim waiting As Integer
            Dim fd = port.SafeFileHandle.DangerousGetHandle().ToInt32()
            If ioctl(fd, FIONREAD, waiting) <> 0 OrElse waiting = 0 Then Return
            Dim data(waiting - 1) As Byte
            Dim count = read(fd, data, New IntPtr(waiting)).ToInt32()
            For i = 0 To count - 1
                received.Enqueue(data(i))
            Next
        End Sub

        Private Sub Receive(ByVal port As Object)
            Do While tty Is port
                SyncLock received
                    Take(port)
                End SyncLock
                If BytesToRead >= ReceivedBytesThreshold Then RaiseEvent DataReceived(Me, New SerialDataReceivedEventArgs())
                Thread.Sleep(1)
            Loop
        End Sub
    End Class
End Namespace
