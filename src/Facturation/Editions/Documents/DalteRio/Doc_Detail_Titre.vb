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
    ''' Copy of the detail of an invoice's titre: one line for each article, and the total.
    ''' </summary>
    Friend NotInheritable Class Doc_Detail_Titre
        Inherits LordarenWordDocument(Of Facture)

        Public Sub New(services As IServiceProvider, nombreExemplaires As Int32)
            MyBase.New(services, nombreExemplaires)
        End Sub

        Public Overrides ReadOnly Property Description As String
            Get
                Return "Détail titre - Service Facturation"
            End Get
        End Property

        Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)

            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            MyBase.OnLoadingDocuments(e)

            ' One template serves every invoice, whatever its category.
            e.ModeleFileName = Path.Combine(ModeleDirectory.FullName, "Facturation", "EDE_Detail titre.doc")

        End Sub

        Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Facture, WordDocument))

            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            MyBase.OnDocumentBeginWriteData(e)

            Dim facture As Facture = e.DataEntity

            With e.Document
                .FormFieldSetValue("NumFacture", facture.LibelleNumeroOrdreComplet)
                .FormFieldSetValue("NumTiers", facture.Tiers.FormattedNumeroTiers)
                .FormFieldSetValue("NomEleveur", facture.Destinataire1)

                ' One line for each article, giving its reference code and TTC amount, joined by
                ' Environment.NewLine. Two articles give two lines; an invoice with no articles
                ' leaves the field empty.
                .FormFieldSetValue("Detail", String.Join(Environment.NewLine, facture.Articles.Select(Function(article) article.TarifArticle.CodeReference & " : " & article.MontantTtc.ToCurrencyString(2))))
                ' The total is taken from the invoice's net TTC, not summed from the lines above.
                .FormFieldSetValue("Montant", facture.Net.Ttc.ToCurrencyString(2))
            End With

            ' All five fields are set for each invoice, so the base's empty reset leaves nothing
            ' of the previous invoice showing.
            e.Handled = True

        End Sub

    End Class

End Namespace
