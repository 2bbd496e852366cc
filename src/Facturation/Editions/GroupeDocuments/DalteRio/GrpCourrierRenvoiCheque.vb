Option Explicit On
Option Infer Off
Option Strict On

Imports GallaTor.Objets.References
Imports Lordaren.Core.Editions
Imports Lordaren.Facturation.Editions.Documents.DalteRio
Imports Lordaren.Facturation.Objets

Namespace Facturation.Editions.GroupeDocuments.DalteRio

    ''' <summary>
    ''' The letters returning a cheque for an invoice.
    ''' </summary>
    Public NotInheritable Class GrpCourrierRenvoiCheque
        Inherits GroupeDocuments(Of Facture)

        Public Sub New(services As IServiceProvider, annee As Annee)
            MyBase.New(annee, New Doc_Lettre_Renvoi_Cheque(services, 1))
        End Sub

    End Class

    ''' <summary>
    ''' The copies of the detail of an invoice's titre.
    ''' </summary>
    Public NotInheritable Class GrpDetailTitre
        Inherits GroupeDocuments(Of Facture)

        Public Sub New(services As IServiceProvider, annee As Annee)
            MyBase.New(annee, New Doc_Detail_Titre(services, 1))
        End Sub

    End Class

    ''' <summary>
    ''' The pig order forms sent to the manufacturer Prirolio.
    ''' </summary>
    Public NotInheritable Class GrpPorcinBonCommandePrirolio
        Inherits GroupeDocuments(Of Commande)

        Public Sub New(services As IServiceProvider, annee As Annee)
            MyBase.New(annee, New Doc_Bon_Commande_Prirolio(services, 1))
        End Sub

    End Class

End Namespace
