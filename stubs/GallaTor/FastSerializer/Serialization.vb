' Stand-in for the GallaTor framework (GallaTor.FastSerializer), outside code that no registry
' serves: only the members that src/ calls, written from its callers.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization

Namespace GallaTor.FastSerializer

    Friend Enum ObjectTag As Byte
        [Nothing]
        [String]
        Int32
        Int64
        Int16
        [Byte]
        [Boolean]
        [Double]
        [Decimal]
        DateTime
        DateOnly
        [Enum]
        Serializable
        Fields
        TimeSpan
        Guid
        [Single]
        [Char]
        Array
        [SByte]
        Dictionary
    End Enum

    ''' <summary>Writes values in a fixed order; SerializationReader reads them back in the same order.</summary>
    Public Class SerializationWriter

        Private ReadOnly _Stream As New MemoryStream()
        Private ReadOnly _Writer As BinaryWriter
        Private ReadOnly _Writing As New HashSet(Of Object)(ReferenceEqualityComparer.Instance)

        Public Sub New()
            _Writer = New BinaryWriter(_Stream)
        End Sub

        Public Function ToArray() As Byte()
            _Writer.Flush()
            Return _Stream.ToArray()
        End Function

        Public Sub Write(value As Boolean)
            _Writer.Write(value)
        End Sub

        Public Sub Write(value As Byte)
            _Writer.Write(value)
        End Sub

        Public Sub WriteOptimized(value As String)
            _Writer.Write(value IsNot Nothing)
            If value IsNot Nothing Then _Writer.Write(value)
        End Sub

        Public Sub WriteOptimized(value As Integer)
            _Writer.Write7BitEncodedInt(value)
        End Sub

        Public Sub WriteOptimized(value As Short)
            _Writer.Write7BitEncodedInt(value)
        End Sub

        Public Sub WriteOptimized(value As Decimal)
            _Writer.Write(value)
        End Sub

        Public Sub WriteOptimized(value As Date)
            _Writer.Write(value.ToBinary())
        End Sub

        Public Sub WriteOptimized(value As DateOnly)
            _Writer.Write(value.DayNumber)
        End Sub

        ''' <summary>Writes any value: Nothing, a primitive, an enum, an array, a dictionary, or a serializable object.</summary>
        Public Sub WriteObject(value As Object)
            If value Is Nothing OrElse TypeOf value Is DBNull OrElse TypeOf value Is [Delegate] Then
                Tag(ObjectTag.Nothing)
                Return
            End If
            Dim t As Type = value.GetType()
            If t.IsEnum Then
                Tag(ObjectTag.Enum)
                _Writer.Write(t.AssemblyQualifiedName)
                _Writer.Write(Convert.ToInt64(value))
                Return
            End If
            Select Case Type.GetTypeCode(t)
                Case TypeCode.String : Tag(ObjectTag.String) : _Writer.Write(CStr(value)) : Return
                Case TypeCode.Int32 : Tag(ObjectTag.Int32) : _Writer.Write(CInt(value)) : Return
                Case TypeCode.Int64 : Tag(ObjectTag.Int64) : _Writer.Write(CLng(value)) : Return
                Case TypeCode.Int16 : Tag(ObjectTag.Int16) : _Writer.Write(CShort(value)) : Return
                Case TypeCode.Byte : Tag(ObjectTag.Byte) : _Writer.Write(CByte(value)) : Return
                Case TypeCode.SByte : Tag(ObjectTag.SByte) : _Writer.Write(CSByte(value)) : Return
                Case TypeCode.Boolean : Tag(ObjectTag.Boolean) : _Writer.Write(CBool(value)) : Return
                Case TypeCode.Double : Tag(ObjectTag.Double) : _Writer.Write(CDbl(value)) : Return
                Case TypeCode.Single : Tag(ObjectTag.Single) : _Writer.Write(CSng(value)) : Return
                Case TypeCode.Decimal : Tag(ObjectTag.Decimal) : _Writer.Write(CDec(value)) : Return
                Case TypeCode.Char : Tag(ObjectTag.Char) : _Writer.Write(CChar(value)) : Return
                Case TypeCode.DateTime : Tag(ObjectTag.DateTime) : _Writer.Write(CDate(value).ToBinary()) : Return
            End Select
            If TypeOf value Is DateOnly Then
                Tag(ObjectTag.DateOnly) : _Writer.Write(CType(value, DateOnly).DayNumber) : Return
            ElseIf TypeOf value Is TimeSpan Then
                Tag(ObjectTag.TimeSpan) : _Writer.Write(CType(value, TimeSpan).Ticks) : Return
            ElseIf TypeOf value Is Guid Then
                Tag(ObjectTag.Guid) : _Writer.Write(CType(value, Guid).ToByteArray()) : Return
            End If
            ' An object already being written (a reference back to a parent) is written as Nothing.
            If Not t.IsValueType AndAlso Not _Writing.Add(value) Then
                Tag(ObjectTag.Nothing)
                Return
            End If
            Try
                If t.IsArray Then
                    Dim arr As Array = DirectCast(value, Array)
                    Tag(ObjectTag.Array)
                    _Writer.Write(t.GetElementType().AssemblyQualifiedName)
                    _Writer.Write(arr.Length)
                    For Each item As Object In arr
                        WriteObject(item)
                    Next
                ElseIf TypeOf value Is IDictionary Then
                    ' A dictionary carries its type, its count, then each key and value.
                    Dim dict As IDictionary = DirectCast(value, IDictionary)
                    Tag(ObjectTag.Dictionary)
                    _Writer.Write(t.AssemblyQualifiedName)
                    _Writer.Write(dict.Count)
                    For Each entry As DictionaryEntry In dict
                        WriteObject(entry.Key)
                        WriteObject(entry.Value)
                    Next
                ElseIf TypeOf value Is ISerializable Then
                    Dim info As New SerializationInfo(t, New FormatterConverter())
                    DirectCast(value, ISerializable).GetObjectData(info, New StreamingContext(StreamingContextStates.Clone))
                    Tag(ObjectTag.Serializable)
                    _Writer.Write(t.AssemblyQualifiedName)
                    _Writer.Write(info.MemberCount)
                    For Each entry As SerializationEntry In info
                        _Writer.Write(entry.Name)
                        WriteObject(entry.Value)
                    Next
                Else
                    Dim fields As List(Of FieldInfo) = SerializedFields(t)
                    Tag(ObjectTag.Fields)
                    _Writer.Write(t.AssemblyQualifiedName)
                    _Writer.Write(fields.Count)
                    For Each f As FieldInfo In fields
                        WriteObject(f.GetValue(value))
                    Next
                End If
            Finally
                _Writing.Remove(value)
            End Try
        End Sub

        Private Sub Tag(value As ObjectTag)
            _Writer.Write(CByte(value))
        End Sub

        Friend Shared Function SerializedFields(t As Type) As List(Of FieldInfo)
            Dim result As New List(Of FieldInfo)
            Dim current As Type = t
            While current IsNot Nothing AndAlso current IsNot GetType(Object)
                For Each f As FieldInfo In current.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                    If Not f.IsNotSerialized Then result.Add(f)
                Next
                current = current.BaseType
            End While
            Return result
        End Function

    End Class

    ''' <summary>Reads what SerializationWriter wrote, in the same order.</summary>
    Public Class SerializationReader

        Private ReadOnly _Reader As BinaryReader

        Public Sub New(data As Byte())
            _Reader = New BinaryReader(New MemoryStream(data))
        End Sub

        Public Function ReadBoolean() As Boolean
            Return _Reader.ReadBoolean()
        End Function

        Public Function ReadByte() As Byte
            Return _Reader.ReadByte()
        End Function

        Public Function ReadOptimizedString() As String
            If Not _Reader.ReadBoolean() Then Return Nothing
            Return _Reader.ReadString()
        End Function

        Public Function ReadOptimizedInt32() As Integer
            Return _Reader.Read7BitEncodedInt()
        End Function

        Public Function ReadOptimizedInt16() As Short
            Return CShort(_Reader.Read7BitEncodedInt())
        End Function

        Public Function ReadOptimizedDecimal() As Decimal
            Return _Reader.ReadDecimal()
        End Function

        Public Function ReadOptimizedDateTime() As Date
            Return Date.FromBinary(_Reader.ReadInt64())
        End Function

        Public Function ReadOptimizedDateOnly() As DateOnly
            Return DateOnly.FromDayNumber(_Reader.ReadInt32())
        End Function

        Public Function ReadObject() As Object
            Dim tg As ObjectTag = CType(_Reader.ReadByte(), ObjectTag)
            Select Case tg
                Case ObjectTag.Nothing : Return Nothing
                Case ObjectTag.String : Return _Reader.ReadString()
                Case ObjectTag.Int32 : Return _Reader.ReadInt32()
                Case ObjectTag.Int64 : Return _Reader.ReadInt64()
                Case ObjectTag.Int16 : Return _Reader.ReadInt16()
                Case ObjectTag.Byte : Return _Reader.ReadByte()
                Case ObjectTag.SByte : Return _Reader.ReadSByte()
                Case ObjectTag.Boolean : Return _Reader.ReadBoolean()
                Case ObjectTag.Double : Return _Reader.ReadDouble()
                Case ObjectTag.Single : Return _Reader.ReadSingle()
                Case ObjectTag.Decimal : Return _Reader.ReadDecimal()
                Case ObjectTag.Char : Return _Reader.ReadChar()
                Case ObjectTag.DateTime : Return Date.FromBinary(_Reader.ReadInt64())
                Case ObjectTag.DateOnly : Return DateOnly.FromDayNumber(_Reader.ReadInt32())
                Case ObjectTag.TimeSpan : Return TimeSpan.FromTicks(_Reader.ReadInt64())
                Case ObjectTag.Guid : Return New Guid(_Reader.ReadBytes(16))
                Case ObjectTag.Enum
                    Dim t As Type = Type.GetType(_Reader.ReadString(), True)
                    Return [Enum].ToObject(t, _Reader.ReadInt64())
                Case ObjectTag.Array
                    Dim t As Type = Type.GetType(_Reader.ReadString(), True)
                    Dim arr As Array = Array.CreateInstance(t, _Reader.ReadInt32())
                    For i As Integer = 0 To arr.Length - 1
                        arr.SetValue(ReadObject(), i)
                    Next
                    Return arr
                Case ObjectTag.Dictionary
                    Dim t As Type = Type.GetType(_Reader.ReadString(), True)
                    Dim dict As IDictionary = DirectCast(Activator.CreateInstance(t, True), IDictionary)
                    Dim count As Integer = _Reader.ReadInt32()
                    For i As Integer = 1 To count
                        Dim key As Object = ReadObject()
                        dict.Add(key, ReadObject())
                    Next
                    Return dict
                Case ObjectTag.Serializable
                    Dim t As Type = Type.GetType(_Reader.ReadString(), True)
                    Dim info As New SerializationInfo(t, New FormatterConverter())
                    Dim count As Integer = _Reader.ReadInt32()
                    For i As Integer = 1 To count
                        Dim name As String = _Reader.ReadString()
                        Dim value As Object = ReadObject()
                        info.AddValue(name, value, If(value Is Nothing, GetType(Object), value.GetType()))
                    Next
                    Dim ctor As ConstructorInfo = t.GetConstructor(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, {GetType(SerializationInfo), GetType(StreamingContext)}, Nothing)
                    If ctor Is Nothing Then Throw New SerializationException("Pas de constructeur de désérialisation pour " & t.FullName)
                    Return ctor.Invoke({info, New StreamingContext(StreamingContextStates.Clone)})
                Case ObjectTag.Fields
                    Dim t As Type = Type.GetType(_Reader.ReadString(), True)
                    Dim fields As List(Of FieldInfo) = SerializationWriter.SerializedFields(t)
                    _Reader.ReadInt32()
                    Dim obj As Object = RuntimeHelpers.GetUninitializedObject(t)
                    For Each f As FieldInfo In fields
                        f.SetValue(obj, ReadObject())
                    Next
                    Return obj
            End Select
            Throw New SerializationException("Donnée inconnue dans le flux.")
        End Function

    End Class

End Namespace
