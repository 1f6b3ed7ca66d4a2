''' <summary>Forms need an X display: when DISPLAY is not set, the tests start an Xvfb of their own on a free display (also linked into PrivoRio.Tests).</summary>
Public Module TestDisplay

    Public Sub Ensure()
        If Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")) Then Return
        ' Xvfb writes the display number it took (-displayfd); -noreset keeps it from starting over when its last client leaves (a window made then fails to open the display); the shell ends it once this test process is gone.
        Dim script = "Xvfb -displayfd 1 -screen 0 1280x1024x24 -noreset 2>/dev/null & while kill -0 " & Process.GetCurrentProcess().Id & " 2>/dev/null; do sleep 1; done; kill $!"
        Dim sh = Process.Start(New ProcessStartInfo("sh", "-c """ & script & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Environment.SetEnvironmentVariable("DISPLAY", ":" & sh.StandardOutput.ReadLine().Trim())
    End Sub

End Module
