''' <summary>
''' An object that a CCustomCollection can key by its own name.
''' </summary>
Public Interface INamedObject
    ReadOnly Property ObjectName As String
End Interface
