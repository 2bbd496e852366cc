' Stand-in for the GallaTor framework (the maker's, not to be had): the data entities, filled from a
' row of the database, and their collections.
Imports System.Collections.ObjectModel
Imports System.Reflection
Imports System.Runtime.Serialization
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.FastSerializer

Namespace Objets.Core

    Public Interface ICopyable(Of T)
        Function Copy() As T
    End Interface

    Public Enum SortType
        StringLikeDate
    End Enum

    <AttributeUsage(AttributeTargets.Property)>
    Public NotInheritable Class SortTypeAttribute
        Inherits Attribute

        Public Sub New(sortType As SortType)
            Me.SortType = sortType
        End Sub

        Public ReadOnly Property SortType As SortType

    End Class

    ''' <summary>
    ''' An entity of the database. Its owned data, written by InternalSerializeOwnedData and read back
    ''' by InternalDeserializeOwnedData, is what a serialization or a copy carries.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class DataEntity
        Implements ISerializable, IOwnedDataSerializable

        Private Const DonneesPropres As String = "OwnedData"

        Private _RowPosition As Integer

        Protected Sub New(row As DataRow, rowPosition As Integer)
            _RowPosition = rowPosition
            FillEntityFromDataRow(row, rowPosition)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            ArgumentNullException.ThrowIfNull(info, NameOf(info))
            InternalDeserializeOwnedData(New SerializationReader(DirectCast(info.GetValue(DonneesPropres, GetType(Byte())), Byte())), context)
        End Sub

        Public Overridable Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            ArgumentNullException.ThrowIfNull(info, NameOf(info))
            Dim writer As New SerializationWriter()
            InternalSerializeOwnedData(writer, context)
            info.AddValue(DonneesPropres, writer.ToArray())
        End Sub

        Protected Overridable Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            writer.WriteOptimized(_RowPosition)
        End Sub

        Protected Overridable Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            _RowPosition = reader.ReadOptimizedInt32()
        End Sub

        Private Sub SerializeOwnedData(writer As SerializationWriter, context As Object) Implements IOwnedDataSerializable.SerializeOwnedData
            InternalSerializeOwnedData(writer, context)
        End Sub

        Private Sub DeserializeOwnedData(reader As SerializationReader, context As Object) Implements IOwnedDataSerializable.DeserializeOwnedData
            InternalDeserializeOwnedData(reader, context)
        End Sub

        ''' <summary>
        ''' A separate entity holding the same owned data.
        ''' </summary>
        Protected Function CopyCore() As DataEntity
            Dim writer As New SerializationWriter()
            writer.WriteObject(Me)
            Return DirectCast(New SerializationReader(writer.ToArray()).ReadObject(), DataEntity)
        End Function

        Protected MustOverride Sub FillEntityFromDataRow(row As DataRow, rowPosition As Integer)

        ''' <summary>
        ''' The row an entity is reloaded from; an entity that has none says so.
        ''' </summary>
        Protected Overridable ReadOnly Property ReloadDataRow As DataRow
            Get
                ThrowNoReloadSupportException()
                Return Nothing
            End Get
        End Property

        Protected Sub ThrowNoReloadSupportException()
            Throw New NotSupportedException(String.Format(CultureInfo.CurrentCulture, "{0} ne peut pas être rechargé depuis la base.", TypeEntiteMetier))
        End Sub

        Public MustOverride ReadOnly Property IdentiteEntiteMetier As String

        Public MustOverride ReadOnly Property TypeEntiteMetier As String

        Public Overrides Function ToString() As String
            Return TypeEntiteMetier & " " & IdentiteEntiteMetier
        End Function

    End Class

    <Serializable()>
    Public Class BaseDataEntityCollection(Of T As DataEntity)
        Inherits Collection(Of T)
        Implements ISerializable

        Private Const Elements As String = "Items"

        ''' <summary>
        ''' Raised for each entity that Fill builds.
        ''' </summary>
        Public Event DataProcessing As EventHandler(Of DataProcessingEventArgs)

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            ArgumentNullException.ThrowIfNull(info, NameOf(info))
            Dim reader As New SerializationReader(DirectCast(info.GetValue(Elements, GetType(Byte())), Byte()))
            For i As Integer = 1 To reader.ReadOptimizedInt32()
                Add(DirectCast(reader.ReadObject(), T))
            Next
        End Sub

        Public Overridable Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            ArgumentNullException.ThrowIfNull(info, NameOf(info))
            Dim writer As New SerializationWriter()
            writer.WriteOptimized(Count)
            For Each item As T In Me
                writer.WriteObject(item)
            Next
            info.AddValue(Elements, writer.ToArray())
        End Sub

        Protected Sub InitializeCollection(items As IEnumerable(Of T))
            Clear()
            For Each item As T In items
                Add(item)
            Next
        End Sub

        ''' <summary>
        ''' Builds an entity from each row, through its (DataRow, Integer) constructor.
        ''' </summary>
        Public Sub Fill(clearBefore As Boolean, table As DataTable)
            ArgumentNullException.ThrowIfNull(table, NameOf(table))
            If clearBefore Then
                Clear()
            End If
            For position As Integer = 0 To table.Rows.Count - 1
                Add(DirectCast(Activator.CreateInstance(GetType(T), BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DoNotWrapExceptions, Nothing, New Object() {table.Rows(position), position}, Nothing), T))
                RaiseEvent DataProcessing(Me, New DataProcessingEventArgs(position + 1))
            Next
        End Sub

        ''' <summary>
        ''' The handler hears the entities the collection builds; the worker tells it the rows it reads
        ''' through the handler given to GetDataTable.
        ''' </summary>
        Public Shared Sub ConnectDataProcessingEvents(collection As BaseDataEntityCollection(Of T), worker As SqlServerDataWorker, handler As EventHandler(Of DataProcessingEventArgs))
            If collection IsNot Nothing AndAlso handler IsNot Nothing Then
                AddHandler collection.DataProcessing, handler
            End If
        End Sub

        Public Shared Sub DisconnectDataProcessingEvents(collection As BaseDataEntityCollection(Of T), worker As SqlServerDataWorker, handler As EventHandler(Of DataProcessingEventArgs))
            If collection IsNot Nothing AndAlso handler IsNot Nothing Then
                RemoveHandler collection.DataProcessing, handler
            End If
        End Sub

    End Class

End Namespace

Namespace Data

    ''' <summary>
    ''' How far a data processing has gone: the rows read, or the entities built, so far.
    ''' </summary>
    Public NotInheritable Class DataProcessingEventArgs
        Inherits EventArgs

        Public Sub New(position As Integer)
            Me.Position = position
        End Sub

        Public ReadOnly Property Position As Integer

    End Class

End Namespace
