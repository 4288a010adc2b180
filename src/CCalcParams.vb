''' <summary>
''' One argument as a flat value list with row and column counts; Values stays Nothing unless
''' blnInit is True, and CCalcParams stacks these.
''' </summary>
<Serializable>
Public Class CCalcParam
    Public NumRows As Integer
    Public NumCols As Integer

    Public Values As List(Of CValue)

    Public Sub New(ByVal blnInit As Boolean)
        If blnInit Then
            Values = New List(Of CValue)
        End If
    End Sub
End Class


<Serializable>
Public NotInheritable Class CCalcParams
    Inherits Stack(Of CCalcParam)

End Class
