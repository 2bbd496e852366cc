Imports GallaTor.Data
Imports GallaTor.Objets.References
Imports Lordaren.Core.Data
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Objets.Extractions.DalteRio
Imports Xunit

''' <summary>
''' The milk-recording extraction of March 2008, for service 10: herds 67000001 (on direct debit,
''' exempt), 67000002 (debit ended, exempt from April) and 68000003.
''' </summary>
Public Class ControleLaitierTests
    Inherits BaseDeTest

    ''' <summary>
    ''' Each herd gets two milk-recording rows, one for March (control on 2008-03-15, 45 head) and
    ''' one for February, so the extraction must keep only the month it is given. The
    ''' debit-membership and exemption dates decide who is debited and who is exempt on 2008-03-31.
    ''' </summary>
    Public Sub New()
        Sql("INSERT INTO organisme VALUES ('EDE67', NULL)", "INSERT INTO categorie_prestation VALUES ('EDE67', 'CLAIT', NULL)",
            "INSERT INTO type_complement_cheptel VALUES ('FACL_BAXCO', 'EDE67', NULL)", "INSERT INTO prestation VALUES (10, 'CLAIT', NULL)",
            "INSERT INTO protocole_pesee_cl VALUES ('A', '2', '4', 2)")
        For Each cheptel As String In {"67000001", "67000002", "68000003"}
            ' The third party's id is the herd number after its fifth character: 67000001 gives 1
            ' and 68000003 gives 3.
            Dim id As Integer = CInt(cheptel.Substring(5))
            ' The postcode is the herd's first two digits followed by 000, which puts herds 1 and
            ' 2 in department 67 and herd 3 in 68.
            Sql($"INSERT INTO tiers VALUES ({id}, 'T{id}', 'Eleveur {id}', NULL, NULL, '{cheptel.Substring(0, 2)}000', 'Commune {id}')",
                $"INSERT INTO cheptel (id_tiers, numero, denomination, date_debut) VALUES ({id}, '{cheptel}', 'GAEC {id}', '2000-01-01')",
                $"INSERT INTO controle_laitier VALUES ('08', 10, '{cheptel}', 'N', 'A', '{id + 1}', '4', 'S{id}', 0, '2008-03-15', 45, '200803', '2008-03-31')",
                $"INSERT INTO controle_laitier VALUES ('08', 10, '{cheptel}', 'N', 'A', '2', '4', 'S{id}', 0, '2008-02-15', 44, '200802', '2008-02-29')")
        Next
        Sql("INSERT INTO adhesion_prel_auto (numero_cheptel, code_organisme, code_categorie, date_debut, date_fin) VALUES ('67000001', 'EDE67', 'CLAIT', '2008-01-01', NULL), ('67000002', 'EDE67', 'CLAIT', '2007-01-01', '2008-02-01')",
            "INSERT INTO complement_cheptel (code_type, code_organisme, numero_cheptel, date_debut, date_fin) VALUES ('FACL_BAXCO', 'EDE67', '67000001', '2008-01-01', NULL), ('FACL_BAXCO', 'EDE67', '67000002', '2008-04-01', NULL)")
    End Sub

    Private Function Charger(handler As EventHandler(Of DataProcessingEventArgs)) As ControleLaitier2008Collection
        ' The loader takes its database path from this shared field, so it must be set to this
        ' test's new file before each load.
        NewLordarenDataWorker.FichierBase = Base
        Return ControleLaitier2008Collection.Load(New Annee(2008), Prestation.Load(10), Departement.BasRhin, 10, "03", New Date(2008, 3, 31), handler)
    End Function

    <Fact>
    Public Sub LExtractionFactureOuPreleveEtExempte()
        Dim journal As String = Lancer("controle-laitier", "2008", "10", "67", "10", "03", "2008-03-31")

        ' Herd 1's debit began in January and has no end, so it is debited; its exemption also
        ' started in January, so it is exempt.
        Assert.Contains("FR67000001 ; GAEC 1 ; Commune 1 ; 45 ; P ; Prélèvement ; AT4 ; 15/03/2008 ; S1 ; 200803 ; exempté", journal)
        ' Herd 2's debit ended on 2008-02-01, so it is invoiced; its exemption only starts on
        ' 2008-04-01, after the 2008-03-31 date passed in.
        Assert.Contains("FR67000002 ; GAEC 2 ; Commune 2 ; 45 ; F ; Facture ; Inconnu ; 15/03/2008 ; S2 ; 200803 ; non exempté", journal)
        ' The department argument 67 keeps herd 68000003 out.
        Assert.DoesNotContain("68000003", journal)
    End Sub

    ''' <summary>
    ''' The journal has one line per extracted herd: 67 finds 2, 68 finds 1, 0 takes all 3, and a
    ''' maximum of 1 stops at one herd even in 67. The February rows must add no line.
    ''' </summary>
    <Theory>
    <InlineData("67", "10", 2)>
    <InlineData("68", "10", 1)>
    <InlineData("0", "10", 3)>
    <InlineData("67", "1", 1)>
    Public Sub LeDepartementEtLeMaximumBornentLExtraction(departement As String, maximum As String, cheptels As Integer)
        Dim journal As String = Lancer("controle-laitier", "2008", "10", departement, maximum, "03", "2008-03-31")

        Assert.Equal(cheptels, journal.Split(Environment.NewLine, StringSplitOptions.RemoveEmptyEntries).Length)
    End Sub

    <Fact>
    Public Sub LeGestionnaireSuitLaLecture()
        Dim positions As New List(Of Integer)

        ' The handler is passed straight to Load and collects each position it reports; the test
        ' only requires position 2 among them.
        Charger(Sub(sender, e) positions.Add(e.Position))

        Assert.Contains(2, positions)
    End Sub

    <Fact>
    Public Sub LaCopieEstUneEntiteEgaleEtSeparee()
        ' The first loaded record is copied; the copy and its third party must be new objects
        ' while every listed value matches.
        Dim controle As ControleLaitier2008 = Charger(Nothing).First()

        Dim copie As ControleLaitier2008 = controle.Copy()

        Assert.NotSame(controle, copie)
        Assert.NotSame(controle.Tiers, copie.Tiers)
        Assert.Equal(controle.NumeroCheptel.ToString(), copie.NumeroCheptel.ToString())
        Assert.Equal(controle.NomEleveur, copie.NomEleveur)
        Assert.Equal(controle.Commune, copie.Commune)
        Assert.Equal(controle.Tiers.CodePostalCommune, copie.Tiers.CodePostalCommune)
        Assert.Equal(controle.TypeContrat, copie.TypeContrat)
        Assert.Equal(controle.DateControle, copie.DateControle)
        Assert.Equal(controle.PrinonoExemptCotisationBase, copie.PrinonoExemptCotisationBase)
    End Sub

    <Fact>
    Public Sub LesSaisiesHorsReglesSontIgnorees()
        Dim controle As ControleLaitier2008 = Charger(Nothing).First()

        ' Setting 501 head is refused and leaves the loaded 45. An unparsable date label is
        ' refused and keeps 15/03/2008, while a blank label clears the date so the label reads
        ' Nothing.
        controle.NombreVachesPresentes = 501
        controle.LibelleDateControle = "pas une date"
        Dim dateGardee As String = controle.LibelleDateControle
        controle.LibelleDateControle = " "

        Assert.Equal(45, controle.NombreVachesPresentes)
        Assert.Equal("15/03/2008", dateGardee)
        Assert.Null(controle.LibelleDateControle)
    End Sub

End Class
