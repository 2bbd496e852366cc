' Fills Word form-field templates that remind a holder of an unpaid G.D.S. contribution, producing
' one letter per Cotisation. The year and model number given to the constructor drive everything.
' OnLoadingDocuments picks the template file for that year, then OnDocumentBeginWriteData sends
' each Cotisation to the matching WriteYYYY method, which reads the invoice and its dispatch
' history and sets the template's named fields. Every writer works out the reminder rank and
' edition date the same way: a reprint reuses the stored history entry, and any other mode takes
' the rank after the last follow-up and the current time. Simulation runs cancel each letter
' before any field is written.
Imports System.Linq
Imports Lordaren.Facturation.Objets
Imports Lordaren.Core.Editions
Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions
Imports GallaTor.Office.Interop
Imports GallaTor.Objets.References
Imports GallaTor.Collections.ObjectModel.Generic.Extensions

Namespace Facturation.Editions.Documents.DalteRio

    ''' <summary>
    ''' One instance serves a single contribution year and model number, both fixed at construction
    ''' and read-only, so a run for another year or model needs a new instance.
    ''' </summary>
    Friend NotInheritable Class Doc_Lettre_Cotis_GDS_Rappel
        Inherits LordarenWordDocument(Of Cotisation)

        ''' <summary>
        ''' Contribution year. It selects both the template file in OnLoadingDocuments and the
        ''' writer in OnDocumentBeginWriteData, and is compared there with the whole numbers 2007 to
        ''' 2014.
        ''' </summary>
        Private ReadOnly _Annee As Annee
        ''' <summary>
        ''' Only read for 2007, where it chooses between the first-reminder and later-reminder
        ''' templates and, in Write2007, which reminder ranks the instance may write. All other
        ''' years ignore it.
        ''' </summary>
        Private ReadOnly _NumModele As NumeroModeleDocument

        ''' <summary>
        ''' nombreExemplaires is passed through to the base constructor unchanged. numModele is
        ''' stored without any check.
        ''' </summary>
        Public Sub New(services As IServiceProvider, nombreExemplaires As Integer, annee As Annee, numModele As NumeroModeleDocument)

            MyBase.New(services, nombreExemplaires)

            ' The null check runs after the base constructor has already run. A null year throws
            ' ArgumentNullException, so _Annee is never Nothing once the instance exists.
            ArgumentNullException.ThrowIfNull(annee, NameOf(annee))

            _Annee = annee
            _NumModele = numModele

        End Sub

