Imports SpreadsheetGear

''' <summary>
''' CCalcThreadChildParam must be serializable - not any more
''' </summary>
Public Class CCalcThreadChildParam
    Public Workbook As IWorkbook
    Public NumIterations As Integer = 0
    Public Data As Object = Nothing

    ''' <summary>
    ''' Shallow copy: the clone shares the same Workbook and Data objects.
    ''' </summary>
    Public Function Clone() As CCalcThreadChildParam
        Return New CCalcThreadChildParam() With {.Workbook = Workbook, .NumIterations = NumIterations, .Data = Data}
    End Function
End Class
