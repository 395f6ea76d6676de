''' <summary>
''' The CRM that contacts are looked up in: the CRMModule application setting.
''' </summary>
Public Class vConnectEnumeratorsAndLists
    Public Enum CRMModules
        VCRM = 1
        VCRM7 = 2
    End Enum
End Class
