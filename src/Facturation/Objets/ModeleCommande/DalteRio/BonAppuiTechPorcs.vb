' Order model that, like BonAppuiTechOvins, leaves InternalMajArticleSpecifique empty and maps
' invoices to the generic AvisPrelevementAutoDivers and RecuDivers types.
Option Explicit On
Option Infer Off
Option Strict On

Imports GallaTor.Objets.References


Namespace Facturation.Objets.ModeleCommande.DalteRio
	Public NotInheritable Class BonAppuiTechPorcs
		Inherits ElevageDalteRioBonCommande

		Public Sub New(bon As BonCommande)
			MyBase.New(bon)
		End Sub

		Protected Overrides Sub InternalMajArticleSpecifique(cde As Commande)
		End Sub

		''' <summary>
		''' The same type is returned whatever invoice is passed.
		''' </summary>
		Protected Overrides Function LoadAvisPrelevement(fact As Facture) As Type
			Return GetType(Facturation.Editions.Publipostages.DalteRio.AvisPrelevementAutoDivers)
		End Function

		Protected Overrides Function LoadRecu(fact As Facture) As Type
			Return GetType(Facturation.Editions.Publipostages.DalteRio.RecuDivers)
		End Function

	End Class

End Namespace
