' Fills a Word cheque-return letter template for one Facture. OnLoadingDocuments names one fixed
' template under ModeleDirectory\Facturation. OnDocumentBeginWriteData writes the receipt number,
' tiers, order, dates, postal address and net amount into the form fields. The reset step clears
' nothing.
Imports System.IO
Imports GallaTor.Domain.Entities
Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions
Imports GallaTor.Office.Interop
Imports Lordaren.Core.Editions
Imports Lordaren.Facturation.Objets

Namespace Facturation.Editions.Documents.DalteRio

    Friend NotInheritable Class Doc_Lettre_Renvoi_Cheque
        Inherits LordarenWordDocument(Of Facture)

        Public Sub New(services As IServiceProvider, nombreExemplaires As Int32)
            MyBase.New(services, nombreExemplaires)
        End Sub

        Public Overrides ReadOnly Property Description As String
            Get
                Return "Renvoi chèque - Service Facturation"
            End Get
        End Property

        Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)

            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            MyBase.OnLoadingDocuments(e)

            e.ModeleFileName = Path.Combine(ModeleDirectory.FullName, "Facturation", "EDE_Lettre renvoi cheque.doc")

        End Sub

        Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Facture, WordDocument))

            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            MyBase.OnDocumentBeginWriteData(e)

            Dim facture As Facture = e.DataEntity

            'Infos tiers
            Dim numCheptelCourant As String = facture.Tiers.FormattedNumeroTiers
            ' Uses the tiers' mailing address when one is set and otherwise the tiers itself as
            ' the IAdresse, so the name and address fields come from this choice rather than from
            ' the invoice.
            Dim adresse As IAdresse = If(facture.Tiers.AdresseCourrier, facture.Tiers)

            ' RecalculTotaux runs before Net.Ttc is read for the Montant field.
            facture.RecalculTotaux()

            'Info édition
            Dim dtEdition As Date = If(facture.EditionLettreAnomalie Is Nothing, Date.Now, facture.EditionLettreAnomalie.SuiviInitial.DateHeureEdition)

            With e.Document
                .FormFieldSetValue("NumRecu", facture.LibelleNumeroOrdreComplet)
                .FormFieldSetValue("NumTiers", numCheptelCourant)
                Dim lCmd As Commande = facture.Commande
                ' An invoice with no Commande prints " - " as its order number.
                If lCmd Is Nothing Then
                    .FormFieldSetValue("NumCommande", " - ")
                Else
                    .FormFieldSetValue("NumCommande", lCmd.LibelleNumeroCommandeComplet)
                End If
                .FormFieldSetValue("DtSaisie", facture.DateCreation.ToShortDateString)
                .FormFieldSetValue("DtEdition", dtEdition.ToShortDateString)

                .FormFieldSetValue("NomEleveur", adresse.Destinataire1)

                .FormFieldSetValue("Adresse", adresse.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", adresse.CodePostalCommune)

                .FormFieldSetValue("Montant", facture.Net.Ttc.ToCurrencyString(2))

            End With

            e.Handled = True

        End Sub

        Protected Overrides Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of Facture, WordDocument))

            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            'Pas de RAZ dans ce document
            MyBase.OnDocumentResetWrittenData(e)
            ' Nothing written above is cleared on reset; after the base call the event is marked
            ' handled.
            e.Handled = True

        End Sub

    End Class

End Namespace
