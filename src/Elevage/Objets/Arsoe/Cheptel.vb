Option Explicit On
Option Infer Off
Option Strict On

Imports GallaTor.FastSerializer
Imports Lordaren.Core.Data
Imports Lordaren.Facturation.Objets
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.Arsoe

    ''' <summary>
    ''' A herd, the third party that keeps it, as it stood over a period: its name may change from
    ''' one period to the next.
    ''' </summary>
    Public NotInheritable Class Cheptel
        Inherits Tiers

        ''' <summary>
        ''' Set by FillEntityFromDataRow or by deserialization. _StockN98Disponible is set by
        ''' neither, so it stays Nothing until StockN98Disponible first reads it.
        ''' </summary>
        Private _NumeroCheptel As IdentifiantCheptel
        Private _Denomination As String
        Private _StockN98Disponible As List(Of String)

        Friend Sub New(row As DataRow, rowPosition As Integer)
            MyBase.New(row, rowPosition)
        End Sub

        ''' <summary>
        ''' The herd as it stood at that date; Nothing when it did not exist then.
        ''' </summary>
        Public Shared Overloads Function Load(numero As IdentifiantCheptel, dateEtat As DateOnly) As Cheptel
            ' Keeps only a herd period that covers dateEtat, with both bounds included and an open
            ' end counting as still running. If several periods match, the one that began last
            ' wins. For example, a period from 1 Jan 2019 to 31 Dec 2020 and one from 1 Jan 2021
            ' with no end give the second for 15 Mar 2021 and the first for 31 Dec 2020.
            ArgumentNullException.ThrowIfNull(numero, NameOf(numero))
            Dim table As DataTable = New NewLordarenDataWorker().GetDataTable(Nothing, CommandType.Text,
                SelectTiers & "JOIN cheptel c ON c.id_tiers = t.id_tiers WHERE c.pays = @pays AND c.numero = @numero AND c.date_debut <= @date AND (c.date_fin IS NULL OR c.date_fin >= @date) ORDER BY c.date_debut DESC LIMIT 1",
                New SqlParameter("@pays", numero.Pays), New SqlParameter("@numero", numero.Numero), New SqlParameter("@date", dateEtat))
            ' No matching period gives Nothing, not an exception, so callers such as
            ' EditHistoElevage.LinkedCheptel must allow for it.
            Return If(table.Rows.Count = 0, Nothing, New Cheptel(table.Rows(0), 0))
        End Function

        Protected Overrides Sub FillEntityFromDataRow(row As DataRow, rowPosition As Integer)
            ' The base fills the third party's part first; the row must also hold the pays,
            ' numero_cheptel and denomination columns.
            MyBase.FillEntityFromDataRow(row, rowPosition)
            _NumeroCheptel = New IdentifiantCheptel(CStr(row("pays")), CStr(row("numero_cheptel")))
            _Denomination = CStr(row("denomination"))
        End Sub

        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            ' These writes must stay in the same order as the reads in
            ' InternalDeserializeOwnedData: base data, then the number, then the name. The N98
            ' stock is not written, so a deserialized herd reads it again on first use.
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteObject(_NumeroCheptel)
            writer.WriteOptimized(_Denomination)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            MyBase.InternalDeserializeOwnedData(reader, context)
            _NumeroCheptel = CType(reader.ReadObject(), IdentifiantCheptel)
            _Denomination = reader.ReadOptimizedString()
        End Sub

        Public ReadOnly Property NumeroCheptel As IdentifiantCheptel
            Get
                Return _NumeroCheptel
            End Get
        End Property

        Public ReadOnly Property Denomination As String
            Get
                Return _Denomination
            End Get
        End Property

        Public ReadOnly Property Commune As String
            Get
                ' Taken from the third party's address, so it is the commune as the base class
                ' filled it.
                Return Adresse.Commune
            End Get
        End Property

        ''' <summary>
        ''' The N98 tags the herd still has for its births, read on first use.
        ''' </summary>
        Public ReadOnly Property StockN98Disponible As IReadOnlyCollection(Of String)
            Get
                ' The first read queries stock_n98 for this herd and keeps the list. Later reads
                ' return that same list without a query, so tags added or used afterwards are not
                ' seen by this instance.
                If _StockN98Disponible Is Nothing Then
                    Dim table As DataTable = New NewLordarenDataWorker().GetDataTable(Nothing, CommandType.Text,
                        "SELECT numero_boucle FROM stock_n98 WHERE pays = @pays AND numero_cheptel = @numero",
                        New SqlParameter("@pays", _NumeroCheptel.Pays), New SqlParameter("@numero", _NumeroCheptel.Numero))
                    _StockN98Disponible = table.Rows.Cast(Of DataRow)().Select(Function(ligne) CStr(ligne(0))).ToList()
                End If
                Return _StockN98Disponible
            End Get
        End Property

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                ' The number as IdentifiantCheptel.ToString writes it, with country and number run
                ' together.
                Return _NumeroCheptel.ToString()
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Cheptel"
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The number of a herd: its country, then the number given there.
    ''' </summary>
    Public NotInheritable Class IdentifiantCheptel
        Implements IOwnedDataSerializable

        Private _Pays As String
        Private _Numero As String

        Public Sub New(pays As String, numero As String)
            _Pays = pays
            _Numero = numero
        End Sub

        Public ReadOnly Property Pays As String
            Get
                Return _Pays
            End Get
        End Property

        Public ReadOnly Property Numero As String
            Get
                Return _Numero
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' There is no separator: country "FR" with number "123" gives "FR123".
            Return _Pays & _Numero
        End Function

        Private Sub SerializeOwnedData(writer As SerializationWriter, context As Object) Implements IOwnedDataSerializable.SerializeOwnedData
            ' Country first, then number; DeserializeOwnedData reads them in the same order, so
            ' the two must change together.
            writer.WriteOptimized(_Pays)
            writer.WriteOptimized(_Numero)
        End Sub

        Private Sub DeserializeOwnedData(reader As SerializationReader, context As Object) Implements IOwnedDataSerializable.DeserializeOwnedData
            _Pays = reader.ReadOptimizedString()
            _Numero = reader.ReadOptimizedString()
        End Sub

    End Class

    ''' <summary>
    ''' The milk-recording protocols: who weighs (A the official agent, B the breeder, C both), with
    ''' T where the milkings are weighed in turn, and the number of weeks between visits.
    ''' </summary>
    Public Enum TypageProtocolePeseeCL
        ''' <summary>
        ''' TypeProtocolePeseeCLDictionary casts the type_contrat column to these numbers. It
        ''' returns Inconnu, 0, for a combination the table lacks.
        ''' </summary>
        Inconnu = 0
        A4 = 1
        AT4 = 2
        A6 = 3
        AT6 = 4
        B4 = 5
        BT4 = 6
        C4 = 7
        CT4 = 8
    End Enum

End Namespace
