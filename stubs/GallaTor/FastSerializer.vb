' Stand-in for the GallaTor framework (the maker's, not to be had): the fast serializer. Strings and
' objects may be Nothing; an object is written as its type and its owned data.
Imports System.Runtime.CompilerServices
Imports System.Text

Namespace FastSerializer

    Public Interface IOwnedDataSerializable
        Sub SerializeOwnedData(writer As SerializationWriter, context As Object)
        Sub DeserializeOwnedData(reader As SerializationReader, context As Object)
    End Interface

    Public NotInheritable Class SerializationWriter

        Private ReadOnly _Flux As New MemoryStream()
        Private ReadOnly _Writer As BinaryWriter

        Public Sub New()
            _Writer = New BinaryWriter(_Flux, Encoding.UTF8)
        End Sub

        Public Sub WriteOptimized(value As Integer)
            _Writer.Write7BitEncodedInt(value)
        End Sub

        Public Sub WriteOptimized(value As String)
            _Writer.Write(value IsNot Nothing)
            If value IsNot Nothing Then
                _Writer.Write(value)
            End If
        End Sub

        Public Sub WriteOptimized(value As DateOnly)
            _Writer.Write7BitEncodedInt(value.DayNumber)
        End Sub

        Public Sub Write(value As Boolean)
            _Writer.Write(value)
        End Sub

        Public Sub WriteObject(value As Object)
            If value Is Nothing Then
                WriteOptimized(CType(Nothing, String))
                Return
            End If
            Dim donnees As IOwnedDataSerializable = TryCast(value, IOwnedDataSerializable)
            If donnees Is Nothing Then
                Throw New ArgumentException(value.GetType().FullName & " n'a pas de données propres à écrire.", NameOf(value))
            End If
            WriteOptimized(value.GetType().AssemblyQualifiedName)
            donnees.SerializeOwnedData(Me, Nothing)
        End Sub

        Public Function ToArray() As Byte()
            _Writer.Flush()
            Return _Flux.ToArray()
        End Function

    End Class

    Public NotInheritable Class SerializationReader

        Private ReadOnly _Reader As BinaryReader

        Public Sub New(data As Byte())
            _Reader = New BinaryReader(New MemoryStream(data), Encoding.UTF8)
        End Sub

        Public Function ReadOptimizedInt32() As Integer
            Return _Reader.Read7BitEncodedInt()
        End Function

        Public Function ReadOptimizedString() As String
            Return If(_Reader.ReadBoolean(), _Reader.ReadString(), Nothing)
        End Function

        Public Function ReadOptimizedDateOnly() As DateOnly
            Return DateOnly.FromDayNumber(_Reader.Read7BitEncodedInt())
        End Function

        Public Function ReadBoolean() As Boolean
            Return _Reader.ReadBoolean()
        End Function

        ''' <summary>
        ''' Builds the object of the type written, without its constructor, from its owned data.
        ''' </summary>
        Public Function ReadObject() As Object
            Dim nomType As String = ReadOptimizedString()
            If nomType Is Nothing Then
                Return Nothing
            End If
            Dim valeur As Object = RuntimeHelpers.GetUninitializedObject(Type.GetType(nomType, True))
            DirectCast(valeur, IOwnedDataSerializable).DeserializeOwnedData(Me, Nothing)
            Return valeur
        End Function

    End Class

End Namespace
