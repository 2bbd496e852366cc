Option Explicit On
Option Infer Off
Option Strict On

Imports System.IO
Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions
Imports GallaTor.Office.Interop
Imports Lordaren.Core.Editions
Imports Lordaren.Facturation.Objets

Namespace Facturation.Editions.Documents.DalteRio

    ''' <summary>
    ''' Receipt of an invoice. It shows the receipt number, the service category, the amount and what
    ''' has been paid; each category has its own template.
    ''' </summary>
    Friend NotInheritable Class Doc_Recu
        Inherits LordarenWordDocument(Of Facture)

        ''' <summary>
        ''' Names the category's template and also appears in the description, so each category
        ''' needs its own "EDE_Recu &lt;modele&gt;.doc".
        ''' </summary>
        Private ReadOnly _Modele As String

        Public Sub New(services As IServiceProvider, nombreExemplaires As Int32, modele As String)
            MyBase.New(services, nombreExemplaires)
            _Modele = modele
        End Sub

        Public Overrides ReadOnly Property Description As String
            Get
                Return "Reçu " & _Modele & " - Service Facturation"
            End Get
        End Property

        Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)

            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            MyBase.OnLoadingDocuments(e)

            ' With modele "B", the file is "EDE_Recu B.doc" in the Facturation folder under the
            ' template folder.
            e.ModeleFileName = Path.Combine(ModeleDirectory.FullName, "Facturation", "EDE_Recu " & _Modele & ".doc")

        End Sub

        Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Facture, WordDocument))

            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            MyBase.OnDocumentBeginWriteData(e)

            Dim facture As Facture = e.DataEntity

            ' A reprint keeps the date of the sending it reprints.
            Dim dtEdition As Date = If(e.EditHistoView Is Nothing, Date.Now, e.EditHistoView.DateHeureEdition)

            With e.Document
                ' The receipt number is the invoice's full order label, the same value the notice
                ' and the detail show as NumFacture.
                .FormFieldSetValue("NumRecu", facture.LibelleNumeroOrdreComplet)
                .FormFieldSetValue("NumTiers", facture.Tiers.FormattedNumeroTiers)
                .FormFieldSetValue("Categorie", facture.Prestation.CodeCategorie)
                .FormFieldSetValue("DtEdition", dtEdition.ToShortDateString)

                .FormFieldSetValue("NomEleveur", facture.Destinataire1)
                .FormFieldSetValue("Adresse", facture.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", facture.CodePostalCommune)

                .FormFieldSetValue("Montant", facture.Net.Ttc.ToCurrencyString(2))
                ' What has been paid is the net TTC less what is still due. A total of 120.00 with
                ' 20.00 left gives 100.00, and a fully paid invoice shows its whole total.
                .FormFieldSetValue("MontantRegle", (facture.Net.Ttc - facture.RestePayer).ToCurrencyString(2))
            End With

            ' No reset is overridden; every field is written for each invoice, so nothing of the
            ' previous invoice stays.
            e.Handled = True

        End Sub

    End Class

End Namespace
