''' <summary>
''' Pairs one calculation child with a queue and a list of its params, both created empty by the
''' constructor.
''' </summary>
Public Class CCalcThreadControllerItem
    Public CalcThreadChild As ICalcThreadChild
    Public ParamQueue As Queue(Of CCalcThreadChildParam)
    Public Params As List(Of CCalcThreadChildParam)
    Public Sub New()
        ParamQueue = New Queue(Of CCalcThreadChildParam)
        Params = New List(Of CCalcThreadChildParam)
    End Sub
End Class
