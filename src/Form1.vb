''' <summary>
''' Lists connected USB motion devices in ComboBox1, opens the chosen one into m_handle, and runs a
''' repeating two-axis motion cycle from Timer1. Button1 rebuilds the list, Button2 opens or closes
''' the device, and Button3 starts or stops the cycle. m_handle is 0 whenever no device is open, and
''' every device call uses it. The cycle runs inside one Timer1 tick, and its helpers poll the
''' controller queue with Application.DoEvents, so clicks and form closing are still handled and can
''' set m_threaddone, which the helpers and the cycle loop check to end early. m_threaddoing tells
''' Button3 whether to stop or start the cycle.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Device handle from OpenUSBDriver; 0 means no device is open, and CloseDev resets it to 0.
    ''' </summary>
    Dim m_handle As Int32
    ''' <summary>
    ''' Stop request read by the cycle and the queue-polling loops; True means no cycle should keep
    ''' running.
    ''' </summary>
    Dim m_threaddone As Boolean
    ''' <summary>
    ''' True only while Timer1_Tick is inside the motion cycle.
    ''' </summary>
    Dim m_threaddoing As Boolean

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        m_handle = 0
        m_threaddoing = False
        m_threaddone = True
        ' Fills the list and selects its first entry, so OpenDev below tries that device at
        ' startup.
        Call SearchDev()
        If Not OpenDev() Then
            Exit Sub
        End If
        Button2.Text = "关闭设备"

        Button3.Enabled = True


    End Sub

    ''' <summary>
    ''' Rebuilds ComboBox1 with one entry per USB device whose name can be read, shown as the name
    ''' followed by its index in brackets, e.g. device 2 named ABC becomes "ABC[2]"; OpenDev parses
    ''' that index back out.
    ''' </summary>
    Private Sub SearchDev()
        ' An open device is closed first, since rebuilding the list drops the entry it was opened
        ' from.
        If Not m_handle = 0 Then
            Call CloseDev()
            Button2.Text = "打开设备"
        End If

        ComboBox1.Items.Clear()
        Dim usbNum As Integer = Nothing '用于存储搜索到的usb设备数量
        Dim I, J As Integer '用于循环变量
        Dim Status As IMC_STATUS '用于接收命令返回值
        Dim USBName() As Byte '用于接收usb设备名
        Dim DisplayName As String '用于格式化输出
        Dim errorCount As Integer = 0 '表示设备没有连接时出错的次数

        If Not m_handle = 0 Then
            CloseUSBDriver(m_handle)
        End If
        ComboBox1.Items.Clear()

        Status = GetUSBNum(usbNum, 0, &H80000000)
        If Status = IMC_STATUS.IMC_OK Then
            If usbNum > 0 Then
                ReDim USBName(63)
                For I = 0 To usbNum - 1
                    ' Entries whose name read fails are skipped, so the list position and the
                    ' bracketed device index can differ.
                    Status = GetUSBName(I, USBName(0), 1073741826)
                    If Not Status = IMC_STATUS.IMC_OK Then '表示设备没有连接,USB打开失败
                        errorCount += 1
                    Else
                        J = 0
                        DisplayName = ""
                        ' Bytes are read up to the first zero byte, one character per byte.
                        Do Until USBName(J) = 0
                            DisplayName = DisplayName & Chr(USBName(J))
                            J = J + 1
                        Loop
                        DisplayName = DisplayName & "[" & I & "]"
                        ComboBox1.Items.Add(DisplayName)
                    End If
                Next
            End If
            If ComboBox1.Items.Count = 0 Then
                ComboBox1.Items.Add("没有找到设备")
            End If

        Else
            ComboBox1.Items.Add("搜索失败")
        End If
        ' Every path above adds at least one item, so index 0 always exists; a placeholder entry
        ' has no brackets and is rejected by OpenDev.
        ComboBox1.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Returns True only when m_handle holds a newly opened handle; any earlier handle is closed
    ''' first.
    ''' </summary>
    Private Function OpenDev() As Boolean
        Dim SelectedTxt As String
        Dim index1, index2, index, I As Integer
        Dim UsbIndex As String
        Dim Status As IMC_STATUS
        Dim USBName() As Byte

        index = ComboBox1.SelectedIndex
        If index = -1 Then
            MsgBox("连接设备失败!" & Chr(13) & Chr(10))
            OpenDev = False
            Exit Function
        End If

        ReDim USBName(64)

        If Not m_handle = 0 Then
            Call CloseUSBDriver(m_handle)
            m_handle = 0
        End If

        SelectedTxt = ComboBox1.Text '复选框文本
        index1 = InStr(1, SelectedTxt, "[")
        index2 = InStr(1, SelectedTxt, "]")
        ' Placeholder entries have no brackets and end here; Exit Function returns the default
        ' False.
        If index1 = 0 Or index2 = 0 Then
            MsgBox("设备名错误" & Chr(13) & Chr(10))
            Exit Function
        End If
        ' For "ABC[2]", index1 is 4 and index2 is 6, so UsbIndex is "2" and SelectedTxt becomes
        ' "ABC".
        UsbIndex = Mid$(SelectedTxt, index1 + 1, index2 - index1 - 1) 'Usb设备的逻辑号
        SelectedTxt = Mid$(SelectedTxt, 1, index1 - 1)

        index = Int(UsbIndex)
        Dim name As String

        ' The name is read again at that index and compared with the listed name, so a device list
        ' that changed since the search is caught before opening.
        Status = GetUSBName(index, USBName(0), 1073741826)
        If Status = IMC_STATUS.IMC_OK Then
            I = 0
            name = ""
            Do Until USBName(I) = 0
                name = name & Chr(USBName(I))
                I = I + 1
            Loop
            If Not name = SelectedTxt Then '地址有可能不相等
                MsgBox("错误的设备名!请重新搜索后再重试!" & Chr(13) & Chr(10))
                Return False
            End If

        Else
            MsgBox("找不到此设备,请确定此设备是否连接!请重新搜索后再重试!" & Chr(13) & Chr(10))
            Return False
        End If

        Status = OpenUSBDriver(index, m_handle)
        If Not Status = IMC_STATUS.IMC_OK Then
            MsgBox("连接设备失败!" & Chr(13) & Chr(10))
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns CloseUSBDriver's status, or the enum's default value when nothing was open; m_handle
    ''' is 0 afterwards in both cases.
    ''' </summary>
    Private Function CloseDev() As IMC_STATUS
        Dim Status As IMC_STATUS
        If Not m_handle = 0 Then
            Status = CloseUSBDriver(m_handle)
        End If
        m_handle = 0

        Return Status
    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        SearchDev() '搜索设备
    End Sub

    ''' <summary>
    ''' Button3 is enabled only while a device is open.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        If m_handle = 0 Then
            If Not OpenDev() Then
                Button2.Text = "打开设备"
                Button3.Enabled = False
            Else
                Button2.Text = "关闭设备"
                Button3.Enabled = True
            End If
        Else
            CloseDev() '关闭设备
            Button2.Text = "打开设备"
            Button3.Enabled = False
        End If
    End Sub
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        If m_handle = 0 Then
            MsgBox("设备没有打开")
            Exit Sub
        End If


        ' A running cycle is stopped by raising the flag, which its polling loops and step checks
        ' see after their next DoEvents; otherwise the cycle is started from Timer1 so it runs
        ' after this click handler returns.
        If m_threaddoing Then
            m_threaddone = True '停止线程
        Else
            m_threaddone = False '开始线程
            Timer1.Interval = 1
            Timer1.Enabled = True
        End If
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As System.Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Lets a running cycle leave its loop as the form closes.
        m_threaddone = True '停止线程
    End Sub

    ''' <summary>
    ''' Runs the whole cycle inside one tick: configures axes 0 to 3, then repeats move axis 0 to 2,
    ''' wait, GIO 1, move axis 1 to 1.5, wait, delay, both axes back to 0, wait for both, GIO 0,
    ''' until a step fails or a stop is requested.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim axis As Integer

        ' The timer is disabled at once so it acts as a one-shot and no second tick starts while
        ' DoEvents pumps messages during the cycle.
        Timer1.Enabled = False

        Button3.Text = "停止"
        ' Search and open/close stay disabled during the cycle so m_handle cannot change under it.
        Button1.Enabled = False
        Button2.Enabled = False

        m_threaddoing = True
        For axis = 0 To 3
            ' Setup uses useQ False for every axis; any failure or stop skips straight to Finish.
            If Not USBConfig(axis, False) Or m_threaddone Then
                GoTo Finish
            End If
        Next

        IMC_SetTimescale(10000)
        Do
            ' Each step exits on failure or on a stop request, so a stop takes effect once the
            ' current step returns.
            If Not AxisMoving(0, 2) Or m_threaddone Then Exit Do
            If Not WaitMove(0) Or m_threaddone Then Exit Do
            If Not SetGIO(1) Or m_threaddone Then Exit Do
            If Not AxisMoving(1, 1.5) Or m_threaddone Then Exit Do
            If Not WaitMove(1) Or m_threaddone Then Exit Do
            If Not Delay1s() Or m_threaddone Then Exit Do
            If Not AxisMoving(0, 0) Or m_threaddone Then Exit Do
            If Not AxisMoving(1, 0) Or m_threaddone Then Exit Do
            If Not WaitMove(0) Or m_threaddone Then Exit Do
            If Not WaitMove(1) Or m_threaddone Then Exit Do
            If Not SetGIO(0) Or m_threaddone Then Exit Do
        Loop While Not m_threaddone

' Also reached when axis setup fails or is stopped. m_threaddoing is cleared so the next click
' starts a new cycle.
Finish:
        Button3.Text = "开始"
        Button1.Enabled = True
        Button2.Enabled = True
        m_threaddoing = False
    End Sub

    ''' <summary>
    ''' Queues an absolute move of the axis to dist, retrying while the controller reports its queue
    ''' full; DoEvents between tries keeps the form responsive and lets a stop end the retries.
    ''' </summary>
    Private Function AxisMoving(ByVal axis As Long, ByVal dist As Double) As Boolean
        Dim Status As IMC_STATUS
        Do
            Status = IMC_MoveAbsolute(m_handle, dist, axis, True)
            Application.DoEvents()
        Loop While ((Status = IMC_STATUS.IMC_FIFO_FULL) And (m_threaddone = False))

        If Status = IMC_STATUS.IMC_OK Then
            Return True
        End If
        ' No message is shown once a stop was requested.
        If m_threaddone = False Then
            MsgBox("发送轴移动指令失败！ 原因：" & Status)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Waits for room in the queue, then queues a wait for parameter 218 of the axis to reach zero.
    ''' </summary>
    Private Function WaitMove(ByVal axis As Long) As Boolean
        Dim Status As IMC_STATUS

        Do
            Status = CheckFIFONotHalfFull(m_handle, True)
            Application.DoEvents()
        Loop While ((Status = IMC_STATUS.IMC_FIFO_FULL) And (m_threaddone = False))

        Status = IMC_WaitToZero(m_handle, 218, axis)
        If Status = IMC_STATUS.IMC_OK Then
            Return True
        End If
        If m_threaddone = False Then
            MsgBox("发送等待轴移动完成指令失败！ 原因：" & Status)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Writes 1000000 to parameter 704 and queues a wait for that parameter to reach zero.
    ''' </summary>
    Private Function Delay1s() As Boolean
        Dim Status As IMC_STATUS

        Do
            Status = CheckFIFONotHalfFull(m_handle, True)
            Application.DoEvents()
        Loop While ((Status = IMC_STATUS.IMC_FIFO_FULL) And (m_threaddone = False))

        Status = SetParam32(m_handle, 704, 1000000, 0, True)
        If Not Status = IMC_STATUS.IMC_OK Then
            If Not m_threaddone Then
                MsgBox("设置延时时间失败！ 原因：" & Status)
            End If
            Return False
        End If

        Status = IMC_WaitToZero(m_handle, 704, 0)
        If Not Status = IMC_STATUS.IMC_OK Then
            If Not m_threaddone Then
                MsgBox("发送等待时间指令失败！ 原因：" & Status)
            End If
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Writes val to parameter 560, the same parameter USBConfig sets to -1.
    ''' </summary>
    Private Function SetGIO(ByVal val As Integer) As Boolean
        Dim Status As IMC_STATUS

        Do
            Status = CheckFIFONotHalfFull(m_handle, True)
            Application.DoEvents()
        Loop While ((Status = IMC_STATUS.IMC_FIFO_FULL) And (m_threaddone = False))

        Status = SetParam16(m_handle, 560, val, 0, True)
        If (Not (Status = IMC_STATUS.IMC_OK)) And (m_threaddone = False) Then
            MsgBox("设置GIO失败！ 原因：" & Status)
        End If

        If Status = IMC_STATUS.IMC_OK Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns False when no device is open or a parameter write fails.
    ''' </summary>
    Private Function USBConfig(ByVal axis As Int64, ByVal useQ As Boolean) As Boolean

        Dim Status As IMC_STATUS

        If m_handle = 0 Then
            Return False
        End If
        Do
            Status = CheckFIFONotHalfFull(m_handle, True)
            Application.DoEvents()
        Loop While ((Status = IMC_STATUS.IMC_FIFO_FULL) And (m_threaddone = False))

        ' Parameters are written in two batches of six and nine, with a wait for queue space
        ' before each batch.
        If Not SetParam16(m_handle, 157, -1, axis, useQ) = IMC_STATUS.IMC_OK Then Return False    '最大加速度
        If Not SetParam32(m_handle, 160, 5000, axis, useQ) = IMC_STATUS.IMC_OK Then Return False  '最大速度
        If Not SetParam32(m_handle, 158, 5000000, axis, useQ) = IMC_STATUS.IMC_OK Then Return False '最大加加速度
        If Not SetParam32(m_handle, 16, 500000, axis, useQ) = IMC_STATUS.IMC_OK Then Return False '设定加速度
        If Not SetParam32(m_handle, 18, 1000, axis, useQ) = IMC_STATUS.IMC_OK Then Return False   '设定速度
        If Not SetParam32(m_handle, 20, 1000, axis, useQ) = IMC_STATUS.IMC_OK Then Return False   '设定加加速度

        Do
            Status = CheckFIFONotHalfFull(m_handle, True)
            Application.DoEvents()
        Loop While ((Status = IMC_STATUS.IMC_FIFO_FULL) And (m_threaddone = False))

        If Not SetParam16(m_handle, 550, -1, axis, useQ) = IMC_STATUS.IMC_OK Then Return False    'Interface Mode(550)
        If Not SetParam16(m_handle, 680, 8207, axis, useQ) = IMC_STATUS.IMC_OK Then Return False  'Counter Ctrl(680)
        If Not SetParam16(m_handle, 151, 20, axis, useQ) = IMC_STATUS.IMC_OK Then Return False    'Profile Mode(151)
        If Not SetParam32(m_handle, 147, 83646, axis, useQ) = IMC_STATUS.IMC_OK Then Return False 'Encoder Range(147)  测试范围防止漂移
        If Not SetParam32(m_handle, 149, 83646, axis, useQ) = IMC_STATUS.IMC_OK Then Return False
        If Not SetParam16(m_handle, 138, 0, axis, useQ) = IMC_STATUS.IMC_OK Then Return False    '执行指令时轨迹同步发生器Track Generator(138)
        If Not SetParam16(m_handle, 136, -1, axis, useQ) = IMC_STATUS.IMC_OK Then Return False    '(跟踪同步)使能多轴同步
        If Not SetParam16(m_handle, 560, -1, axis, useQ) = IMC_STATUS.IMC_OK Then Return False    '设置GlobalIO(560)
        ' &HFFFFS is a Short literal, so the value passed is -1.
        If Not SetParam16(m_handle, 128, &HFFFFS, axis, useQ) = IMC_STATUS.IMC_OK Then Return False    'Axis settings(128)

        ' The scale is 100000000 / 16384 = 6103.515625, computed as a Double.
        IMC_SetDistScale(100000000 / 16384, axis)

        Return True
    End Function
End Class
