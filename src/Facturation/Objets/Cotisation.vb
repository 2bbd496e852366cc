Option Explicit On
Option Infer Off
Option Strict On

Imports System.Globalization
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports Lordaren.Core.Data
Imports Microsoft.Data.SqlClient

Namespace Facturation.Objets

    ''' <summary>
    ''' The cotisation billed by an invoice: the herd's category and head count, the optional parts
    ''' and the movements notified on paper or electronically.
    ''' </summary>
    Public NotInheritable Class Cotisation
        Inherits DataEntity

        Private _Facture As Facture
        Private _Categorie As String
        Private _NombreBovins As Integer
        Private _NombrePagesLivreBovins As Integer
        Private _AvecPartFdsea As Boolean
        Private _AvecPartCaisseSolidarite As Boolean
        Private _AdherantNotificationElectronique As Boolean
        Private _DateEditionLivreBovin As Date
        Private _NombreMouvementPapier As Integer
        Private _NombreMouvementElectronique As Integer
        Private _NombreMouvementIgnore As Integer

        ''' <summary>
        ''' Private, so Load is the shown way to build a cotisation from its row.
        ''' </summary>
        Private Sub New(row As DataRow, rowPosition As Integer)
            MyBase.New(row, rowPosition)
        End Sub

        ''' <summary>
        ''' Looks the cotisation up by invoice id, not by its own id; if the query returns several
        ''' rows only the first is kept, and none raises ArgumentException.
        ''' </summary>
        Public Shared Function Load(idFacture As Integer) As Cotisation
            Dim table As DataTable = New NewLordarenDataWorker().GetDataTable(Nothing, CommandType.Text,
                "SELECT * FROM cotisation WHERE id_facture = @id", New SqlParameter("@id", idFacture))
            If table.Rows.Count = 0 Then
                Throw New ArgumentException("Aucune cotisation pour la facture " & idFacture & ".", NameOf(idFacture))
            End If
            Return New Cotisation(table.Rows(0), 0)
        End Function

        Protected Overrides Sub FillEntityFromDataRow(row As DataRow, rowPosition As Integer)
            ' Loads the whole invoice, with its third party, service, order and articles, each
            ' through its own query; an id_facture that matches no invoice raises from
            ' Facture.Load before the other fields are read.
            _Facture = Facture.Load(CInt(row("id_facture")))
            _Categorie = CStr(row("categorie"))
            _NombreBovins = CInt(row("nombre_bovins"))
            _NombrePagesLivreBovins = CInt(row("nombre_pages_livre"))
            _AvecPartFdsea = CBool(row("part_fdsea"))
            _AvecPartCaisseSolidarite = CBool(row("part_caisse_solidarite"))
            _AdherantNotificationElectronique = CBool(row("notification_electronique"))
            ' A null date leaves the field at the default Date value, so callers can tell a book
            ' that was never printed only by comparing with Date.MinValue.
            If Not row.IsNull("date_edition_livre") Then
                _DateEditionLivreBovin = Convert.ToDateTime(row("date_edition_livre"), CultureInfo.InvariantCulture)
            End If
            _NombreMouvementPapier = CInt(row("mouvements_papier"))
            _NombreMouvementElectronique = CInt(row("mouvements_electronique"))
            _NombreMouvementIgnore = CInt(row("mouvements_ignores"))
        End Sub

        ''' <summary>
        ''' The days given to pay a reminder of that rank; a rank the table does not hold keeps the
        ''' 21 days of the years before 2012.
        ''' </summary>
        Public Shared Function DonneDelaiPaiementRappel(rang As Byte) As Integer
            ' The byte rank is widened to Integer for the parameter.
            Dim table As DataTable = New NewLordarenDataWorker().GetDataTable(Nothing, CommandType.Text,
                "SELECT nombre_jours FROM delai_paiement_rappel WHERE rang = @rang", New SqlParameter("@rang", CInt(rang)))
            ' A rank with no row in delai_paiement_rappel gives 21 days, otherwise the first row's
            ' nombre_jours; for example, rank 3 with no row returns 21.
            Return If(table.Rows.Count = 0, 21, CInt(table.Rows(0)(0)))
        End Function

        Public ReadOnly Property Facture As Facture
            Get
                Return _Facture
            End Get
        End Property

        Public ReadOnly Property Categorie As String
            Get
                Return _Categorie
            End Get
        End Property

        Public ReadOnly Property NombreBovins As Integer
            Get
                Return _NombreBovins
            End Get
        End Property

        Public ReadOnly Property NombrePagesLivreBovins As Integer
            Get
                Return _NombrePagesLivreBovins
            End Get
        End Property

        Public ReadOnly Property AvecPartFdsea As Boolean
            Get
                Return _AvecPartFdsea
            End Get
        End Property

        Public ReadOnly Property AvecPartCaisseSolidarite As Boolean
            Get
                Return _AvecPartCaisseSolidarite
            End Get
        End Property

        Public ReadOnly Property AdherantNotificationElectronique As Boolean
            Get
                Return _AdherantNotificationElectronique
            End Get
        End Property

        Public ReadOnly Property DateEditionLivreBovin As Date
            Get
                Return _DateEditionLivreBovin
            End Get
        End Property

        Public ReadOnly Property NombreMouvementPapier As Integer
            Get
                Return _NombreMouvementPapier
            End Get
        End Property

        Public ReadOnly Property NombreMouvementElectronique As Integer
            Get
                Return _NombreMouvementElectronique
            End Get
        End Property

        ''' <summary>
        ''' Purchases of animals from abroad, left out of the rates.
        ''' </summary>
        Public ReadOnly Property NombreMouvementIgnore As Integer
            Get
                Return _NombreMouvementIgnore
            End Get
        End Property

        ''' <summary>
        ''' The share of the movements notified on paper, as a fraction.
        ''' </summary>
        Public ReadOnly Property TauxMouvementPapier As Decimal
            Get
                ' Paper share of the movements counted by Taux; ignored movements take no part in
                ' it.
                Return Taux(_NombreMouvementPapier)
            End Get
        End Property

        Public ReadOnly Property TauxMouvementElectronique As Decimal
            Get
                Return Taux(_NombreMouvementElectronique)
            End Get
        End Property

        ''' <summary>
        ''' Divides by paper plus electronic movements only, so ignored ones are in neither the
        ''' count nor the total, and a total of zero returns 0 instead of raising; for example, 30
        ''' paper, 70 electronic and 10 ignored give 0.30 for paper and 0.70 for electronic.
        ''' </summary>
        Private Function Taux(nombre As Integer) As Decimal
            Dim total As Integer = _NombreMouvementPapier + _NombreMouvementElectronique
            ' CDec on the numerator keeps the division in Decimal, so the result is never rounded
            ' through Double.
            Return If(total = 0, 0D, CDec(nombre) / total)
        End Function

        Public ReadOnly Property LibelleTauxMouvementPapier As String
            Get
                ' Formats the paper fraction with two decimals through the GallaTor
                ' ToPourcentString extension.
                Return TauxMouvementPapier.ToPourcentString(2)
            End Get
        End Property

        Public ReadOnly Property LibelleTauxMouvementElectronique As String
            Get
                Return TauxMouvementElectronique.ToPourcentString(2)
            End Get
        End Property

        ''' <summary>
        ''' Sums the invoice's articles each time it is read, independently of Facture.Net; with a
        ''' 100 mandatory article and a 20 optional one this gives 120, and the two properties below
        ''' give 100 and 20, always adding up to this total.
        ''' </summary>
        Public ReadOnly Property TotalTtc As Decimal
            Get
                Return _Facture.Articles.Sum(Function(article) article.MontantTtc)
            End Get
        End Property

        Public ReadOnly Property TotalTtcSansFacultatif As Decimal
            Get
                Return _Facture.Articles.Where(Function(article) Not article.Facultatif).Sum(Function(article) article.MontantTtc)
            End Get
        End Property

        Public ReadOnly Property TotalTtcFacultatifSeul As Decimal
            Get
                Return _Facture.Articles.Where(Function(article) article.Facultatif).Sum(Function(article) article.MontantTtc)
            End Get
        End Property

        ''' <summary>
        ''' The invoice id, so a cotisation and its invoice share this string and are told apart
        ''' only by TypeEntiteMetier.
        ''' </summary>
        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return _Facture.IdFacture.ToString()
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Cotisation"
            End Get
        End Property

    End Class

End Namespace
