''' <summary>
''' The CRM that contacts are looked up in: the CRMModule application setting.
''' </summary>
Public Class vConnectEnumeratorsAndLists
    Public Enum CRMModules
        VCRM = 5
        VCRM7 = 6
    End Enum
End Class
