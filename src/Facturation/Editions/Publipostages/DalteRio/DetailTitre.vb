' Builds a one-off mailing of title-detail documents for the invoices of one year, on top of the
' single-group publipostage base. The constructor gives the base a GrpDetailTitre made from the
' same services and year. Invoices arrive either through AjouterElement or through LoadEntity,
' which turns an edition history entry into its invoice. CheckElementValidity screens each
' candidate with local rules before it reaches the base checks.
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
	''' - DétailTitre
	''' </summary>
	Public NotInheritable Class DetailTitre
		Inherits ElevageFacturationBaseMonoGroupPublipostage(Of Objets.Facture)
		Implements IEditionPonctuelle(Of Facture)

#Region "Constructeur"

		<Obsolete("Cette surcharge de Sub New() ne doit pas être utilisée directement.")> _
		Public Sub New()
			' Forwards with no service provider; the Obsolete attribute makes any direct call
			' raise a compiler warning.
			Me.New(Nothing, New Annee(1950))
		End Sub

		Public Sub New(services As IServiceProvider, annee As Annee)
			MyBase.New(New GrpDetailTitre(services, annee))
		End Sub

#End Region

#Region "Chargement group"

		Protected Overrides ReadOnly Property OpenExternalApplicationOnEachElement() As Boolean
			Get
				Return True
			End Get
		End Property

		Protected Overrides Function LoadEntity(edit As GallaTor.Objets.Editions.IEditHisto) As Facturation.Objets.Facture
			If edit Is Nothing Then
				Throw New ArgumentNullException("edit")
			End If
			' DirectCast throws InvalidCastException when the entry is not an EditHistoFact, so
			' only invoice history entries can be loaded.
			Return DirectCast(edit, EditHistoFact).LinkedFacture
		End Function

#End Region

#Region "Sélection des eintités issues de la base"

		Protected Overrides ReadOnly Property AllowChooseDocuments() As Boolean
			Get
				Return True
			End Get
		End Property

		Public Sub AjouterElement(ByVal entity As Facturation.Objets.Facture) Implements GallaTor.Objets.Editions.IEditionPonctuelle(Of Facturation.Objets.Facture).AjouterElement
			Me.InternalAjouterElement(entity)
		End Sub

		Protected Overrides Function CheckElementValidity(ByVal entity As Objets.Facture) As Boolean
			If entity Is Nothing Then
				Throw New ArgumentNullException("entity")
			End If

			' Any failed rule rejects the invoice before the base is consulted. The invoice must
			' be a real invoice and carry a title. It must share the mailing's two-digit year, so
			' an invoice whose Annee gives 24 is refused by a mailing whose Annee gives 25. It
			' must also have no copy-title edition yet.
			If Not entity.EstFacture Then
				Return False
			End If

			If Not entity.HasTitre Then
				Return False
			End If

			If entity.Annee.Notation2Chiffres <> Me.Annee.Notation2Chiffres Then
				Return False
			End If

			If entity.HasEditionCopieTitre Then
				Return False
			End If

			Return MyBase.CheckElementValidity(entity)
		End Function

		Public Sub SupprimerElement(ByVal entity As Facturation.Objets.Facture) Implements GallaTor.Objets.Editions.IEditionPonctuelle(Of Facturation.Objets.Facture).SupprimerElement
			Me.InternalSupprimerElement(entity)
		End Sub

#End Region

	End Class
End Namespace
