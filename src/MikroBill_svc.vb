Imports System.ServiceProcess

Public Class MikroBill_svc
    ''' <summary>
    ''' Created with the service instance; OnStart runs its Main, and OnStop drops the reference.
    ''' </summary>
    Dim BG_worker As New Timer2()

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' A failed event-log or registry write is skipped here, so BG_worker.Main still runs.
        On Error Resume Next
        System.Diagnostics.EventLog.WriteEntry("MikroBILL 2 now started", "MikroBILL 2 now started")
        ' Uses the same seconds-since-Date.MinValue encoding as Timer2.DateToBinary. Both copies
        ' must stay identical for anything reading these values.
        My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\MikroBILL", "BillSvcStartTime", DateToBinary(Now))
        BG_worker.Main()
    End Sub

    Protected Overrides Sub OnStop()
        On Error Resume Next
        System.Diagnostics.EventLog.WriteEntry("MikroBILL 2 now shuting down", "MikroBILL 2 now shuting down")
        aTimer.Enabled = False
        BG_worker = Nothing
    End Sub

    ''' <summary>
    ''' Counts seconds from Date.MinValue, and CLng rounds any fraction, so the second day at
    ''' midnight gives 86400.
    ''' </summary>
    Friend Function DateToBinary(ByVal MyData As Date) As Int64
        DateToBinary = CLng((MyData - Date.MinValue).TotalSeconds)
    End Function
End Class
