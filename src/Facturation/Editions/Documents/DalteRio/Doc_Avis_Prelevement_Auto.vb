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
    ''' Notice of the direct debit of an invoice: the amount left to pay and the date it is taken.
    ''' </summary>
    Friend NotInheritable Class Doc_Avis_Prelevement_Auto
        Inherits LordarenWordDocument(Of Facture)

        ''' <summary>
        ''' Used in both the description and the template file name, so each value needs a template
        ''' of its own.
        ''' </summary>
        Private ReadOnly _Modele As String

        Public Sub New(services As IServiceProvider, nombreExemplaires As Int32, modele As String)
            MyBase.New(services, nombreExemplaires)
            _Modele = modele
        End Sub

        Public Overrides ReadOnly Property Description As String
            Get
                Return "Avis de prélèvement " & _Modele & " - Service Facturation"
            End Get
        End Property

        Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)

            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            MyBase.OnLoadingDocuments(e)

            ' The template is "EDE_Avis prelevement <modele>.doc" in the Facturation folder under
            ' the template folder; with modele "A" it is "EDE_Avis prelevement A.doc". The name is
            ' never empty, so Generer always goes on to open it.
            e.ModeleFileName = Path.Combine(ModeleDirectory.FullName, "Facturation", "EDE_Avis prelevement " & _Modele & ".doc")

        End Sub

        Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Facture, WordDocument))

            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            MyBase.OnDocumentBeginWriteData(e)

            Dim facture As Facture = e.DataEntity

            With e.Document
                .FormFieldSetValue("NumFacture", facture.LibelleNumeroOrdreComplet)
                .FormFieldSetValue("NumTiers", facture.Tiers.FormattedNumeroTiers)

                .FormFieldSetValue("NomEleveur", facture.Destinataire1)
                .FormFieldSetValue("Adresse", facture.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", facture.CodePostalCommune)

                ' The amount shown is what is still due, not the invoice total, with two decimals.
                ' The date is the payment deadline in the current culture's short date format.
                .FormFieldSetValue("Montant", facture.RestePayer.ToCurrencyString(2))
                .FormFieldSetValue("DtPrelevement", facture.DateLimitePaiement.ToShortDateString)
            End With

            ' Cancel is not touched here, so Generer saves a copy unless something else set it. No
            ' reset is overridden, and each invoice overwrites every field set above.
            e.Handled = True

        End Sub

    End Class

End Namespace
