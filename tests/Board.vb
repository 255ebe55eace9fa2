Imports System.IO
Imports Xunit

' The stand-in's boards are one state for the whole process, so every test runs in this one
' collection, one at a time.
<CollectionDefinition("board")>
Public Class BoardCollection
    Implements ICollectionFixture(Of BoardSettings)
End Class

' Points the stand-in, before the first open, at three boards of vendor 4946 beside a foreign
' device, at a signal file written from Signal and at a trace file.
Public Class BoardSettings

    ' One line a sample: the levels of channels 1 and 2. Channel 1 differs on every line.
    Public Shared ReadOnly Signal As Integer(,) = {{1000, 300}, {512, 700}, {3, 1020}, {260, 16}, {777, 5}}
    Public Shared ReadOnly TracePath As String = Path.Combine(Path.GetTempPath(), "usbio-tests-trace.txt")

    Public Sub New()
        Dim signalPath As String = Path.Combine(Path.GetTempPath(), "usbio-tests-signal.txt")
        Dim text As String = ""
        For i As Integer = 0 To Signal.GetLength(0) - 1
            text = text + String.Format("{0} {1}", Signal(i, 0), Signal(i, 1)) + vbLf
        Next
        File.WriteAllText(signalPath, text)
        File.Delete(TracePath)
        Environment.SetEnvironmentVariable("USBIO_STUB_DEVICES", "1352:0110,046d:c077,1352:0111,1352:0120")
        Environment.SetEnvironmentVariable("USBIO_STUB_SIGNAL", signalPath)
        Environment.SetEnvironmentVariable("USBIO_STUB_TRACE", TracePath)
    End Sub

End Class
