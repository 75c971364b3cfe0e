<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the INI file at the program's default path (the program's folder, here
''' the tests' own), and pumping the message loop until a condition holds.
''' </summary>
Friend Module TestHelper

    Friend ReadOnly IniPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DataNetwork.ini")
    Friend ReadOnly LogPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "test.log")

    ''' <summary>Writes the INI file that the program reads, and starts a new log.</summary>
    Friend Sub WriteIni(ByVal ParamArray lines As String())
        File.WriteAllLines(IniPath, lines)
        File.Delete(LogPath)
    End Sub

    Friend Function ReadLog() As String
        Return If(File.Exists(LogPath), File.ReadAllText(LogPath), "")
    End Function

    ''' <summary>Runs the message loop until the condition holds or the time is up.</summary>
    Friend Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal timeoutMsec As Integer = 5000) As Boolean
        Dim stopwatch As Stopwatch = Stopwatch.StartNew()
        Do Until condition()
            If stopwatch.ElapsedMilliseconds > timeoutMsec Then
                Return False
            End If
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return True
    End Function

End Module
