' Fills Word letter templates for a Cotisation invoice, choosing the template and the filling
' routine by the year given at construction. OnLoadingDocuments points the event at a per-year
' template, and OnDocumentBeginWriteData then sends each Cotisation to that year's writer. Each
' writer copies invoice, holder and herd data into named form fields or bookmarks of the template.
' For 2009 only, the model number picks between two templates, and the writer skips any entity
' whose electronic-notification flag does not fit that model. Invoice mode cancels writing for
' every year.
Option Strict On
Option Explicit On

Imports System.IO
Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.Office.Interop
Imports Lordaren.Core.Editions
Imports Lordaren.Facturation.Objets

Namespace Facturation.Editions.Documents.DalteRio
    ''' <summary>
    ''' Edition des lettres d'accompagnement pour la cotisation G.D.S. 
    ''' </summary>
    Friend NotInheritable Class Doc_Lettre_Cotis_GDS
        Inherits LordarenWordDocument(Of Cotisation)

        ''' <summary>
        ''' Fixed at construction, the year selects the template path, the writer and the label; a
        ''' year outside 2007 to 2010 matches none of the writers or templates.
        ''' </summary>
        Private ReadOnly _Annee As Annee
        ''' <summary>
        ''' Read only by the 2009 branches of Description, OnLoadingDocuments and Write2009; for
        ''' other years it has no effect.
        ''' </summary>
        Private ReadOnly _NumModele As NumeroModeleDocument

        ''' <summary>
        ''' Services and copy count go to the base document; annee must not be Nothing, while
        ''' numModele is stored as given without a check.
        ''' </summary>
        Sub New(services As IServiceProvider,
                nombreExemplaires As Integer,
                annee As Annee,
                numModele As NumeroModeleDocument)
            MyBase.New(services, nombreExemplaires)

            ArgumentNullException.ThrowIfNull(annee, NameOf(annee))

            _Annee = annee
            _NumModele = numModele
        End Sub

        Public Overrides ReadOnly Property Description As String
            Get
                ' Only 2009 has two variants, so only its label depends on the model: N1 and N2
                ' get their own labels, and any other model yields the error label.
                If (_Annee = 2009) Then
                    If (_NumModele = NumeroModeleDocument.N1) Then
                        Return "Lettre - Appel Cotisation G.D.S - Année {0} (Si non abonné Internet)".ToFormatInvariant(_Annee.Notation4Chiffres)
                    ElseIf (_NumModele = NumeroModeleDocument.N2) Then
                        Return "Lettre - Appel Cotisation G.D.S - Année {0} (Si abonné Internet)".ToFormatInvariant(_Annee.Notation4Chiffres)
                    Else
                        Return "!! ERROR !!"
                    End If

                Else
                    Return "Lettre - Appel Cotisation G.D.S - Année {0}".ToFormatInvariant(_Annee.Notation4Chiffres)
                End If
            End Get
        End Property

        Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)
            ArgumentNullException.ThrowIfNull(e)

            MyBase.OnLoadingDocuments(e)

            ' Templates sit in a "Cotisation" subfolder of ModeleDirectory, then in a folder named
            ' after the year.
            Dim cheminModele = Path.Combine(ModeleDirectory.FullName, "Cotisation")

            ' When no branch matches (a year outside 2007 to 2010, or 2009 with a model other than
            ' N1 or N2), ModeleFileName keeps whatever the base call left in it.
            If (_Annee = 2007) Then
                e.ModeleFileName = Path.Combine(cheminModele, "2007", "COTIS_GDS_Courrier 2007.doc")

            ElseIf (_Annee = 2008) Then
                e.ModeleFileName = Path.Combine(cheminModele, "2008", "COTIS_GDS_Courrier 2008.doc")

            ElseIf (_Annee = 2009) Then
                If (_NumModele = NumeroModeleDocument.N1) Then
                    e.ModeleFileName = Path.Combine(cheminModele, "2009", "COTIS_GDS_Courrier 2009.doc")

                ElseIf (_NumModele = NumeroModeleDocument.N2) Then
                    ' N2 loads the "INT" template, which matches the label used for Internet
                    ' subscribers.
                    e.ModeleFileName = Path.Combine(cheminModele, "2009", "COTIS_GDS_Courrier 2009 INT.doc")
                End If
            ElseIf (_Annee = 2010) Then
                e.ModeleFileName = Path.Combine(cheminModele, "2010", "COTIS_GDS_Courrier 2010.doc")
            End If

        End Sub

        Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
            ArgumentNullException.ThrowIfNull(e)

            MyBase.OnDocumentBeginWriteData(e)

            ' In invoice mode no letter is written: the event is cancelled and handled whatever
            ' the year.
            If (e.ModeEdition = ModeEditionDocument.Facture) Then
                e.Cancel = True
                e.Handled = True

            ElseIf (_Annee = 2007) Then
                Write2007(e)
                e.Handled = True

            ElseIf (_Annee = 2008) Then
                Write2008(e)
                e.Handled = True

            ElseIf (_Annee = 2009) Then
                Write2009(e)
                e.Handled = True

            ElseIf (_Annee = 2010) Then
                Write2010(e)
                e.Handled = True

            End If
        End Sub

        ''' <summary>
        ''' The 2007 template is filled only through form fields. The unit amount is a fixed string:
        ''' 1,15 € alone, or 1,30 € when AvecPartFdsea adds the 0,15 € line. Without that flag, the
        ''' line field is blanked.
        ''' </summary>
        Private Shared Sub Write2007(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
            Dim cotis = e.DataEntity
            Dim facture = cotis.Facture

            ' Informations chargées par la fonction de chargement des données
            Dim numCheptelFormatted = facture.Tiers.FormattedNumeroTiers
            ' The invoice number is NumeroOrdre passed through ToNumberFixedString(4), then "-GDS"
            ' and CodeAnnee; it is written both in the letter and in the payment recap.
            Dim numFactureFormatted = facture.NumeroOrdre.ToNumberFixedString(4) & "-GDS" & facture.CodeAnnee

            With e.Document
                If cotis.AvecPartFdsea Then
                    .FormFieldSetValue("MontantCotFDSEA", "- Cotisation F.D.S.E.A.  par animal :   0,15 €")
                    .FormFieldSetValue("MontantUnit", "1,30 €")
                Else
                    .FormFieldSetValue("MontantCotFDSEA", "")
                    .FormFieldSetValue("MontantUnit", "1,15 €")
                End If

                ' A reprint shows the edition date stored in the edit history, so it matches the
                ' first print; every other mode stamps today's date.
                If (e.ModeEdition = ModeEditionDocument.Reimpression) Then
                    .FormFieldSetValue("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString)
                Else
                    .FormFieldSetValue("DtEdition", Date.Now.ToShortDateString)
                End If
                .FormFieldSetValue("Annee", facture.Annee.Notation4Chiffres)
                .FormFieldSetValue("Annee1", facture.Annee.Notation4Chiffres)
                .FormFieldSetValue("Annee2", facture.Annee.Notation4Chiffres)
                ' The closing date is taken in the year before facture.Annee, through DonneJour
                ' with month 12 and day 31.
                .FormFieldSetValue("DtClotureLivre", (facture.Annee - 1).DonneJour(12, 31).ToShortDateString)

                .FormFieldSetValue("NumCheptel1", numCheptelFormatted)

                .FormFieldSetValue("NumFact", numFactureFormatted)

                ' The sector line gets its prefix only when SecteurCL has text; Nothing or an
                ' empty string clears the field.
                If Not String.IsNullOrEmpty(facture.SecteurCL) Then
                    .FormFieldSetValue("Secteur", "Sect. : " & facture.SecteurCL)
                Else
                    .FormFieldSetValue("Secteur", "")
                End If
                .FormFieldSetValue("NomEleveur", facture.Destinataire1)
                .FormFieldSetValue("Adresse", facture.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", facture.CodePostalCommune)

                .FormFieldSetValue("NbBovins", cotis.NombreBovins.ToNumberString)
                .FormFieldSetValue("Montant", facture.Net.Ttc.ToCurrencyString)
                .FormFieldSetValue("DtLimite", facture.DateLimitePaiement.ToShortDateString)

                ' Récapitulatif à remplir lorsque la cotisation est payée directement
                .FormFieldSetValue("NumCheptel", numCheptelFormatted)
                .FormFieldSetValue("NumCheptel2", numCheptelFormatted)

                .FormFieldSetValue("NomEleveur2", facture.Destinataire1)
                .FormFieldSetValue("NumFact2", numFactureFormatted)
                .FormFieldSetValue("Montant2", facture.Net.Ttc.ToCurrencyString)
            End With
        End Sub

        ''' <summary>
        ''' The unit price starts at 1,15 € and adds optional parts. With FDSEA only it is 1,30 €;
        ''' with the solidarity fund only, 1,65 €. With both it is 1,80 €, and the two lines are
        ''' joined by Environment.NewLine. With neither, it stays 1,15 € and the extra text is
        ''' empty.
        ''' </summary>
        Private Shared Sub Write2008(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
            Dim cotis = e.DataEntity
            Dim facture = cotis.Facture

            ' Informations chargées par la fonction de chargement des données
            Dim numCheptelFormatted = facture.Tiers.FormattedNumeroTiers
            ' Same number shape as in 2007, built here through an invariant format string.
            Dim numFactureFormatted = "{0}-GDS{1}".ToFormatInvariant(facture.NumeroOrdre.ToNumberFixedString(4), facture.CodeAnnee)

            Dim montantUnitTxt As Decimal = 1.15D
            Dim montantCotVariableTxt As String = ""

            With e.Document
                If Not (cotis.AvecPartCaisseSolidarite) And cotis.AvecPartFdsea Then
                    montantUnitTxt += 0.15D
                    montantCotVariableTxt = "- Cotisation F.D.S.E.A." & vbTab & ":" & vbTab & "0,15 €"
                ElseIf cotis.AvecPartCaisseSolidarite And Not (cotis.AvecPartFdsea) Then
                    montantUnitTxt += 0.5D
                    montantCotVariableTxt = "- Caisse solidarité sanitaire" & vbTab & ":" & vbTab & "0,50 €"
                ElseIf cotis.AvecPartCaisseSolidarite And cotis.AvecPartFdsea Then
                    montantUnitTxt += 0.15D + 0.5D
                    montantCotVariableTxt = "- Cotisation F.D.S.E.A." & vbTab & ":" & vbTab & "0,15 €"
                    montantCotVariableTxt &= Environment.NewLine
                    montantCotVariableTxt &= "- Caisse solidarité sanitaire" & vbTab & ":" & vbTab & "0,50 €"
                End If

                ' This is the only form field in the 2008 writer; every other value goes to a
                ' bookmark. The trailing space means the field never gets an empty string, even
                ' when no optional part applies.
                .FormFieldSetValue("MontantCotVariable", montantCotVariableTxt & " ")

                If (e.ModeEdition = ModeEditionDocument.Reimpression) Then
                    .BookmarkSetTexte("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString)
                Else
                    .BookmarkSetTexte("DtEdition", Date.Now.ToShortDateString)
                End If

                .BookmarkSetTexte("Annee", facture.Annee.Notation4Chiffres)
                .BookmarkSetTexte("Annee1", facture.Annee.Notation4Chiffres)
                .BookmarkSetTexte("Annee2", facture.Annee.Notation4Chiffres)
                .BookmarkSetTexte("DtClotureLivre", (facture.Annee - 1).DonneJour(12, 31).ToShortDateString)
                .BookmarkSetTexte("NumCheptel1", numCheptelFormatted)
                .BookmarkSetTexte("NumFact", numFactureFormatted)
                .BookmarkSetTexte("NomEleveur", facture.Destinataire1)
                .BookmarkSetTexte("Adresse", facture.AdresseSeuleFormatted.ToPrintString)
                .BookmarkSetTexte("CPVille", facture.CodePostalCommune)
                .BookmarkSetTexte("NbBovins", cotis.NombreBovins.ToNumberString)
                ' Unlike 2007, MontantUnit is formatted from the computed decimal instead of a
                ' fixed string.
                .BookmarkSetTexte("MontantUnit", montantUnitTxt.ToCurrencyString)
                .BookmarkSetTexte("Montant", facture.Net.Ttc.ToCurrencyString)
                .BookmarkSetTexte("DtLimite", facture.DateLimitePaiement.ToShortDateString)

                ' Récapitulatif à remplir lorsque la cotisation est payée directement
                .BookmarkSetTexte("NumCheptel", numCheptelFormatted)
                .BookmarkSetTexte("NumCheptel2", numCheptelFormatted)
                .BookmarkSetTexte("NomEleveur2", facture.Destinataire1)
                .BookmarkSetTexte("NumFact2", numFactureFormatted)
                .BookmarkSetTexte("Montant2", facture.Net.Ttc.ToCurrencyString)
            End With
        End Sub

        ''' <summary>
        ''' Not Shared, because the choice depends on the instance's _NumModele as well as on the
        ''' entity.
        ''' </summary>
        Private Sub Write2009(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
            Dim cotis = e.DataEntity
            Dim facture = cotis.Facture

            Dim numCheptelFormatted = facture.Tiers.FormattedNumeroTiers

            ' AndAlso binds tighter than OrElse, so the letter is written only for an electronic
            ' holder with N2 or a paper holder with N1. Any other pairing cancels the entity, so
            ' each of the two 2009 templates receives only its own holders.
            If cotis.AdherantNotificationElectronique AndAlso _NumModele = NumeroModeleDocument.N2 OrElse
                Not (cotis.AdherantNotificationElectronique) AndAlso _NumModele = NumeroModeleDocument.N1 Then

                ' The count starts at one page, plus the cover page, so electronic holders always
                ' get 2.
                Dim nombrePages As Integer = 1
                nombrePages += 1 ' Page de couverture

                If Not cotis.AdherantNotificationElectronique Then
                    ' Paper holders also get half of NombrePagesLivreBovins, rounded up. For
                    ' example, 5 pages gives Truncate(2.5) + 1 = 3, for a total of 5; 4 pages adds
                    ' 4 / 2 = 2, for a total of 4.
                    If cotis.NombrePagesLivreBovins Mod 2 > 0 Then
                        nombrePages += CInt(Math.Truncate(cotis.NombrePagesLivreBovins / 2) + 1)
                    Else
                        nombrePages += CInt(cotis.NombrePagesLivreBovins / 2)
                    End If
                End If

                With e.Document
                    .FormFieldSetValue("Cheptel1", numCheptelFormatted)
                    .FormFieldSetValue("Categorie", cotis.Categorie)

                    .FormFieldSetValue("Cheptel2", numCheptelFormatted)

                    ' Printed as "P: " followed by the count, for example "P: 5".
                    .FormFieldSetValue("NbPages", "P: {0}".ToFormatInvariant(nombrePages))
                    .FormFieldSetValue("NomEleveur", facture.Destinataire1)

                    .FormFieldSetValue("Adresse", facture.AdresseSeuleFormatted.ToPrintString)
                    .FormFieldSetValue("CPVille", facture.CodePostalCommune)

                    If (e.ModeEdition = ModeEditionDocument.Reimpression) Then
                        .FormFieldSetValue("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString)
                    Else
                        .FormFieldSetValue("DtEdition", Date.Now.ToShortDateString)
                    End If
                End With

            Else
                ' Only Cancel is set here; OnDocumentBeginWriteData still sets Handled to True
                ' once this method returns.
                e.Cancel = True
            End If
        End Sub

        ''' <summary>
        ''' The 2010 template receives only the herd number, name, address and edition date; no
        ''' amounts or counts are written.
        ''' </summary>
        Private Shared Sub Write2010(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
            Dim facture = e.DataEntity.Facture

            Dim numCheptelFormatted = facture.Tiers.FormattedNumeroTiers

            With e.Document
                .FormFieldSetValue("Cheptel1", numCheptelFormatted)

                .FormFieldSetValue("Cheptel2", numCheptelFormatted)

                .FormFieldSetValue("NomEleveur", facture.Destinataire1)
                .FormFieldSetValue("Adresse", facture.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", facture.CodePostalCommune)

                If (e.ModeEdition = ModeEditionDocument.Reimpression) Then
                    .FormFieldSetValue("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString)
                Else
                    .FormFieldSetValue("DtEdition", Date.Now.ToShortDateString)
                End If
            End With
        End Sub

        ''' <summary>
        ''' The base reset runs first, then the event is marked handled without this class clearing
        ''' any field itself.
        ''' </summary>
        Protected Overrides Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
            MyBase.OnDocumentResetWrittenData(e)

            e.Handled = True
        End Sub

    End Class

End Namespace
