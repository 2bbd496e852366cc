' Receipt variant of BaseRecu for invoices in the DIVER category, with a GrpRecu_Divers as its
' group. BonAppuiTechOvins and BonAppuiTechPorcs both name it as their receipt type.
Option Explicit On
Option Infer Off
Option Strict On

Imports GallaTor.ApplicationServices
Imports GallaTor.Objets.References
Imports Lordaren.Facturation.Editions.GroupeDocuments.DalteRio
Imports Lordaren.Facturation.Objets

Namespace Facturation.Editions.Publipostages.DalteRio

	Public NotInheritable Class RecuDivers
		Inherits BaseRecu

#Region "Constructeur"

		<Obsolete("Cette surcharge de Sub New() ne doit pas être utilisée directement.")> _
		Public Sub New()
			Me.New(Nothing, New Annee(1950))
		End Sub


		Public Sub New(services As IServiceProvider, annee As Annee)
			MyBase.New(New GrpRecu_Divers(services, annee))
		End Sub


#End Region

#Region "Sélection des eintités issues de la base"


		Protected Overrides Function CheckElementValidity(ByVal entity As Facturation.Objets.Facture) As Boolean
			If entity Is Nothing Then
				Throw New ArgumentNullException("entity")
			End If

			' Any category other than DIVER is refused before the base checks; a null entity
			' throws first.
			If entity.Prestation.CodeCategorie <> "DIVER" Then
				Return False
			End If

			Return MyBase.CheckElementValidity(entity)
		End Function


#End Region
	End Class
End Namespace
