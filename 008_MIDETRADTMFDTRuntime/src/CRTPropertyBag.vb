Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Collections
Imports System.Reflection


''' <summary>
''' Provides interface similar to IPropertyBag2
''' </summary>
<ComVisible(False)> _
Public Class CRTPropertyBag
    Private m_Properties As Hashtable = New Hashtable
    Private m_Buffer As Byte() = Nothing

    Private m_bDirty As Boolean = False


    Private Class CRTDeserializationBinder
        Inherits SerializationBinder
        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            Dim typeToDeserialize As Type
            typeToDeserialize = Type.GetType(typeName + ", " + assemblyName)
            If typeToDeserialize Is Nothing Then typeToDeserialize = Type.GetType(typeName)
            ' Only the types a property bag holds are created: its Hashtable, strings, primitives
            ' and enums. Any other type in the stream is refused.
            If typeToDeserialize Is Nothing OrElse Not (typeToDeserialize Is GetType(Hashtable) OrElse typeToDeserialize Is GetType(String) _
                    OrElse typeToDeserialize.IsPrimitive OrElse typeToDeserialize.IsEnum) Then
                Throw New SerializationException("Type not allowed in a property bag: " & typeName)
            End If
            Return typeToDeserialize
        End Function 'BindToType
    End Class 'CRTDeserializationBinder


    Private Function SerializeToBuffer(ByRef aBuffer As Byte()) As Long
        Dim vBuffer As Byte()
        Dim ms As MemoryStream = New MemoryStream(250 + (100 * m_Properties.Count))
        Dim fmt As BinaryFormatter = New BinaryFormatter()
        fmt.Serialize(ms, m_Properties)

        vBuffer = ms.ToArray()
        aBuffer = vBuffer
        SerializeToBuffer = ms.Length
    End Function

    Private Function DeserializeFromBuffer(aBuffer As Byte()) As Long
        If aBuffer Is Nothing Then
            Me.Clear()
            DeserializeFromBuffer = 0
            Exit Function
        End If

        Dim ms As MemoryStream = New MemoryStream(aBuffer)
        Dim fmt As BinaryFormatter = New BinaryFormatter()
        fmt.Binder = New CRTDeserializationBinder
        m_Properties = CType(fmt.Deserialize(ms), Hashtable)
        ms.SetLength(ms.Position)
        m_Buffer = ms.ToArray()
        Me.m_bDirty = False
        DeserializeFromBuffer = ms.Length
    End Function

    Public Function GetSize() As Long
        GetSize = Contents.LongLength
    End Function


    Public Sub Clear()
        m_Properties.Clear()
        m_Buffer = Nothing
        m_bDirty = False
    End Sub


    Private Const STREAM_SEEK_SET = 0
    Private Const STREAM_SEEK_CUR = 1
    Private Const STREAM_SEEK_END = 2

    Public Sub LoadFromCOMStream(aStream As UCOMIStream, aFromStreamBeginning As Boolean)
        Const STATFLAG_NONAME As Integer = 1

        Dim vNrRead As Integer = 0
        Dim vRead As Object = vNrRead
        Dim phRead As GCHandle = GCHandle.Alloc(vRead, GCHandleType.Pinned)

        Dim vPos As Long = 0
        Dim vPosition As Object = vPos
        Dim phPosition As GCHandle = GCHandle.Alloc(vPosition, GCHandleType.Pinned)

        Try

            Dim vStat As System.Runtime.InteropServices.STATSTG = New STATSTG
            aStream.Stat(vStat, STATFLAG_NONAME)
            If aFromStreamBeginning Then
                aStream.Seek(0, STREAM_SEEK_SET, phPosition.AddrOfPinnedObject)
            Else
                aStream.Seek(0, STREAM_SEEK_CUR, phPosition.AddrOfPinnedObject)
            End If
            vNrRead = CInt(vStat.cbSize - CLng(vPosition))
            Dim vData As Byte() = New Byte(vNrRead - 1) {}
            aStream.Read(vData, CInt(vNrRead), phRead.AddrOfPinnedObject)

            vPos = CLng(vPosition) + DeserializeFromBuffer(vData)
            aStream.Seek(vPos, STREAM_SEEK_SET, phPosition.AddrOfPinnedObject)

        Finally

            phPosition.Free()
            phRead.Free()

        End Try

    End Sub

    Public Sub SaveToCOMStream(aStream As UCOMIStream, afClearDirty As Boolean)
        Dim vNrWritten As Integer = 0
        Dim vWritten As Object = vNrWritten
        Dim phWritten As GCHandle = GCHandle.Alloc(vWritten, GCHandleType.Pinned)

        Try

            aStream.Write(Contents, CInt(Contents.Length), phWritten.AddrOfPinnedObject)

            If afClearDirty Then

                m_bDirty = False

            End If

        Finally

            phWritten.Free()

        End Try

    End Sub


    Public Function ReadProperty(aPropertyName As String, _
                                 Optional aDefaultValue As Object = Nothing) As Object
        Dim vValue As Object = m_Properties.Item(aPropertyName)
        If vValue Is Nothing Then vValue = aDefaultValue
        'In the case where a variable referencing an object is initialized to Nothing, or is set to Nothing after initialization,
        'it no longer points to an object in memory. If the last remaining reference to an object in memory is set to Nothing,
        'that object can no longer be accessed and it therefore will be automatically deleted from memory.
        'For example, after executing the following line of code, object2 does not point to any object in memory:  Object2 = Nothing
        ReadProperty = vValue
    End Function

    Public Sub WriteProperty(aPropertyName As String, _
                             aValue As Object, _
                             Optional aDefaultValue As Object = Nothing)
        If Not aDefaultValue Is Nothing AndAlso aDefaultValue.Equals(aValue) Then
            Try
                m_Properties.Remove(aPropertyName)
            Catch
            End Try
        ElseIf TypeOf aValue Is ICloneable Then
            m_Properties.Item(aPropertyName) = CType(aValue, ICloneable).Clone()
        Else
            m_Properties.Item(aPropertyName) = aValue
        End If
        m_Buffer = Nothing
        m_bDirty = True
    End Sub


    ''' <summary>
    ''' Content provides access to current property bag data after serialization, 
    ''' or allows writing (deserializing) bytes into property bag.
    ''' </summary>
    Public Property Contents() As Byte()
        Get

            If m_Buffer Is Nothing Then SerializeToBuffer(m_Buffer)

            Return m_Buffer
        End Get

        Set(Value As Byte())
            ' Read -> deserializing, but BEWARE , not appending

            DeserializeFromBuffer(Value)

        End Set
    End Property

    ''' <summary>
    ''' Tracks dirty state from last save or load 
    ''' or set by the client using Write property
    ''' </summary>
    Public Property Dirty() As Boolean
        Get

            Dirty = m_bDirty

        End Get
        Set(Value As Boolean)

            m_bDirty = Value

            m_Buffer = Nothing

        End Set
    End Property

End Class
