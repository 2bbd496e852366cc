' Fills a Word reminder letter for a flat-rate contribution, with one template and one field
' writer for each of the years 2007 to 2010. OnLoadingDocuments picks the template file from the
' year given to the constructor, and OnDocumentBeginWriteData sends the same year to the matching
' Write method. Each writer works out the reminder rank and the edition date, builds the list of
' earlier mailings from the invoice's edition history, and writes them into named form fields. For
' any other year no template is set and the event is not marked handled.
Option Strict On
Option Explicit On


Imports GallaTor
Imports GallaTor.Extensions
Imports GallaTor.Objets.References
Imports GallaTor.Office.Interop
Imports GallaTor.Objets.Editions
Imports Lordaren.Core.Editions
Imports System.Text


Namespace Facturation.Editions.Documents.DalteRio

    ''' <summary>
    ''' Modèle : Doc_Lettre_Cotis_Forfait_Rappel
    ''' Page(s) : 1
    ''' Description : Lettre rappel cotisation forfaitaire GDS
    ''' </summary>
    Friend NotInheritable Class Doc_Lettre_Cotis_Forfait_Rappel
        Inherits LordarenWordDocument(Of Objets.Cotisation)

        ''' <summary>
        ''' Year chosen at construction and never changed; it drives the template choice, the writer
        ''' choice and the Description text.
        ''' </summary>
        Private ReadOnly _Annee As Annee


        ''' <summary>
        ''' Calls the base constructor first, then rejects a missing year with ArgumentNullException
        ''' before it is stored.
        ''' </summary>
        Public Sub New(services As IServiceProvider,
                       nombreExemplaires As Integer,
                       annee As Annee)
            MyBase.New(services, nombreExemplaires)

            ArgumentNullException.ThrowIfNull(annee, NameOf(annee))

            _Annee = annee
        End Sub


        Public Overrides ReadOnly Property Description As String
            Get
                ' Shows the year in four-digit notation, formatted with the invariant culture.
                Return "Lettre - Rappel Cotisation Forfaitaire - Année {0}".ToFormatInvariant(_Annee.Notation4Chiffres)
            End Get
        End Property


        ''' <summary>
        ''' Points the template at a year-specific subfolder of the "Cotisation" model directory;
        ''' 2009 and 2010 use a file name with an extra "GDS" part.
        ''' </summary>
        Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)
            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            MyBase.OnLoadingDocuments(e)

            Dim dir = IO.Path.Combine(ModeleDirectory.FullName, "Cotisation")

            ' The year is compared with plain numbers here; if none of the four branches matches,
            ' ModeleFileName is left as the base call set it.
            If _Annee = 2007 Then
                e.ModeleFileName = IO.Path.Combine(dir, "2007", "COTIS_FORFAIT_Courrier 2007 Rappel.doc")
            ElseIf _Annee = 2008 Then
                e.ModeleFileName = IO.Path.Combine(dir, "2008", "COTIS_FORFAIT_Courrier 2008 Rappel.doc")
            ElseIf _Annee = 2009 Then
                e.ModeleFileName = IO.Path.Combine(dir, "2009", "COTIS_GDS_FORFAIT_Courrier 2009 Rappel.doc")
            ElseIf _Annee = 2010 Then
                e.ModeleFileName = IO.Path.Combine(dir, "2010", "COTIS_GDS_FORFAIT_Courrier 2010 Rappel.doc")
            End If
        End Sub


        ''' <summary>
        ''' Sends the data writing to the writer for the construction year and marks the event
        ''' handled so the base processing knows the fields are filled.
        ''' </summary>
        Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Objets.Cotisation, WordDocument))
            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            MyBase.OnDocumentBeginWriteData(e)

            ' When only preparing a mail import, no field is written and Handled stays unset.
            If e.ModeEdition = ModeEditionDocument.PreparerImportationCourriers Then Exit Sub

            If _Annee = 2007 Then
                Write2007(e)
                e.Handled = True
            ElseIf _Annee = 2008 Then
                Write2008(e)
                e.Handled = True
            ElseIf _Annee = 2009 Then
                Write2009(e)
                e.Handled = True
            ElseIf _Annee = 2010 Then
                Write2010(e)
                e.Handled = True
            End If
        End Sub

        ''' <summary>
        ''' Writes the 2007 letter: current rank and date, address block, history of earlier
        ''' mailings, remaining amount and herd size, then repeats the identifiers in a second group
        ''' of fields.
        ''' </summary>
        Private Shared Sub Write2007(e As DocumentWriteDataEventArgs(Of Objets.Cotisation, WordDocument))
            Dim cotis = e.DataEntity
            Dim fact = cotis.Facture

            Dim num_cheptel = fact.Tiers.FormattedNumeroTiers
            ' Invoice number: the order number rendered by ToNumberFixedString(4), followed by
            ' "-GDS" and the invoice's year code.
            Dim num_fact = fact.NumeroOrdre.ToNumberFixedString(4) & "-GDS" & fact.CodeAnnee

            ' The edition history is needed below for both the next rank and the list of mailings,
            ' so a missing history stops the letter with the invoice ID in the message.
            If fact.EditionAppelCotisation Is Nothing Then Throw New InvalidOperationException("Aucun historique d'édition n'a été trouvé pour la facture ID={0}.".ToFormatInvariant(fact.IdFacture))

            Dim rang_courant As Byte
            Dim date_edition_courant As Date

            ' A reprint reuses the stored date and rank of the edition being reprinted, so the
            ' letter matches what was first sent; otherwise the date is now and the rank is one
            ' past the last recorded follow-up. Example: last follow-up rank 1 gives rank 2.
            If e.ModeEdition = ModeEditionDocument.Reimpression Then
                date_edition_courant = e.EditHistoView.DateHeureEdition
                rang_courant = e.EditHistoView.Rang
            Else
                date_edition_courant = Date.Now
                ' Rang + 1 is computed as an Integer, so CByte throws OverflowException if the
                ' last rank is already 255.
                rang_courant = CByte(fact.EditionAppelCotisation.DernierSuivi.Rang + 1)
            End If

            With e.Document
                .FormFieldSetValue("DtEdition", date_edition_courant.ToShortDateString)

                .FormFieldSetValue("NumCheptel1", num_cheptel)
                ' With no sector the field gets an empty value instead of a lone "Sect. : "
                ' prefix.
                If String.IsNullOrEmpty(fact.SecteurCL) = False Then
                    .FormFieldSetValue("Secteur", "Sect. : " & fact.SecteurCL)
                Else
                    .FormFieldSetValue("Secteur", "")
                End If
                .FormFieldSetValue("NumFact", num_fact)

                .FormFieldSetValue("NomEleveur", fact.Destinataire1)
                .FormFieldSetValue("Adresse", fact.AdresseSeuleFormatted.ToPrintString())
                .FormFieldSetValue("CPVille", fact.CodePostalCommune)

                .FormFieldSetValue("Annee", fact.Annee.Notation4Chiffres)
                .FormFieldSetValue("Rang1", rang_courant.ToNumberString())
                ' The French ordinal suffix: "er" only for rank 1 (1er), "ème" for every other
                ' rank (2ème, 3ème).
                If rang_courant = 1 Then
                    .FormFieldSetValue("Indice", "er")
                Else
                    .FormFieldSetValue("Indice", "ème")
                End If

                ' The payment deadline is 21 days after the edition date; an edition on 3 May
                ' gives 24 May.
                .FormFieldSetValue("DtLimite", date_edition_courant.AddDays(21).ToShortDateString())

                ' Sorting by ascending rank puts the first call (rank 0) at the head of the list,
                ' so the sentence reads in mailing order.
                Dim liste_suivi = _
                    EditHistoSuiviFactCollection.NewInstance( _
                        (From suiv In fact.EditionAppelCotisation.Suivis Order By suiv.Rang Ascending))

                Dim suivis = New StringBuilder()
                ' Builds one French phrase: the rank 0 date, then " suivi d'un rappel le " for
                ' rank 1, then " et le " for each later rank. Example with rank 3: "date0 suivi
                ' d'un rappel le date1 et le date2".
                For Each suivi In liste_suivi
                    If suivi.Rang = 0 Then
                        suivis.Append(suivi.DateHeureEdition.ToShortDateString)
                    ElseIf suivi.Rang = 1 Then
                        suivis.Append(" suivi d'un rappel le " & suivi.DateHeureEdition.ToShortDateString)
                    Else
                        suivis.Append(" et le " & suivi.DateHeureEdition.ToShortDateString)
                    End If

                    ' Stops at the entry just before the current rank, so a reprint of an older
                    ' reminder never lists mailings made after it.
                    If suivi.Rang = rang_courant - 1 Then Exit For
                Next

                .FormFieldSetValue("ListeEnvois", suivis.ToString())
                ' The amount shown is the invoice's remaining balance, formatted as currency with
                ' two decimals.
                .FormFieldSetValue("Montant", fact.RestePayer.ToCurrencyString(2))
                .FormFieldSetValue("NbBovins", cotis.NombreBovins.ToNumberString(0))

                ' The same cheptel number, breeder name, invoice number, rank, year and balance
                ' are written again under a second set of field names used elsewhere in the
                ' template.
                .FormFieldSetValue("NumCheptel", num_cheptel)
                .FormFieldSetValue("NumCheptel2", num_cheptel)
                .FormFieldSetValue("NomEleveur2", fact.Destinataire1)
                .FormFieldSetValue("NumFact2", num_fact)

                .FormFieldSetValue("Rang2", rang_courant.ToNumberString())
                .FormFieldSetValue("Annee2", fact.Annee.Notation4Chiffres)
                .FormFieldSetValue("Montant2", fact.RestePayer.ToCurrencyString(2))
            End With
        End Sub

        ''' <summary>
        ''' Writes the 2008 letter; it has the same fields as 2007 plus a text line detailing the
        ''' parts of the flat-rate contribution.
        ''' </summary>
        Private Shared Sub Write2008(e As DocumentWriteDataEventArgs(Of Objets.Cotisation, WordDocument))
            Dim cotis = e.DataEntity
            Dim fact = cotis.Facture

            Dim num_cheptel = fact.Tiers.FormattedNumeroTiers
            Dim num_fact = fact.NumeroOrdre.ToNumberFixedString(4) & "-GDS" & fact.CodeAnnee

            If fact.EditionAppelCotisation Is Nothing Then
                Throw New InvalidOperationException("Aucun historique d'édition n'a été trouvé pour la facture ID={0}.".ToFormatInvariant(fact.IdFacture))
            End If

            Dim rang_courant As Byte
            Dim date_edition_courant As Date

            ' Same rank and date rule as the other years: stored values on reprint, otherwise now
            ' and last follow-up rank plus one.
            If e.ModeEdition = ModeEditionDocument.Reimpression Then
                date_edition_courant = e.EditHistoView.DateHeureEdition
                rang_courant = e.EditHistoView.Rang
            Else
                date_edition_courant = Date.Now

                rang_courant = CByte(fact.EditionAppelCotisation.DernierSuivi.Rang + 1)
            End If

            With e.Document
                .FormFieldSetValue("DtEdition", date_edition_courant.ToShortDateString)

                .FormFieldSetValue("NumCheptel1", num_cheptel)
                If String.IsNullOrEmpty(fact.SecteurCL) = False Then
                    .FormFieldSetValue("Secteur", "Sect. : " & fact.SecteurCL)
                Else
                    .FormFieldSetValue("Secteur", "")
                End If
                .FormFieldSetValue("NumFact", num_fact)

                .FormFieldSetValue("NomEleveur", fact.Destinataire1)
                .FormFieldSetValue("Adresse", fact.AdresseSeuleFormatted.ToPrintString())
                .FormFieldSetValue("CPVille", fact.CodePostalCommune)

                .FormFieldSetValue("Annee", fact.Annee.Notation4Chiffres)
                .FormFieldSetValue("Rang1", rang_courant.ToNumberString())
                If rang_courant = 1 Then
                    .FormFieldSetValue("Indice", "er")
                Else
                    .FormFieldSetValue("Indice", "ème")
                End If

                .FormFieldSetValue("DtLimite", date_edition_courant.AddDays(21).ToShortDateString())

                ' Follow-ups in ascending rank, joined into one sentence and cut at the rank just
                ' before the current one.
                Dim liste_suivi = _
                    EditHistoSuiviFactCollection.NewInstance( _
                        (From suiv In fact.EditionAppelCotisation.Suivis Order By suiv.Rang Ascending))

                Dim suivis = New StringBuilder()
                For Each suivi In liste_suivi
                    If suivi.Rang = 0 Then
                        suivis.Append(suivi.DateHeureEdition.ToShortDateString)
                    ElseIf suivi.Rang = 1 Then
                        suivis.Append(" suivi d'un rappel le " & suivi.DateHeureEdition.ToShortDateString)
                    Else
                        suivis.Append(" et le " & suivi.DateHeureEdition.ToShortDateString)
                    End If

                    If suivi.Rang = rang_courant - 1 Then Exit For
                Next

                .FormFieldSetValue("ListeEnvois", suivis.ToString())

                Dim mont_cotis_forfait = 16.2D
                ' The detail always starts with the IPG and GDS parts; optional parts are appended
                ' according to the two flags on the contribution.
                Dim detail As String = "- Cotisation IPG : 13,00 €  -  GDS : 3,20 €  "
                ' Each of the three flag combinations appends its own text: FDSEA alone adds 0,50
                ' €, solidarity fund alone adds 1,35 €, both add the two parts; with neither flag
                ' the detail stays at the base parts.
                If cotis.AvecPartCaisseSolidarite = False And cotis.AvecPartFdsea = True Then
                    mont_cotis_forfait += 0.5D
                    detail &= "-  F.D.S.E.A. : 0,50 €"
                ElseIf cotis.AvecPartCaisseSolidarite = True And cotis.AvecPartFdsea = False Then
                    mont_cotis_forfait += 1.35D
                    detail &= "-  Caisse solidarité sanitaire : 1,35 €"
                ElseIf cotis.AvecPartCaisseSolidarite = True And cotis.AvecPartFdsea = True Then
                    mont_cotis_forfait += 1.85D
                    detail &= "-  F.D.S.E.A. : 0,50 €  -  Caisse solidarité sanitaire : 1,35 €"
                End If
                'Surcharge pour le détail des postes de la cotisation
                .FormFieldSetValue("DetailCotisForfait", detail & " ")
                ' The amount field still shows the remaining balance of the invoice.
                .FormFieldSetValue("Montant", fact.RestePayer.ToCurrencyString(2))
                .FormFieldSetValue("NbBovins", cotis.NombreBovins.ToNumberString(0))

                .FormFieldSetValue("NumCheptel", num_cheptel)
                .FormFieldSetValue("NumCheptel2", num_cheptel)
                .FormFieldSetValue("NomEleveur2", fact.Destinataire1)
                .FormFieldSetValue("NumFact2", num_fact)

                .FormFieldSetValue("Rang2", rang_courant.ToNumberString())
                .FormFieldSetValue("Annee2", fact.Annee.Notation4Chiffres)
                .FormFieldSetValue("Montant2", fact.RestePayer.ToCurrencyString(2))
            End With
        End Sub

        ''' <summary>
        ''' Writes the 2009 letter, which uses the field names Cheptel1 and Cheptel2, adds the
        ''' contribution category and has no invoice number or herd size.
        ''' </summary>
        Private Shared Sub Write2009(e As DocumentWriteDataEventArgs(Of Objets.Cotisation, WordDocument))
            Dim cotis = e.DataEntity
            Dim fact = cotis.Facture

            Dim num_cheptel = fact.Tiers.FormattedNumeroTiers

            If fact.EditionAppelCotisation Is Nothing Then
                Throw New InvalidOperationException("Aucun historique d'édition n'a été trouvé pour la facture ID={0}.".ToFormatInvariant(fact.IdFacture))
            End If

            Dim rang_courant As Byte
            Dim date_edition_courant As Date

            ' Reprints take their date and rank from the edition being reprinted; new editions
            ' take the current time and the next rank.
            If e.ModeEdition = ModeEditionDocument.Reimpression Then
                date_edition_courant = e.EditHistoView.DateHeureEdition
                rang_courant = e.EditHistoView.Rang
            Else
                date_edition_courant = Date.Now

                rang_courant = CByte(fact.EditionAppelCotisation.DernierSuivi.Rang + 1)
            End If

            With e.Document
                .FormFieldSetValue("DtEdition", date_edition_courant.ToShortDateString)

                .FormFieldSetValue("Cheptel2", num_cheptel)

                .FormFieldSetValue("Categorie", cotis.Categorie)

                .FormFieldSetValue("Cheptel1", num_cheptel)
                .FormFieldSetValue("NomEleveur", fact.Destinataire1)
                .FormFieldSetValue("Adresse", fact.AdresseSeuleFormatted.ToPrintString())
                .FormFieldSetValue("CPVille", fact.CodePostalCommune)

                .FormFieldSetValue("Annee", fact.Annee.Notation4Chiffres)

                ' The rank is written with invariant formatting rather than ToNumberString.
                .FormFieldSetValue("Rang1", "{0}".ToFormatInvariant(rang_courant))
                If rang_courant = 1 Then
                    .FormFieldSetValue("Indice", "er")
                Else
                    .FormFieldSetValue("Indice", "ème")
                End If

                ' Same mailing history phrase as the earlier years, ordered by rank and stopped
                ' before the current rank.
                Dim liste_suivi = _
                    EditHistoSuiviFactCollection.NewInstance( _
                        (From suiv In fact.EditionAppelCotisation.Suivis Order By suiv.Rang Ascending))

                Dim suivis = New StringBuilder()
                For Each suivi In liste_suivi
                    If suivi.Rang = 0 Then
                        suivis.Append(suivi.DateHeureEdition.ToShortDateString)
                    ElseIf suivi.Rang = 1 Then
                        suivis.Append(" suivi d'un rappel le " & suivi.DateHeureEdition.ToShortDateString)
                    Else
                        suivis.Append(" et le " & suivi.DateHeureEdition.ToShortDateString)
                    End If

                    If suivi.Rang = rang_courant - 1 Then Exit For
                Next

                .FormFieldSetValue("ListeEnvois", suivis.ToString())

                .FormFieldSetValue("Montant", fact.RestePayer.ToCurrencyString(2))

                ' The deadline is again the edition date plus 21 days.
                .FormFieldSetValue("DtLimite", date_edition_courant.AddDays(21).ToShortDateString())
            End With
        End Sub

        ''' <summary>
        ''' Writes the 2010 letter: the same fields as 2009 except the category.
        ''' </summary>
        Private Shared Sub Write2010(e As DocumentWriteDataEventArgs(Of Objets.Cotisation, WordDocument))
            Dim fact = e.DataEntity.Facture

            Dim num_cheptel = fact.Tiers.FormattedNumeroTiers

            ' Without an edition history there is neither a last follow-up nor a list of mailings,
            ' so the letter is refused.
            If fact.EditionAppelCotisation Is Nothing Then
                Throw New InvalidOperationException("Aucun historique d'édition n'a été trouvé pour la facture ID={0}.".ToFormatInvariant(fact.IdFacture))
            End If

            Dim rang_courant As Byte
            Dim date_edition_courant As Date

            ' On reprint the stored date and rank are reused; otherwise now and last rank plus
            ' one, which overflows the Byte past 255.
            If e.ModeEdition = ModeEditionDocument.Reimpression Then
                date_edition_courant = e.EditHistoView.DateHeureEdition
                rang_courant = e.EditHistoView.Rang
            Else
                date_edition_courant = Date.Now

                rang_courant = CByte(fact.EditionAppelCotisation.DernierSuivi.Rang + 1)
            End If

            With e.Document
                .FormFieldSetValue("DtEdition", date_edition_courant.ToShortDateString)

                .FormFieldSetValue("Cheptel2", num_cheptel)

                .FormFieldSetValue("Cheptel1", num_cheptel)
                .FormFieldSetValue("NomEleveur", fact.Destinataire1)
                .FormFieldSetValue("Adresse", fact.AdresseSeuleFormatted.ToPrintString())
                .FormFieldSetValue("CPVille", fact.CodePostalCommune)

                .FormFieldSetValue("Annee", fact.Annee.Notation4Chiffres)

                .FormFieldSetValue("Rang1", "{0}".ToFormatInvariant(rang_courant))
                If rang_courant = 1 Then
                    .FormFieldSetValue("Indice", "er")
                Else
                    .FormFieldSetValue("Indice", "ème")
                End If

                ' Earlier mailings are listed in rank order up to the one before the current rank.
                Dim liste_suivi = _
                    EditHistoSuiviFactCollection.NewInstance( _
                        (From suiv In fact.EditionAppelCotisation.Suivis Order By suiv.Rang Ascending))

                Dim suivis = New StringBuilder()
                For Each suivi In liste_suivi
                    If suivi.Rang = 0 Then
                        suivis.Append(suivi.DateHeureEdition.ToShortDateString)
                    ElseIf suivi.Rang = 1 Then
                        suivis.Append(" suivi d'un rappel le " & suivi.DateHeureEdition.ToShortDateString)
                    Else
                        suivis.Append(" et le " & suivi.DateHeureEdition.ToShortDateString)
                    End If

                    If suivi.Rang = rang_courant - 1 Then Exit For
                Next

                .FormFieldSetValue("ListeEnvois", suivis.ToString())

                ' The balance still owed on the invoice is what the reminder asks for.
                .FormFieldSetValue("Montant", fact.RestePayer.ToCurrencyString(2))

                .FormFieldSetValue("DtLimite", date_edition_courant.AddDays(21).ToShortDateString())
            End With
        End Sub

        ''' <summary>
        ''' Runs the base reset and then marks the event handled for every year and mode.
        ''' </summary>
        Protected Overrides Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of Objets.Cotisation, WordDocument))
            MyBase.OnDocumentResetWrittenData(e)

            e.Handled = True
        End Sub
    End Class

End Namespace
