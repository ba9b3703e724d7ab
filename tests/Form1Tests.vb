<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shows Form1 as the program does, with stubs/IMC.vb as the controllers, presses its buttons and
''' reads the commands that the stand-in prints.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    ' The commands of one round of the test cycle, in Form1's order.
    Private Shared ReadOnly Cycle As String() = {
        "axis 0 move to 2 = 12207 counts", "axis 0 wait until param 218 = 0", "axis 0 param 560 = 1",
        "axis 1 move to 1.5 = 9155 counts", "axis 1 wait until param 218 = 0",
        "axis 0 param 704 = 1000000", "axis 0 wait until param 704 = 0",
        "axis 0 move to 0 = 0 counts", "axis 1 move to 0 = 0 counts",
        "axis 0 wait until param 218 = 0", "axis 1 wait until param 218 = 0", "axis 0 param 560 = 0"}

    Private ReadOnly Output As New IO.StringWriter()
    Private ReadOnly Form As Form1

    Public Sub New()
        Console.SetOut(Output)
        Environment.SetEnvironmentVariable("IMC_DEVICES", "ctrl-A;ctrl-B")
        Form = New Form1()
        Form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Close()
    End Sub

    Private Function Items() As String()
        Return Form.ComboBox1.Items.Cast(Of String)().ToArray()
    End Function

    Private Function Lines() As String()
        Return Output.ToString().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ' Pumps messages until the condition holds, for ten seconds at most.
    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do Until condition()
            Assert.True(clock.Elapsed.TotalSeconds < 10, "timed out")
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        Loop
    End Sub

    ' Runs the action, closes the first message box that it shows and returns that box's text.
    Private Shared Function Answer(ByVal action As Action) As String
        Dim message As String = Nothing
        Dim closer As New Timer With {.Interval = 50}
        AddHandler closer.Tick,
            Sub()
                For Each open As Form In Application.OpenForms
                    Dim text As FieldInfo = open.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                    If text IsNot Nothing Then
                        closer.Stop()
                        message = CStr(text.GetValue(open))
                        open.Close()
                        Exit For
                    End If
                Next
            End Sub
        closer.Start()
        action()
        closer.Dispose()
        Return message
    End Function

    ' Presses Start, calls halt once ready holds and waits for the cycle to end; returns the text of the
    ' message box that it shows, if any. The cycle runs inside Timer1_Tick, so halt is called from a
    ' timer of its own. A cycle still running 5 s after that is ended by unplugging the controller,
    ' which shows a message.
    Private Function RunCycle(ByVal ready As Func(Of Boolean), ByVal halt As Action) As String
        Dim handle As Integer = CInt(Lines().Single().Split(" "c).Last())
        Dim halted As Stopwatch = Nothing
        Dim halter As New Timer With {.Interval = 20}
        AddHandler halter.Tick,
            Sub()
                If halted Is Nothing AndAlso ready() Then
                    halted = Stopwatch.StartNew()
                    halt()
                ElseIf halted IsNot Nothing AndAlso halted.Elapsed.TotalSeconds > 5 Then
                    CloseUSBDriver(handle)
                End If
            End Sub
        halter.Start()
        Dim message As String = Answer(
            Sub()
                Form.Button3.PerformClick()
                WaitFor(Function() halted IsNot Nothing AndAlso Form.Button3.Text = "开始")
            End Sub)
        halter.Dispose()
        Return message
    End Function

    <Fact>
    Public Sub StartListsBothControllersAndOpensTheFirst()
        Assert.Equal({"ctrl-A[0]", "ctrl-B[1]"}, Items())
        Assert.Equal("ctrl-A[0]", Form.ComboBox1.Text)
        Assert.StartsWith("open 0 ctrl-A ", Lines().Single())
        Assert.Equal("关闭设备", Form.Button2.Text)
    End Sub

    <Fact>
    Public Sub SearchClosesTheOpenControllerAndListsAll()
        Form.Button1.PerformClick()
        Assert.Equal("打开设备", Form.Button2.Text)
        Assert.StartsWith("close handle ", Lines().Last())
        Assert.Equal({"ctrl-A[0]", "ctrl-B[1]"}, Items())
    End Sub

    <Fact>
    Public Sub SearchTellsNoControllerFromNoDriver()
        ' ";" names no controller: .NET can't set a variable to the empty string.
        Environment.SetEnvironmentVariable("IMC_DEVICES", ";")
        Form.Button1.PerformClick()
        Assert.Equal({"没有找到设备"}, Items())
        Environment.SetEnvironmentVariable("IMC_DEVICES", Nothing)
        Form.Button1.PerformClick()
        Assert.Equal({"搜索失败"}, Items())
    End Sub

    <Fact>
    Public Sub OpenAndCloseTheChosenController()
        Form.Button1.PerformClick()
        Form.ComboBox1.SelectedIndex = 1
        Form.Button2.PerformClick()
        Assert.StartsWith("open 1 ctrl-B ", Lines().Last())
        Assert.Equal("关闭设备", Form.Button2.Text)
        Assert.True(Form.Button3.Enabled)
        Form.Button2.PerformClick()
        Assert.StartsWith("close handle ", Lines().Last())
        Assert.Equal("打开设备", Form.Button2.Text)
        Assert.False(Form.Button3.Enabled)
    End Sub

    <Fact>
    Public Sub OpenRefusesTheNoControllerEntry()
        Environment.SetEnvironmentVariable("IMC_DEVICES", ";")
        Form.Button1.PerformClick()
        Dim before As Integer = Lines().Length
        Assert.Equal("设备名错误" & vbCrLf, Answer(Sub() Form.Button2.PerformClick()))
        Assert.Equal(before, Lines().Length)
        Assert.Equal("打开设备", Form.Button2.Text)
    End Sub

    <Fact>
    Public Sub TestCycleRunsInOrderUntilStopped()
        Dim running As String = Nothing
        Dim message As String = RunCycle(
            Function() Lines().Count(Function(l) Cycle.Contains(l)) >= 2 * Cycle.Length,
            Sub()
                running = Form.Button3.Text & Form.Button1.Enabled & Form.Button2.Enabled
                Form.Button3.PerformClick()
            End Sub)

        Assert.Null(message)
        Assert.Equal("停止FalseFalse", running)
        Dim settings As String() = Lines().Skip(1).TakeWhile(Function(l) Not l.Contains(" move ")).ToArray()
        For axis As Integer = 0 To 3
            Dim prefix As String = "axis " & axis & " param "
            Assert.Equal(15, settings.Count(Function(l) l.StartsWith(prefix)))
        Next
        Dim commands As String() = Lines().Skip(1 + settings.Length).ToArray()
        Assert.Equal(Cycle.Concat(Cycle), commands.Take(2 * Cycle.Length))
        Assert.True(Form.Button1.Enabled AndAlso Form.Button2.Enabled)
    End Sub

    <Fact>
    Public Sub ClosingTheWindowStopsTheTestCycle()
        Assert.Null(RunCycle(Function() Lines().Any(Function(l) l.Contains(" move ")), Sub() Form.Close()))
    End Sub

    <Fact>
    Public Sub TestCycleNeedsAWorkingController()
        ' The controller is unplugged while open: the axis settings fail and the cycle doesn't start.
        CloseUSBDriver(CInt(Lines().Single().Split(" "c).Last()))
        Assert.Null(Answer(
            Sub()
                Form.Button3.PerformClick()
                WaitFor(Function() Not Form.Timer1.Enabled)
            End Sub))
        Assert.Equal("开始", Form.Button3.Text)
        Form.Button1.PerformClick()
        Assert.Equal("设备没有打开", Answer(Sub() Form.Button3.PerformClick()))
    End Sub
End Class
