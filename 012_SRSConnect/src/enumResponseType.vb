''' <summary>
''' A form question's ResponseTypeID (tbl_VSCTQuestions), numbered as the survey report reads them.
''' </summary>
Public Enum enumResponseType
    Directive = 1
    Text = 2
    TextArea = 3
    FixedChoice = 4
    Number = 5
    [Decimal] = 6
    DateTime = 7
    CheckBox = 8
End Enum
