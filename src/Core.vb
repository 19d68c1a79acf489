' Resolves the executable path of a running process: on OS major version 6 or higher it uses a
' native image-name query, and otherwise it uses the managed MainModule file name. GetProcessPath2
' returns that path. GetProcessPath instead reads the file's version resource and returns its
' internal name with ".exe" appended. GetExecutablePathAboveVista opens a process handle, fills a
' StringBuilder through QueryFullProcessImageName, and then closes the handle. Errors are
' swallowed, so callers get an empty or partial result rather than an exception.
Imports System.Runtime.InteropServices
Imports System.Text

Module Core
    ''' <summary>
    ''' Shared timer that Timer2.Main creates and starts; keeping it in a module field holds a
    ''' reference for the program's lifetime.
    ''' </summary>
    Public aTimer As Timers.Timer
    Public Enum ProcessAccessFlags As UInt32
        All = &H1F0FFF
        Terminate = &H1
        CreateThread = &H2
        VMOperation = &H8
        VMRead = &H10
        VMWrite = &H20
        DupHandle = &H40
        SetInformation = &H200
        QueryInformation = &H400
        Synchronize = &H100000
    End Enum

    <DllImportAttribute("kernel32.dll", EntryPoint:="QueryFullProcessImageName")> _
    Public Function QueryFullProcessImageName(ByVal hprocess As IntPtr, ByVal dwFlags As Integer, ByVal lpExeName As StringBuilder, ByRef size As Integer) As Boolean
    End Function

    <DllImportAttribute("kernel32.dll", EntryPoint:="OpenProcess")> _
    Public Function OpenProcess(ByVal dwDesiredAccess As ProcessAccessFlags, ByVal bInheritHandle As Boolean, ByVal dwProcessId As Integer) As IntPtr
    End Function

    <DllImportAttribute("kernel32.dll", EntryPoint:="CloseHandle")> _
    Public Function CloseHandle(ByVal hHandle As IntPtr) As Boolean
    End Function

    Function GetProcessPath(ByVal P As Process)
        ' Failing steps are skipped rather than raised. For example, if the path cannot be read,
        ' GetVersionInfo fails, FName stays "", and the function returns just ".exe".
        On Error Resume Next

        Dim path = ""
        If (Environment.OSVersion.Version.Major >= 6) Then
            path = GetExecutablePathAboveVista(P)
        Else
            path = P.MainModule.FileName
        End If
        Dim FName = ""
        Dim vInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(path)
        FName = vInfo.InternalName
        Return (FName & ".exe")
    End Function

    Function GetProcessPath2(ByVal P As Process)
        On Error Resume Next
        Dim path = ""
        If (Environment.OSVersion.Version.Major >= 6) Then
            path = GetExecutablePathAboveVista(P)
        Else
            path = P.MainModule.FileName
        End If
        Return path
    End Function

    Function GetExecutablePathAboveVista(ByVal P As Process) As String
        On Error Resume Next
        Dim buffer As StringBuilder = New StringBuilder(1024)
        ' The access mask is passed as a raw value that is not one of the ProcessAccessFlags
        ' members.
        Dim hprocess As IntPtr = OpenProcess(CType(&H1000UI, ProcessAccessFlags), False, P.Id)
        Dim path = ""
        If (hprocess <> IntPtr.Zero) Then
            ' On input, size carries the buffer capacity in characters (1024), and it is passed by
            ' reference so the API can update it.
            Dim size = buffer.Capacity
            If (QueryFullProcessImageName(hprocess, 0, buffer, size)) Then
                path = buffer.ToString()
            End If
        End If
        ' The handle is closed whether or not the query succeeded.
        CloseHandle(hprocess)
        Return path
    End Function

End Module
