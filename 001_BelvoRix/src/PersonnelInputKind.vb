Option Strict On
Option Explicit On

''' <summary>
''' Each member names one kind of personnel form field.
''' </summary>
Friend Enum PersonnelInputKind
    Text
    Number
    DateValue
    YesNo
    Dropdown
    Multiline
    AssetIssue
End Enum
