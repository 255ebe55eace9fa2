Imports System.Reflection
Imports System.Windows.Forms
Imports USB_FSIO_Oscillo
Imports USB_IO_Family
Imports Xunit

' The window's jobs through Form1 itself, clicked as a user would. No test takes a path that
' opens a message box, which would wait for a click.
<Collection("board")>
Public Class Form1Tests

    ''' <summary>
    ''' Finds the button by name among the form's own top-level controls. PerformClick then runs the
    ''' same Click handler that a user's click would run.
    ''' </summary>
    Private Shared Sub Click(ByVal form As Form, ByVal name As String)
        CType(form.Controls(name), Button).PerformClick()
    End Sub

    <Fact>
    Public Sub StartMakesTheOscilloscopeTheMainWindow()
        ' MyApplication is reached by reflection. Its type is looked up by full name in Form1's
        ' assembly, and it is built through its non-public constructor. Only OnCreateMainForm is
        ' called, so the check covers just the main-form choice, without starting a message loop.
        Dim appType As Type = GetType(Form1).Assembly.GetType("USB_FSIO_Oscillo.My.MyApplication")
        Dim app As Object = Activator.CreateInstance(appType, True)
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        appType.GetMethod("OnCreateMainForm", flags).Invoke(app, Nothing)
        Dim main As Form = CType(appType.GetProperty("MainForm", flags).GetValue(app), Form)
        Assert.IsType(Of Form1)(main)
        Assert.Equal("簡易オシロ", main.Text)
    End Sub

    <Fact>
    Public Sub ConnectOpensTheBoardAndGreysTheButtonOut()
        Using form As New Form1
            ' The form must be shown first: PerformClick does nothing on a button that cannot be
            ' selected, and a hidden form's buttons cannot be.
            form.Show()
            Click(form, "btnConnect")
            Assert.False(form.Controls("btnConnect").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub GetDataListsSamplesThatFollowTheSignal()
        ' Port 2, the digital slot's default, is set on board 0 first.
        Dim io As New ioCtl
        Dim stOutput(1) As ioCtl.ST_CTL_OUTPUT
        Dim stInput As ioCtl.ST_CTL_INPUT
        ' This separate ioCtl is closed again before the form connects, so the form opens the
        ' boards itself. Port 2 keeps 0x5A, which every expected line ends with.
        io.openDevice()
        stOutput(0).Port = 2
        stOutput(0).Data = &H5A
        io.ctlOutIn(stOutput, stInput)
        io.closeDevice()

        Using form As New Form1
            form.Show()
            Click(form, "btnConnect")
            form.Controls("txtDataMax").Text = "20"
            Click(form, "btnGetData")
            Dim lines() As String = form.Controls("txtData").Text.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim signal As Integer(,) = BoardSettings.Signal
            ' Which signal line the form's reading starts on is not fixed, so the channel-1 field
            ' of the first line (characters 5 to 8) is looked up in Signal. Channel 1 differs on
            ' every line, so the match is unique.
            Dim first As Integer = Enumerable.Range(0, signal.GetLength(0)).First(Function(n) signal(n, 0) = CInt(lines(0).Substring(5, 4)))
            Assert.Equal(20, lines.Length)
            For i As Integer = 0 To 19
                Dim n As Integer = (first + i) Mod signal.GetLength(0)
                Assert.Equal(String.Format("{0:0000}:{1:0000},{2:0000},0x5a", i, signal(n, 0), signal(n, 1) >> 2), lines(i))
            Next
        End Using
    End Sub

End Class
