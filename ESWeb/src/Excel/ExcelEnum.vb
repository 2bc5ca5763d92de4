' Integer enums for Excel border weights and conditional-format types.
Namespace Excel
Public Enum XlBorderWeight
    xlHairline = 1
    xlThin = 2
    xlThick = 4
    ''' <summary>
    ''' Medium breaks the ascending 1-2-4 pattern, so don't order by value.
    ''' </summary>
    xlMedium = -4138
End Enum
Friend Enum XlFormatConditionType
    xlCellValue = 1
    xlExpression = 2
End Enum
End Namespace
