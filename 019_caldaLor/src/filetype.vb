Namespace Global.versaSRS.Web.Utility

    ''' <summary>
    ''' Service numbers that UpdateDTStamp writes a heartbeat for; the scheduler is service 3
    ''' (tbl_ServiceState.CaldaLor).
    ''' </summary>
    Public Enum filetype
        ScheduledCalls = 3
    End Enum

End Namespace
