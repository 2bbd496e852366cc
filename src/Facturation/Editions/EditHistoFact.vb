Option Explicit On
Option Infer Off
Option Strict On

Imports System.Globalization
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports Lordaren.Core.Data
Imports Lordaren.Facturation.Objets
Imports Microsoft.Data.SqlClient

Namespace Facturation.Editions

    ''' <summary>
    ''' The history of a mailing for an invoice or an order: its sendings, and the response once it
    ''' is recorded.
    ''' </summary>
    Public NotInheritable Class EditHistoFact
        Inherits BaseEditHisto

        ''' <summary>
        ''' The mailing type of the cotisation calls.
        ''' </summary>
        Public Const AppelCotisation As String = "AppelCotisation"

        ''' <summary>
        ''' The invoice and order ids stay Nothing when their column is null; an entry may point at
        ''' either one.
        ''' </summary>
        Private _IdEdition As Integer
        Private _IdFacture As Integer?
        Private _IdCommande As Integer?
        Private _CodeReponse As String
        ''' <summary>
        ''' The sendings are loaded with the entry, in rank order. _LinkedFacture is filled on first
        ''' demand or by LoadDernier.
        ''' </summary>
        Private _Suivis As EditHistoSuiviFactCollection
        Private _LinkedFacture As Facture

        Private Sub New(row As DataRow, rowPosition As Integer)
            MyBase.New(row, rowPosition)
        End Sub

        ''' <summary>
        ''' The entries of the history that the condition keeps (e stands for the entry).
        ''' </summary>
        Friend Shared Function Lire(condition As String, ParamArray parametres As SqlParameter()) As BaseDataEntityCollection(Of EditHistoFact)
            ' The condition is appended to "SELECT e.* FROM edit_histo e ", so it must begin with
            ' WHERE or ORDER BY and name its columns through the alias e. The parameters are
            ' passed along unchanged.
            Dim edits As New BaseDataEntityCollection(Of EditHistoFact)()
            edits.Fill(True, New NewLordarenDataWorker().GetDataTable(Nothing, CommandType.Text, "SELECT e.* FROM edit_histo e " & condition, parametres))
            Return edits
        End Function

        Public Shared Function Load(idEdition As Integer) As EditHistoFact
            ' An unknown id raises ArgumentException instead of returning Nothing, unlike
            ' LoadDernier.
            Dim edit As EditHistoFact = Lire("WHERE e.id_edition = @id", New SqlParameter("@id", idEdition)).FirstOrDefault()
            If edit Is Nothing Then
                Throw New ArgumentException("Aucune édition n'a l'identifiant " & idEdition & ".", NameOf(idEdition))
            End If
            Return edit
        End Function

        ''' <summary>
        ''' The latest entry of that mailing type for the invoice; Nothing when it has none.
        ''' </summary>
        Public Shared Function LoadDernier(typeEdition As String, facture As Facture) As EditHistoFact
            ArgumentNullException.ThrowIfNull(facture, NameOf(facture))
            ' The entry with the highest id_edition is taken as the latest.
            Dim edit As EditHistoFact = Lire("WHERE e.type_edition = @type AND e.id_facture = @id ORDER BY e.id_edition DESC LIMIT 1",
                New SqlParameter("@type", typeEdition), New SqlParameter("@id", facture.IdFacture)).FirstOrDefault()
            If edit IsNot Nothing Then
                ' Keeps the invoice passed in, so LinkedFacture will not load it again.
                edit._LinkedFacture = facture
            End If
            Return edit
        End Function

        ''' <summary>
        ''' Records a new entry of that mailing for the invoice or the order, with its first sending.
        ''' </summary>
        Friend Shared Sub Enregistrer(typeEdition As String, facture As Facture, commande As Commande)
            ' Inserts the entry and reads the new row back to build it, so _IdEdition holds the id
            ' the database gave. Either the invoice or the order may be Nothing, and its id is
            ' then passed as Nothing.
            Dim table As DataTable = New NewLordarenDataWorker().GetDataTable(Nothing, CommandType.Text,
                "INSERT INTO edit_histo (type_edition, id_facture, id_commande) VALUES (@type, @facture, @commande) RETURNING *",
                New SqlParameter("@type", typeEdition), New SqlParameter("@facture", facture?.IdFacture), New SqlParameter("@commande", commande?.IdCommande))
            ' The first sending is rank 0; AjouterSuivi adds the reminders as 1, 2 and so on.
            Call New EditHistoFact(table.Rows(0), 0).AjouterSuivi(0)
        End Sub

        Friend Sub AjouterSuivi(rang As Byte)
            ' Writes a sending for this entry, dated now. The loaded Suivis is not updated, so
            ' this instance shows the new sending only after the entry is loaded again. The rank
            ' is a Byte, so ranks stop at 255.
            Call New NewLordarenDataWorker().GetDataTable(Nothing, CommandType.Text,
                "INSERT INTO edit_histo_suivi (id_edition, rang, date_edition) VALUES (@id, @rang, @date)",
                New SqlParameter("@id", _IdEdition), New SqlParameter("@rang", CInt(rang)), New SqlParameter("@date", Date.Now))
        End Sub

        Friend Sub EnregistrerReponse(codeReponse As String)
            ' The field changes only after the update returns, so if the query throws, the
            ' instance keeps its previous response.
            Call New NewLordarenDataWorker().GetDataTable(Nothing, CommandType.Text,
                "UPDATE edit_histo SET code_reponse = @code WHERE id_edition = @id", New SqlParameter("@code", codeReponse), New SqlParameter("@id", _IdEdition))
            _CodeReponse = codeReponse
        End Sub

        Protected Overrides Sub FillEntityFromDataRow(row As DataRow, rowPosition As Integer)
            ' Loading an entry also runs a query for its sendings, so loading many entries costs
            ' one extra query each.
            _IdEdition = CInt(row("id_edition"))
            If Not row.IsNull("id_facture") Then
                _IdFacture = CInt(row("id_facture"))
            End If
            If Not row.IsNull("id_commande") Then
                _IdCommande = CInt(row("id_commande"))
            End If
            If Not row.IsNull("code_reponse") Then
                _CodeReponse = CStr(row("code_reponse"))
            End If
            _Suivis = EditHistoSuiviFactCollection.Load(_IdEdition)
        End Sub

        Public Overrides ReadOnly Property IdEdition As Integer
            Get
                Return _IdEdition
            End Get
        End Property

        Public ReadOnly Property CodeReponse As String
            Get
                Return _CodeReponse
            End Get
        End Property

        Public ReadOnly Property LinkedFacture As Facture
            Get
                ' Loaded once, then kept; an entry with no invoice id returns Nothing on every
                ' read.
                If _LinkedFacture Is Nothing AndAlso _IdFacture.HasValue Then
                    _LinkedFacture = Facture.Load(_IdFacture.Value)
                End If
                Return _LinkedFacture
            End Get
        End Property

        Public ReadOnly Property LinkedCommande As Commande
            Get
                ' Unlike LinkedFacture, the order is loaded again on each read.
                Return If(_IdCommande.HasValue, Commande.Load(_IdCommande.Value), Nothing)
            End Get
        End Property

        ''' <summary>
        ''' The sendings, by rank.
        ''' </summary>
        Public ReadOnly Property Suivis As EditHistoSuiviFactCollection
            Get
                Return _Suivis
            End Get
        End Property

        Public ReadOnly Property SuiviInitial As EditHistoSuiviFact
            Get
                ' The sendings are in rank order, so this is the lowest rank and DernierSuivi the
                ' highest. Both are Nothing when the entry has no sendings.
                Return _Suivis.FirstOrDefault()
            End Get
        End Property

        Public ReadOnly Property DernierSuivi As EditHistoSuiviFact
            Get
                Return _Suivis.LastOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' The sending of that rank; Nothing when there was none.
        ''' </summary>
        Public Function GetSuivi(rang As Byte) As EditHistoSuiviFact
            Return _Suivis.FirstOrDefault(Function(suivi) suivi.Rang = rang)
        End Function

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return _IdEdition.ToString()
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Édition"
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One sending of a mailing: rank 0 is the first, then 1, 2... for the reminders.
    ''' </summary>
    Public NotInheritable Class EditHistoSuiviFact
        Inherits DataEntity
        Implements IEditHistoSuivi

        Private _Rang As Byte
        Private _DateHeureEdition As Date

        Private Sub New(row As DataRow, rowPosition As Integer)
            MyBase.New(row, rowPosition)
        End Sub

        Protected Overrides Sub FillEntityFromDataRow(row As DataRow, rowPosition As Integer)
            ' CByte throws OverflowException on a rank above 255. AjouterSuivi cannot write such a
            ' rank, since it takes a Byte.
            _Rang = CByte(row("rang"))
            _DateHeureEdition = Convert.ToDateTime(row("date_edition"), CultureInfo.InvariantCulture)
        End Sub

        Public ReadOnly Property Rang As Byte Implements IEditHistoSuivi.Rang
            Get
                Return _Rang
            End Get
        End Property

        Public ReadOnly Property DateHeureEdition As Date Implements IEditHistoSuivi.DateHeureEdition
            Get
                Return _DateHeureEdition
            End Get
        End Property

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return _Rang.ToString()
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Envoi"
            End Get
        End Property

    End Class

    Public NotInheritable Class EditHistoSuiviFactCollection
        Inherits BaseDataEntityCollection(Of EditHistoSuiviFact)

        ''' <summary>
        ''' Private, so collections come only from NewInstance or Load.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Wraps sendings already in hand, without querying the database.
        ''' </summary>
        Public Shared Function NewInstance(suivis As IEnumerable(Of EditHistoSuiviFact)) As EditHistoSuiviFactCollection
            Dim collection As New EditHistoSuiviFactCollection()
            collection.InitializeCollection(suivis)
            Return collection
        End Function

        Friend Shared Function Load(idEdition As Integer) As EditHistoSuiviFactCollection
            Dim collection As New EditHistoSuiviFactCollection()
            ' Ordered by rank; SuiviInitial, DernierSuivi and the order of Suivis depend on this.
            collection.Fill(True, New NewLordarenDataWorker().GetDataTable(Nothing, CommandType.Text,
                "SELECT rang, date_edition FROM edit_histo_suivi WHERE id_edition = @id ORDER BY rang", New SqlParameter("@id", idEdition)))
            Return collection
        End Function

    End Class

End Namespace
