''' <summary>
''' Levels passed to CUtils.LogMessage; a level above 1 is also e-mailed.
''' </summary>
Public Enum MSG_LVL
    DIAG = 1
    ERR = 2
End Enum
