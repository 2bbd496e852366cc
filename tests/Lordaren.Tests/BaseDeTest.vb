Imports System.Globalization
Imports System.IO
Imports Microsoft.Data.Sqlite
Imports Xunit

' The start keeps its database in one shared setting: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A new database made from Lordaren.sql for each test, and the start run on it in French.
''' </summary>
Public MustInherit Class BaseDeTest
    Implements IDisposable

    Protected ReadOnly Dossier As String = Directory.CreateTempSubdirectory("lordaren").FullName

    Protected Sub New()
        CultureInfo.CurrentCulture = New CultureInfo("fr-FR")
        Sql(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Data", "Lordaren.sql")))
    End Sub

    Protected ReadOnly Property Base As String
        Get
            Return Path.Combine(Dossier, "base.db")
        End Get
    End Property

    Protected Sub Sql(ParamArray commandes As String())
        Using connexion As New SqliteConnection("Data Source=" & Base)
            connexion.Open()
            For Each texte As String In commandes
                Using commande As SqliteCommand = connexion.CreateCommand()
                    commande.CommandText = texte
                    commande.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Protected Function Valeur(requete As String) As Object
        Using connexion As New SqliteConnection("Data Source=" & Base)
            connexion.Open()
            Using commande As SqliteCommand = connexion.CreateCommand()
                commande.CommandText = requete
                Return commande.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Runs the start with these words on the test's database; returns what it printed.
    ''' </summary>
    Protected Function Lancer(ParamArray mots As String()) As String
        Dim journal As New StringWriter()
        Assert.Equal(0, Program.Executer({"--base", Base, "--sortie", Path.Combine(Dossier, "sortie")}.Concat(mots).ToArray(), journal))
        Return journal.ToString()
    End Function

    ''' <summary>
    ''' A copy the start saved, its non-breaking spaces made plain.
    ''' </summary>
    Protected Function Sortie(fichier As String) As String
        Return File.ReadAllText(Path.Combine(Dossier, "sortie", fichier)).Replace(ChrW(&HA0), " ").Replace(ChrW(&H202F), " ")
    End Function

    ''' <summary>
    ''' The value of a field in a copy the start saved (its first line).
    ''' </summary>
    Protected Function Champ(fichier As String, nom As String) As String
        Return Sortie(fichier).Split(Environment.NewLine).First(Function(ligne) ligne.StartsWith(nom & " = ")).Substring(nom.Length + 3)
    End Function

    Protected Function Existe(fichier As String) As Boolean
        Return File.Exists(Path.Combine(Dossier, "sortie", fichier))
    End Function

    ''' <summary>
    ''' An invoice of its own third party (in department 67 unless said) for a service of that
    ''' category: 100 € stored, due a month after its creation, with a titre.
    ''' </summary>
    Protected Sub Facture(id As Integer, annee As Integer, categorie As String, Optional codePostal As String = "67000")
        Sql($"INSERT INTO tiers VALUES ({id}, 'T{id}', 'Eleveur {id}', '{id} rue du Moulin', NULL, '{codePostal}', 'Commune {id}')",
            $"INSERT INTO prestation VALUES ({id}, '{categorie}', NULL)",
            $"INSERT INTO facture (id_facture, id_tiers, id_prestation, numero_ordre, annee, net_ttc, date_creation, date_limite, numero_titre) VALUES ({id}, {id}, {id}, {id}, {annee}, 100, '{annee}-01-15', '{annee}-02-15', 'T{id}')")
    End Sub

    ''' <summary>
    ''' The cotisation of an invoice of that year: 45 head, 5 pages of register, on paper.
    ''' </summary>
    Protected Sub Cotisation(id As Integer, annee As Integer, Optional categorie As String = "A")
        Facture(id, annee, "COTIS")
        Sql($"INSERT INTO cotisation (id_facture, categorie, nombre_bovins, nombre_pages_livre) VALUES ({id}, '{categorie}', 45, 5)")
    End Sub

    ''' <summary>
    ''' A history entry of that mailing for the invoice, sent on each date in turn (rank 0, 1...).
    ''' </summary>
    Protected Sub Historique(idEdition As Integer, idFacture As Integer, typeEdition As String, ParamArray dates As String())
        Sql($"INSERT INTO edit_histo (id_edition, type_edition, id_facture) VALUES ({idEdition}, '{typeEdition}', {idFacture})")
        For rang As Integer = 0 To dates.Length - 1
            Sql($"INSERT INTO edit_histo_suivi VALUES ({idEdition}, {rang}, '{dates(rang)}')")
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SqliteConnection.ClearAllPools()
        Directory.Delete(Dossier, True)
    End Sub

End Class
