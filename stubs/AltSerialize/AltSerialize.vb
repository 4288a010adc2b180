' Stand-in for the AltSerialize library, which no package registry here serves. It holds only the
' members that CWorkbook.ToStream and FromStream call: object graphs are handed on to the
' framework's BinaryFormatter, which builds only the caller's own types, primitives to BinaryWriter
' and BinaryReader.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

Namespace AltSerialize

    ''' <summary>
    ''' Writes and reads one object graph on Stream.
    ''' </summary>
    Public Class AltSerializer
        Public Stream As Stream

        Public Sub Serialize(ByVal obj As Object, ByVal objType As Type)
            Call New BinaryFormatter().Serialize(Stream, obj)
        End Sub

        Public Function Deserialize(ByVal objType As Type) As Object
            Return New BinaryFormatter With {.Binder = New OwnTypesBinder(objType.Assembly)}.Deserialize(Stream)
        End Function
    End Class

    ''' <summary>
    ''' Binds only the types of one assembly and the framework's collections and comparers behind
    ''' keyed collections; a stream that names any other type is refused.
    ''' </summary>
    Friend NotInheritable Class OwnTypesBinder
        Inherits SerializationBinder

        Private Shared ReadOnly m_strFrameworkTypes As String() = {"System.Collections.ArrayList", "System.Collections.CaseInsensitiveComparer",
            "System.Collections.CaseInsensitiveHashCodeProvider", "System.Globalization.CompareInfo", "System.Globalization.TextInfo"}
        Private ReadOnly m_objAssembly As Assembly

        Public Sub New(ByVal objAssembly As Assembly)
            m_objAssembly = objAssembly
        End Sub

        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Dim objType As Type = Type.GetType(typeName & ", " & assemblyName)
            If objType IsNot Nothing AndAlso (objType.Assembly Is m_objAssembly OrElse Array.IndexOf(m_strFrameworkTypes, objType.FullName) >= 0) Then Return objType
            Throw New SerializationException("The stream may not hold the type " & typeName & ".")
        End Function
    End Class

End Namespace

Namespace AltSerialize.FastSerializer

    ''' <summary>
    ''' Collects written objects in memory; ToArray gives the bytes.
    ''' </summary>
    Public Class SerializationWriter
        Private m_objStream As New MemoryStream

        Public Sub WriteObject(ByVal obj As Object)
            Call New BinaryFormatter().Serialize(m_objStream, obj)
        End Sub

        Public Function ToArray() As Byte()
            Return m_objStream.ToArray
        End Function
    End Class

    Public Class SerializationReader
        Private m_objStream As Stream

        Public Sub New(ByVal objStream As Stream)
            m_objStream = objStream
        End Sub

        <MethodImpl(MethodImplOptions.NoInlining)>
        Public Function ReadObject() As Object
            Return New BinaryFormatter With {.Binder = New AltSerialize.OwnTypesBinder(Assembly.GetCallingAssembly)}.Deserialize(m_objStream)
        End Function
    End Class

End Namespace

Namespace AltSerialize.SerializtionHelpers

    ''' <summary>
    ''' A string is written with a flag, so Nothing reads back as Nothing; a byte array with its
    ''' length first.
    ''' </summary>
    Public Class SerializationWriter
        Private m_objWriter As BinaryWriter

        Public Sub New(ByVal objStream As Stream)
            m_objWriter = New BinaryWriter(objStream)
        End Sub

        Public Sub Write(ByVal intValue As Integer)
            m_objWriter.Write(intValue)
        End Sub

        Public Sub Write(ByVal lngValue As Long)
            m_objWriter.Write(lngValue)
        End Sub

        Public Sub Write(ByVal strValue As String)
            m_objWriter.Write(strValue IsNot Nothing)
            If strValue IsNot Nothing Then m_objWriter.Write(strValue)
        End Sub

        Public Sub Write(ByVal arrValue() As Byte)
            m_objWriter.Write(arrValue.Length)
            m_objWriter.Write(arrValue)
        End Sub
    End Class

    Public Class SerializationReader
        Private m_objReader As BinaryReader

        Public Sub New(ByVal objStream As Stream)
            m_objReader = New BinaryReader(objStream)
        End Sub

        Public Function ReadInt32() As Integer
            Return m_objReader.ReadInt32
        End Function

        Public Function ReadInt64() As Long
            Return m_objReader.ReadInt64
        End Function

        Public Function ReadString() As String
            If m_objReader.ReadBoolean Then Return m_objReader.ReadString
            Return Nothing
        End Function

        Public Function ReadByteArray() As Byte()
            Return m_objReader.ReadBytes(m_objReader.ReadInt32)
        End Function
    End Class

End Namespace
