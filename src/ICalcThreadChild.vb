' Declares five members, each given the shared list of CCalcThreadChildParam values; four of them
' are functions returning an Integer, and IsDone is a read-only Boolean property indexed by that
' list.
Imports System.Collections.Generic

Public Interface ICalcThreadChild
    Function RunInit(ByVal objParam As CCalcThreadChildParam, ByVal objParamList As List(Of CCalcThreadChildParam)) As Integer
    ReadOnly Property IsDone(ByVal objParamList As List(Of CCalcThreadChildParam)) As Boolean
    Function RunOneIteration(ByVal objParam As CCalcThreadChildParam, ByVal objParamList As List(Of CCalcThreadChildParam)) As Integer
    Function StoreResults(ByVal objParam As CCalcThreadChildParam, ByVal objParamList As List(Of CCalcThreadChildParam)) As Integer
    Function Abort(ByVal objParamList As List(Of CCalcThreadChildParam)) As Integer
End Interface
