Imports GallaTor.Objets.References
Imports Lordaren.Core.Data
Imports Lordaren.Elevage.Editions.Publipostages.DalteRio
Imports Lordaren.Facturation.Editions
Imports Xunit

''' <summary>
''' The archives of the letters sent to herds, listed by the start.
''' </summary>
Public Class ArchiveTests
    Inherits BaseDeTest

    ''' <summary>
    ''' Adds one archive row with the country code always 'FR', which the listings put before the
    ''' herd number (FR67000001); the values go straight into the SQL text, so organisme, cheptel
    ''' and dateEdition must hold no quote.
    ''' </summary>
    Private Sub Archive(idEdition As Integer, codeModele As Integer, organisme As String, typeDocument As Integer, annee As Integer, cheptel As String, dateEdition As String)
        Sql($"INSERT INTO edit_histo_elevage VALUES ({idEdition}, {codeModele}, '{organisme}', {typeDocument}, {annee}, 'FR', '{cheptel}', '{dateEdition}')")
    End Sub

    <Fact>
    Public Sub LesModelesListentLeursArchivesAvecLeCheptelDuJour()
        For id As Integer = 1 To 2
            Sql($"INSERT INTO tiers VALUES ({id}, 'T{id}', 'Eleveur {id}', NULL, NULL, '67000', 'Commune {id}')")
        Next
        ' Herd 67000001 changes name on 2008-01-01, so a listing must take the name in force on
        ' each edition's date.
        Sql("INSERT INTO cheptel (id_tiers, numero, denomination, date_debut, date_fin) VALUES (1, '67000001', 'Ancien nom', '2000-01-01', '2007-12-31'), (1, '67000001', 'Nouveau nom', '2008-01-01', NULL), (2, '67000002', 'GAEC 2', '2000-01-01', NULL)")
        ' For BonCommandeCL and year 2007 only editions 1 and 2 are expected: 3 differs by model,
        ' 4 by organisme, and 5 by year, although 2006 is within the model's years 2006-2007.
        Archive(1, 2, "EDE67", 1, 2007, "67000001", "2007-05-01")
        Archive(2, 2, "EDE67", 1, 2007, "67000002", "2007-06-01")
        Archive(3, 1, "EDE67", 1, 2007, "67000002", "2007-06-01")
        Archive(4, 2, "GDS67", 1, 2007, "67000002", "2007-06-01")
        Archive(5, 2, "EDE67", 1, 2006, "67000002", "2006-06-01")
        ' Both have type 3 and year 2008, but only edition 6 is expected under
        ' CourrierRetourEnregistrementCheptel; edition 7, with model 9002, must stay out.
        Archive(6, 9001, "EDE67", 3, 2008, "67000001", "2008-02-01")
        Archive(7, 9002, "EDE67", 3, 2008, "67000002", "2008-02-01")

        Dim commandeCL As String = Lancer("archive", "BonCommandeCL", "2007")
        Dim retour As String = Lancer("archive", "CourrierRetourEnregistrementCheptel", "2008")

        Assert.Contains("Bovins - Bon de commande (CL) : modèle 2, BovinBonDeCommande, EDE67, années 2006-2007", commandeCL)
        ' Edition 1, of 2007-05-01, is before the rename, so it shows "Ancien nom"; edition 6, of
        ' 2008-02-01, shows "Nouveau nom".
        Assert.Contains("Édition 1 du 01/05/2007 : FR67000001 Ancien nom, Commune 1", commandeCL)
        Assert.Contains("Édition 2 du 01/06/2007 : FR67000002 GAEC 2, Commune 2", commandeCL)
        ' Splitting on "Édition" gives one more piece than there are matches, so exactly two
        ' editions are listed.
        Assert.Equal(2, commandeCL.Split("Édition").Length - 1)
        Assert.Contains("Édition 6 du 01/02/2008 : FR67000001 Nouveau nom", retour)
        Assert.DoesNotContain("Édition 7", retour)
    End Sub

    <Fact>
    Public Sub UneAnneeHorsDuModeleNaPasDArchive()
        Archive(1, 201, "EDE67", 2, 2007, "67000001", "2007-05-01")

        ' The model's only year is 2008, so asking for 2007 writes the refusal and lists nothing,
        ' though an archive row for 2007 exists.
        Dim journal As String = Lancer("archive", "BovinsCpbInformationMai2008", "2007")

        Assert.Contains("2007 est hors des années 2008-2008 : aucune archive.", journal)
        Assert.DoesNotContain("Édition 1", journal)
    End Sub

    <Fact>
    Public Sub LoadEntityVeutUneArchiveDeCheptel()
        Facture(1, 2008, "BOVIN")
        Historique(1, 1, "GrpCourrierRenvoiCheque", "2008-03-01 10:00:00")
        NewLordarenDataWorker.FichierBase = Base
        Dim modele As New BonCommandeCL(New Annee(2007))

        Assert.Throws(Of ArgumentNullException)(Function() modele.ChargerEntite(Nothing))
        ' Nothing is refused outright, and a billing history entry is refused as a cast error,
        ' since the model takes only herd archives.
        Assert.Throws(Of InvalidCastException)(Function() modele.ChargerEntite(EditHistoFact.Load(1)))
    End Sub

End Class
