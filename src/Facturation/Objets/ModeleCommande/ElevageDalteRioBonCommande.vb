Option Explicit On
Option Infer Off
Option Strict On

Imports Lordaren.Facturation.Editions

Namespace Facturation.Objets.ModeleCommande

    ''' <summary>
    ''' An order-form model, which the DalteRio models are built on.
    ''' </summary>
    Public NotInheritable Class BonCommande
    End Class

    ''' <summary>
    ''' An order-form model of DalteRio: it names the receipt and the direct-debit notice of its
    ''' invoices, and may adjust the articles of its orders.
    ''' </summary>
    Public MustInherit Class ElevageDalteRioBonCommande

        Protected Sub New(bon As BonCommande)
            ArgumentNullException.ThrowIfNull(bon, NameOf(bon))
        End Sub

        Protected MustOverride Sub InternalMajArticleSpecifique(cde As Commande)

        Protected MustOverride Function LoadAvisPrelevement(fact As Facture) As Type

        Protected MustOverride Function LoadRecu(fact As Facture) As Type

        ''' <summary>
        ''' The receipt mailing of the invoice's year, with the invoice added if it is valid for it.
        ''' </summary>
        Public Function ChargerRecu(services As IServiceProvider, fact As Facture) As ElevageFacturationBaseMonoGroupPublipostage(Of Facture)
            Return Charger(LoadRecu(fact), services, fact)
        End Function

        ''' <summary>
        ''' The direct-debit notice mailing of the invoice's year, with the invoice added if it is
        ''' valid for it.
        ''' </summary>
        Public Function ChargerAvisPrelevement(services As IServiceProvider, fact As Facture) As ElevageFacturationBaseMonoGroupPublipostage(Of Facture)
            Return Charger(LoadAvisPrelevement(fact), services, fact)
        End Function

        Private Shared Function Charger(typePublipostage As Type, services As IServiceProvider, fact As Facture) As ElevageFacturationBaseMonoGroupPublipostage(Of Facture)
            ArgumentNullException.ThrowIfNull(fact, NameOf(fact))
            Dim publipostage As ElevageFacturationBaseMonoGroupPublipostage(Of Facture) = DirectCast(Activator.CreateInstance(typePublipostage, services, fact.Annee), ElevageFacturationBaseMonoGroupPublipostage(Of Facture))
            publipostage.InternalAjouterElement(fact)
            Return publipostage
        End Function

    End Class

End Namespace
