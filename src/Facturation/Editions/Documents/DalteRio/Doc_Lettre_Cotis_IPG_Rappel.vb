' Fills a Word reminder-letter template for one Cotisation and its Facture. The year passed to the
' constructor picks both the template file and the routine that writes the fields. After the base
' class loads, OnLoadingDocuments points the template at Cotisation\<year>\ under ModeleDirectory.
' OnDocumentBeginWriteData then hands each entity to Write2006, Write2007 or Write2008, which read
' the invoice, its tiers and its edit history and set the form fields. Only 2006, 2007 and 2008
' get a template and a writer here, summary mode writes nothing, and the reset step clears nothing
' beyond the base call.
Imports System.IO
Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.Office.Interop
Imports Lordaren.Core.Editions
Imports Lordaren.Facturation.Objets

Namespace Facturation.Editions.Documents.DalteRio

    Friend NotInheritable Class Doc_Lettre_Cotis_IPG_Rappel
        Inherits LordarenWordDocument(Of Cotisation)

        ''' <summary>
        ''' Year fixed at construction; it selects the template file, the writer method and the year
        ''' in Description, while the year printed inside the letter is read from the invoice
        ''' instead.
        ''' </summary>
        Private ReadOnly _Annee As Annee

        ''' <summary>
        ''' In Visual Basic MyBase.New has to be the first statement, so the base object is built
        ''' before a null annee is rejected with ArgumentNullException.
        ''' </summary>
        Public Sub New(services As IServiceProvider, nombreExemplaires As Int32, annee As Annee)
            MyBase.New(services, nombreExemplaires)

            ArgumentNullException.ThrowIfNull(annee, NameOf(annee))

            _Annee = annee

        End Sub

        Public Overrides ReadOnly Property Description As String
            Get
                ' Formatted with the invariant culture, so the Description text does not vary with
                ' the user's regional settings.
                Return "Lettre - Rappel Cotisation I.P.G - Année {0}".ToFormatInvariant(_Annee.Notation4Chiffres)
            End Get
        End Property

        Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)

            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            'Lettre standard
            '******************

            MyBase.OnLoadingDocuments(e)

            'Chemin du modèle Word
            Dim modelePath As String = Path.Combine(ModeleDirectory.FullName, "Cotisation")

            If _Annee = 2006 Then
                e.ModeleFileName = Path.Combine(modelePath, "2006", "COTIS_EDE_Courrier 2006 Rappel.doc")
            ElseIf _Annee = 2007 Then
                e.ModeleFileName = Path.Combine(modelePath, "2007", "COTIS_EDE_Courrier 2007 Rappel.doc")
            ElseIf _Annee = 2008 Then
                e.ModeleFileName = Path.Combine(modelePath, "2008", "COTIS_EDE_Courrier 2008 Rappel.doc")
            End If

        End Sub

        Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            ' The base handler runs first; only afterwards does this override decide whether it
            ' writes the fields itself.
            MyBase.OnDocumentBeginWriteData(e)

            ' In summary mode the event is flagged both cancelled and handled, and no field is
            ' filled for the entity.
            If e.ModeEdition = ModeEditionDocument.Sommaire Then
                e.Cancel = True
                e.Handled = True
            ElseIf _Annee = 2006 Then
                Write2006(e)
                e.Handled = True
            ElseIf _Annee = 2007 Then
                Write2007(e)
                e.Handled = True
            ElseIf _Annee = 2008 Then
                Write2008(e)
                e.Handled = True
            End If

        End Sub

        ''' <summary>
        ''' Shared because everything it needs comes from the event arguments; Write2007 and
        ''' Write2008 repeat these steps and add only the book-order fields.
        ''' </summary>
        Private Shared Sub Write2006(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            Dim cotisation As Cotisation = e.DataEntity
            ' Recipient name, address, sector, remaining amount and printed year are all read from
            ' the cotisation's invoice, not from the cotisation itself.
            Dim facture As Facture = cotisation.Facture

            'Infos de l'histo cotise
            Dim cheptelID As String = facture.Tiers.FormattedNumeroTiers

            Dim dtPremierEnvoi As Date
            Dim dtEdition As Date

            'ATTENTION date d'édition car peut avoir changé au moment de la saisie du reçu!
            'DateTime.Today par DateTime.Now

            If facture.EditionAppelCotisation Is Nothing Then
                ' Both print modes need the invoice's edit history, so its absence is rejected
                ' before the mode is checked, with the invoice id in the message.
                Throw New InvalidOperationException("Aucun historique d'édition n'a été trouvé pour la facture ID={0}.".ToFormatInvariant(facture.IdFacture))
            End If

            ' On a reprint both dates come from stored history, so the reprinted letter shows the
            ' same edition and deadline dates as the first print rather than today's.
            If e.ModeEdition = ModeEditionDocument.Reimpression Then
                dtEdition = e.EditHistoView.DateHeureEdition
                ' The first-sending date comes from the follow-up one rank below the reprinted
                ' one: a reprint at Rang 3 reads GetSuivi(2). Rang - 1 is computed as an Integer,
                ' so a Rang of 0 gives -1 and CByte throws an OverflowException.
                Dim RangSuiviCourant As Byte = e.EditHistoView.Rang
                Dim suivi As IEditHistoSuivi = facture.EditionAppelCotisation.GetSuivi(CByte(RangSuiviCourant - 1))
                If suivi Is Nothing Then
                    Throw New InvalidOperationException("Aucun historique d'édition n'a été trouvé pour la facture ID={0} dans le cadre de la réédition.".ToFormatInvariant(facture.IdFacture))
                End If
                dtPremierEnvoi = suivi.DateHeureEdition
            Else
                ' For a new print the letter is dated at the current moment, and the first-sending
                ' date is the date of the last follow-up recorded in the invoice's edit history.
                dtEdition = DateTime.Now
                dtPremierEnvoi = facture.EditionAppelCotisation.DernierSuivi.DateHeureEdition
            End If

            With e.Document

                ' ToShortDateString follows the current culture, so every date in the letter uses
                ' the user's short-date format.
                .FormFieldSetValue("DtEdition", dtEdition.ToShortDateString)

                .FormFieldSetValue("Cheptel1", cheptelID)
                ' A null or empty SecteurCL writes an empty string; otherwise the value gets a
                ' prefix, so "12" prints as "Sect. : 12".
                If Not String.IsNullOrEmpty(facture.SecteurCL) Then
                    .FormFieldSetValue("Secteur", "Sect. : " & facture.SecteurCL)
                Else
                    .FormFieldSetValue("Secteur", "")
                End If
                ' The page count is fixed text and is not computed from the document.
                .FormFieldSetValue("NbPages", "P: 2")

                .FormFieldSetValue("NomEleveur", facture.Destinataire1)
                .FormFieldSetValue("Adresse", facture.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", facture.CodePostalCommune)

                .FormFieldSetValue("Categorie", cotisation.Categorie)

                ' The extra note goes only to members flagged AdherantNotificationElectronique;
                ' for the others the field is written empty.
                If cotisation.AdherantNotificationElectronique Then
                    .FormFieldSetValue("InfoNotif", "(En cas de problème sur Est-Elevage ou d’ordinateur)")
                Else
                    .FormFieldSetValue("InfoNotif", "")
                End If

                ' Taken from the invoice's Annee, not from _Annee, so the printed year follows the
                ' invoice.
                .FormFieldSetValue("Annee", facture.Annee.Notation4Chiffres)

                ' The deadline is the edition date plus 21 days, so an edition on 10 March gives
                ' 31 March. Because reprints use the stored edition date, a reprint shows the
                ' original deadline. Both fields get the same value.
                .FormFieldSetValue("DtLimite1", dtEdition.AddDays(21).ToShortDateString)
                .FormFieldSetValue("DtLimite2", dtEdition.AddDays(21).ToShortDateString)

                ' The same first-sending date fills both fields.
                .FormFieldSetValue("DtEnvoiInit1", dtPremierEnvoi.ToShortDateString)
                .FormFieldSetValue("DtEnvoiInit2", dtPremierEnvoi.ToShortDateString)

                ' The amount still due on the invoice, formatted as currency with two decimals.
                .FormFieldSetValue("SommeAPayer", facture.RestePayer.ToCurrencyString(2))

                ' Joins category and cattle count, so Categorie "B" with NombreBovins 12 gives "B
                ' - 12".
                .FormFieldSetValue("CatEtNb", "{0} - {1}".ToFormatInvariant(cotisation.Categorie, cotisation.NombreBovins))

                ' The tiers number and recipient name appear a second time, in their own fields of
                ' the template.
                .FormFieldSetValue("Cheptel2", cheptelID)
                .FormFieldSetValue("NomEleveur2", facture.Destinataire1)

            End With

        End Sub

        ''' <summary>
        ''' Same steps as Write2006, plus the CkLivre and CommandeLivre fields that depend on
        ''' electronic notification.
        ''' </summary>
        Private Shared Sub Write2007(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            Dim cotisation As Cotisation = e.DataEntity
            Dim facture As Facture = cotisation.Facture

            'Infos de l'histo cotise
            Dim cheptelID As String = facture.Tiers.FormattedNumeroTiers

            Dim dtPremierEnvoi As Date
            Dim dtEdition As Date

            'ATTENTION date d'édition car peut avoir changé au moment de la saisie du reçu!
            'DateTime.Today par DateTime.Now

            If facture.EditionAppelCotisation Is Nothing Then
                Throw New InvalidOperationException("Aucun historique d'édition n'a été trouvé pour la facture ID={0}.".ToFormatInvariant(facture.IdFacture))
            End If

            If e.ModeEdition = ModeEditionDocument.Reimpression Then
                dtEdition = e.EditHistoView.DateHeureEdition
                Dim RangSuiviCourant As Byte = e.EditHistoView.Rang
                ' Same rank rule as in Write2006: a reprint at Rang 1 reads GetSuivi(0).
                Dim suivi As IEditHistoSuivi = facture.EditionAppelCotisation.GetSuivi(CByte(RangSuiviCourant - 1))
                If suivi Is Nothing Then
                    Throw New InvalidOperationException("Aucun historique d'édition n'a été trouvé pour la facture ID={0} dans le cadre de la réédition.".ToFormatInvariant(facture.IdFacture))
                End If
                dtPremierEnvoi = suivi.DateHeureEdition
            Else
                dtEdition = DateTime.Now
                dtPremierEnvoi = facture.EditionAppelCotisation.DernierSuivi.DateHeureEdition
            End If

            With e.Document

                .FormFieldSetValue("DtEdition", dtEdition.ToShortDateString)

                .FormFieldSetValue("Cheptel1", cheptelID)
                If Not String.IsNullOrEmpty(facture.SecteurCL) Then
                    .FormFieldSetValue("Secteur", "Sect. : " & facture.SecteurCL)
                Else
                    .FormFieldSetValue("Secteur", "")
                End If
                .FormFieldSetValue("NbPages", "P: 2")

                .FormFieldSetValue("NomEleveur", facture.Destinataire1)
                .FormFieldSetValue("Adresse", facture.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", facture.CodePostalCommune)

                .FormFieldSetValue("Categorie", cotisation.Categorie)

                If cotisation.AdherantNotificationElectronique Then
                    .FormFieldSetValue("InfoNotif", "(En cas de problème sur Est-Elevage ou d’ordinateur)")

                    ' For electronic-notification members CkLivre receives "q" and the order label
                    ' names the 2006 book; for other members both fields are written empty.
                    .FormFieldSetValue("CkLivre", "q")
                    .FormFieldSetValue("CommandeLivre", "mon livre des bovins - 2006")

                Else
                    .FormFieldSetValue("InfoNotif", "")

                    .FormFieldSetValue("CkLivre", "")
                    .FormFieldSetValue("CommandeLivre", "")

                End If

                .FormFieldSetValue("Annee", facture.Annee.Notation4Chiffres)

                .FormFieldSetValue("DtLimite1", dtEdition.AddDays(21).ToShortDateString)
                .FormFieldSetValue("DtLimite2", dtEdition.AddDays(21).ToShortDateString)

                .FormFieldSetValue("DtEnvoiInit1", dtPremierEnvoi.ToShortDateString)
                .FormFieldSetValue("DtEnvoiInit2", dtPremierEnvoi.ToShortDateString)

                .FormFieldSetValue("SommeAPayer", facture.RestePayer.ToCurrencyString(2))

                .FormFieldSetValue("CatEtNb", "{0} - {1}".ToFormatInvariant(cotisation.Categorie, cotisation.NombreBovins))

                .FormFieldSetValue("Cheptel2", cheptelID)
                .FormFieldSetValue("NomEleveur2", facture.Destinataire1)

            End With

        End Sub

        ''' <summary>
        ''' Identical to Write2007 except that the book-order label names 2007.
        ''' </summary>
        Private Shared Sub Write2008(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            Dim cotisation As Cotisation = e.DataEntity
            Dim facture As Facture = cotisation.Facture

            'Infos de l'histo cotise
            Dim cheptelID As String = facture.Tiers.FormattedNumeroTiers

            Dim dtPremierEnvoi As Date
            Dim dtEdition As Date

            'ATTENTION date d'édition car peut avoir changé au moment de la saisie du reçu!
            'DateTime.Today par DateTime.Now

            If facture.EditionAppelCotisation Is Nothing Then
                Throw New InvalidOperationException("Aucun historique d'édition n'a été trouvé pour la facture ID={0}.".ToFormatInvariant(facture.IdFacture))
            End If

            If e.ModeEdition = ModeEditionDocument.Reimpression Then
                dtEdition = e.EditHistoView.DateHeureEdition
                Dim RangSuiviCourant As Byte = e.EditHistoView.Rang
                ' Same rank rule: the follow-up one rank below the reprinted one, and a Rang of 0
                ' throws an OverflowException in CByte.
                Dim suivi As IEditHistoSuivi = facture.EditionAppelCotisation.GetSuivi(CByte(RangSuiviCourant - 1))
                If suivi Is Nothing Then
                    Throw New InvalidOperationException("Aucun historique d'édition n'a été trouvé pour la facture ID={0} dans le cadre de la réédition.".ToFormatInvariant(facture.IdFacture))
                End If
                dtPremierEnvoi = suivi.DateHeureEdition
            Else
                dtEdition = DateTime.Now
                dtPremierEnvoi = facture.EditionAppelCotisation.DernierSuivi.DateHeureEdition
            End If

            With e.Document

                .FormFieldSetValue("DtEdition", dtEdition.ToShortDateString)

                .FormFieldSetValue("Cheptel1", cheptelID)
                If Not String.IsNullOrEmpty(facture.SecteurCL) Then
                    .FormFieldSetValue("Secteur", "Sect. : " & facture.SecteurCL)
                Else
                    .FormFieldSetValue("Secteur", "")
                End If
                .FormFieldSetValue("NbPages", "P: 2")

                .FormFieldSetValue("NomEleveur", facture.Destinataire1)
                .FormFieldSetValue("Adresse", facture.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", facture.CodePostalCommune)

                .FormFieldSetValue("Categorie", cotisation.Categorie)

                If cotisation.AdherantNotificationElectronique Then
                    .FormFieldSetValue("InfoNotif", "(En cas de problème sur Est-Elevage ou d’ordinateur)")

                    .FormFieldSetValue("CkLivre", "q")
                    ' Here the order label names the 2007 book.
                    .FormFieldSetValue("CommandeLivre", "mon livre des bovins - 2007")

                Else
                    .FormFieldSetValue("InfoNotif", "")

                    .FormFieldSetValue("CkLivre", "")
                    .FormFieldSetValue("CommandeLivre", "")

                End If

                .FormFieldSetValue("Annee", facture.Annee.Notation4Chiffres)

                .FormFieldSetValue("DtLimite1", dtEdition.AddDays(21).ToShortDateString)
                .FormFieldSetValue("DtLimite2", dtEdition.AddDays(21).ToShortDateString)

                .FormFieldSetValue("DtEnvoiInit1", dtPremierEnvoi.ToShortDateString)
                .FormFieldSetValue("DtEnvoiInit2", dtPremierEnvoi.ToShortDateString)

                .FormFieldSetValue("SommeAPayer", facture.RestePayer.ToCurrencyString(2))

                .FormFieldSetValue("CatEtNb", "{0} - {1}".ToFormatInvariant(cotisation.Categorie, cotisation.NombreBovins))

                .FormFieldSetValue("Cheptel2", cheptelID)
                .FormFieldSetValue("NomEleveur2", facture.Destinataire1)

            End With

        End Sub

        Protected Overrides Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            'Pas de RAZ dans ce document
            MyBase.OnDocumentResetWrittenData(e)
            ' Nothing written by the writers is cleared; after the base call the event is simply
            ' marked handled.
            e.Handled = True

        End Sub

    End Class

End Namespace
