Option Explicit On
Option Infer Off
Option Strict On

Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Editions.GroupeDocuments.DalteRio
Imports Lordaren.Facturation.Objets

Namespace Facturation.Editions.Publipostages.DalteRio

	''' <summary>
	''' Direct-debit notice used by BonAnalysesFourrage. It accepts only invoices whose service
	''' category is "ANFOU".
	''' </summary>
	Public NotInheritable Class AvisPrelevementAutoAnalyseFourrage
		Inherits BaseRecu

		Public Sub New(services As IServiceProvider, annee As Annee)
			MyBase.New(New GrpAvisPrelevementAutoAnalyseFourrage(services, annee))
		End Sub

		Protected Overrides Function CheckElementValidity(ByVal entity As Facturation.Objets.Facture) As Boolean
			If entity Is Nothing Then
				Throw New ArgumentNullException("entity")
			End If

			' The category code must match exactly, as for the receipt of the same form.
			If entity.Prestation.CodeCategorie <> "ANFOU" Then
				Return False
			End If

			Return MyBase.CheckElementValidity(entity)
		End Function

	End Class
End Namespace
