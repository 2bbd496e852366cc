Option Explicit On
Option Infer Off
Option Strict On

Imports System.Globalization
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports Lordaren.Core.Data
Imports Lordaren.Facturation.Editions
Imports Lordaren.Facturation.Editions.GroupeDocuments.DalteRio
Imports Microsoft.Data.SqlClient

Namespace Facturation.Objets

    ''' <summary>
    ''' An invoice of a third party for a service, with its articles and the payments made on it.
    ''' </summary>
    Public NotInheritable Class Facture
        Inherits DataEntity

        Private _IdFacture As Integer
        Private _NumeroOrdre As Integer
        Private _Annee As Annee
        Private _SecteurCL As String
        Private _Net As Montant
        Private _Paiements As Decimal
        Private _DateCreation As Date
        Private _DateLimitePaiement As Date
        Private _EstFacture As Boolean
        Private _HasTitre As Boolean
        Private _Tiers As Tiers
        Private _Prestation As Prestation
        Private _Commande As Commande
        Private _Articles As BaseDataEntityCollection(Of Article)

        ''' <summary>
        ''' Private, so Load is the shown way to build an invoice from its row.
        ''' </summary>
        Private Sub New(row As DataRow, rowPosition As Integer)
            MyBase.New(row, rowPosition)
        End Sub

        ''' <summary>
        ''' The subquery totals the invoice's payments into a paiements column read by
        ''' FillEntityFromDataRow, so payments are fixed at load time and later payments need a new
        ''' Load.
        ''' </summary>
        Public Shared Function Load(idFacture As Integer) As Facture
            Dim table As DataTable = New NewLordarenDataWorker().GetDataTable(Nothing, CommandType.Text,
                "SELECT f.*, (SELECT TOTAL(p.montant) FROM paiement p WHERE p.id_facture = f.id_facture) AS paiements FROM facture f WHERE f.id_facture = @id",
                New SqlParameter("@id", idFacture))
            ' An id with no row raises ArgumentException instead of returning Nothing.
            If table.Rows.Count = 0 Then
                Throw New ArgumentException("Aucune facture n'a l'identifiant " & idFacture & ".", NameOf(idFacture))
            End If
            Return New Facture(table.Rows(0), 0)
        End Function

        Protected Overrides Sub FillEntityFromDataRow(row As DataRow, rowPosition As Integer)
            _IdFacture = CInt(row("id_facture"))
            _NumeroOrdre = CInt(row("numero_ordre"))
            _Annee = New Annee(CInt(row("annee")))
            ' ToString rather than CStr, so a null secteur_cl becomes an empty string instead of
            ' raising.
            _SecteurCL = row("secteur_cl").ToString()
            ' Net starts as the stored net_ttc, which may differ from the sum of the articles
            ' until RecalculTotaux runs.
            _Net = New Montant(CDec(row("net_ttc")))
            _Paiements = CDec(row("paiements"))
            _DateCreation = Convert.ToDateTime(row("date_creation"), CultureInfo.InvariantCulture)
            _DateLimitePaiement = Convert.ToDateTime(row("date_limite"), CultureInfo.InvariantCulture)
            _EstFacture = CBool(row("est_facture"))
            ' Only whether numero_titre is null is kept; the titre number itself is not read.
            _HasTitre = Not row.IsNull("numero_titre")
            ' Each load issues further queries, one per linked object, for the third party, the
            ' service, the order and the articles, with nothing shared between two invoices of the
            ' same third party.
            _Tiers = Tiers.Load(CInt(row("id_tiers")))
            ' A null id_prestation leaves Prestation as Nothing; callers that read
            ' Prestation.CodeCategorie, as the direct-debit notice mailings do, need an invoice
            ' that has a service.
            If Not row.IsNull("id_prestation") Then
                _Prestation = Prestation.Load(CInt(row("id_prestation")))
            End If
            ' A non-null id_commande that matches no order makes Commande.Load raise, so the whole
            ' invoice fails to load.
            If Not row.IsNull("id_commande") Then
                _Commande = Commande.Load(CInt(row("id_commande")))
            End If
            ' Articles come back ordered by id_article.
            _Articles = Article.LoadFacture(_IdFacture)
        End Sub

        Public ReadOnly Property IdFacture As Integer
            Get
                Return _IdFacture
            End Get
        End Property

        Public ReadOnly Property Tiers As Tiers
            Get
                Return _Tiers
            End Get
        End Property

        Public ReadOnly Property NumeroOrdre As Integer
            Get
                Return _NumeroOrdre
            End Get
        End Property

        Public ReadOnly Property Annee As Annee
            Get
                Return _Annee
            End Get
        End Property

        Public ReadOnly Property CodeAnnee As String
            Get
                Return _Annee.Notation2Chiffres
            End Get
        End Property

        Public ReadOnly Property LibelleNumeroOrdreComplet As String
            Get
                ' Joins the two-digit year code, a dash and the order number written through
                ' ToNumberFixedString with a width of 4.
                Return CodeAnnee & "-" & _NumeroOrdre.ToNumberFixedString(4)
            End Get
        End Property

        Public ReadOnly Property SecteurCL As String
            Get
                Return _SecteurCL
            End Get
        End Property

        Public ReadOnly Property Destinataire1 As String
            Get
                Return _Tiers.Destinataire1
            End Get
        End Property

        Public ReadOnly Property AdresseSeuleFormatted As IEnumerable(Of String)
            Get
                Return _Tiers.AdresseSeuleFormatted
            End Get
        End Property

        Public ReadOnly Property CodePostalCommune As String
            Get
                Return _Tiers.CodePostalCommune
            End Get
        End Property

        ''' <summary>
        ''' The total as it was stored, until RecalculTotaux sums the articles.
        ''' </summary>
        Public ReadOnly Property Net As Montant
            Get
                Return _Net
            End Get
        End Property

        ''' <summary>
        ''' Replaces the stored net with the sum of the articles' TTC amounts, optional ones
        ''' included; payments are left as loaded.
        ''' </summary>
        Public Sub RecalculTotaux()
            _Net = New Montant(_Articles.Sum(Function(article) article.MontantTtc))
        End Sub

        Public ReadOnly Property RestePayer As Decimal
            Get
                ' Can go negative when the payments exceed the net; for example, a stored net of
                ' 120 with 30 paid gives 90, and after RecalculTotaux with articles summing to 100
                ' it gives 70.
                Return _Net.Ttc - _Paiements
            End Get
        End Property

        Public ReadOnly Property DateCreation As Date
            Get
                Return _DateCreation
            End Get
        End Property

        Public ReadOnly Property DateLimitePaiement As Date
            Get
                Return _DateLimitePaiement
            End Get
        End Property

        Public ReadOnly Property EstFacture As Boolean
            Get
                Return _EstFacture
            End Get
        End Property

        Public ReadOnly Property HasTitre As Boolean
            Get
                Return _HasTitre
            End Get
        End Property

        Public ReadOnly Property Prestation As Prestation
            Get
                Return _Prestation
            End Get
        End Property

        ''' <summary>
        ''' Nothing for an invoice made without an order.
        ''' </summary>
        Public ReadOnly Property Commande As Commande
            Get
                Return _Commande
            End Get
        End Property

        Public ReadOnly Property Articles As IEnumerable(Of Article)
            Get
                Return _Articles
            End Get
        End Property

        ''' <summary>
        ''' The history of the cotisation call of this invoice; Nothing before it is sent.
        ''' </summary>
        Public ReadOnly Property EditionAppelCotisation As EditHistoFact
            Get
                ' Queries the history each time it is read, so repeated reads cost a query each
                ' and always reflect the latest entry.
                Return EditHistoFact.LoadDernier(EditHistoFact.AppelCotisation, Me)
            End Get
        End Property

        ''' <summary>
        ''' The history of the letter returning a cheque for this invoice; Nothing before it is sent.
        ''' </summary>
        Public ReadOnly Property EditionLettreAnomalie As EditHistoFact
            Get
                ' NameOf ties the lookup to the group class name, the same name the mailing
                ' records as its history type, so renaming GrpCourrierRenvoiCheque keeps both in
                ' step.
                Return EditHistoFact.LoadDernier(NameOf(GrpCourrierRenvoiCheque), Me)
            End Get
        End Property

        Public ReadOnly Property HasEditionCopieTitre As Boolean
            Get
                ' True as soon as any history entry of type GrpDetailTitre exists for this
                ' invoice; like the properties above, it runs a query on each read.
                Return EditHistoFact.LoadDernier(NameOf(GrpDetailTitre), Me) IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' With TypeEntiteMetier "Facture" this is the duplicate key of the mailings, so the same
        ''' invoice loaded twice is added only once.
        ''' </summary>
        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return _IdFacture.ToString()
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Facture"
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Holds only a TTC amount, set once in the constructor; RecalculTotaux swaps in a new instance
    ''' instead of changing this one.
    ''' </summary>
    Public NotInheritable Class Montant

        Public Sub New(ttc As Decimal)
            Me.Ttc = ttc
        End Sub

        Public ReadOnly Property Ttc As Decimal

    End Class

    ''' <summary>
    ''' A line of an invoice, at the tariff of its reference; an optional one may be left unpaid.
    ''' </summary>
    Public NotInheritable Class Article
        Inherits DataEntity

        Private _IdArticle As Integer
        Private _TarifArticle As TarifArticle
        Private _MontantTtc As Decimal
        Private _Facultatif As Boolean

        Private Sub New(row As DataRow, rowPosition As Integer)
            MyBase.New(row, rowPosition)
        End Sub

        ''' <summary>
        ''' Builds the collection from every article row of the invoice, ordered by id_article; an
        ''' invoice without articles gives an empty collection, and its totals then sum to 0.
        ''' </summary>
        Friend Shared Function LoadFacture(idFacture As Integer) As BaseDataEntityCollection(Of Article)
            Dim articles As New BaseDataEntityCollection(Of Article)()
            articles.Fill(True, New NewLordarenDataWorker().GetDataTable(Nothing, CommandType.Text,
                "SELECT id_article, code_reference, montant_ttc, facultatif FROM article WHERE id_facture = @id ORDER BY id_article", New SqlParameter("@id", idFacture)))
            Return articles
        End Function

        Protected Overrides Sub FillEntityFromDataRow(row As DataRow, rowPosition As Integer)
            _IdArticle = CInt(row("id_article"))
            ' Only the reference code is kept; no tariff is looked up here.
            _TarifArticle = New TarifArticle(CStr(row("code_reference")))
            _MontantTtc = CDec(row("montant_ttc"))
            ' CBool on a null facultatif would throw, so every article row needs that flag.
            _Facultatif = CBool(row("facultatif"))
        End Sub

        Public ReadOnly Property TarifArticle As TarifArticle
            Get
                Return _TarifArticle
            End Get
        End Property

        Public ReadOnly Property MontantTtc As Decimal
            Get
                Return _MontantTtc
            End Get
        End Property

        Public ReadOnly Property Facultatif As Boolean
            Get
                Return _Facultatif
            End Get
        End Property

        ''' <summary>
        ''' The article id as text, unique only together with TypeEntiteMetier "Article".
        ''' </summary>
        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return _IdArticle.ToString()
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Article"
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Wraps the reference code of an article, set once when the article row is read.
    ''' </summary>
    Public NotInheritable Class TarifArticle

        Public Sub New(codeReference As String)
            Me.CodeReference = codeReference
        End Sub

        Public ReadOnly Property CodeReference As String

    End Class

End Namespace
