' Runs with the environment of stubs/env.sh: windir names its folder of stand-ins, and the
' kernel32.dll stand-in is preloaded. The tests of one class run one at a time, since the
' watchdog sees every process on the machine.
Public Class WatchdogTests
    Implements IDisposable

    Const Key = "HKEY_LOCAL_MACHINE\SOFTWARE\MikroBILL"
    Private Shared ReadOnly StandIns As String = Environ("windir")
    ''' <summary>
    ''' Each instance gets its own random folder under the temp path, which becomes the Windows
    ''' folder that the watchdog searches and then starts engines from.
    ''' </summary>
    Private ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Private ReadOnly Watchdog As New Timer2()

    Public Sub New()
        ' A Windows folder of the test's own, with the "FOLDER\" link that the service's working folder needs (README, Stand-ins).
        IO.Directory.CreateDirectory(Dir)
        ' On Linux a backslash is an ordinary file-name character, so this link makes paths built
        ' as the folder plus "\" resolve to the folder itself.
        Process.Start("ln", "-s " & Dir & " '" & Dir & "\'").WaitForExit()
        Environment.SetEnvironmentVariable("windir", Dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills any engine or console left from this test's folder, so that later tests count only
        ' their own processes.
        For Each P In Running("MikroBill_core.exe", "MikroBill_core_dbg.exe", "MikroBill.exe")
            P.Kill()
        Next
        Process.Start("rm", "-rf " & Dir & " '" & Dir & "\'").WaitForExit()
    End Sub

    Private Function Place(ByVal name As String, Optional ByVal from As String = "") As String
        IO.File.Copy(IO.Path.Combine(StandIns, from & name), IO.Path.Combine(Dir, name))
        Return IO.Path.Combine(Dir, name)
    End Function

    ' The processes run from this test's folder, found by image path as the watchdog finds them.
    Private Function Running(ByVal ParamArray names() As String) As Process()
        ' Slashes become backslashes so the built path takes the same form as GetProcessPath2's
        ' result.
        Return Process.GetProcesses().Where(Function(P) names.Any(Function(N) GetProcessPath2(P) = IO.Path.Combine(Dir, N).Replace("/", "\"))).ToArray()
    End Function

    ''' <summary>
    ''' Polls up to 100 times, 100 ms apart, so a test waits about ten seconds before failing.
    ''' </summary>
    Private Shared Function Until(ByVal test As Func(Of Boolean)) As Boolean
        For i = 1 To 100
            If test() Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    Private Sub AssertNow(ByVal value As Object)
        ' The stored value must lie no more than 15 seconds before the current time.
        Assert.InRange(CLng(value), Watchdog.DateToBinary(Now) - 15, Watchdog.DateToBinary(Now))
    End Sub

    Private Sub Pass()
        ' Calls the timer handler directly with no sender or arguments, so one watchdog pass runs
        ' synchronously on the test thread.
        Watchdog.OnTimedEvent(Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub ServiceStartsTicksAndStopsThroughTheHost()
        ' Registry and event log are redirected into the test folder, and the lock file gives the
        ' host's process id for the later kill.
        Dim info As New ProcessStartInfo("mono-service", "--no-daemon -l:" & Dir & "/lock " & GetType(Timer2).Assembly.Location) With {.UseShellExecute = False}
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Dir & "/reg"
        info.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Dir & "/ev"
        Dim service = Process.Start(info)
        Try
            Dim values = Dir & "/reg/LocalMachine/software/mikrobill/values.xml"
            ' The tick value shows the service has made at least one pass.
            Assert.True(Until(Function() IO.File.Exists(values) AndAlso IO.File.ReadAllText(values).Contains("BillSvcTickTime")))
            AssertNow(XElement.Load(values).Elements().First(Function(V) V.@name = "BillSvcStartTime").Value)
            ' kill with no signal option sends SIGTERM, which should make the host stop the
            ' service and log its shutdown.
            Process.Start("kill", IO.File.ReadAllText(Dir & "/lock")).WaitForExit()
            Assert.True(service.WaitForExit(10000))
            Dim log = String.Join("", IO.Directory.GetFiles(Dir & "/ev/Application").Select(AddressOf IO.File.ReadAllText))
            Assert.Contains("MikroBILL 2 now started", log)
            Assert.Contains("MikroBILL 2 now shuting down", log)
        Finally
            If Not service.HasExited Then service.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub PassStartsOneEngineWithSvcAndTheDebugEngineInDebugLogMode()
        Place("MikroBill_core.exe")
        Place("MikroBill_core_dbg.exe")
        My.Computer.Registry.SetValue(Key, "DebugLogMode", 0)
        Pass()
        Assert.True(Until(Function() Running("MikroBill_core.exe").Length = 1))
        Dim engine = Running("MikroBill_core.exe")(0)
        ' /proc/<id>/cmdline holds the process's arguments separated by null bytes.
        Assert.Contains("/svc", IO.File.ReadAllText("/proc/" & engine.Id & "/cmdline"))
        Pass()
        ' The pause gives any wrongly started second engine time to appear before the count is
        ' checked.
        Threading.Thread.Sleep(1000)
        Assert.Single(Running("MikroBill_core.exe", "MikroBill_core_dbg.exe"))
        engine.Kill()
        engine.WaitForExit()
        My.Computer.Registry.SetValue(Key, "DebugLogMode", 1)
        Pass()
        Assert.True(Until(Function() Running("MikroBill_core_dbg.exe").Length = 1))
        Assert.Empty(Running("MikroBill_core.exe"))
    End Sub

    <Fact>
    Public Sub MissingEngineStartsNothingButTicksAndIsTriedAgain()
        My.Computer.Registry.SetValue(Key, "DebugLogMode", 0)
        ' With the tick reset to 0, the next assertion proves the pass wrote a fresh tick even
        ' though no engine file exists yet.
        My.Computer.Registry.SetValue(Key, "BillSvcTickTime", 0)
        Pass()
        AssertNow(My.Computer.Registry.GetValue(Key, "BillSvcTickTime", 0))
        Place("MikroBill_core.exe")
        Pass()
        Assert.True(Until(Function() Running("MikroBill_core.exe").Length = 1))
    End Sub

    <Fact>
    Public Sub PassKillsLaterEngineCopies()
        Process.Start(Place("MikroBill_core.exe"))
        Process.Start(Place("MikroBill_core_dbg.exe"))
        Assert.True(Until(Function() Running("MikroBill_core.exe", "MikroBill_core_dbg.exe").Length = 2))
        Pass()
        Assert.True(Until(Function() Running("MikroBill_core.exe", "MikroBill_core_dbg.exe").Length = 1))
    End Sub

    <Fact>
    Public Sub ConsoleStartTimeIsStoredOnceAndClearedWithoutTheConsole()
        Process.Start(Place("MikroBill_core.exe"))
        Dim console = Process.Start(Place("MikroBill.exe", "../"))
        Assert.True(Until(Function() Running("MikroBill_core.exe", "MikroBill.exe").Length = 2))
        ' Zero marks the console start time as unset, so the next pass stores the current time.
        My.Computer.Registry.SetValue(Key, "BillConsoleStartTime", 0)
        Pass()
        Dim stored = My.Computer.Registry.GetValue(Key, "BillConsoleStartTime", 0)
        AssertNow(stored)
        ' Waiting over a second means a rewrite would store a different value in whole seconds.
        Threading.Thread.Sleep(1100)
        Pass()
        Assert.Equal(stored, My.Computer.Registry.GetValue(Key, "BillConsoleStartTime", 0))
        console.Kill()
        console.WaitForExit()
        Pass()
        Assert.Equal(0L, CLng(My.Computer.Registry.GetValue(Key, "BillConsoleStartTime", 0)))
    End Sub

    <Fact>
    Public Sub DatesAreSecondsSinceMinValue()
        Dim day = #1/2/0001#
        Assert.Equal(86400L, Watchdog.DateToBinary(day))
        ' The service class must use the same encoding as the watchdog: 86400 seconds is one day
        ' after Date.MinValue.
        Assert.Equal(86400L, New MikroBill_svc().DateToBinary(day))
        Assert.Equal(day, Watchdog.DateFromBinary(86400))
        Assert.Equal(Date.MinValue, Watchdog.DateFromBinary(0))
        Assert.Equal(Date.MaxValue, Watchdog.DateFromBinary(315537897600))
    End Sub
End Class
