<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Shows Form1 as the program does, with stubs/IMC.vb as the controllers, presses its buttons and
''' reads the commands that the stand-in prints.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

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

    <Fact>
    Public Sub StartListsBothControllersAndOpensTheFirst()
        Assert.Equal({"ctrl-A[0]", "ctrl-B[1]"}, Items())
        Assert.Equal("ctrl-A[0]", Form.ComboBox1.Text)
        Assert.StartsWith("open 0 ctrl-A ", Lines().Single())
        Assert.Equal("关闭设备", Form.Button2.Text)
    End Sub

End Class
