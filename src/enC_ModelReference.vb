<Serializable()> _
Public Enum enReferenceType
    refInput = 0
    refOutput = 1
    refVariable = 2
End Enum

'in sync with enC_ModelSection ...
<Serializable()> _
Public Enum enCModelReferenceFormatType
    None = 0
    Number = 2
    NumberDecimal = 4
    Currency = 6
    Percent = 8
    PercentRatio = 9
    Text = 10
    Custom = 1000
End Enum

<Serializable()> _
Public Enum enExcelTypes
    xlTypeNormal            'equivalent to .Calculated = true
    xlTypeCalculated        'equivalent to .Calculated = false
    xlTypeOther             'not identified yet.
End Enum

<Serializable()> _
Public Enum enExcelFormats
    xlFormatText            'equivalent to .Text = true and .Formatted = False
    xlFormatDate            'equivalent to valid date format above.
    xlFormatOther
End Enum
