' Order model that applies no article update of its own. It gives invoices
' AvisPrelevementAutoAnalyseFourrage as their notice type and RecuAnalyseFourrage as their receipt
' type.
Option Explicit On
Option Infer Off
Option Strict On

Imports GallaTor.Objets.References

Namespace Facturation.Objets.ModeleCommande.DalteRio
	Public NotInheritable Class BonAnalysesFourrage
		Inherits ElevageDalteRioBonCommande

		Public Sub New(bon As BonCommande)
			MyBase.New(bon)
		End Sub

		Protected Overrides Sub InternalMajArticleSpecifique(cde As Commande)
		End Sub

		''' <summary>
		''' The invoice argument is not consulted; every invoice gets the same notice type.
		''' </summary>
		Protected Overrides Function LoadAvisPrelevement(fact As Facture) As Type
			Return GetType(Facturation.Editions.Publipostages.DalteRio.AvisPrelevementAutoAnalyseFourrage)
		End Function

		Protected Overrides Function LoadRecu(fact As Facture) As Type
			Return GetType(Facturation.Editions.Publipostages.DalteRio.RecuAnalyseFourrage)
		End Function

	End Class


End Namespace
