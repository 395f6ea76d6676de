''' <summary>
''' CRM record kinds: the ParentTypeID of tbl_VCRMAddresses and tbl_VCRMRecordSecurity rows.
''' </summary>
Public Class SystemData
    Public Enum Modules
        Organizations = 1
        Contacts = 2
    End Enum

    Public Enum CRMModule
        ModuleOrganization = 1
        ModuleContact = 2
    End Enum
End Class
