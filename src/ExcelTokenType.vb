''' <summary>
''' Serializable enumeration of ten token kinds, numbered from zero in declared order.
''' </summary>
<Serializable()> _
Public Enum ExcelTokenType
    ettErrorMsg
    ettValue
    ettString
    ettRange
    ettFunction
    ettInfixFunction
    ettBracketOpen
    ettBracketClose
    ettComma
    ettNull
End Enum
