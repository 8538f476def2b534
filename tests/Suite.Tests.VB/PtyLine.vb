' Serial lines for the tests: socat pty pairs (the process needs stubs/serial/libptyserial.so in
' LD_PRELOAD, which test.sh sets).
Public Module PtyLine
    Public Function waitUntil(pDone As Func(Of Boolean), Optional pMilliseconds As Integer = 5000) As Boolean
        Dim sw = Stopwatch.StartNew()
        Do Until pDone()
            If sw.ElapsedMilliseconds > pMilliseconds Then Return False
            Thread.Sleep(20)
        Loop
        Return True
    End Function

    ' A socat pty pair: pLine is the program's end, pDev the device's.
    Public Function ptyPair(ByRef pLine As String, ByRef pDev As String) As Process
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "pty" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        Dim lineEnd = IO.Path.Combine(dir, "line"), devEnd = IO.Path.Combine(dir, "dev")
        pLine = lineEnd : pDev = devEnd
        Dim socat = Process.Start(New ProcessStartInfo("socat", $"pty,raw,echo=0,link={lineEnd} pty,raw,echo=0,link={devEnd}") With {.UseShellExecute = False})
        waitUntil(Function() IO.File.Exists(lineEnd) AndAlso IO.File.Exists(devEnd))
        Return socat
    End Function

    Public Sub [stop](p As Process)
        If Not p.HasExited Then p.Kill()
        p.WaitForExit()
    End Sub
End Module
