Imports System.IO

''' <summary>
''' Starts Form1 against the stand-in with fresh input and log files, and lets its timer tick.
''' </summary>
Public Class Machine
    Implements IDisposable

    Public ReadOnly Form As Form1
    ''' <summary>
    ''' Each machine gets its own empty temporary files, so tests never see each other's input or
    ''' log.
    ''' </summary>
    ReadOnly inputPath As String = Path.GetTempFileName()
    ReadOnly logPath As String = Path.GetTempFileName()

    Public Sub New()
        ' These are set before the form is built so that the new form uses this machine's files.
        Environment.SetEnvironmentVariable("MDB_STUB_INPUT", inputPath)
        Environment.SetEnvironmentVariable("MDB_STUB_LOG", logPath)
        Form = New Form1()
        Form.Show()
    End Sub

    Public Function Text(name As String) As String
        Return Form.Controls(name).Text
    End Function

    Public Function Enabled(name As String) As Boolean
        Return Form.Controls(name).Enabled
    End Function

    Public Sub Insert(ParamArray lines As String())
        ' Each line ends with a line feed, so several arguments are appended as separate input
        ' lines.
        File.AppendAllText(inputPath, String.Join(vbLf, lines) & vbLf)
    End Sub

    Public Function Log() As String()
        Return File.ReadAllLines(logPath)
    End Function

    Public Function Dispensed() As String()
        ' Keeps only the dispense lines, in log order.
        Return Log().Where(Function(line) line.StartsWith("dispensed")).ToArray()
    End Function

    Public Sub Click(name As String)
        CType(Form.Controls(name), Button).PerformClick()
    End Sub

    ''' <summary>Pumps the form's messages until the condition holds, or fails after the time-out.</summary>
    Public Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Double = 5)
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        While Not condition()
            ' Fails the test if the deadline passes while the condition is still false.
            Assert.True(DateTime.Now < deadline, "timed out")
            ' Runs pending messages, including timer ticks, because no message loop runs on the
            ' test thread.
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Close()
        Form.Dispose()
    End Sub
End Class
