Partial Public Class dalvaRia

    ' Mailbox protocols, as the MailboxProtocol setting and tbl_MailBoxes.MailProtocol hold them.
    Public Enum MAILINPROTOCOL
        POP3 = 1
        IMAP4 = 2
        EWS = 3
    End Enum

    ' Record types, as RecordTypeID columns hold them; a call or task log takes its record's type.
    Public Enum RECORDTYPE
        [Call] = 1
        Task = 2
        Problem = 4
        ChangeRequest = 8
        CallLog = 1
        TaskLog = 2
    End Enum

    ' The AttMode setting: 0 keeps an attachment's own file name.
    Public Enum AttachmentMode
        Generic = 0
    End Enum

End Class