#Region " Documents "

        Public Overrides ReadOnly Property Description() As String
            Get
                ' The year's four-digit notation fills the {0} placeholder, so the description
                ' changes with the instance's year.
                Return "Lettre - Rappel Cotisation G.D.S - Année {0}".ToFormatInvariant(_Annee.Notation4Chiffres)
            End Get
        End Property

        Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)
            'Méthode appelée juste avant la génération des documents.
            'Modif. de 08/10/2015 : passage de OnDocumentInitializing vers OnLoadingDocuments.
            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            ' The base call comes first so that whatever model file it sets stays the default,
            ' which the year branches below then overwrite.
            MyBase.OnLoadingDocuments(e)

            'Détermination du modèle à utiliser selon l'année de cotisation :
            Dim subDir As String = IO.Path.Combine(ModeleDirectory.FullName, "Cotisation")

            ' Years outside 2007 to 2014 leave e.ModeleFileName as it was after the base call. So
            ' does 2007 with a model number other than N1 or N2. Each year's folder and
            ' file name must exist under the Cotisation template directory.
            If Me._Annee = 2007 Then
                ' In 2007 a model number other than N1 or N2 matches neither branch, so the model
                ' file set by the base call is kept.
                If Me._NumModele = NumeroModeleDocument.N1 Then
                    e.ModeleFileName = IO.Path.Combine(subDir, "2007", "COTIS_GDS_Courrier 2007 Rappel.doc")
                ElseIf Me._NumModele = NumeroModeleDocument.N2 Then
                    e.ModeleFileName = IO.Path.Combine(subDir, "2007", "COTIS_GDS_Courrier 2007 Rappel 2 et plus.doc")
                End If
            ElseIf Me._Annee = 2008 Then
                ' From 2008 on each year has one template in its own year folder, whatever the
                ' model number.
                e.ModeleFileName = IO.Path.Combine(subDir, "2008", "COTIS_GDS_Courrier 2008 Rappel.doc")
            ElseIf Me._Annee = 2009 Then
                e.ModeleFileName = IO.Path.Combine(subDir, "2009", "COTIS_GDS_Courrier 2009 Rappel.doc")
            ElseIf Me._Annee = 2010 Then
                e.ModeleFileName = IO.Path.Combine(subDir, "2010", "COTIS_GDS_Courrier 2010 Rappel.doc")
            ElseIf Me._Annee = 2011 Then
                e.ModeleFileName = IO.Path.Combine(subDir, "2011", "COTIS_GDS_Courrier 2011 Rappel.doc")
            ElseIf Me._Annee = 2012 Then
                e.ModeleFileName = IO.Path.Combine(subDir, "2012", "COTIS_GDS_Courrier 2012 Rappel.doc")
            ElseIf Me._Annee = 2013 Then
                e.ModeleFileName = IO.Path.Combine(subDir, "2013", "COTIS_GDS_Courrier 2013 Rappel.doc")
            ElseIf Me._Annee = 2014 Then
                e.ModeleFileName = IO.Path.Combine(subDir, "2014", "COTIS_GDS_Courrier 2014 Rappel.doc")
            End If

        End Sub

        ''' <summary>
        ''' Runs for each Cotisation before its fields are written. It decides whether the letter is
        ''' produced at all, and which year's writer fills it.
        ''' </summary>
        Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
            'Méthode appelée juste avant la génération du document.
            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            MyBase.OnDocumentBeginWriteData(e)

            ' In simulation mode the letter is cancelled and marked handled before any writer
            ' runs. No history lookup happens, so a Cotisation with no edition history does not
            ' throw here.
            If e.ModeEdition = ModeEditionDocument.Simulation Then
                e.Cancel = True
                e.Handled = True
                Return
            End If

            ' Handled is set only after the writer returns. If a writer throws, or cancels as
            ' Write2007 can, the code after it still differs: a throw skips the assignment. Years
            ' outside 2007 to 2014 run no writer and leave Handled as the base call left it.
            If Me._Annee = 2007 Then
                Write2007(e)
                e.Handled = True
            ElseIf Me._Annee = 2008 Then
                Write2008(e)
                e.Handled = True
            ElseIf Me._Annee = 2009 Then
                Write2009(e)
                e.Handled = True
            ElseIf Me._Annee = 2010 Then
                Write2010(e)
                e.Handled = True
            ElseIf Me._Annee = 2011 Then
                Write2011(e)
                e.Handled = True
            ElseIf Me._Annee = 2012 Then
                Write2012(e)
                e.Handled = True
            ElseIf Me._Annee = 2013 Then
                Write2013(e)
                e.Handled = True
            ElseIf Me._Annee = 2014 Then
                Write2014(e)
                e.Handled = True
            End If

        End Sub

        ''' <summary>
        ''' This is the only writer that is not Shared, because it reads _NumModele to filter ranks.
        ''' It is also the only one that can cancel a letter after simulation mode has been ruled
        ''' out.
        ''' </summary>
        Private Sub Write2007(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            With e.DataEntity

                ' All invoice data comes from the Cotisation's Facture. Only the bovine count and
                ' the F.D.S.E.A. flag are read from the Cotisation itself.
                Dim facture As Facture = .Facture

                'Récupération des informations propres à la facture :
                Dim tiers As Tiers = facture.Tiers
                Dim num As String = tiers.FormattedNumeroTiers
                ' The invoice number is the order number in ToNumberFixedString(4) form, then
                ' "-GDS", then the invoice's year code. It is written twice, into NumFact and
                ' NumFact2.
                Dim numFact As String = facture.NumeroOrdre.ToNumberFixedString(4) & "-GDS" & facture.CodeAnnee

                Dim rang As Byte
                Dim dteEdition As Date

                ' A missing edition history throws before the mode is tested. Reprints therefore
                ' need it too, and the rank count below relies on it being present.
                If facture.EditionAppelCotisation Is Nothing Then
                    Throw New InvalidOperationException("Aucun historique d'édition n'a été trouvé pour la facture ID={0}.".ToFormatInvariant(facture.IdFacture))
                ElseIf e.ModeEdition = ModeEditionDocument.Reimpression Then
                    ' A reprint reuses the stored date and rank of the history entry being
                    ' reprinted. The letter, including its due date and the dispatch list, then
                    ' comes out as it was first printed.
                    dteEdition = e.EditHistoView.DateHeureEdition
                    rang = e.EditHistoView.Rang
                Else
                    dteEdition = Date.Now
                    ' A new edition takes the current time and the rank after the last follow-up.
                    ' For example, a last follow-up of rank 1 makes this letter rank 2. CByte
                    ' throws OverflowException if the sum exceeds 255.
                    rang = CByte(facture.EditionAppelCotisation.DernierSuivi.Rang + 1)
                End If

                'Sélection d'un unique modèle :
                Dim flgWrite As Boolean = False

                ' 2007 is the only year with two templates, and each instance writes only the
                ' ranks that belong to its model. Rank 1 goes with N1 and rank 2 and above
                ' with N2. Any other pairing, including rank 0, cancels the document.
                If rang = 1 And _NumModele = NumeroModeleDocument.N1 Then : flgWrite = True
                ElseIf rang > 1 And _NumModele = NumeroModeleDocument.N2 Then : flgWrite = True
                End If

                ' The letter is cancelled without setting Handled, and nothing has been written to
                ' the document yet.
                If flgWrite = False Then
                    'Le rang ne nécessite pas l'édition d'un rappel.
                    e.Cancel = True
                    Return
                End If

                'Ecriture dans le modèle de Document :
                With e.Document

                    ' ToShortDateString uses the current culture's short date pattern, so the
                    ' printed date format follows the machine's culture.
                    .FormFieldSetValue("DtEdition", dteEdition.ToShortDateString)
                    ' The holder number also fills NumCheptel and NumCheptel2 further down. The
                    ' Secteur field that follows gets an empty string when SecteurCL is null or
                    ' empty, so the "Sect. : " prefix appears only with a value.
                    .FormFieldSetValue("NumCheptel1", num)
                    'Secteur :
                    If Not String.IsNullOrEmpty(facture.SecteurCL) Then : .FormFieldSetValue("Secteur", "Sect. : " & facture.SecteurCL)
                    Else : .FormFieldSetValue("Secteur", "")
                    End If
                    .FormFieldSetValue("NumFact", numFact)
                    .FormFieldSetValue("NomEleveur", facture.Destinataire1)
                    ' Address lines come from AdresseSeuleFormatted via ToPrintString. Postal code
                    ' and town go in their own field just after.
                    .FormFieldSetValue("Adresse", facture.AdresseSeuleFormatted.ToPrintString)
                    .FormFieldSetValue("CPVille", facture.CodePostalCommune)
                    .FormFieldSetValue("Annee", facture.Annee.Notation4Chiffres)
                    ' Rang1 and Indice together print an ordinal. Rank 1 gives "1" and "er", and
                    ' rank 3 gives "3" and "ème".
                    .FormFieldSetValue("Rang1", rang.ToNumberString)

                    If rang = 1 Then : .FormFieldSetValue("Indice", "er")
                    Else : .FormFieldSetValue("Indice", "ème")
                    End If

                    ' The payment deadline is fixed at 21 days after the edition date. An edition
                    ' on 10 March gives 31 March, and a reprint counts from its stored date.
                    .FormFieldSetValue("DtLimite", dteEdition.AddDays(21).ToShortDateString)

                    ' The follow-ups are sorted by rank so that dates are listed in rank order,
                    ' whatever order the history collection holds them in.
                    Dim suivis As EditHistoSuiviFactCollection = EditHistoSuiviFactCollection.NewInstance(facture.EditionAppelCotisation.Suivis.OrderBy(Function(suiv As EditHistoSuiviFact) suiv.Rang))
                    Dim sb As New Text.StringBuilder
                    ' Rank 0 contributes the bare date, rank 1 adds " suivi d'un rappel le " and
                    ' its date, and higher ranks add " et le " and a date. With ranks 0, 1 and 2
                    ' the text reads d0 suivi d'un rappel le d1 et le d2.
                    For Each suivi As IEditHistoSuivi In suivis
                        If suivi.Rang = 0 Then : sb.Append(suivi.DateHeureEdition.ToShortDateString)
                        ElseIf suivi.Rang = 1 Then : sb.Append(" suivi d'un rappel le " & suivi.DateHeureEdition.ToShortDateString)
                        Else : sb.Append(" et le " + suivi.DateHeureEdition.ToShortDateString)
                        End If
                        ' The loop stops after the entry just before this letter's rank. For rank
                        ' 3 with entries 0 to 4, only 0, 1 and 2 are listed. If no entry has rank
                        ' rang - 1, every entry is appended.
                        If suivi.Rang = rang - 1 Then : Exit For
                        End If
                    Next
                    .FormFieldSetValue("ListeEnvois", sb.ToString)

                    'Recherche si tiers soumis à la F.D.S.E.A. :
                    If e.DataEntity.AvecPartFdsea Then
                        ' The F.D.S.E.A. line is fixed text with a hard-coded amount. It is not
                        ' computed from any rate, and it is blanked when the Cotisation has no
                        ' F.D.S.E.A. part.
                        .FormFieldSetValue("MontantCotFDSEA", "- Cotisation F.D.S.E.A.  par animal :   0,15 €")
                    Else
                        .FormFieldSetValue("MontantCotFDSEA", "")
                    End If

                    ' The amount printed is what remains to be paid on the invoice, not its gross
                    ' total. The same value goes into Montant2 below.
                    .FormFieldSetValue("Montant", facture.RestePayer.ToCurrencyString(2))

                    ' The bovine count is printed with zero decimals.
                    .FormFieldSetValue("NbBovins", e.DataEntity.NombreBovins.ToNumberString(0))
                    ' The block from here repeats the holder number, name, invoice number, rank,
                    ' year and amount in the template's second set of fields. A change to one copy
                    ' must be made to the other to keep them matching.
                    .FormFieldSetValue("NumCheptel", num)
                    .FormFieldSetValue("NumCheptel2", num)
                    .FormFieldSetValue("NomEleveur2", facture.Destinataire1)
                    .FormFieldSetValue("NumFact2", numFact)
                    .FormFieldSetValue("Rang2", rang.ToNumberString)
                    .FormFieldSetValue("Annee2", facture.Annee.Notation4Chiffres)
                    .FormFieldSetValue("Montant2", facture.RestePayer.ToCurrencyString(2))

                End With

            End With

        End Sub

        ''' <summary>
        ''' Unlike 2007, every rank is written here whatever the model number. No rank ever cancels
        ''' the letter.
        ''' </summary>
        Private Shared Sub Write2008(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            With e.DataEntity

                Dim facture As Facture = .Facture
                'Récupération des informations indépendantes du mode édition :
                Dim tiers As Tiers = facture.Tiers
                Dim num As String = tiers.FormattedNumeroTiers
                ' This builds the same invoice number as Write2007 through a format string: the
                ' fixed-form order number, "-GDS", then the year code.
                Dim numFact As String = "{0}-GDS{1}".ToFormatInvariant(facture.NumeroOrdre.ToNumberFixedString(4), facture.CodeAnnee)
                ' This is the base rate per animal, to which the optional parts are added. It is
                ' shown in MontantUnit.
                Dim tarif As Decimal = 1.15D
                Dim constituantMontantCotVariable = String.Empty

                ' There are four cases. F.D.S.E.A. only gives 1.30, solidarity fund only gives
                ' 1.65, both give 1.80 (0.65 being 0.15 plus 0.50), and neither keeps 1.15 with
                ' empty text.
                If Not .AvecPartCaisseSolidarite And .AvecPartFdsea Then
                    tarif += 0.15D
                    constituantMontantCotVariable = "- Cotisation F.D.S.E.A." & vbTab & ":" & vbTab & "0,15 €"
                ElseIf .AvecPartCaisseSolidarite And Not .AvecPartFdsea Then
                    tarif += 0.5D
                    constituantMontantCotVariable = "- Caisse solidarité sanitaire" & vbTab & ":" & vbTab & "0,50 €"
                ElseIf .AvecPartCaisseSolidarite And .AvecPartFdsea Then
                    tarif += 0.65D
                    constituantMontantCotVariable = "- Cotisation F.D.S.E.A." & vbTab & ":" & vbTab & "0,15 €"
                    ' When both parts apply, a line break puts both detail lines in the single
                    ' MontantCotVariable field.
                    constituantMontantCotVariable &= Environment.NewLine
                    constituantMontantCotVariable &= "- Caisse solidarité sanitaire" & vbTab & ":" & vbTab & "0,50 €"
                End If

                'Récupération des informations dépendantes du mode d'édition :
                Dim rang As Byte
                Dim dteEdition As Date

                ' The missing-history check comes before the mode test here too, so reprints also
                ' require an edition history.
                If facture.EditionAppelCotisation Is Nothing Then
                    Throw New InvalidOperationException("Aucun historique d'édition n'a été trouvé pour la facture ID={0}.".ToFormatInvariant(facture.IdFacture))
                ElseIf e.ModeEdition = ModeEditionDocument.Reimpression Then
                    dteEdition = e.EditHistoView.DateHeureEdition
                    rang = e.EditHistoView.Rang
                Else
                    dteEdition = Date.Now
                    rang = CByte(facture.EditionAppelCotisation.DernierSuivi.Rang + 1)
                End If

                'Ecriture dans le modèle de Document :
                With e.Document

                    .FormFieldSetValue("DtEdition", dteEdition.ToShortDateString)
                    .FormFieldSetValue("NumCheptel1", num)
                    .FormFieldSetValue("NumFact", numFact)
                    .FormFieldSetValue("NomEleveur", facture.Destinataire1)
                    .FormFieldSetValue("Adresse", facture.AdresseSeuleFormatted.ToPrintString)
                    .FormFieldSetValue("CPVille", facture.CodePostalCommune)
                    .FormFieldSetValue("Annee", facture.Annee.Notation4Chiffres)
                    ' Rang1 is written through an invariant format string, while Rang2 uses
                    ' ToNumberString. Both carry the same rank.
                    .FormFieldSetValue("Rang1", "{0}".ToFormatInvariant(rang))

                    If rang = 1 Then : .FormFieldSetValue("Indice", "er")
                    Else : .FormFieldSetValue("Indice", "ème")
                    End If

                    ' This is the same dispatch list as in Write2007: sorted by rank, then stopped
                    ' after rank rang - 1.
                    Dim suivis As EditHistoSuiviFactCollection = EditHistoSuiviFactCollection.NewInstance(facture.EditionAppelCotisation.Suivis.OrderBy(Function(suiv As EditHistoSuiviFact) suiv.Rang))
                    Dim sb As New Text.StringBuilder
                    For Each suivi As IEditHistoSuivi In suivis
                        If suivi.Rang = 0 Then : sb.Append(suivi.DateHeureEdition.ToShortDateString)
                        ElseIf suivi.Rang = 1 Then : sb.Append(" suivi d'un rappel le " & suivi.DateHeureEdition.ToShortDateString)
                        Else : sb.Append(" et le " & suivi.DateHeureEdition.ToShortDateString)
                        End If
                        If suivi.Rang = rang - 1 Then : Exit For
                        End If
                    Next
                    .FormFieldSetValue("ListeEnvois", sb.ToString)


                    ' A trailing space is always appended, so the field gets at least one
                    ' character even when the text above is empty.
                    .FormFieldSetValue("MontantCotVariable", constituantMontantCotVariable & " ")
                    .FormFieldSetValue("NbBovins", e.DataEntity.NombreBovins.ToNumberString(0))

                    .FormFieldSetValue("NbBovins1", e.DataEntity.NombreBovins.ToNumberString(0))
                    ' MontantUnit shows the rate computed above. Montant shows the invoice's
                    ' remaining amount and is not derived from the rate times the bovine count.
                    .FormFieldSetValue("MontantUnit", tarif.ToCurrencyString(2))
                    .FormFieldSetValue("Montant", facture.RestePayer.ToCurrencyString(2))
                    ' The deadline is fixed at 21 days after the edition date, as in 2007.
                    .FormFieldSetValue("DtLimite", dteEdition.AddDays(21).ToShortDateString)

                    .FormFieldSetValue("NumCheptel", num)
                    .FormFieldSetValue("NumCheptel2", num)
                    .FormFieldSetValue("NomEleveur2", facture.Destinataire1)
                    .FormFieldSetValue("NumFact2", numFact)
                    .FormFieldSetValue("Rang2", rang.ToNumberString)
                    .FormFieldSetValue("Annee2", facture.Annee.Notation4Chiffres)
                    .FormFieldSetValue("Montant2", facture.RestePayer.ToCurrencyString(2))

                End With
            End With

        End Sub

        ''' <summary>
        ''' The 2009 letter uses the Cheptel1 and Cheptel2 fields and a Categorie field. It has no
        ''' invoice number, no bovine count and no second copy of the amount.
        ''' </summary>
        Private Shared Sub Write2009(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            With e.DataEntity

                Dim facture As Facture = .Facture

                Dim tiers As Tiers = facture.Tiers
                ' The holder number is the only tiers value written, into both Cheptel fields.
                Dim num As String = facture.Tiers.FormattedNumeroTiers

                'Récupération des informations dépendantes du mode d'édition :
                If facture.EditionAppelCotisation Is Nothing Then
                    ' Throws for a missing edition history in every mode that reaches this method,
                    ' before the rank is computed.
                    Throw New InvalidOperationException("Aucun historique d'édition n'a été trouvé pour la facture ID={0}.".ToFormatInvariant(facture.IdFacture))
                End If

                Dim rang As Byte
                Dim dteEdition As Date

                ' A reprint reuses the stored date and rank. Otherwise the rank is the last
                ' follow-up's rank plus one, with the same CByte overflow limit at 255.
                If e.ModeEdition = ModeEditionDocument.Reimpression Then
                    dteEdition = e.EditHistoView.DateHeureEdition
                    rang = e.EditHistoView.Rang
                Else
                    dteEdition = Date.Now
                    rang = CByte(facture.EditionAppelCotisation.DernierSuivi.Rang + 1)
                End If

                'Ecriture dans le modèle de Document :
                With e.Document

                    .FormFieldSetValue("DtEdition", dteEdition.ToShortDateString)
                    .FormFieldSetValue("Cheptel2", num)
                    ' Categorie is taken from the Cotisation, not the invoice.
                    .FormFieldSetValue("Categorie", e.DataEntity.Categorie)
                    .FormFieldSetValue("Cheptel1", num)
                    .FormFieldSetValue("NomEleveur", facture.Destinataire1)
                    .FormFieldSetValue("Adresse", facture.AdresseSeuleFormatted.ToPrintString)
                    .FormFieldSetValue("CPVille", facture.CodePostalCommune)
                    .FormFieldSetValue("Annee", facture.Annee.Notation4Chiffres)
                    .FormFieldSetValue("Rang1", "{0}".ToFormatInvariant(rang))

                    If rang = 1 Then : .FormFieldSetValue("Indice", "er")
                    Else : .FormFieldSetValue("Indice", "ème")
                    End If

                    ' The dispatch list is built exactly as in the earlier years.
                    Dim suivis As EditHistoSuiviFactCollection = EditHistoSuiviFactCollection.NewInstance(facture.EditionAppelCotisation.Suivis.OrderBy(Function(suiv As EditHistoSuiviFact) suiv.Rang))
                    Dim sb As New Text.StringBuilder
                    For Each suivi As IEditHistoSuivi In suivis
                        If suivi.Rang = 0 Then : sb.Append(suivi.DateHeureEdition.ToShortDateString)
                        ElseIf suivi.Rang = 1 Then : sb.Append(" suivi d'un rappel le " & suivi.DateHeureEdition.ToShortDateString)
                        Else : sb.Append(" et le " + suivi.DateHeureEdition.ToShortDateString)
                        End If
                        If suivi.Rang = rang - 1 Then : Exit For
                        End If
                    Next
                    .FormFieldSetValue("ListeEnvois", sb.ToString)


                    ' The amount is the invoice's remaining balance, with a fixed 21-day deadline
                    ' after it.
                    .FormFieldSetValue("Montant", facture.RestePayer.ToCurrencyString(2))

                    .FormFieldSetValue("DtLimite", dteEdition.AddDays(21).ToShortDateString)

                End With
            End With

        End Sub

        ''' <summary>
        ''' Same fields as 2009 except Categorie. This method reads the Cotisation through
        ''' e.DataEntity, not a With block.
        ''' </summary>
        Private Shared Sub Write2010(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            ' Every value except the rank and the dispatch history comes from the invoice.
            Dim facture As Facture = e.DataEntity.Facture

            Dim num = facture.Tiers.FormattedNumeroTiers

            If facture.EditionAppelCotisation Is Nothing Then
                Throw New InvalidOperationException("Aucun historique d'édition n'a été trouvé pour la facture ID={0}.".ToFormatInvariant(facture.IdFacture))
            End If

            Dim rang As Byte
            Dim dteEdition As Date

            ' A reprint reproduces the stored rank and date. A new edition takes the current time
            ' and the next rank.
            If e.ModeEdition = ModeEditionDocument.Reimpression Then
                dteEdition = e.EditHistoView.DateHeureEdition
                rang = e.EditHistoView.Rang
            Else
                dteEdition = Date.Now
                rang = CByte(facture.EditionAppelCotisation.DernierSuivi.Rang + 1)
            End If

            'Ecriture dans le modèle de Document :
            With e.Document
                .FormFieldSetValue("DtEdition", dteEdition.ToShortDateString())
                .FormFieldSetValue("Cheptel2", num)
                .FormFieldSetValue("Cheptel1", num)
                .FormFieldSetValue("NomEleveur", facture.Destinataire1)
                .FormFieldSetValue("Adresse", facture.AdresseSeuleFormatted.ToPrintString())
                .FormFieldSetValue("CPVille", facture.CodePostalCommune)
                .FormFieldSetValue("Annee", facture.Annee.Notation4Chiffres)
                .FormFieldSetValue("Rang1", "{0}".ToFormatInvariant(rang))

                If rang = 1 Then : .FormFieldSetValue("Indice", "er")
                Else : .FormFieldSetValue("Indice", "ème")
                End If

                ' Sorting by rank and stopping after rank rang - 1 keep only the dispatches made
                ' before this letter.
                Dim suivis = EditHistoSuiviFactCollection.NewInstance(facture.EditionAppelCotisation.Suivis.OrderBy(Function(suiv As EditHistoSuiviFact) suiv.Rang))
                Dim sb = New Text.StringBuilder()
                For Each suivi As IEditHistoSuivi In suivis
                    If suivi.Rang = 0 Then : sb.Append(suivi.DateHeureEdition.ToShortDateString)
                    ElseIf suivi.Rang = 1 Then : sb.Append(" suivi d'un rappel le " & suivi.DateHeureEdition.ToShortDateString)
                    Else : sb.Append(" et le " + suivi.DateHeureEdition.ToShortDateString)
                    End If
                    If suivi.Rang = rang - 1 Then : Exit For
                    End If
                Next
                .FormFieldSetValue("ListeEnvois", sb.ToString())

                ' The amount is the remaining balance, and the deadline is 21 days after the
                ' edition date.
                .FormFieldSetValue("Montant", facture.RestePayer.ToCurrencyString(2))
                .FormFieldSetValue("DtLimite", dteEdition.AddDays(21).ToShortDateString)

            End With

        End Sub

        ''' <summary>
        ''' Writes the same field set as Write2010, with the same 21-day deadline.
        ''' </summary>
        Private Shared Sub Write2011(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            Dim facture As Facture = e.DataEntity.Facture

            ' The holder number goes into both Cheptel fields.
            Dim num = facture.Tiers.FormattedNumeroTiers

            If facture.EditionAppelCotisation Is Nothing Then
                Throw New InvalidOperationException("Aucun historique d'édition n'a été trouvé pour la facture ID={0}.".ToFormatInvariant(facture.IdFacture))
            End If

            Dim rang As Byte
            Dim dteEdition As Date

            ' The rank and date are chosen as in every other year. A reprint keeps the original
            ' values.
            If e.ModeEdition = ModeEditionDocument.Reimpression Then
                dteEdition = e.EditHistoView.DateHeureEdition
                rang = e.EditHistoView.Rang
            Else
                dteEdition = Date.Now
                rang = CByte(facture.EditionAppelCotisation.DernierSuivi.Rang + 1)
            End If

            'Ecriture dans le modèle de Document :
            With e.Document
                .FormFieldSetValue("DtEdition", dteEdition.ToShortDateString())
                .FormFieldSetValue("Cheptel2", num)
                .FormFieldSetValue("Cheptel1", num)
                .FormFieldSetValue("NomEleveur", facture.Destinataire1)
                .FormFieldSetValue("Adresse", facture.AdresseSeuleFormatted.ToPrintString())
                .FormFieldSetValue("CPVille", facture.CodePostalCommune)
                .FormFieldSetValue("Annee", facture.Annee.Notation4Chiffres)
                .FormFieldSetValue("Rang1", "{0}".ToFormatInvariant(rang))

                If rang = 1 Then : .FormFieldSetValue("Indice", "er")
                Else : .FormFieldSetValue("Indice", "ème")
                End If

                ' The dispatch list is built from the sorted history and stops after rank rang -
                ' 1.
                Dim suivis = EditHistoSuiviFactCollection.NewInstance(facture.EditionAppelCotisation.Suivis.OrderBy(Function(suiv As EditHistoSuiviFact) suiv.Rang))
                Dim sb = New Text.StringBuilder()
                For Each suivi As IEditHistoSuivi In suivis
                    If suivi.Rang = 0 Then : sb.Append(suivi.DateHeureEdition.ToShortDateString)
                    ElseIf suivi.Rang = 1 Then : sb.Append(" suivi d'un rappel le " & suivi.DateHeureEdition.ToShortDateString)
                    Else : sb.Append(" et le " + suivi.DateHeureEdition.ToShortDateString)
                    End If
                    If suivi.Rang = rang - 1 Then : Exit For
                    End If
                Next
                .FormFieldSetValue("ListeEnvois", sb.ToString())

                .FormFieldSetValue("Montant", facture.RestePayer.ToCurrencyString(2))
                .FormFieldSetValue("DtLimite", dteEdition.AddDays(21).ToShortDateString)

            End With

        End Sub

        ''' <summary>
        ''' The same fields as 2011, but the payment deadline now depends on the reminder rank
        ''' instead of a fixed 21 days.
        ''' </summary>
        Private Shared Sub Write2012(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            Dim facture As Facture = e.DataEntity.Facture

            Dim num = facture.Tiers.FormattedNumeroTiers

            If facture.EditionAppelCotisation Is Nothing Then
                Throw New InvalidOperationException("Aucun historique d'édition n'a été trouvé pour la facture ID={0}.".ToFormatInvariant(facture.IdFacture))
            End If
            Dim rang As Byte
            Dim dteEdition As Date

            ' A reprint passes its stored rank on to the deadline calculation below, so the
            ' reprinted deadline matches the original.
            If e.ModeEdition = ModeEditionDocument.Reimpression Then
                dteEdition = e.EditHistoView.DateHeureEdition
                rang = e.EditHistoView.Rang
            Else
                dteEdition = Date.Now
                rang = CByte(facture.EditionAppelCotisation.DernierSuivi.Rang + 1)
            End If

            'Ecriture dans le modèle de Document :
            With e.Document
                .FormFieldSetValue("DtEdition", dteEdition.ToShortDateString())
                .FormFieldSetValue("Cheptel2", num)
                .FormFieldSetValue("Cheptel1", num)
                .FormFieldSetValue("NomEleveur", facture.Destinataire1)
                .FormFieldSetValue("Adresse", facture.AdresseSeuleFormatted.ToPrintString())
                .FormFieldSetValue("CPVille", facture.CodePostalCommune)
                .FormFieldSetValue("Annee", facture.Annee.Notation4Chiffres)
                .FormFieldSetValue("Rang1", "{0}".ToFormatInvariant(rang))

                If rang = 1 Then : .FormFieldSetValue("Indice", "er")
                Else : .FormFieldSetValue("Indice", "ème")
                End If

                ' The dispatch list is unchanged from earlier years.
                Dim suivis = EditHistoSuiviFactCollection.NewInstance(facture.EditionAppelCotisation.Suivis.OrderBy(Function(suiv As EditHistoSuiviFact) suiv.Rang))
                Dim sb = New Text.StringBuilder()
                For Each suivi As IEditHistoSuivi In suivis
                    If suivi.Rang = 0 Then : sb.Append(suivi.DateHeureEdition.ToShortDateString)
                    ElseIf suivi.Rang = 1 Then : sb.Append(" suivi d'un rappel le " & suivi.DateHeureEdition.ToShortDateString)
                    Else : sb.Append(" et le " + suivi.DateHeureEdition.ToShortDateString)
                    End If
                    If suivi.Rang = rang - 1 Then : Exit For
                    End If
                Next
                .FormFieldSetValue("ListeEnvois", sb.ToString())

                .FormFieldSetValue("Montant", facture.RestePayer.ToCurrencyString(2))
                ' The number of days added comes from Cotisation.DonneDelaiPaiementRappel for this
                ' rank, counted from the edition date.
                .FormFieldSetValue("DtLimite", dteEdition.AddDays(Cotisation.DonneDelaiPaiementRappel(rang)).ToShortDateString)

            End With

        End Sub

        ''' <summary>
        ''' The 2013 letter splits the amount into a part without the optional contribution, the
        ''' optional part alone, and their sum.
        ''' </summary>
        Private Shared Sub Write2013(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            With e.DataEntity

                Dim facture As Facture = .Facture

                Dim tiers As Tiers = .Facture.Tiers
                Dim num As String = tiers.FormattedNumeroTiers

                'Récupération des informations dépendantes du mode d'édition :

                If facture.EditionAppelCotisation Is Nothing Then
                    Throw New InvalidOperationException("Aucun historique d'édition n'a été trouvé pour la facture ID={0}.".ToFormatInvariant(facture.IdFacture))
                End If

                Dim rang As Byte
                Dim dteEdition As Date

                ' The rank and date follow the shared rule: stored values for a reprint, otherwise
                ' the next rank and now.
                If e.ModeEdition = ModeEditionDocument.Reimpression Then
                    dteEdition = e.EditHistoView.DateHeureEdition
                    rang = e.EditHistoView.Rang
                Else
                    dteEdition = Date.Now
                    rang = CByte(facture.EditionAppelCotisation.DernierSuivi.Rang + 1)
                End If

                'Ecriture dans le modèle de Document :
                With e.Document

                    .FormFieldSetValue("DtEdition", dteEdition.ToShortDateString)
                    .FormFieldSetValue("Cheptel2", num)
                    .FormFieldSetValue("Cheptel1", num)
                    .FormFieldSetValue("NomEleveur", facture.Destinataire1)
                    .FormFieldSetValue("Adresse", facture.AdresseSeuleFormatted.ToPrintString)
                    .FormFieldSetValue("CPVille", facture.CodePostalCommune)
                    .FormFieldSetValue("Annee", facture.Annee.Notation4Chiffres)
                    .FormFieldSetValue("Rang1", "{0}".ToFormatInvariant(rang))

                    If rang = 1 Then : .FormFieldSetValue("Indice", "er")
                    Else : .FormFieldSetValue("Indice", "ème")
                    End If

                    ' The dispatch list is built the same way as in every other year.
                    Dim suivis As EditHistoSuiviFactCollection = EditHistoSuiviFactCollection.NewInstance(
                        facture.EditionAppelCotisation.Suivis.OrderBy(Function(suiv As EditHistoSuiviFact) suiv.Rang))
                    Dim sb As New Text.StringBuilder
                    For Each suivi As IEditHistoSuivi In suivis
                        If suivi.Rang = 0 Then : sb.Append(suivi.DateHeureEdition.ToShortDateString)
                        ElseIf suivi.Rang = 1 Then : sb.Append(" suivi d'un rappel le " & suivi.DateHeureEdition.ToShortDateString)
                        Else : sb.Append(" et le " + suivi.DateHeureEdition.ToShortDateString)
                        End If
                        If suivi.Rang = rang - 1 Then : Exit For
                        End If
                    Next
                    .FormFieldSetValue("ListeEnvois", sb.ToString)

                    ' These amounts come from the Cotisation totals, not the invoice's remaining
                    ' balance. A total of 120.00 without the optional part and 15.00 for it gives
                    ' 135.00 in MontantTotalFNB.
                    .FormFieldSetValue("Montant", e.DataEntity.TotalTtcSansFacultatif.ToCurrencyString(2))
                    .FormFieldSetValue("MontantFNB", e.DataEntity.TotalTtcFacultatifSeul.ToCurrencyString(2))
                    .FormFieldSetValue("MontantTotalFNB", (e.DataEntity.TotalTtcSansFacultatif + e.DataEntity.TotalTtcFacultatifSeul).ToCurrencyString(2))
                    ' The deadline depends on the rank, as in 2012.
                    .FormFieldSetValue("DtLimite", dteEdition.AddDays(Cotisation.DonneDelaiPaiementRappel(rang)).ToShortDateString)

                End With
            End With

        End Sub

        ''' <summary>
        ''' The 2014 letter writes a single amount, the Cotisation's total including tax. It has no
        ''' optional-part split.
        ''' </summary>
        Private Shared Sub Write2014(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            With e.DataEntity

                Dim facture As Facture = .Facture

                Dim tiers As Tiers = .Facture.Tiers
                Dim num As String = tiers.FormattedNumeroTiers

                'Récupération des informations dépendantes du mode d'édition :

                If facture.EditionAppelCotisation Is Nothing Then
                    Throw New InvalidOperationException("Aucun historique d'édition n'a été trouvé pour la facture ID={0}.".ToFormatInvariant(facture.IdFacture))
                End If

                Dim rang As Byte
                Dim dteEdition As Date

                ' A reprint takes the stored date and rank. Any other mode takes the current time
                ' and the last follow-up's rank plus one.
                If e.ModeEdition = ModeEditionDocument.Reimpression Then
                    dteEdition = e.EditHistoView.DateHeureEdition
                    rang = e.EditHistoView.Rang
                Else
                    dteEdition = Date.Now
                    rang = CByte(facture.EditionAppelCotisation.DernierSuivi.Rang + 1)
                End If

                'Ecriture dans le modèle de Document :
                With e.Document

                    .FormFieldSetValue("DtEdition", dteEdition.ToShortDateString)
                    .FormFieldSetValue("Cheptel2", num)
                    .FormFieldSetValue("Cheptel1", num)
                    .FormFieldSetValue("NomEleveur", facture.Destinataire1)
                    .FormFieldSetValue("Adresse", facture.AdresseSeuleFormatted.ToPrintString)
                    .FormFieldSetValue("CPVille", facture.CodePostalCommune)
                    .FormFieldSetValue("Annee", facture.Annee.Notation4Chiffres)
                    .FormFieldSetValue("Rang1", "{0}".ToFormatInvariant(rang))

                    If rang = 1 Then : .FormFieldSetValue("Indice", "er")
                    Else : .FormFieldSetValue("Indice", "ème")
                    End If

                    ' The dispatch list is built as in the earlier years.
                    Dim suivis As EditHistoSuiviFactCollection = EditHistoSuiviFactCollection.NewInstance(
                        facture.EditionAppelCotisation.Suivis.OrderBy(Function(suiv As EditHistoSuiviFact) suiv.Rang))
                    Dim sb As New Text.StringBuilder
                    For Each suivi As IEditHistoSuivi In suivis
                        If suivi.Rang = 0 Then : sb.Append(suivi.DateHeureEdition.ToShortDateString)
                        ElseIf suivi.Rang = 1 Then : sb.Append(" suivi d'un rappel le " & suivi.DateHeureEdition.ToShortDateString)
                        Else : sb.Append(" et le " + suivi.DateHeureEdition.ToShortDateString)
                        End If
                        If suivi.Rang = rang - 1 Then : Exit For
                        End If
                    Next
                    .FormFieldSetValue("ListeEnvois", sb.ToString)

                    ' Unlike 2007 to 2012, the amount is the Cotisation's full total, not the
                    ' invoice's remaining balance.
                    .FormFieldSetValue("Montant", e.DataEntity.TotalTtc.ToCurrencyString(2))
                    ' The deadline comes from the rank-dependent delay and is counted from the
                    ' edition date.
                    .FormFieldSetValue("DtLimite", dteEdition.AddDays(Cotisation.DonneDelaiPaiementRappel(rang)).ToShortDateString)

                End With
            End With

        End Sub

        ''' <summary>
        ''' After the base reset, the event is marked handled for every year and every mode, with no
        ''' per-year difference.
        ''' </summary>
        Protected Overrides Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
            MyBase.OnDocumentResetWrittenData(e)

            e.Handled = True
        End Sub

#End Region

    End Class

End Namespace
