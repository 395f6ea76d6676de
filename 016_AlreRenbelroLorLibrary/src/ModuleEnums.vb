''' <summary>
''' Record type and audit action ids shared by the record classes.
''' </summary>
Public Class ModuleEnums

    Public Enum Record
        Incident = 1
        Problem = 4
        ChangeRequest = 8
    End Enum

    Public Enum ActionType
        CustomFreeTextUpdated = 272
    End Enum

End Class

' date and time layouts: negative values use the 24-hour clock
Public Enum Regions
    USAMil = -1
    UKMil = -2
    USA = 1
    UK = 2
End Enum
