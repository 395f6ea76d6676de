''' <summary>
''' Setting kinds: the TypeID of a tbl_PortalSettings row, with the numbers of the
''' tbl_ApplicationSettings types that GlobalSettings reads.
''' </summary>
Public Class CrmConfig
    Public Enum SettingType
        numeric = 1
        text = 2
        [boolean] = 3
        dateandtime = 4
        databaseconnection = 5
        clientvalidationdb = 6
        sqlcustomqueue = 7
    End Enum
End Class
