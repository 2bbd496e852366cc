Imports Xunit

''' <summary>
''' The order-form models, whose receipts and direct-debit notices the start prints.
''' </summary>
Public Class BonCommandeTests
    Inherits BaseDeTest

    <Theory>
    <InlineData("BonAnalysesFourrage", "recu", "ANFOU", "Doc_Recu-1.txt", "EDE_Recu Analyse fourrage.doc")>
    <InlineData("BonAnalysesFourrage", "avis", "ANFOU", "Doc_Avis_Prelevement_Auto-1.txt", "EDE_Avis prelevement Analyse fourrage.doc")>
    <InlineData("BonAppuiTechOvins", "recu", "DIVER", "Doc_Recu-1.txt", "EDE_Recu Divers.doc")>
    <InlineData("BonAppuiTechOvins", "avis", "DIVER", "Doc_Avis_Prelevement_Auto-1.txt", "EDE_Avis prelevement Divers.doc")>
    <InlineData("BonAppuiTechPorcs", "recu", "DIVER", "Doc_Recu-1.txt", "EDE_Recu Divers.doc")>
    <InlineData("BonAppuiTechPorcs", "avis", "DIVER", "Doc_Avis_Prelevement_Auto-1.txt", "EDE_Avis prelevement Divers.doc")>
    Public Sub LeModeleImprimeLeRecuOuLAvisDeSesFactures(modele As String, edition As String, categorie As String, fichier As String, gabarit As String)
        ' Invoice 1 gets order number 1 and year 2008, from which the expected 08-0001 is built:
        ' the two-digit year, then the order number padded to four digits.
        Facture(1, 2008, categorie)

        Lancer("bon-commande", modele, edition, "1")

        ' The Modele field must end with the template for the category, so each model prints its
        ' receipt and notice from its own template.
        Assert.EndsWith(gabarit, Champ(fichier, "Modele"))
        ' A receipt carries the number as NumRecu, and a direct-debit notice carries it as
        ' NumFacture.
        Assert.Equal("08-0001", Champ(fichier, If(edition = "recu", "NumRecu", "NumFacture")))
    End Sub

    <Theory>
    <InlineData("BonAnalysesFourrage", "DIVER", "AvisPrelevementAutoAnalyseFourrage")>
    <InlineData("BonAppuiTechPorcs", "ANFOU", "AvisPrelevementAutoDivers")>
    Public Sub UnAvisNePrendQueSaCategorie(modele As String, autreCategorie As String, avis As String)
        ' The invoice gets another model's category, so the notice must refuse it, log a reason
        ' naming the notice class, and write no file.
        Facture(1, 2008, autreCategorie)

        Dim journal As String = Lancer("bon-commande", modele, "avis", "1")

        Assert.Contains("Facture 1 : ignorée, non valide pour " & avis, journal)
        Assert.False(Existe("Doc_Avis_Prelevement_Auto-1.txt"))
    End Sub

End Class
