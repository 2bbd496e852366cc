Imports Xunit

''' <summary>
''' The invoice mailings, printed, reprinted and followed up by the start.
''' </summary>
Public Class PublipostageTests
    Inherits BaseDeTest

    ''' <summary>
    ''' A send date old enough that every follow-up delay used in these tests has passed.
    ''' </summary>
    Private Const Ancien As String = "2008-03-01 10:00:00"

    <Theory>
    <InlineData("RecuAnalyseFourrage", "ANFOU")>
    <InlineData("RecuBovin", "BOVIN")>
    <InlineData("RecuControleLaitier", "CLAIT")>
    <InlineData("RecuControleMat", "CMAT")>
    <InlineData("RecuDivers", "DIVER")>
    <InlineData("RecuOvinCaprin", "OVCAP")>
    <InlineData("RecuPorcins", "PORCS")>
    Public Sub UnRecuNImprimeQueSaCategorie(classe As String, categorie As String)
        ' Invoice 1 has an unrelated category and invoice 3 the category with a 2 appended, so
        ' only an exact match is printed.
        Facture(1, 2008, "AUTRE")
        Facture(2, 2008, categorie)
        Facture(3, 2008, categorie & "2")

        Dim journal As String = Lancer("publipostage", classe, "2008", "1", "2", "3")

        Assert.Contains("Facture 1 : ignoré", journal)
        Assert.Contains("Facture 2 : écrit", journal)
        Assert.Contains("Facture 3 : ignoré", journal)
        Assert.Equal(categorie, Champ("Doc_Recu-1.txt", "Categorie"))
    End Sub

    <Fact>
    Public Sub DetailTitreNImprimeQueLesTitresDeLAnneePasEncoreCopies()
        Facture(1, 2008, "BOVIN")
        Facture(2, 2008, "BOVIN")
        Facture(3, 2008, "BOVIN")
        Facture(4, 2007, "BOVIN")
        Facture(5, 2008, "BOVIN")
        ' Invoice 2 is marked not invoiced, invoice 3 has no titre and invoice 4 is from 2007.
        ' Only invoices 1 and 5 are written, 5 as the second file.
        Sql("UPDATE facture SET est_facture = 0 WHERE id_facture = 2", "UPDATE facture SET numero_titre = NULL WHERE id_facture = 3")

        Dim journal As String = Lancer("publipostage", "DetailTitre", "2008", "1", "2", "3", "4", "5")
        ' Running invoice 1 again must skip it, since its titre was copied by the first run.
        Dim deuxieme As String = Lancer("publipostage", "DetailTitre", "2008", "1")

        Assert.Contains("Facture 1 : écrit", journal)
        Assert.Contains("Facture 2 : ignoré", journal)
        Assert.Contains("Facture 3 : ignoré", journal)
        Assert.Contains("Facture 4 : ignoré", journal)
        Assert.True(Existe("Doc_Detail_Titre-2.txt"))
        Assert.Contains("Facture 1 : ignoré", deuxieme)
    End Sub

    <Fact>
    Public Sub LeBonDeCommandePrirolioVeutUnFabricant()
        ' Order 2 has no manufacturer code, so it is skipped and only order 1 gets a history
        ' entry.
        Sql("INSERT INTO commande VALUES (1, 'C-001', 'PRI'), (2, 'C-002', NULL)")

        Dim journal As String = Lancer("publipostage", "PorcinBonCommandePrirolio", "2008", "1", "2")

        Assert.Equal("PRI", Champ("Doc_Bon_Commande_Prirolio-1.txt", "CodeFabricant"))
        Assert.Contains("Commande 2 : ignoré", journal)
        Assert.Equal(1L, Valeur("SELECT COUNT(*) FROM edit_histo WHERE type_edition = 'GrpPorcinBonCommandePrirolio' AND id_commande = 1"))
    End Sub

    <Fact>
    Public Sub LaLettreDeRenvoiDeChequeEstEnregistreeDansLHistorique()
        Facture(1, 2008, "BOVIN")
        Facture(2, 2008, "BOVIN")
        Sql("INSERT INTO article (id_facture, code_reference, montant_ttc) VALUES (1, 'COT', 80), (1, 'FNB', 12.5)",
            "INSERT INTO adresse_courrier VALUES (1, 'Cabinet Compta', '5 avenue Foch', NULL, '68100', 'Mulhouse')",
            "INSERT INTO commande VALUES (1, 'C-001', 'PRI')", "UPDATE facture SET id_commande = 1 WHERE id_facture = 2")

        ' Invoice 1 is given twice and is skipped the second time. Invoice 1 has no order but has
        ' a mailing address; invoice 2 has an order and no mailing address.
        Dim journal As String = Lancer("publipostage", "LettreRenvoiCheque", "2008", "1", "2", "1")

        Assert.Contains("Facture 1 : ignoré", journal)
        Dim lettres As String = Sortie("Doc_Lettre_Renvoi_Cheque-1.txt")
        ' Articles of 80 and 12.5 give 92,50 €. With no order, the number shows as a dash, and the
        ' mailing-address name replaces the breeder's.
        Assert.Equal("92,50 €", Champ("Doc_Lettre_Renvoi_Cheque-1.txt", "Montant"))
        Assert.Equal(" - ", Champ("Doc_Lettre_Renvoi_Cheque-1.txt", "NumCommande"))
        Assert.Equal("Cabinet Compta", Champ("Doc_Lettre_Renvoi_Cheque-1.txt", "NomEleveur"))
        ' Both letters go into file -1, so invoice 2's values appear further down.
        Assert.Contains("NumCommande = C-001", lettres)
        Assert.Contains("NomEleveur = Eleveur 2", lettres)
        ' There is one rank-0 entry per distinct invoice, so the duplicate adds none.
        Assert.Equal(2L, Valeur("SELECT COUNT(*) FROM edit_histo e JOIN edit_histo_suivi s ON s.id_edition = e.id_edition WHERE e.type_edition = 'GrpCourrierRenvoiCheque' AND s.rang = 0"))
    End Sub

    <Fact>
    Public Sub LaReimpressionMontreLaPremiereEditionSansRienEnregistrer()
        Facture(1, 2008, "BOVIN")
        Historique(1, 1, "GrpCourrierRenvoiCheque", Ancien, "2008-04-02 10:00:00")

        ' A reprint shows the first send date, not the later one, and adds no follow-up row.
        Lancer("reimpression", "LettreRenvoiCheque", "2008", "1")

        Assert.Equal("01/03/2008", Champ("Doc_Lettre_Renvoi_Cheque-1.txt", "DtEdition"))
        Assert.Equal(2L, Valeur("SELECT COUNT(*) FROM edit_histo_suivi"))
    End Sub

    <Fact>
    Public Sub LaRelanceImprimeAuPlusMaxEntreesEtEnregistreLeRangSuivant()
        Facture(1, 2008, "BOVIN")
        Historique(1, 1, "GrpCourrierRenvoiCheque", Ancien)
        Facture(2, 2008, "BOVIN")
        Historique(2, 2, "GrpCourrierRenvoiCheque", Ancien)

        ' With a maximum of 1, only invoice 1 is followed up and gets rank 1; invoice 2 is neither
        ' printed nor recorded.
        Dim journal As String = Lancer("relance", "LettreRenvoiCheque", "2008", "1", "0")

        Assert.Contains("Facture 1 : écrit", journal)
        Assert.DoesNotContain("Facture 2", journal)
        Assert.Equal(1L, Valeur("SELECT COUNT(*) FROM edit_histo_suivi WHERE id_edition = 1 AND rang = 1"))
        Assert.Equal(0L, Valeur("SELECT COUNT(*) FROM edit_histo_suivi WHERE id_edition = 2 AND rang = 1"))
    End Sub

    <Fact>
    Public Sub LaRelanceLaisseLesReponsesEtLesEnvoisRecents()
        Facture(1, 2008, "BOVIN")
        Historique(1, 1, "GrpCourrierRenvoiCheque", Ancien)
        Facture(2, 2008, "BOVIN")
        Historique(2, 2, "GrpCourrierRenvoiCheque", Ancien)
        Facture(3, 2008, "BOVIN")
        Historique(3, 3, "GrpCourrierRenvoiCheque", Ancien, Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
        Facture(4, 2008, "BOVIN")
        Historique(4, 4, "GrpDetailTitre", Ancien)
        ' Invoice 2 has a reply, invoice 3 a send made now, and invoice 4 another mailing type.
        ' With the arguments 10 and 30, only invoice 1 is followed up.
        Sql("UPDATE edit_histo SET code_reponse = 'OK' WHERE id_edition = 2")

        Dim journal As String = Lancer("relance", "LettreRenvoiCheque", "2008", "10", "30")

        Assert.Contains("Facture 1 : écrit", journal)
        Assert.DoesNotContain("Facture 2", journal)
        Assert.DoesNotContain("Facture 3", journal)
        Assert.DoesNotContain("Facture 4", journal)
    End Sub

    <Fact>
    Public Sub UneReponseSortLEntreeDesNonReponsesDuDepartement()
        ' Postcodes 67000 and 67100 both fall in department 67 and 68000 does not; invoice 4's
        ' entry is another mailing type.
        Facture(1, 2008, "BOVIN", "67000")
        Historique(1, 1, "GrpCourrierRenvoiCheque", Ancien)
        Facture(2, 2008, "BOVIN", "68000")
        Historique(2, 2, "GrpCourrierRenvoiCheque", Ancien)
        Facture(3, 2008, "BOVIN", "67100")
        Historique(3, 3, "GrpCourrierRenvoiCheque", Ancien)
        Facture(4, 2008, "BOVIN", "67000")
        Historique(4, 4, "GrpDetailTitre", Ancien)

        Dim avant As String = Lancer("non-reponse", "LettreRenvoiCheque", "2008", "67")
        ' Recording the reply OK for edition 3 stores the code and takes that edition off the next
        ' non-reply list, leaving edition 1.
        Lancer("reponse", "LettreRenvoiCheque", "2008", "OK", "3")
        Dim apres As String = Lancer("non-reponse", "LettreRenvoiCheque", "2008", "67")

        Assert.Contains("Édition 1 sans réponse", avant)
        Assert.Contains("Édition 3 sans réponse", avant)
        Assert.DoesNotContain("Édition 2", avant)
        Assert.DoesNotContain("Édition 4", avant)
        Assert.Equal("OK", CStr(Valeur("SELECT code_reponse FROM edit_histo WHERE id_edition = 3")))
        Assert.Contains("Édition 1 sans réponse", apres)
        Assert.DoesNotContain("Édition 3", apres)
    End Sub

End Class
