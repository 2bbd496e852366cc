' Drives the mailing of cheque-return letters for invoices, with answer tracking and reminder
' handling. The base receives a GrpCourrierRenvoiCheque built from the services and year. Every
' interface member here forwards straight to a matching Internal method of
' ElevageFacturationBaseMonoGroupPublipostage, so selection, answer recording and reminder
' searches all share the base's state. Invoices come from AjouterElement or from history entries
' through LoadEntity.
Option Explicit On
Option Infer Off
Option Strict On

Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.Objets.InterServices.References
Imports GallaTor.Objets.InterServices.References.Interfaces

Imports Lordaren.Facturation.Editions.GroupeDocuments.DalteRio
Imports System.Resources
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Editions
Imports Lordaren.InterServices.Objets
Imports GallaTor.ApplicationServices
Namespace Facturation.Editions.Publipostages.DalteRio

	''' <summary>
	''' Gère les documents de type :
	''' - Lettre Renvoi chèque
	''' </summary>
	Public NotInheritable Class LettreRenvoiCheque
		Inherits ElevageFacturationBaseMonoGroupPublipostage(Of Objets.Facture)
		Implements IEditionPonctuelle(Of Facture)
		Implements ISuiviReponse
		Implements IEditionRelance

#Region "Constructeur"

		<Obsolete("Cette surcharge de Sub New() ne doit pas être utilisée directement.")> _
		Public Sub New()
			' The parameterless overload only forwards with no services; calling it directly is
			' flagged by the Obsolete warning.
			Me.New(Nothing, New Annee(1950))
		End Sub

		Public Sub New(services As IServiceProvider, annee As Annee)
			MyBase.New(New GrpCourrierRenvoiCheque(services, annee))
		End Sub

#End Region

#Region "Chargement group"

		Protected Overrides Function LoadEntity(edit As GallaTor.Objets.Editions.IEditHisto) As Facturation.Objets.Facture
			If edit Is Nothing Then
				Throw New ArgumentNullException("edit")
			End If
			' Only EditHistoFact entries are accepted; any other IEditHisto makes DirectCast throw
			' InvalidCastException.
			Return DirectCast(edit, EditHistoFact).LinkedFacture
		End Function

#End Region

#Region "Sélection des entités issues de la base"

		Protected Overrides ReadOnly Property AllowChooseDocuments() As Boolean
			Get
				Return True
			End Get
		End Property

		Public Sub AjouterElement(ByVal entity As Facturation.Objets.Facture) Implements GallaTor.Objets.Editions.IEditionPonctuelle(Of Facturation.Objets.Facture).AjouterElement
			Me.InternalAjouterElement(entity)
		End Sub

		Protected Overrides Function CheckElementValidity(ByVal entity As Objets.Facture) As Boolean
			' Adds no rule of its own, unlike the other mailings in this folder: any invoice the
			' base accepts is valid, and a null entity is left to the base.
			Return MyBase.CheckElementValidity(entity)
		End Function

		Public Sub SupprimerElement(ByVal entity As Facturation.Objets.Facture) Implements GallaTor.Objets.Editions.IEditionPonctuelle(Of Facturation.Objets.Facture).SupprimerElement
			Me.InternalSupprimerElement(entity)
		End Sub

#End Region

#Region "ISuiviReponse"
		''' <summary>
		''' Permet d'enregistrer une réponse pour les Entités
		''' </summary>
		Public Sub EnregistreReponse(codeReponse As String) Implements GallaTor.Objets.Editions.ISuiviReponse.EnregistreReponse
			' codeReponse is passed through unchanged; nothing is validated at this level.
			MyBase.InternalEnregistreReponse(codeReponse)
		End Sub

		''' <summary>
		''' Retourne une Collection de Document pour lesquels la reponse n'a pas été saisie.
		''' </summary>
		Public Sub RechercheNonReponse(dept As Departement) Implements GallaTor.Objets.Editions.ISuiviReponse.RechercheNonReponse
			' The department is the only argument given at this level; the search itself belongs
			' to the base.
			MyBase.InternalFacturationRechercheNonReponse(dept)
		End Sub
#End Region

#Region "IEditionRelance"

		Public Sub RechercheRelance(maxRecords As Integer, nbJoursDernierEnvoi As Integer) Implements GallaTor.Objets.Editions.IEditionRelance.RechercheRelance
			' Both arguments are forwarded unchanged with no range check, so zero or negative
			' values reach the base as given.
			MyBase.InternalFacturationRechercheRelance(maxRecords, nbJoursDernierEnvoi)
		End Sub

		Public Sub AjouterElementRelance(edit As BaseEditHisto) Implements GallaTor.Objets.Editions.IEditionRelance.AjouterElementRelance
			' Reminder entries are BaseEditHisto records, not invoices, so adding or removing them
			' here does not go through CheckElementValidity.
			MyBase.InternalAjouterElementRelance(edit)
		End Sub

		Public Sub SupprimerElementRelance(edit As BaseEditHisto) Implements GallaTor.Objets.Editions.IEditionRelance.SupprimerElementRelance
			MyBase.InternalSupprimerElementRelance(edit)
		End Sub

#End Region

	End Class
End Namespace
