Public Class CModel
    ''' <summary>
    ''' When set, an output reference read while the references are not dirty returns its stored
    ''' value without opening the spreadsheet.
    ''' </summary>
    Public Shared msLiveRecalc As Boolean = True
End Class
