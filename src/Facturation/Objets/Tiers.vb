Option Explicit On
Option Infer Off
Option Strict On

Imports GallaTor.Domain.Entities
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports Lordaren.Core.Data
Imports Lordaren.Elevage.Objets.Arsoe
Imports Microsoft.Data.SqlClient

Namespace Facturation.Objets

    ''' <summary>
    ''' A third party of the billing, with its address and, where it has one, a separate mailing
    ''' address. A herd is a third party too: it is loaded as a Cheptel.
    ''' </summary>
    Public Class Tiers
        Inherits DataEntity
        Implements IAdresse

        ''' <summary>
        ''' The columns of a third party, its mailing address (a) and its herd (c).
        ''' </summary>
        Friend Const SelectTiers As String = "SELECT t.numero, t.destinataire, t.adresse1, t.adresse2, t.code_postal, t.commune, " &
            "a.destinataire AS courrier_destinataire, a.adresse1 AS courrier_adresse1, a.adresse2 AS courrier_adresse2, a.code_postal AS courrier_code_postal, a.commune AS courrier_commune, " &
            "c.pays, c.numero AS numero_cheptel, c.denomination FROM tiers t LEFT JOIN adresse_courrier a ON a.id_tiers = t.id_tiers "

        ''' <summary>
        ''' The number is the third party's identity and its formatted number.
        ''' </summary>
        Private _Numero As String
        ''' <summary>
        ''' Always set from the third party's own columns.
        ''' </summary>
        Private _Adresse As Adresse
        ''' <summary>
        ''' Stays Nothing when the third party has no mailing address row.
        ''' </summary>
        Private _AdresseCourrier As Adresse

        ''' <summary>
        ''' Friend so that Load can also build a Cheptel, which the If in Load returns as a Tiers,
        ''' from the same row.
        ''' </summary>
        Friend Sub New(row As DataRow, rowPosition As Integer)
            MyBase.New(row, rowPosition)
        End Sub

        ''' <summary>
        ''' The third party, as a Cheptel where it keeps a herd (its latest).
        ''' </summary>
        Public Shared Function Load(idTiers As Integer) As Tiers
            ' SelectTiers names columns of alias c, so every query built on it must join something
            ' as c; here the subquery keeps only the herd with the latest date_debut. If several
            ' mailing address rows joined, only the first row would be read.
            Dim table As DataTable = New NewLordarenDataWorker().GetDataTable(Nothing, CommandType.Text,
                SelectTiers & "LEFT JOIN cheptel c ON c.id_cheptel = (SELECT id_cheptel FROM cheptel WHERE id_tiers = t.id_tiers ORDER BY date_debut DESC LIMIT 1) WHERE t.id_tiers = @id",
                New SqlParameter("@id", idTiers))
            ' An unknown identifier throws instead of returning Nothing.
            If table.Rows.Count = 0 Then
                Throw New ArgumentException("Aucun tiers n'a l'identifiant " & idTiers & ".", NameOf(idTiers))
            End If
            ' A NULL numero_cheptel means no herd joined, giving a plain Tiers; any herd makes it
            ' a Cheptel.
            Return If(table.Rows(0).IsNull("numero_cheptel"), New Tiers(table.Rows(0), 0), New Cheptel(table.Rows(0), 0))
        End Function

        Protected Overrides Sub FillEntityFromDataRow(row As DataRow, rowPosition As Integer)
            _Numero = CStr(row("numero"))
            ' The empty prefix reads the third party's own columns (destinataire, adresse1, …).
            _Adresse = New Adresse(row, "")
            ' The LEFT JOIN leaves courrier_destinataire NULL when there is no mailing address;
            ' only that column is tested, so a mailing row with no addressee also counts as
            ' absent.
            If Not row.IsNull("courrier_destinataire") Then
                ' The "courrier_" prefix matches the aliases given in SelectTiers.
                _AdresseCourrier = New Adresse(row, "courrier_")
            End If
        End Sub

        ''' <summary>
        ''' The base data is written first, then number, address and mailing address;
        ''' InternalDeserializeOwnedData must read in exactly this order.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteOptimized(_Numero)
            writer.WriteObject(_Adresse)
            writer.WriteObject(_AdresseCourrier)
        End Sub

        ''' <summary>
        ''' Reads back in the order InternalSerializeOwnedData wrote.
        ''' </summary>
        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            MyBase.InternalDeserializeOwnedData(reader, context)
            _Numero = reader.ReadOptimizedString()
            _Adresse = CType(reader.ReadObject(), Adresse)
            _AdresseCourrier = CType(reader.ReadObject(), Adresse)
        End Sub

        Public ReadOnly Property FormattedNumeroTiers As String
            Get
                Return _Numero
            End Get
        End Property

        ''' <summary>
        ''' Protected: outside code reaches the own address only through the IAdresse members below.
        ''' </summary>
        Protected ReadOnly Property Adresse As Adresse
            Get
                Return _Adresse
            End Get
        End Property

        ''' <summary>
        ''' Nothing when the mail goes to the third party's own address.
        ''' </summary>
        Public ReadOnly Property AdresseCourrier As IAdresse
            Get
                Return _AdresseCourrier
            End Get
        End Property

        ''' <summary>
        ''' The IAdresse members always give the own address, never the mailing address, even when
        ''' one exists.
        ''' </summary>
        Public ReadOnly Property Destinataire1 As String Implements IAdresse.Destinataire1
            Get
                Return _Adresse.Destinataire1
            End Get
        End Property

        Public ReadOnly Property AdresseSeuleFormatted As IEnumerable(Of String) Implements IAdresse.AdresseSeuleFormatted
            Get
                Return _Adresse.AdresseSeuleFormatted
            End Get
        End Property

        Public ReadOnly Property CodePostalCommune As String Implements IAdresse.CodePostalCommune
            Get
                Return _Adresse.CodePostalCommune
            End Get
        End Property

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                ' The identity is the third party's number, the same text as FormattedNumeroTiers.
                Return _Numero
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Tiers"
            End Get
        End Property

    End Class

    ''' <summary>
    ''' An address read from the columns of a row that share a prefix.
    ''' </summary>
    Public NotInheritable Class Adresse
        Implements IAdresse, IOwnedDataSerializable

        Private _Destinataire As String
        Private _Adresse1 As String
        Private _Adresse2 As String
        Private _CodePostal As String
        Private _Commune As String

        ''' <summary>
        ''' Addressee, postal code and town use CStr, which throws on DBNull, so they are required;
        ''' the two street lines use ToString, which turns DBNull into an empty string.
        ''' </summary>
        Friend Sub New(row As DataRow, prefixe As String)
            _Destinataire = CStr(row(prefixe & "destinataire"))
            _Adresse1 = row(prefixe & "adresse1").ToString()
            _Adresse2 = row(prefixe & "adresse2").ToString()
            _CodePostal = CStr(row(prefixe & "code_postal"))
            _Commune = CStr(row(prefixe & "commune"))
        End Sub

        Public ReadOnly Property Commune As String
            Get
                Return _Commune
            End Get
        End Property

        Public ReadOnly Property Destinataire1 As String Implements IAdresse.Destinataire1
            Get
                Return _Destinataire
            End Get
        End Property

        Public ReadOnly Property AdresseSeuleFormatted As IEnumerable(Of String) Implements IAdresse.AdresseSeuleFormatted
            Get
                ' Empty lines are dropped: with "1 rue Haute" and an empty second line, one line
                ' is yielded. The filter runs again on each enumeration.
                Return {_Adresse1, _Adresse2}.Where(Function(ligne) Not String.IsNullOrEmpty(ligne))
            End Get
        End Property

        Public ReadOnly Property CodePostalCommune As String Implements IAdresse.CodePostalCommune
            Get
                ' Postal code and town are joined by one space, as in "67000 Strasbourg".
                Return _CodePostal & " " & _Commune
            End Get
        End Property

        ''' <summary>
        ''' Writes the five fields in the order DeserializeOwnedData reads them.
        ''' </summary>
        Private Sub SerializeOwnedData(writer As SerializationWriter, context As Object) Implements IOwnedDataSerializable.SerializeOwnedData
            writer.WriteOptimized(_Destinataire)
            writer.WriteOptimized(_Adresse1)
            writer.WriteOptimized(_Adresse2)
            writer.WriteOptimized(_CodePostal)
            writer.WriteOptimized(_Commune)
        End Sub

        ''' <summary>
        ''' Must stay in step with SerializeOwnedData, field for field.
        ''' </summary>
        Private Sub DeserializeOwnedData(reader As SerializationReader, context As Object) Implements IOwnedDataSerializable.DeserializeOwnedData
            _Destinataire = reader.ReadOptimizedString()
            _Adresse1 = reader.ReadOptimizedString()
            _Adresse2 = reader.ReadOptimizedString()
            _CodePostal = reader.ReadOptimizedString()
            _Commune = reader.ReadOptimizedString()
        End Sub

    End Class

End Namespace
