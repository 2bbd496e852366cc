Imports Xunit

''' <summary>
''' The contribution letters, printed by the start's cotisation command.
''' </summary>
Public Class CotisationTests
    Inherits BaseDeTest

    ''' <summary>
    ''' The unit amount grows by 0,15 € for the F.D.S.E.A. part and 0,50 € for the solidarity fund:
    ''' 1,15 alone, 1,30 with the first, 1,65 with the second and 1,80 with both.
    ''' </summary>
    <Theory>
    <InlineData(1, 1, "1,80 €")>
    <InlineData(1, 0, "1,30 €")>
    <InlineData(0, 1, "1,65 €")>
    <InlineData(0, 0, "1,15 €")>
    Public Sub GdsDetailleLesPartsChoisies(fdsea As Integer, solidarite As Integer, montantUnit As String)
        Cotisation(1, 2008)
        ' There is no WHERE clause, so invoice 1's row, the only cotisation, gets both flags.
        Sql($"UPDATE cotisation SET part_fdsea = {fdsea}, part_caisse_solidarite = {solidarite}")

        Lancer("cotisation", "Doc_Lettre_Cotis_GDS", "2008", "1")
        Lancer("cotisation", "Doc_Lettre_Cotis_GDS_Rappel", "2008", "1")

        Assert.Equal(montantUnit, Champ("Doc_Lettre_Cotis_GDS-1.txt", "MontantUnit"))
        ' The call letter and its reminder must each show a part's detail line exactly when that
        ' part is chosen.
        For Each lettre As String In {Sortie("Doc_Lettre_Cotis_GDS-1.txt"), Sortie("Doc_Lettre_Cotis_GDS_Rappel-1.txt")}
            Assert.Equal(fdsea = 1, lettre.Contains("- Cotisation F.D.S.E.A." & vbTab & ":" & vbTab & "0,15 €"))
            Assert.Equal(solidarite = 1, lettre.Contains("- Caisse solidarité sanitaire" & vbTab & ":" & vbTab & "0,50 €"))
        Next
        ' NumFact joins the order number padded to four digits with GDS and the two-digit year;
        ' for 2008 the register closes on the last day of 2007.
        Assert.Equal("0001-GDS08", Champ("Doc_Lettre_Cotis_GDS-1.txt", "NumFact"))
        Assert.Equal("31/12/2007", Champ("Doc_Lettre_Cotis_GDS-1.txt", "DtClotureLivre"))
    End Sub

    <Theory>
    <InlineData("N1", 1, 2, "P: 5")>
    <InlineData("N2", 2, 1, "P: 2")>
    Public Sub Gds2009EcritLeModeleDeSaNotification(modele As String, ecrite As Integer, annulee As Integer, pages As String)
        ' Invoice 1 stays on paper and invoice 2 takes electronic notification, so model N1 writes
        ' only invoice 1 and N2 only invoice 2, each as file -1 with its own page count.
        Cotisation(1, 2009)
        Cotisation(2, 2009)
        Sql("UPDATE cotisation SET notification_electronique = 1 WHERE id_facture = 2")

        Dim journal As String = Lancer("cotisation", "Doc_Lettre_Cotis_GDS", "2009", "--modele", modele, "1", "2")

        Assert.Contains($"Cotisation {ecrite} : écrit", journal)
        Assert.Contains($"Cotisation {annulee} : ignoré", journal)
        Assert.Equal(pages, Champ("Doc_Lettre_Cotis_GDS-1.txt", "NbPages"))
    End Sub

    <Theory>
    <InlineData("N1", 1, 2, "er", "01/03/2007")>
    <InlineData("N2", 2, 1, "ème", "01/03/2007 suivi d'un rappel le 02/04/2007")>
    Public Sub GdsRappel2007EcritLeRangDeSonModele(modele As String, ecrite As Integer, annulee As Integer, indice As String, envois As String)
        ' Invoice 1 was sent once and invoice 2 twice. N1 takes the single-send case (rank 1,
        ' suffix er), and N2 takes the two-send case (rank 2, suffix ème, with the reminder date
        ' listed).
        Cotisation(1, 2007)
        Historique(1, 1, "AppelCotisation", "2007-03-01 10:00:00")
        Cotisation(2, 2007)
        Historique(2, 2, "AppelCotisation", "2007-03-01 10:00:00", "2007-04-02 10:00:00")

        Dim journal As String = Lancer("cotisation", "Doc_Lettre_Cotis_GDS_Rappel", "2007", "--modele", modele, "1", "2")

        Assert.Contains($"Cotisation {ecrite} : écrit", journal)
        Assert.Contains($"Cotisation {annulee} : ignoré", journal)
        Assert.Equal(ecrite.ToString(), Champ("Doc_Lettre_Cotis_GDS_Rappel-1.txt", "Rang1"))
        Assert.Equal(indice, Champ("Doc_Lettre_Cotis_GDS_Rappel-1.txt", "Indice"))
        Assert.Equal(envois, Champ("Doc_Lettre_Cotis_GDS_Rappel-1.txt", "ListeEnvois"))
    End Sub

    <Fact>
    Public Sub GdsRappel2012DonneLeDelaiDuRang()
        Cotisation(1, 2012)
        Historique(1, 1, "AppelCotisation", "2012-03-01 10:00:00")
        Cotisation(2, 2012)
        Historique(2, 2, "AppelCotisation", "2012-03-01 10:00:00", "2012-04-02 10:00:00")
        ' Only rank 1 has a delay row, of 30 days; invoice 2, sent twice, is at rank 2 and gets 21
        ' days, so a rank without a row still gets a deadline.
        Sql("INSERT INTO delai_paiement_rappel VALUES (1, 30)")

        Lancer("cotisation", "Doc_Lettre_Cotis_GDS_Rappel", "2012", "1", "2")

        ' Both deadlines count from today, so the expected dates move with the day of the run.
        Assert.Equal(Date.Today.AddDays(30).ToShortDateString(), Champ("Doc_Lettre_Cotis_GDS_Rappel-1.txt", "DtLimite"))
        Assert.Equal(Date.Today.AddDays(21).ToShortDateString(), Champ("Doc_Lettre_Cotis_GDS_Rappel-2.txt", "DtLimite"))
    End Sub

    <Theory>
    <InlineData("Doc_Lettre_Cotis_Forfait", "Preview")>
    <InlineData("Doc_Lettre_Cotis_GDS_Rappel", "Simulation")>
    <InlineData("Doc_Lettre_Cotis_IPG_Rappel", "Sommaire")>
    <InlineData("Doc_Lettre_Cotis_GDS", "Facture")>
    <InlineData("Doc_Lettre_Cotis_IPG", "Reimpression")>
    Public Sub CeModeNEcritRien(document As String, mode As String)
        Cotisation(1, 2008)

        ' Each of these modes must log the cotisation as skipped and create no file, whatever the
        ' document.
        Dim journal As String = Lancer("cotisation", document, "2008", "--mode", mode, "1")

        Assert.Contains("Cotisation 1 : ignoré", journal)
        Assert.False(Existe(document & "-1.txt"))
    End Sub

    <Fact>
    Public Sub ForfaitEcritSesPartsEtNAPasDeModeleEn2011()
        Cotisation(1, 2008)
        Cotisation(2, 2011)
        Sql("UPDATE cotisation SET part_fdsea = 1")

        Lancer("cotisation", "Doc_Lettre_Cotis_Forfait", "2008", "1")
        ' The 2008 letter is written, but the 2011 run must log that there is no model and write
        ' nothing.
        Dim journal As String = Lancer("cotisation", "Doc_Lettre_Cotis_Forfait", "2011", "2")

        ' The expected text is compared character for character, including the U+FFFD after the
        ' amount, where other letters show €.
        Assert.Equal("- Cotisation F.D.S.E.A.               : " & vbTab & "0,50 " & ChrW(&HFFFD) & " ", Champ("Doc_Lettre_Cotis_Forfait-1.txt", "MontantCotVariable"))
        Assert.Contains("aucun modèle", journal)
        Assert.DoesNotContain("écrit dans", journal)
    End Sub

    <Fact>
    Public Sub ForfaitRappelDetailleLeForfait()
        Cotisation(1, 2008)
        Historique(1, 1, "AppelCotisation", "2008-03-01 10:00:00")
        ' Invoice 1 is stored at 100 € and 40 € is paid, so the reminder asks 60,00 €; the detail
        ' lists all four parts because both optional parts are on.
        Sql("UPDATE cotisation SET part_fdsea = 1, part_caisse_solidarite = 1", "INSERT INTO paiement (id_facture, montant) VALUES (1, 40)")

        Lancer("cotisation", "Doc_Lettre_Cotis_Forfait_Rappel", "2008", "1")

        Assert.Equal("- Cotisation IPG : 13,00 €  -  GDS : 3,20 €  -  F.D.S.E.A. : 0,50 €  -  Caisse solidarité sanitaire : 1,35 € ", Champ("Doc_Lettre_Cotis_Forfait_Rappel-1.txt", "DetailCotisForfait"))
        Assert.Equal("60,00 €", Champ("Doc_Lettre_Cotis_Forfait_Rappel-1.txt", "Montant"))
    End Sub

    <Fact>
    Public Sub LAppelPuisChaqueRappelEnregistrentLeRangImprime()
        Cotisation(1, 2008)

        ' The call records rank 0 and the first reminder rank 1. The simulation and the reprint of
        ' rank 1 record nothing, so the next reminder is rank 2, giving three history rows in all.
        Lancer("cotisation", "Doc_Lettre_Cotis_GDS", "2008", "1")
        Lancer("cotisation", "Doc_Lettre_Cotis_GDS_Rappel", "2008", "1")
        Dim premier As String = Champ("Doc_Lettre_Cotis_GDS_Rappel-1.txt", "Rang1")
        Lancer("cotisation", "Doc_Lettre_Cotis_GDS_Rappel", "2008", "--mode", "Simulation", "1")
        Lancer("cotisation", "Doc_Lettre_Cotis_GDS_Rappel", "2008", "--mode", "Reimpression", "--rang", "1", "1")
        Lancer("cotisation", "Doc_Lettre_Cotis_GDS_Rappel", "2008", "1")

        Assert.Equal("1", premier)
        Assert.Equal("2", Champ("Doc_Lettre_Cotis_GDS_Rappel-1.txt", "Rang1"))
        Assert.Equal(3L, Valeur("SELECT COUNT(*) FROM edit_histo e JOIN edit_histo_suivi s ON s.id_edition = e.id_edition WHERE e.type_edition = 'AppelCotisation' AND e.id_facture = 1"))
    End Sub

    <Fact>
    Public Sub UnRappelSansHistoriqueEstUneErreur()
        Cotisation(1, 2008)

        ' A reminder needs a recorded call; with no history the run throws
        ' InvalidOperationException before Lancer can check the exit code.
        Assert.Throws(Of InvalidOperationException)(Function() Lancer("cotisation", "Doc_Lettre_Cotis_Forfait_Rappel", "2008", "1"))
    End Sub

    <Fact>
    Public Sub Ipg2006ComptePagesDuLivreCategorieEtBoucles()
        Cotisation(1, 2006, "CPL A")
        ' The recursive query counts from 1 to 141 and inserts one tag number per step for the
        ' herd of invoice 1.
        Sql("INSERT INTO cheptel (id_tiers, numero, denomination, date_debut) VALUES (1, '67000001', 'GAEC 1', '2000-01-01')",
            "WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 141) INSERT INTO stock_n98 (numero_cheptel, numero_boucle) SELECT '67000001', i FROM n")

        Lancer("cotisation", "Doc_Lettre_Cotis_IPG", "2006", "1")

        ' 2 pages, 1 for paper, 3 for 5 register pages, 2 for CPL, 3 for 141 tags.
        Assert.Equal("P: 11", Champ("Doc_Lettre_Cotis_IPG-1.txt", "NbPages"))
    End Sub

    <Fact>
    Public Sub Ipg2008AccordeLaRemiseExceptionnelleAuxAdherentsRemel()
        Cotisation(1, 2008)
        ' Five paper and five electronic movements make 50,00 % online; the REMEL article, worth
        ' 0, still grants the reduction.
        Sql("UPDATE cotisation SET mouvements_papier = 5, mouvements_electronique = 5",
            "INSERT INTO article (id_facture, code_reference, montant_ttc) VALUES (1, 'REMEL', 0)")

        Lancer("cotisation", "Doc_Lettre_Cotis_IPG", "2008", "1")

        Assert.Equal("Malgré seulement 50,00 % de notifications saisies par internet, vous bénéficiez exceptionnellement de la réduction de cotisation qui représente 9,00 € cette année.",
                     Champ("Doc_Lettre_Cotis_IPG-1.txt", "InfoRemise"))
    End Sub

    <Fact>
    Public Sub Ipg2007NeLaissePasLaCommandeDuLivreAuMembreSuivant()
        Cotisation(1, 2007)
        Cotisation(2, 2007)
        ' Only invoice 1 orders the book. The same run writes invoice 2 right after it and must
        ' leave that invoice's CommandeLivre empty.
        Sql("UPDATE cotisation SET notification_electronique = 1 WHERE id_facture = 1")

        Lancer("cotisation", "Doc_Lettre_Cotis_IPG", "2007", "1", "2")

        Assert.Equal("mon livre des bovins - 2006", Champ("Doc_Lettre_Cotis_IPG-1.txt", "CommandeLivre"))
        Assert.Equal("", Champ("Doc_Lettre_Cotis_IPG-2.txt", "CommandeLivre"))
    End Sub

    <Fact>
    Public Sub IpgRappelReeditionReprendLesDatesDesEnvois()
        Cotisation(1, 2007)
        Historique(1, 1, "AppelCotisation", "2007-03-01 10:00:00", "2007-04-02 10:00:00", "2007-05-03 10:00:00")

        ' Reprinting rank 2 shows the third send, 03/05/2007, as the edition date, the second send
        ' as the first initial-send date, and a deadline 21 days later, 24/05/2007.
        Lancer("cotisation", "Doc_Lettre_Cotis_IPG_Rappel", "2007", "--mode", "Reimpression", "--rang", "2", "1")

        Assert.Equal("03/05/2007", Champ("Doc_Lettre_Cotis_IPG_Rappel-1.txt", "DtEdition"))
        Assert.Equal("02/04/2007", Champ("Doc_Lettre_Cotis_IPG_Rappel-1.txt", "DtEnvoiInit1"))
        Assert.Equal("24/05/2007", Champ("Doc_Lettre_Cotis_IPG_Rappel-1.txt", "DtLimite1"))
    End Sub

    <Fact>
    Public Sub NoticeReduitSesFormesPuisLesRetablit()
        Cotisation(1, 2006)
        Cotisation(2, 2006)
        ' The two invoices differ in notification and tag stock. The notice for invoice 1 shrinks
        ' both shapes to 0.01, and the notice for invoice 2, written next, must show them back at
        ' height 1.
        Sql("UPDATE cotisation SET notification_electronique = 1 WHERE id_facture = 1",
            "INSERT INTO cheptel (id_tiers, numero, denomination, date_debut) VALUES (2, '67000002', 'GAEC 2', '2000-01-01')",
            "INSERT INTO stock_n98 (numero_cheptel, numero_boucle) VALUES ('67000002', 'FR6700000201')")

        Lancer("cotisation", "Doc_NoticeIPG_2006", "2006", "1", "2")

        Assert.Contains("Forme 1 = visible, hauteur 0.01", Sortie("Doc_NoticeIPG_2006-1.txt"))
        Assert.Contains("Forme 2 = visible, hauteur 0.01", Sortie("Doc_NoticeIPG_2006-1.txt"))
        Assert.Contains("Forme 1 = visible, hauteur 1" & Environment.NewLine, Sortie("Doc_NoticeIPG_2006-2.txt"))
        Assert.Contains("Forme 2 = visible, hauteur 1" & Environment.NewLine, Sortie("Doc_NoticeIPG_2006-2.txt"))
    End Sub

End Class
