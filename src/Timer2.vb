''' <summary>
''' Acts as a watchdog: each second it scans running processes for the billing console and core
''' executables and kills every core instance after the first one it finds. It writes a heartbeat
''' and the console start time under HKLM\SOFTWARE\MikroBILL. When neither process is running, it
''' launches the core, or its debug variant if a registry flag is set, from the Windows directory
''' with "/svc". Main must be called once to start the timer, and DateToBinary and DateFromBinary
''' store times in the registry as whole seconds.
''' </summary>
Public Class Timer2
    Private WinDir As String = ""

    Public Sub Main()
        On Error Resume Next
        ' The Elapsed event fires every 999 ms, and it repeats because AutoReset defaults to True.
        aTimer = New System.Timers.Timer(999)
        AddHandler aTimer.Elapsed, AddressOf Me.OnTimedEvent
        aTimer.Enabled = True
        GC.KeepAlive(aTimer)
    End Sub


    Public Sub OnTimedEvent(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
        On Error Resume Next
        Dim BillConsoleInitialized As Boolean
        Dim BillConsole_is_online As Boolean
        Dim BillConsoleStartTime As DateTime
        Dim BillCore_is_online As Boolean
        Dim Core_path As String
        Dim DebugLogMode As Boolean

        Dim allProcessList() As Process = Process.GetProcesses


        If (IsNothing(allProcessList)) Then Exit Sub

        BillConsole_is_online = False
        BillCore_is_online = False
        BillConsoleInitialized = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\MikroBILL", "BillConsoleInitialized", True)

        For Each Proc As Process In allProcessList
            ' Paths are uppercased so that matching ignores case, and an unreadable path comes
            ' back as "" and matches nothing.
            Dim P_path As String = GetProcessPath2(Proc)

            If (IsNothing(P_path)) Then Continue For
            Dim ename = P_path.ToUpper

            If (ename.Contains("\MIKROBILL.EXE") = True) Then BillConsole_is_online = True

            If (ename.Contains("\MIKROBILL_CORE.EXE") Or ename.Contains("\MIKROBILL_CORE_DBG.EXE")) Then
                ' The first core or debug core found sets the flag, and each later match in the
                ' same scan is killed, so at most one survives a tick.
                If (BillCore_is_online) Then Proc.Kill()
                BillCore_is_online = True
            End If
        Next

        ' A missing value defaults to 0, which converts to Date.MinValue, the same value as
        ' Nothing for a Date.
        BillConsoleStartTime = DateFromBinary(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\MikroBILL", "BillConsoleStartTime", 0))
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\MikroBILL", "BillSvcTickTime", DateToBinary(Now))

        If (BillConsole_is_online = True And BillCore_is_online = True) Then
            If BillConsoleStartTime = Nothing Then
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\MikroBILL", "BillConsoleStartTime", DateToBinary(Now))
                BillConsoleStartTime = Now
            End If
            Dim RunningTime = (Now - BillConsoleStartTime)
            ' If both processes were first seen together 10 seconds ago, RunningTime is 10 and the
            ' tick ends here.
            If (RunningTime.TotalSeconds < 15) Then Exit Sub
        Else
            BillConsoleStartTime = Nothing
            ' The start time is cleared whenever either process is missing, so the 15-second
            ' window restarts the next time both appear.
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\MikroBILL", "BillConsoleStartTime", 0)
        End If

        If (BillConsole_is_online = False And BillCore_is_online = False) Then
            WinDir = Environ("windir") & "\"
            If (IsNothing(WinDir)) Then WinDir = "c:\windows\"
            Core_path = WinDir & "MikroBill_core.exe"

            ' A missing DebugLogMode defaults to 0, which converts to False, so the non-debug core
            ' is chosen.
            DebugLogMode = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\MikroBILL", "DebugLogMode", 0)
            If (DebugLogMode = True) Then Core_path = WinDir & "MikroBill_core_dbg.exe"

            If (System.IO.File.Exists(Core_path)) Then
                Dim termstartinfo = New ProcessStartInfo(Core_path, "/svc") With {
                            .UseShellExecute = False,
                            .WorkingDirectory = WinDir,
                            .WindowStyle = ProcessWindowStyle.Hidden}
                Process.Start(termstartinfo)
                termstartinfo = Nothing
            End If
        End If

        allProcessList = Nothing
    End Sub

    Friend Function DateToBinary(ByVal MyData As Date) As Int64
        ' Counts whole seconds since Date.MinValue, so Date.MinValue.AddSeconds(90) gives 90, and
        ' CLng rounds away any fractional seconds.
        DateToBinary = CLng((MyData - Date.MinValue).TotalSeconds)
    End Function


    Friend Function DateFromBinary(ByVal MyData As Int64) As Date
        ' One specific sentinel count maps to Date.MaxValue, and every other count is added to
        ' Date.MinValue, so 0 yields Date.MinValue.
        If Not MyData = 315537897600 Then
            DateFromBinary = Date.MinValue.AddSeconds(MyData)
        Else
            DateFromBinary = Date.MaxValue
        End If
    End Function
End Class
