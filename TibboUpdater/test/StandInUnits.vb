''' <summary>
''' Runs the stand-in units (stubs/Units) for the tests: an NC9200 unit on 127.0.0.12 and an
''' NC9300 unit on 127.0.0.13, and keeps what they print.
''' </summary>
Public Class StandInUnits
    Implements IDisposable

    Public Const Nc9200Mac As String = "0.36.119.0.0.12"
    Public Const Nc9300Mac As String = "B827EB00000D"
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly Lines As New List(Of String)
    Private ReadOnly Ready As New ManualResetEvent(False)
    Private ReadOnly Units As Process

    Public Sub New()
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StandInUnits.exe")
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & Folder & " " & Nc9200Mac & "=127.0.0.12 " & Nc9300Mac & "=127.0.0.13")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Units = Process.Start(info)
        AddHandler Units.OutputDataReceived, AddressOf OnLine
        Units.BeginOutputReadLine()
        Assert.True(Ready.WaitOne(10000), "the stand-in units did not start")
    End Sub

    Private Sub OnLine(sender As Object, e As DataReceivedEventArgs)
        If e.Data Is Nothing Then Return
        SyncLock Lines
            Lines.Add(e.Data)
        End SyncLock
        If e.Data.StartsWith("units ready") Then Ready.Set()
    End Sub

    ''' <summary>How many lines the units have printed so far.</summary>
    Public ReadOnly Property Count As Integer
        Get
            SyncLock Lines
                Return Lines.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>Waits up to two seconds for a line, after the first ones, that holds the text.</summary>
    Public Function Printed(text As String, after As Integer) As Boolean
        For i As Integer = 1 To 200
            SyncLock Lines
                If Lines.Skip(after).Any(Function(l) l.Contains(text)) Then Return True
            End SyncLock
            Thread.Sleep(10)
        Next
        Return False
    End Function

    ''' <summary>The image a unit wrote on completing an upload, waited for up to two seconds and taken away.</summary>
    Public Function Image(mac As String) As Byte()
        Dim file As String = Path.Combine(Folder, mac)
        For i As Integer = 1 To 200
            If IO.File.Exists(file) Then
                Thread.Sleep(50)
                Dim bytes As Byte() = IO.File.ReadAllBytes(file)
                IO.File.Delete(file)
                Return bytes
            End If
            Thread.Sleep(10)
        Next
        Return New Byte() {}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Units.Kill()
    End Sub
End Class
