' Typed wrapper over NameObjectCollectionBase that stores items under a string key, either given
' or taken from the item's ObjectName, and reads them back by key or by position. Lookups convert
' the stored object back to ItemType.
Imports System.Collections.Specialized
Imports System.Runtime.Serialization

''' -----------------------------------------------------------------------------
''' <summary>
''' Can hole a collection using a string as a key
''' </summary>
''' -----------------------------------------------------------------------------
<Serializable()> _
Public Class CCustomCollection(Of ItemType As INamedObject)
    Inherits NameObjectCollectionBase

    Public Sub New()
        ' This constructor creates a collection that can 
        '  be extended.
        MyBase.New()
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, _
    ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' The base class accepts duplicate keys, so a second Add with the same key adds another entry
    ''' rather than replacing the first.
    ''' </summary>
    Public Overloads Sub Add(ByVal strKey As String, ByVal objItem As ItemType)
        MyBase.BaseAdd(strKey, objItem)
    End Sub

    Public Overloads Sub Add(ByVal objItem As ItemType)
        MyBase.BaseAdd(objItem.ObjectName, objItem)
    End Sub

    ''' <summary>
    ''' Removes every entry stored under that key.
    ''' </summary>
    Public Overloads Sub Remove(ByVal strKey As String)
        MyBase.BaseRemove(strKey)
    End Sub

    ''' <summary>
    ''' Returns the first entry added under that key, or Nothing when there is none.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal strKey As String) As ItemType
        Get
            Return MyBase.BaseGet(strKey)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal intIndex As Integer) As ItemType
        Get
            Return MyBase.BaseGet(intIndex)
        End Get
    End Property

    ''' <summary>
    ''' An entry stored as Nothing reads as absent, and any exception during the lookup also gives
    ''' False.
    ''' </summary>
    Public Function Contains(ByVal strKey As String) As Boolean
        Try
            If MyBase.BaseGet(strKey) Is Nothing Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' An empty collection gives an empty array; Nothing is returned only after a logged error.
    ''' </summary>
    Public Function GetValues() As ItemType()
        Try
            Dim arrTmp() As Object = MyBase.BaseGetAllValues
            If arrTmp IsNot Nothing Then
                Dim arrRetVal(arrTmp.Length - 1) As ItemType
                Array.Copy(arrTmp, arrRetVal, arrTmp.Length)
                Return arrRetVal
            End If
            Return Nothing
        Catch ex As Exception
            ' There are some clont errors n this class
            Call CUtils.LogMessage("CCustomCollection: GetValues: Error: " & ex.Message & vbCrLf & vbCrLf & ex.ToString, MSG_LVL.ERR)
            Return Nothing
        End Try
    End Function
End Class
