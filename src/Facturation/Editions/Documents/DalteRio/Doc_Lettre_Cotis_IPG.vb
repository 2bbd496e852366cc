' Fills the Word letter that goes with a yearly contribution call (Cotisation), using the
' cotisation, its invoice (Facture) and the invoice's third party. The year given to the
' constructor drives two steps: OnLoadingDocuments picks the template for that year, and
' OnDocumentBeginWriteData sends the data to the writer for the same year. Only 2006, 2007 and
' 2008 are handled. For any other year no template is set here and the write event is left to the
' base class. The 2006 and 2007 writers fill Word form fields, while the 2008 writer fills
' bookmarks. All three count the pages of the mailing and show or hide shapes 1 and 2 depending on
' electronic notification. The 2007 and 2008 writers also build a discount message from the
' electronic notification rate.
Imports System.IO
Imports GallaTor
Imports GallaTor.Extensions
Imports GallaTor.Extensions.StringExtensions
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.Office.Interop
Imports Lordaren.Core.Editions
Imports Lordaren.Facturation.Objets

Namespace Facturation.Editions.Documents.DalteRio
''' <summary>
''' Lettre accompagnant l'appel de COTISATION dans le DalteRio
''' </summary>
Friend NotInheritable Class Doc_Lettre_Cotis_IPG
    Inherits LordarenWordDocument(Of Lordaren.Facturation.Objets.Cotisation)

    ''' <summary>
    ''' Year of the campaign, set once in the constructor. Both overrides compare it directly with
    ''' the integers 2006, 2007 and 2008, so the template and the writer always match the same year.
    ''' </summary>
    Private ReadOnly _Annee As Annee

    ''' <summary>
    ''' The base constructor runs before the null check, so a null year throws only after the base
    ''' has already taken the services and the number of copies.
    ''' </summary>
    Public Sub New(services As IServiceProvider, nombreExemplaires As Integer, annee As Annee)
        MyBase.New(services, nombreExemplaires)
        ArgumentNullException.ThrowIfNull(annee)
        Me._Annee = annee
    End Sub

    Public Overrides ReadOnly Property Description As String
        Get
            ' The title shows the year in four digits, for example "Année 2007" for 2007.
            Return "Lettre - Appel Cotisation I.P.G - Année {0}".ToFormatInvariant(Me._Annee.Notation4Chiffres)
        End Get
    End Property

    ''' <summary>
    ''' The base runs first, then the template path is replaced with
    ''' Cotisation/&lt;year&gt;/COTIS_EDE_Courrier &lt;year&gt;.doc under the template directory.
    ''' For a year other than 2006 to 2008, ModeleFileName keeps whatever the base set.
    ''' </summary>
    Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)
        ArgumentNullException.ThrowIfNull(e)
        MyBase.OnLoadingDocuments(e)

        Dim dir As String = Path.Combine(Me.ModeleDirectory.FullName, "Cotisation")
        If Me._Annee = 2006 Then
            e.ModeleFileName = Path.Combine(dir, "2006", "COTIS_EDE_Courrier 2006.doc")
        ElseIf Me._Annee = 2007 Then
            e.ModeleFileName = Path.Combine(dir, "2007", "COTIS_EDE_Courrier 2007.doc")
        ElseIf Me._Annee = 2008 Then
            e.ModeleFileName = Path.Combine(dir, "2008", "COTIS_EDE_Courrier 2008.doc")

        End If
    End Sub
    ''' <summary>
    ''' Called before data is written for each cotisation. A reprint is cancelled outright, and a
    ''' known year is written entirely by one of the Write methods.
    ''' </summary>
    Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
        ArgumentNullException.ThrowIfNull(e)
        MyBase.OnDocumentBeginWriteData(e)

        ' Reprints are not produced. Cancel stops the document, and Handled keeps any further
        ' default writing from running.
        If e.ModeEdition = ModeEditionDocument.Reimpression Then
            e.Cancel = True
            e.Handled = True
            Return
        End If

        ' Handled is set only after a year-specific writer has run. For other years the event
        ' stays unhandled, so default handling is still possible.
        If Me._Annee = 2006 Then
            Write2006(e)
            e.Handled = True

        ElseIf Me._Annee = 2007 Then
            Write2007(e)
            e.Handled = True

        ElseIf Me._Annee = 2008 Then
            Write2008(e)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Fills the 2006 form fields: edition date, herd numbers, sector, page count, address,
    ''' category and the text about the cattle book. The letter header and the reply slip both
    ''' receive the herd number and the breeder's name.
    ''' </summary>
    Private Shared Sub Write2006(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
        Dim cotis As Cotisation = e.DataEntity
        Dim facture As Facture = cotis.Facture
        Dim nombrePages As Integer

        Dim cheptel1 As String = facture.Tiers.FormattedNumeroTiers
        Dim cheptel As Lordaren.Elevage.Objets.Arsoe.Cheptel = TryCast(facture.Tiers, Lordaren.Elevage.Objets.Arsoe.Cheptel)
        ' Stock count used for the page count. It is 0 when the third party is not a Cheptel or
        ' has no stock list, so no tag-table pages are added.
        Dim nbNaiss98 As Integer = If(cheptel Is Nothing OrElse cheptel.StockN98Disponible Is Nothing, 0, cheptel.StockN98Disponible.Count)

        With e.Document
            If e.ModeEdition = ModeEditionDocument.Reimpression Then
                ' A reprint would use the date of the recorded edition, and a first print uses
                ' today's date in the short date format of the current culture.
                .FormFieldSetValue("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString())
            Else
                .FormFieldSetValue("DtEdition", Date.Now.ToShortDateString())
            End If
            .FormFieldSetValue("Cheptel1", cheptel1)

            If Not String.IsNullOrEmpty(facture.SecteurCL) Then
                ' An empty or missing sector prints nothing rather than a bare "Sect. : " label.
                .FormFieldSetValue("Secteur", "Sect. : " & facture.SecteurCL)
            Else
                .FormFieldSetValue("Secteur", "")
            End If

            ' Pages start at 1 and 1 more is always added. Each halving below rounds up: Mod 2 > 0
            ' adds one to the truncated half. Example for a paper member with 5 book pages,
            ' category not CPL, 30 cattle and 150 tags in stock: 1 + 1 + 1 + 3 + 0 + 3 = 9, so "P:
            ' 9".
            nombrePages = 1

            nombrePages += 1
            ' VB Or evaluates both sides. One page is added for a paper member, or for any member
            ' with tags in stock.
            If Not cotis.AdherantNotificationElectronique Or nbNaiss98 > 0 Then
                nombrePages += 1
            End If
            ' The cattle book is printed two pages per sheet. For 5 book pages, Fix(2.5) = 2, and
            ' 5 Mod 2 = 1 adds one, giving 3.
            If Not cotis.AdherantNotificationElectronique Then
                '-- Le livre : Min 5 Ligne par animal, 54 lignes par page, 2 animaux par page
                If cotis.NombrePagesLivreBovins Mod 2 > 0 Then
                    nombrePages += CInt(Fix(cotis.NombrePagesLivreBovins / 2)) + 1
                Else
                    nombrePages += CInt(Fix(cotis.NombrePagesLivreBovins / 2))
                End If
            End If
            ' Two extra pages go to CPL categories or to herds of 40 cattle or more. Categorie
            ' must have at least 3 characters, because Substring(0, 3) throws on a shorter string.
            If cotis.Categorie.Substring(0, 3) = "CPL" Or cotis.NombreBovins > 39 Then
                '-- Le livre : Min 1 Ligne par animal, 54 lignes par page,  39 animaux par page
                nombrePages += 2
            End If
            '-- Table de correspondance SE/UBO : 20 lignes par page, 70 Boucles par ligne
            If nbNaiss98 Mod 70 > 0 Then
                nombrePages += CInt(Fix(nbNaiss98 / 70)) + 1
            Else
                nombrePages += CInt(Fix(nbNaiss98 / 70))
            End If

            .FormFieldSetValue("NbPages", "P: " & nombrePages.ToNumberInvariantString)

            .FormFieldSetValue("NomEleveur", facture.Destinataire1)
            .FormFieldSetValue("Adresse", facture.AdresseSeuleFormatted.ToPrintString)
            .FormFieldSetValue("CPVille", facture.CodePostalCommune)
            .FormFieldSetValue("Categorie", cotis.Categorie)

            ' Shapes 1 and 2 are switched in opposite directions, so only one of the two template
            ' variants shows. The order fields are filled for electronic members and emptied for
            ' paper members.
            If cotis.AdherantNotificationElectronique Then
                .FormFieldSetValue("InfoLivre", "Vous trouverez en plus dans ce courrier une notice d’information IPG relative à la vérification de la liste de boucles en stock (liste jointe à ce courrier, si vous possédez des boucles pour les naissances).")
                .FormFieldSetValue("InfoLivre2", "")
                .ShapeSetVisible(1, False)
                .ShapeSetVisible(2, True)

                .FormFieldSetValue("CommandeLivre", "mon livre des bovins - 2005")
                .FormFieldSetValue("CkLivre", "q")
                .FormFieldSetValue("InfoNotif", "(En cas de problème sur Est-Elevage ou d’ordinateur)")
            Else
                .FormFieldSetValue("InfoLivre", "Nous vous fournissons également le livre des bovins 2005, qui sert de base de calcul pour la cotisation IPG.")
                .FormFieldSetValue("InfoLivre2", "Vous trouverez en plus dans ce courrier une notice d’information IPG relative au livre des bovins et à la vérification de la liste de boucles en stock (liste jointe à ce courrier, si vous possédez des boucles pour les naissances).")
                .ShapeSetVisible(1, True)
                .ShapeSetVisible(2, False)

                .FormFieldSetValue("CommandeLivre", "")
                .FormFieldSetValue("CkLivre", "")
                .FormFieldSetValue("InfoNotif", "")
            End If

            ' Payment deadline of the invoice, in the short date format of the current culture.
            .FormFieldSetValue("DtLimite", facture.DateLimitePaiement.ToShortDateString())
            ' Example: category CPL with 45 cattle gives "CPL - 45". The number is formatted with
            ' the invariant culture.
            .FormFieldSetValue("CatEtNb", "{0} - {1}".ToFormatInvariant(cotis.Categorie, cotis.NombreBovins))
            .FormFieldSetValue("Cheptel2", cheptel1)
            .FormFieldSetValue("NomEleveur2", facture.Destinataire1)
        End With
    End Sub
    ''' <summary>
    ''' Fills the 2007 form fields. There is no tag-stock table and no CPL page rule, and electronic
    ''' members get " - INT" after their category. The letter also gives the counts and rates of
    ''' paper and electronic movements, with a discount message.
    ''' </summary>
    Private Shared Sub Write2007(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
        Dim cotis As Cotisation = e.DataEntity
        Dim facture As Facture = cotis.Facture
        Dim nombrePages As Integer

        Dim cheptel1 As String = facture.Tiers.FormattedNumeroTiers
        Dim infoRemise As String = String.Empty

        With e.Document
            If e.ModeEdition = ModeEditionDocument.Reimpression Then
                .FormFieldSetValue("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString())
            Else
                .FormFieldSetValue("DtEdition", Date.Now.ToShortDateString())
            End If
            .FormFieldSetValue("Cheptel1", cheptel1)

            If Not String.IsNullOrEmpty(facture.SecteurCL) Then
                .FormFieldSetValue("Secteur", "Sect. : " & facture.SecteurCL)
            Else
                .FormFieldSetValue("Secteur", "")
            End If

            ' 2 pages always, plus the book rounded up to pairs for paper members only. Example: 7
            ' book pages gives 2 + 4 = 6.
            nombrePages = 1
            nombrePages += 1

            If Not cotis.AdherantNotificationElectronique Then
                '-- Le livre : Min 5 Ligne par animal, 54 lignes par page, 2 animaux par page
                nombrePages = nombrePages + If(cotis.NombrePagesLivreBovins Mod 2 > 0, CInt(Fix(cotis.NombrePagesLivreBovins / 2)) + 1, CInt(Fix(cotis.NombrePagesLivreBovins / 2)))
            End If

            .FormFieldSetValue("NbPages", "P: " & nombrePages.ToNumberInvariantString)

            .FormFieldSetValue("NomEleveur", facture.Destinataire1)
            .FormFieldSetValue("Adresse", facture.AdresseSeuleFormatted.ToPrintString)
            .FormFieldSetValue("CPVille", facture.CodePostalCommune)
            If cotis.AdherantNotificationElectronique Then
                ' The " - INT" suffix applies only to the Categorie field. CatEtNb below still
                ' uses the plain category.
                .FormFieldSetValue("Categorie", cotis.Categorie & " - INT")

                .ShapeSetVisible(1, False)
                .ShapeSetVisible(2, True)

                .FormFieldSetValue("CommandeLivre", "mon livre des bovins - 2006")
                .FormFieldSetValue("CkLivre", "q")
                .FormFieldSetValue("InfoNotif", "(En cas de problème sur Est-Elevage ou d’ordinateur)")
            Else
                .FormFieldSetValue("Categorie", cotis.Categorie)

                .ShapeSetVisible(1, True)
                .ShapeSetVisible(2, False)

                .FormFieldSetValue("CommandeLivre", "")
                .FormFieldSetValue("CkLivre", "")
                .FormFieldSetValue("InfoNotif", "")
            End If
            .FormFieldSetValue("CatEtNb", "{0} - {1}".ToFormatInvariant(cotis.Categorie, cotis.NombreBovins))
            .FormFieldSetValue("Cheptel2", cheptel1)
            .FormFieldSetValue("NomEleveur2", facture.Destinataire1)

            ' These counts use ToNumberString, whereas NbPages uses the invariant variant, so
            ' their formatting may depend on the culture.
            .FormFieldSetValue("NbPapier", cotis.NombreMouvementPapier.ToNumberString)
            .FormFieldSetValue("NbElectronique", cotis.NombreMouvementElectronique.ToNumberString)

            ' The line about ignored purchases appears only when at least one movement was left
            ' out of the rate.
            If cotis.NombreMouvementIgnore > 0 Then
                .FormFieldSetValue("InfoNbIgnore", "+ " & cotis.NombreMouvementIgnore.ToNumberString & " achats d’animaux étrangers ignorés dans le calcul du taux.")
            Else
                .FormFieldSetValue("InfoNbIgnore", "")
            End If

            .FormFieldSetValue("TxPapier", cotis.TauxMouvementPapier.ToPourcentString(2))
            .FormFieldSetValue("TxElec", cotis.TauxMouvementElectronique.ToPourcentString(2))
            ' The message depends on the electronic rate. A rate of 0 splits by membership, and
            ' then the cut-offs are below 0.8, from 0.8 up to 0.9, and 0.9 or more. A negative
            ' rate matches no branch, so InfoRemise stays empty. The missed discount is 0.2 per
            ' head, so 45 cattle gives 9.00.
            If cotis.TauxMouvementElectronique = 0 Then
                If cotis.AdherantNotificationElectronique Then
                    infoRemise = "Avec " & cotis.TauxMouvementElectronique.ToPourcentString(2) & " de notifications saisies par internet, vous ne bénéficiez pas de la réduction de cotisation."
                Else
                    infoRemise = "N'étant pas inscrit à un service de déclaration par internet, vous ne bénéficiez pas de la remise de cotisation. Cette remise aurait représenté " & (cotis.NombreBovins * 0.2D).ToCurrencyString(2) & " cette année."
                End If
            ElseIf cotis.TauxMouvementElectronique > 0 And cotis.TauxMouvementElectronique < 0.8 Then
                infoRemise = "Avec " & cotis.TauxMouvementElectronique.ToPourcentString(2) & " de notifications saisies par internet, vous ne bénéficiez pas de la réduction de cotisation."
            ElseIf 0.8 <= cotis.TauxMouvementElectronique And cotis.TauxMouvementElectronique < 0.9 Then
                infoRemise = "Avec " & cotis.TauxMouvementElectronique.ToPourcentString(2) & " de notifications saisies par internet, vous bénéficiez exceptionnellement cette année de la réduction de cotisation."
            ElseIf cotis.TauxMouvementElectronique >= 0.9 Then
                infoRemise = "Avec " & cotis.TauxMouvementElectronique.ToPourcentString(2) & " de notifications saisies par internet, vous bénéficiez de la réduction de cotisation."
            End If
            .FormFieldSetValue("InfoRemise", infoRemise)
        End With
    End Sub
    ''' <summary>
    ''' Fills the 2008 template through bookmarks rather than form fields. The paper branch writes a
    ''' single space instead of an empty string. Rates come from the cotisation's ready-made labels,
    ''' and an invoice article coded REMEL can grant the discount below 0.9.
    ''' </summary>
    Private Shared Sub Write2008(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
        Dim cotis As Cotisation = e.DataEntity
        Dim facture As Facture = cotis.Facture
        Dim nombrePages As Integer

        Dim cheptel1 As String = facture.Tiers.FormattedNumeroTiers
        Dim infoRemise As String = String.Empty

        With e.Document
            If e.ModeEdition = ModeEditionDocument.Reimpression Then
                .BookmarkSetTexte("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString())
            Else
                .BookmarkSetTexte("DtEdition", Date.Now.ToShortDateString())
            End If
            .BookmarkSetTexte("Cheptel1", cheptel1)

            If Not String.IsNullOrEmpty(facture.SecteurCL) Then
                .BookmarkSetTexte("Secteur", "Sect. : " & facture.SecteurCL)
            Else
                .BookmarkSetTexte("Secteur", "")
            End If

            ' Same count as 2007: 2 pages plus the cattle book rounded up to pairs for paper
            ' members.
            nombrePages = 1

            nombrePages += 1
            If Not cotis.AdherantNotificationElectronique Then
                '-- Le livre : Min 5 Ligne par animal, 54 lignes par page, 2 animaux par page
                nombrePages = nombrePages + If(cotis.NombrePagesLivreBovins Mod 2 > 0, CInt(Fix(cotis.NombrePagesLivreBovins / 2)) + 1, CInt(Fix(cotis.NombrePagesLivreBovins / 2)))
            End If

            .BookmarkSetTexte("NbPages", "P: " & nombrePages.ToNumberInvariantString)

            .BookmarkSetTexte("NomEleveur", facture.Destinataire1)
            .BookmarkSetTexte("Adresse", facture.AdresseSeuleFormatted.ToPrintString)
            .BookmarkSetTexte("CPVille", facture.CodePostalCommune)
            If cotis.AdherantNotificationElectronique Then
                .BookmarkSetTexte("Categorie", cotis.Categorie & " - INT")

                .ShapeSetVisible(1, False)
                .ShapeSetVisible(2, True)

                .BookmarkSetTexte("CommandeLivre", "mon livre des bovins - 2007")
                .BookmarkSetTexte("CkLivre", "q")
                .BookmarkSetTexte("InfoNotif", "(En cas de problème sur Est-Elevage ou d’ordinateur)")
            Else
                .BookmarkSetTexte("Categorie", cotis.Categorie)

                .ShapeSetVisible(1, True)
                .ShapeSetVisible(2, False)

                .BookmarkSetTexte("CommandeLivre", " ")
                .BookmarkSetTexte("CkLivre", " ")
                .BookmarkSetTexte("InfoNotif", " ")
            End If
            .BookmarkSetTexte("CatEtNb", "{0} - {1}".ToFormatInvariant(cotis.Categorie, cotis.NombreBovins))
            .BookmarkSetTexte("Cheptel2", cheptel1)
            .BookmarkSetTexte("NomEleveur2", facture.Destinataire1)

            ' 10.1 - ajout infos REMEL
            Dim adherantREMEL As Boolean
            ' Any article whose tariff reference is "REMEL" sets the flag. The loop scans every
            ' article and never clears the flag once it is set.
            For Each dtl As Article In facture.Articles
                If dtl.TarifArticle.CodeReference = "REMEL" Then
                    adherantREMEL = True
                End If
            Next

            .BookmarkSetTexte("NbPapier", cotis.NombreMouvementPapier.ToNumberString)
            .BookmarkSetTexte("NbElectronique", cotis.NombreMouvementElectronique.ToNumberString)
            If cotis.NombreMouvementIgnore > 0 Then
                .BookmarkSetTexte("InfoNbIgnore", "+ " & cotis.NombreMouvementIgnore.ToNumberString & " achats d’animaux étrangers ignorés dans le calcul du taux.")
            Else
                .BookmarkSetTexte("InfoNbIgnore", "")
            End If
            .BookmarkSetTexte("TxPapier", cotis.LibelleTauxMouvementPapier)
            .BookmarkSetTexte("TxElec", cotis.LibelleTauxMouvementElectronique)
            ' 2008 cut-offs: a rate of 0 gives no discount. A rate above 0 and below 0.9 gives the
            ' discount only with a REMEL article. A rate of 0.9 or more always gives it. Every
            ' message states the amount as 0.2 per head, so 120 cattle gives 24.00.
            If cotis.TauxMouvementElectronique = 0 Then
                If cotis.AdherantNotificationElectronique Then
                    infoRemise = "Avec " & cotis.LibelleTauxMouvementElectronique & " de notifications saisies par internet, vous ne bénéficiez pas de la réduction de cotisation qui aurait représenté " & (cotis.NombreBovins * 0.2D).ToCurrencyString(2) & " cette année."
                Else
                    infoRemise = "N'étant pas inscrit à un service de déclaration par voie électronique, vous ne bénéficiez pas de la remise de cotisation. Cette remise aurait représenté " & (cotis.NombreBovins * 0.2D).ToCurrencyString(2) & " cette année."
                End If
            ElseIf cotis.TauxMouvementElectronique > 0 And cotis.TauxMouvementElectronique < 0.9 Then
                If adherantREMEL Then
                    infoRemise = "Malgré seulement " & cotis.LibelleTauxMouvementElectronique & " de notifications saisies par internet, vous bénéficiez exceptionnellement de la réduction de cotisation qui représente " & (cotis.NombreBovins * 0.2D).ToCurrencyString(2) & " cette année."
                Else
                    infoRemise = "Avec " & cotis.LibelleTauxMouvementElectronique & " de notifications saisies par internet, vous ne bénéficiez pas de la réduction de cotisation qui aurait représenté " & (cotis.NombreBovins * 0.2D).ToCurrencyString(2) & " cette année."
                End If
            ElseIf cotis.TauxMouvementElectronique >= 0.9 Then
                infoRemise = "Avec " & cotis.LibelleTauxMouvementElectronique & " de notifications saisies par internet, vous bénéficiez de la réduction de cotisation qui représente " & (cotis.NombreBovins * 0.2D).ToCurrencyString(2) & " cette année."
            End If
            .BookmarkSetTexte("InfoRemise", infoRemise)
        End With
    End Sub

    ''' <summary>
    ''' After the base step, the reset is marked as handled, so nothing more is done to clear the
    ''' written values.
    ''' </summary>
    Protected Overrides Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
        MyBase.OnDocumentResetWrittenData(e)
        e.Handled = True
    End Sub

End Class
End Namespace
