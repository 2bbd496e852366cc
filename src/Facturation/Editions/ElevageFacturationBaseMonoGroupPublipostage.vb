Option Explicit On
Option Infer Off
Option Strict On

Imports System.IO
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Core.Editions
Imports Lordaren.Facturation.Objets
Imports Microsoft.Data.SqlClient

Namespace Facturation.Editions

    ''' <summary>
    ''' A mailing of one group of documents. The elements added go out as first sendings; the
    ''' reminder batch holds history entries sent again. Each sending is recorded in the history of
    ''' the mailing, whose type is the group's name.
    ''' </summary>
    Public MustInherit Class ElevageFacturationBaseMonoGroupPublipostage(Of T As DataEntity)

        Private ReadOnly _Groupe As GroupeDocuments(Of T)
        Private ReadOnly _Elements As New List(Of T)
        Private ReadOnly _Relances As New List(Of BaseEditHisto)

        Protected Sub New(groupe As GroupeDocuments(Of T))
            ArgumentNullException.ThrowIfNull(groupe, NameOf(groupe))
            _Groupe = groupe
        End Sub

        Public ReadOnly Property Annee As Annee
            Get
                Return _Groupe.Annee
            End Get
        End Property

        Private ReadOnly Property TypeEdition As String
            Get
                Return _Groupe.GetType().Name
            End Get
        End Property

        Public ReadOnly Property Elements As IReadOnlyList(Of T)
            Get
                Return _Elements
            End Get
        End Property

        Public ReadOnly Property Relances As IReadOnlyList(Of BaseEditHisto)
            Get
                Return _Relances
            End Get
        End Property

        Protected MustOverride Function LoadEntity(edit As IEditHisto) As T

        Protected Overridable ReadOnly Property OpenExternalApplicationOnEachElement As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overridable ReadOnly Property AllowChooseDocuments As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' An element already in the mailing, the same entity even if loaded again, is not added twice.
        ''' </summary>
        Protected Overridable Function CheckElementValidity(entity As T) As Boolean
            Return Not _Elements.Any(Function(element) element.TypeEntiteMetier = entity.TypeEntiteMetier AndAlso element.IdentiteEntiteMetier = entity.IdentiteEntiteMetier)
        End Function

        ''' <summary>
        ''' Adds the element if it is valid for the mailing; an invalid one is left out.
        ''' </summary>
        Protected Friend Function InternalAjouterElement(entity As T) As Boolean
            If Not CheckElementValidity(entity) Then
                Return False
            End If
            _Elements.Add(entity)
            Return True
        End Function

        Protected Sub InternalSupprimerElement(entity As T)
            _Elements.Remove(entity)
        End Sub

        Protected Sub InternalAjouterElementRelance(edit As BaseEditHisto)
            ArgumentNullException.ThrowIfNull(edit, NameOf(edit))
            _Relances.Add(edit)
        End Sub

        Protected Sub InternalSupprimerElementRelance(edit As BaseEditHisto)
            ArgumentNullException.ThrowIfNull(edit, NameOf(edit))
            _Relances.RemoveAll(Function(relance) relance.IdEdition = edit.IdEdition)
        End Sub

        ''' <summary>
        ''' Puts into the reminder batch up to maxRecords entries of this mailing with no response,
        ''' last sent at least nbJoursDernierEnvoi days ago.
        ''' </summary>
        Protected Sub InternalFacturationRechercheRelance(maxRecords As Integer, nbJoursDernierEnvoi As Integer)
            _Relances.AddRange(EditHistoFact.Lire(
                "WHERE e.type_edition = @type AND e.code_reponse IS NULL AND (SELECT MAX(s.date_edition) FROM edit_histo_suivi s WHERE s.id_edition = e.id_edition) <= @limite ORDER BY e.id_edition LIMIT @max",
                New SqlParameter("@type", TypeEdition), New SqlParameter("@limite", Date.Now.AddDays(-nbJoursDernierEnvoi)), New SqlParameter("@max", maxRecords)))
        End Sub

        ''' <summary>
        ''' Puts into the reminder batch the entries of this mailing with no response, for invoices of
        ''' third parties of that department.
        ''' </summary>
        Protected Sub InternalFacturationRechercheNonReponse(dept As Departement)
            _Relances.AddRange(EditHistoFact.Lire(
                "JOIN facture f ON f.id_facture = e.id_facture JOIN tiers t ON t.id_tiers = f.id_tiers WHERE e.type_edition = @type AND e.code_reponse IS NULL AND t.code_postal LIKE @departement ORDER BY e.id_edition",
                New SqlParameter("@type", TypeEdition), New SqlParameter("@departement", CInt(dept) & "%")))
        End Sub

        Protected Sub InternalEnregistreReponse(codeReponse As String)
            For Each edit As EditHistoFact In _Relances
                edit.EnregistrerReponse(codeReponse)
            Next
        End Sub

        ''' <summary>
        ''' Prints the elements as first sendings, then the reminder batch as the next sending of each
        ''' entry, and records them.
        ''' </summary>
        Public Sub Imprimer(journal As TextWriter)
            For Each element As T In Generer(_Elements, ModeEditionDocument.Normal, Nothing, journal)
                EditHistoFact.Enregistrer(TypeEdition, TryCast(element, Facture), TryCast(element, Commande))
            Next
            Dim relances As Dictionary(Of T, EditHistoFact) = _Relances.Cast(Of EditHistoFact)().ToDictionary(Function(edit) LoadEntity(edit))
            For Each element As T In Generer(relances.Keys, ModeEditionDocument.Normal, Function(relance) relances(relance).DernierSuivi, journal)
                relances(element).AjouterSuivi(CByte(relances(element).DernierSuivi.Rang + 1))
            Next
        End Sub

        ''' <summary>
        ''' Prints history entries again as they were last sent, recording nothing.
        ''' </summary>
        Public Sub Reimprimer(edits As IEnumerable(Of IEditHisto), journal As TextWriter)
            Dim vues As Dictionary(Of T, EditHistoSuiviFact) = edits.ToDictionary(Function(edit) LoadEntity(edit), Function(edit) DirectCast(edit, EditHistoFact).DernierSuivi)
            Generer(vues.Keys, ModeEditionDocument.Reimpression, Function(element) vues(element), journal)
        End Sub

        ''' <summary>
        ''' The elements that every document of the group wrote.
        ''' </summary>
        Private Function Generer(elements As IEnumerable(Of T), mode As ModeEditionDocument, vue As Func(Of T, IEditHistoSuivi), journal As TextWriter) As IEnumerable(Of T)
            Dim ecrits As IEnumerable(Of T) = elements.ToList()
            For Each document As LordarenWordDocument(Of T) In _Groupe.Documents
                ecrits = ecrits.Intersect(document.Generer(elements, mode, vue, OpenExternalApplicationOnEachElement, journal)).ToList()
            Next
            Return ecrits
        End Function

    End Class

    ''' <summary>
    ''' The receipts of the invoices of a service category.
    ''' </summary>
    Public MustInherit Class BaseRecu
        Inherits ElevageFacturationBaseMonoGroupPublipostage(Of Facture)

        Protected Sub New(groupe As GroupeDocuments(Of Facture))
            MyBase.New(groupe)
        End Sub

        Protected Overrides Function LoadEntity(edit As IEditHisto) As Facture
            ArgumentNullException.ThrowIfNull(edit, NameOf(edit))
            Return DirectCast(edit, EditHistoFact).LinkedFacture
        End Function

    End Class

End Namespace
