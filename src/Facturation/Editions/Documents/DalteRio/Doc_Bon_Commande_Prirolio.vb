Option Explicit On
Option Infer Off
Option Strict On

Imports System.IO
Imports GallaTor.Objets.Editions
Imports GallaTor.Office.Interop
Imports Lordaren.Core.Editions
Imports Lordaren.Facturation.Objets

Namespace Facturation.Editions.Documents.DalteRio

    ''' <summary>
    ''' Pig order form for the manufacturer Prirolio: the order number and the manufacturer's code.
    ''' </summary>
    Friend NotInheritable Class Doc_Bon_Commande_Prirolio
        Inherits LordarenWordDocument(Of Commande)

        ''' <summary>
        ''' The template is fixed, so unlike the receipt and the debit notice this form takes no
        ''' model name.
        ''' </summary>
        Public Sub New(services As IServiceProvider, nombreExemplaires As Int32)
            MyBase.New(services, nombreExemplaires)
        End Sub

        Public Overrides ReadOnly Property Description As String
            Get
                Return "Porcins - Bon de commande Prirolio"
            End Get
        End Property

        Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)

            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            MyBase.OnLoadingDocuments(e)

            ' Always the same file, so Generer never stops for a missing template name.
            e.ModeleFileName = Path.Combine(ModeleDirectory.FullName, "Facturation", "PORCINS_Bon de commande Prirolio.doc")

        End Sub

        Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Commande, WordDocument))

            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            MyBase.OnDocumentBeginWriteData(e)

            Dim commande As Commande = e.DataEntity

            With e.Document
                .FormFieldSetValue("NumCommande", commande.LibelleNumeroCommandeComplet)
                .FormFieldSetValue("CodeFabricant", commande.CodeFabricant)
                ' On a reprint, where Generer passed a sending view, the form shows that sending's
                ' date. A first edition shows today's date. Either date uses the current culture's
                ' short format.
                .FormFieldSetValue("DtEdition", If(e.EditHistoView Is Nothing, Date.Now, e.EditHistoView.DateHeureEdition).ToShortDateString)
            End With

            ' No reset is overridden, so each order simply overwrites the three fields.
            e.Handled = True

        End Sub

    End Class

End Namespace
