' A process of the tests' own that links a pty as COM<n> in the working folder and stops when its
' standard input closes: the stand-in through its script, or a bare socat whose standard input
' and output are the pty's other end, for replies that the stand-in never gives.
Public Class Pty
    Implements IDisposable

    Private ReadOnly _proc As Process

    Public Sub New(port As Integer, ParamArray args As String())
        _proc = Process.Start(New ProcessStartInfo(args(0), args.Skip(1)) With {
            .RedirectStandardInput = True, .RedirectStandardOutput = True})
        Dim sw = Stopwatch.StartNew()
        Do Until IO.File.Exists("COM" & port)
            If sw.Elapsed.TotalSeconds > 60 Then Throw New TimeoutException("COM" & port)
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>Reads the next frame up to its carriage return, and answers it unless reply is Nothing.</summary>
    Public Sub Answer(reply As String)
        Do Until _proc.StandardOutput.Read() = 13
        Loop
        If reply IsNot Nothing Then
            _proc.StandardInput.Write(reply & vbCr)
            _proc.StandardInput.Flush()
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _proc.StandardInput.Close()
        _proc.WaitForExit()
    End Sub
End Class

Public Class StandIn
    Inherits Pty
    Public Const Port As Integer = 11

    Public Sub New()
        MyBase.New(Port, "bash", IO.Path.Combine(AppContext.BaseDirectory, "../../../../../stubs/plc-standin.sh"), Port.ToString(), "cat")
    End Sub
End Class

Public Class Peer
    Inherits Pty
    Public Const Port As Integer = 12

    Public Sub New()
        MyBase.New(Port, "socat", "pty,link=COM" & Port & ",raw,echo=0", "STDIO")
    End Sub
End Class
