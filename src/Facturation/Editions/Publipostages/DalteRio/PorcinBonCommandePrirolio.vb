' Builds a one-off mailing of purchase orders rather than invoices. The base is typed on Commande
' and given a GrpPorcinBonCommandePrirolio for the chosen year. Orders enter through
' AjouterElement or from an edition history entry, whose linked command LoadEntity returns.
' CheckElementValidity filters the orders before the base rules apply.
Option Explicit On
Option Infer Off
Option Strict On

Imports GallaTor.ApplicationServices
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.InterServices.References
Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Editions.GroupeDocuments.DalteRio
Imports Lordaren.Facturation.Objets

Namespace Facturation.Editions.Publipostages.DalteRio


	Public NotInheritable Class PorcinBonCommandePrirolio
		Inherits ElevageFacturationBaseMonoGroupPublipostage(Of Commande)
		Implements IEditionPonctuelle(Of Commande)


#Region "Constructeur"

		<Obsolete("Cette surcharge de Sub New() ne doit pas être utilisée directement.")>
		Public Sub New()
			Me.New(Nothing, New Annee(1950))
		End Sub


		Public Sub New(services As IServiceProvider, annee As Annee)
			MyBase.New(New GrpPorcinBonCommandePrirolio(services, annee))
		End Sub


#End Region

#Region "Chargement group"

		Protected Overrides Function LoadEntity(edit As GallaTor.Objets.Editions.IEditHisto) As Facturation.Objets.Commande
			If edit Is Nothing Then
				Throw New ArgumentNullException("edit")
			End If
			' Returns LinkedCommande, not LinkedFacture as the invoice mailings do; an entry that
			' is not an EditHistoFact makes DirectCast throw.
			Return DirectCast(edit, EditHistoFact).LinkedCommande
		End Function

#End Region

#Region "Sélection des eintités issues de la base"

		Protected Overrides ReadOnly Property AllowChooseDocuments() As Boolean
			Get
				Return True
			End Get
		End Property

		Public Sub AjouterElement(ByVal entity As Facturation.Objets.Commande) Implements IEditionPonctuelle(Of Facturation.Objets.Commande).AjouterElement
			Me.InternalAjouterElement(entity)
		End Sub

		Protected Overrides Function CheckElementValidity(ByVal entity As Facturation.Objets.Commande) As Boolean
			If entity Is Nothing Then
				Throw New ArgumentNullException("entity")
			End If

			' An order with a null or empty CodeFabricant is rejected; a whitespace-only code
			' still passes this test and goes on to the base checks.
			If String.IsNullOrEmpty(entity.CodeFabricant) Then
				Return False
			End If

			Return MyBase.CheckElementValidity(entity)
		End Function

		Public Sub SupprimerElement(ByVal entity As Facturation.Objets.Commande) Implements IEditionPonctuelle(Of Facturation.Objets.Commande).SupprimerElement
			Me.InternalSupprimerElement(entity)
		End Sub

#End Region

	End Class
End Namespace
