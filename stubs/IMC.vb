' Stand-in for the USB motion controller and its maker's driver library: a device that can't be
' had here. It holds only the calls that Form1 makes. A build for the real controller takes the
' maker's library in place of this file.
' The attached controllers are named in the environment variable IMC_DEVICES, separated by ";".
' Each command that a controller accepts is printed to standard output on one line.

Public Enum IMC_STATUS
    IMC_OK = 0
    IMC_FIFO_FULL
    IMC_ERROR
End Enum

Public Module IMC

    Private Const QueueSize As Integer = 16
    Private Const MillisecondsPerCommand As Integer = 10

    ''' <summary>An open controller: its values and the commands that wait in its queue.</summary>
    Private Class Controller
        Public Values As New Dictionary(Of String, Integer)
        Public Counts As New Dictionary(Of Integer, Long)
        Public Queue As New Queue(Of Action)
        Public Clock As Stopwatch = Stopwatch.StartNew()
        Public WorkedUntil As Long

        ' Works off one queued command for every 10 ms that have passed.
        Public Sub WorkOff()
            Dim now As Long = Clock.ElapsedMilliseconds
            Do While Queue.Count > 0 AndAlso WorkedUntil + MillisecondsPerCommand <= now
                WorkedUntil += MillisecondsPerCommand
                Queue.Dequeue()()
            Loop
            If Queue.Count = 0 Then WorkedUntil = now
        End Sub
    End Class

    Private Devices() As String = {}
    Private ReadOnly Opened As New Dictionary(Of Integer, Controller)
    Private LastHandle As Integer
    Private ReadOnly DistScale As New Dictionary(Of Integer, Double)
    Private Timescale As Integer

    Public Function GetUSBNum(ByRef num As Integer, ByVal first As Integer, ByVal flags As Integer) As IMC_STATUS
        Dim names As String = Environment.GetEnvironmentVariable("IMC_DEVICES")
        If names Is Nothing Then
            Return IMC_STATUS.IMC_ERROR
        End If
        Devices = names.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        num = Devices.Length
        Return IMC_STATUS.IMC_OK
    End Function

    ' Writes the name's ASCII bytes and a zero byte from name onwards; the caller passes the first
    ' byte of a buffer of 64.
    Public Function GetUSBName(ByVal index As Integer, ByRef name As Byte, ByVal flags As Integer) As IMC_STATUS
        If index < 0 OrElse index >= Devices.Length Then
            Return IMC_STATUS.IMC_ERROR
        End If
        Dim text As String = Devices(index)
        Dim bytes(Math.Min(text.Length, 63)) As Byte
        Global.System.Text.Encoding.ASCII.GetBytes(text, 0, bytes.Length - 1, bytes, 0)
        Runtime.CompilerServices.Unsafe.CopyBlock(name, bytes(0), CUInt(bytes.Length))
        Return IMC_STATUS.IMC_OK
    End Function

    Public Function OpenUSBDriver(ByVal index As Integer, ByRef handle As Integer) As IMC_STATUS
        If index < 0 OrElse index >= Devices.Length Then
            Return IMC_STATUS.IMC_ERROR
        End If
        LastHandle += 1
        handle = LastHandle
        Opened.Add(handle, New Controller())
        Console.WriteLine("open " & index & " " & Devices(index) & " handle " & handle)
        Return IMC_STATUS.IMC_OK
    End Function

    Public Function CloseUSBDriver(ByVal handle As Integer) As IMC_STATUS
        If Not Opened.Remove(handle) Then
            Return IMC_STATUS.IMC_ERROR
        End If
        Console.WriteLine("close handle " & handle)
        Return IMC_STATUS.IMC_OK
    End Function

    Public Function CheckFIFONotHalfFull(ByVal handle As Integer, ByVal useQ As Boolean) As IMC_STATUS
        Dim device As Controller = Working(handle)
        If device Is Nothing Then
            Return IMC_STATUS.IMC_ERROR
        End If
        If device.Queue.Count > QueueSize \ 2 Then
            Return IMC_STATUS.IMC_FIFO_FULL
        End If
        Return IMC_STATUS.IMC_OK
    End Function

    Public Function SetParam16(ByVal handle As Integer, ByVal address As Integer, ByVal value As Short, ByVal axis As Integer, ByVal useQ As Boolean) As IMC_STATUS
        Return SetParam32(handle, address, value, axis, useQ)
    End Function

    Public Function SetParam32(ByVal handle As Integer, ByVal address As Integer, ByVal value As Integer, ByVal axis As Integer, ByVal useQ As Boolean) As IMC_STATUS
        Return Send(handle, useQ, "axis " & axis & " param " & address & " = " & value,
                    Sub(device) device.Values(axis & ":" & address) = value)
    End Function

    Public Sub IMC_SetTimescale(ByVal value As Integer)
        Timescale = value
    End Sub

    Public Sub IMC_SetDistScale(ByVal countsPerUnit As Double, ByVal axis As Integer)
        DistScale(axis) = countsPerUnit
    End Sub

    Public Function IMC_MoveAbsolute(ByVal handle As Integer, ByVal dist As Double, ByVal axis As Integer, ByVal useQ As Boolean) As IMC_STATUS
        Dim scale As Double = 1
        DistScale.TryGetValue(axis, scale)
        Dim counts As Long = CLng(dist * scale)
        Return Send(handle, useQ, "axis " & axis & " move to " & dist & " = " & counts & " counts",
                    Sub(device) device.Counts(axis) = counts)
    End Function

    Public Function IMC_WaitToZero(ByVal handle As Integer, ByVal address As Integer, ByVal axis As Integer) As IMC_STATUS
        Return Send(handle, True, "axis " & axis & " wait until param " & address & " = 0", Sub(device) Return)
    End Function

    ' The open controller behind the handle, with its queue worked off up to now; Nothing if the
    ' handle is not open.
    Private Function Working(ByVal handle As Integer) As Controller
        Dim device As Controller = Nothing
        If Opened.TryGetValue(handle, device) Then
            device.WorkOff()
        End If
        Return device
    End Function

    ' Takes a command at once, or queues it; a full queue takes nothing.
    Private Function Send(ByVal handle As Integer, ByVal useQ As Boolean, ByVal line As String, ByVal command As Action(Of Controller)) As IMC_STATUS
        Dim device As Controller = Working(handle)
        If device Is Nothing Then
            Return IMC_STATUS.IMC_ERROR
        End If
        If Not useQ Then
            command(device)
        ElseIf device.Queue.Count >= QueueSize Then
            Return IMC_STATUS.IMC_FIFO_FULL
        Else
            device.Queue.Enqueue(Sub() command(device))
        End If
        Console.WriteLine(line)
        Return IMC_STATUS.IMC_OK
    End Function
End Module
