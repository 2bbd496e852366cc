Option Explicit On
Option Infer Off
Option Strict On

Imports System.ComponentModel.Design
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Core.Data
Imports Lordaren.Core.Editions
Imports Lordaren.Elevage.Editions
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Facturation.Editions
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Objets.Extractions.DalteRio
Imports Lordaren.Facturation.Objets.ModeleCommande

''' <summary>
''' The start: builds the program's mailings, letters, archives and extraction from the command
''' line, on the database it names. Classes are given by their short names.
''' </summary>
Friend Module Program

    ''' <summary>
    ''' Written to the journal, with a return of 1, when the command line is incomplete or unknown.
    ''' </summary>
    Private Const Usage As String = "Lordaren --base <file.db> [--modeles <folder>] [--sortie <folder>] <command> ...
  publipostage <Class> <annee> <id>...            add invoices (orders for PorcinBonCommandePrirolio), print
  reimpression <Class> <annee> <idEdition>...     reprint history entries
  relance <Class> <annee> <max> <jours>           RechercheRelance, then print the batch
  non-reponse <Class> <annee> <departement>       RechercheNonReponse, list the batch
  reponse <Class> <annee> <code> <idEdition>...   AjouterElementRelance, then EnregistreReponse
  archive <Class> <annee>                         an Elevage archive model and its herds
  cotisation <Document> <annee> [--modele N1|N2] [--mode <mode>] [--rang <r>] <idFacture>...
  bon-commande <Model> recu|avis <idFacture>      the order-form model's receipt or notice, printed
  controle-laitier <annee> <idPrestation> <departement> <max> <periode> <dtFinMois>"

    ''' <summary>
    ''' The words each command needs, its name included.
    ''' </summary>
    Private ReadOnly MotsRequis As New Dictionary(Of String, Integer) From {
        {"publipostage", 4}, {"reimpression", 4}, {"relance", 5}, {"non-reponse", 4}, {"reponse", 5},
        {"archive", 3}, {"cotisation", 4}, {"bon-commande", 4}, {"controle-laitier", 7}}

    ''' <summary>
    ''' Exit codes: 0 on success, 1 for a usage error, and 2 for any exception, whose message alone
    ''' goes to standard error.
    ''' </summary>
    Function Main(arguments As String()) As Integer
        Try
            Return Executer(arguments, Console.Out)
        Catch erreur As Exception
            Console.Error.WriteLine(erreur.Message)
            Return 2
        End Try
    End Function

    Friend Function Executer(arguments As String(), journal As TextWriter) As Integer
        Dim options As New Dictionary(Of String, String)
        Dim mots As New List(Of String)
        Dim i As Integer = 0
        While i < arguments.Length
            ' A word starting with "--" takes the next argument as its value; a trailing "--x" has
            ' none and is kept as a word. A repeated option keeps its last value. Example: "--base
            ' a.db publipostage X 2024 5" gives base = a.db and words publipostage, X, 2024, 5.
            If arguments(i).StartsWith("--", StringComparison.Ordinal) AndAlso i + 1 < arguments.Length Then
                options(arguments(i).Substring(2)) = arguments(i + 1)
                i += 2
            Else
                mots.Add(arguments(i))
                i += 1
            End If
        End While
        ' Only a minimum word count is checked, so extra words pass; the base option is compulsory
        ' for every command.
        If mots.Count = 0 OrElse Not MotsRequis.ContainsKey(mots(0)) OrElse mots.Count < MotsRequis(mots(0)) OrElse Not options.ContainsKey("base") Then
            journal.WriteLine(Usage)
            Return 1
        End If

        ' Set before any load, since each entity load creates a fresh NewLordarenDataWorker.
        NewLordarenDataWorker.FichierBase = options("base")
        Dim services As New ServiceContainer()
        ' Models default to the relative folder "modeles"; the output folder is created if
        ' missing, and its default is "sortie".
        services.AddService(GetType(ParametresEdition), New ParametresEdition(New DirectoryInfo(options.GetValueOrDefault("modeles", "modeles")), Directory.CreateDirectory(options.GetValueOrDefault("sortie", "sortie"))))

        Select Case mots(0)
            Case "archive"
                Archiver(mots, journal)
            Case "cotisation"
                Cotiser(mots, options, services, journal)
            Case "bon-commande"
                ' Creer gets only the BonCommande, so the model needs a public constructor taking
                ' it or taking nothing.
                Dim modele As ElevageDalteRioBonCommande = DirectCast(Creer(mots(1), New BonCommande()), ElevageDalteRioBonCommande)
                Dim fact As Facture = Facture.Load(Integer.Parse(mots(3), CultureInfo.InvariantCulture))
                Dim publipostage As ElevageFacturationBaseMonoGroupPublipostage(Of Facture)
                Select Case mots(2)
                    Case "recu"
                        publipostage = modele.ChargerRecu(services, fact)
                    Case "avis"
                        publipostage = modele.ChargerAvisPrelevement(services, fact)
                    ' Reached only after the invoice has loaded.
                    Case Else
                        journal.WriteLine(Usage)
                        Return 1
                End Select
                ' Charger ignores the result of InternalAjouterElement, so an empty list is the
                ' only sign the invoice was rejected; the mailing is printed all the same.
                If publipostage.Elements.Count = 0 Then
                    journal.WriteLine("{0} : ignorée, non valide pour {1}", fact, publipostage.GetType().Name)
                End If
                publipostage.Imprimer(journal)
            Case "controle-laitier"
                ' Words are year, service id, department number cast to Departement, maximum,
                ' period and end-of-month date; each control gives one line of fields joined by "
                ' ; ".
                For Each controle As ControleLaitier2008 In ControleLaitier2008Collection.Load(New Annee(CInt(mots(1))), Prestation.Load(CInt(mots(2))), CType(CInt(mots(3)), Departement), CInt(mots(4)), mots(5), Date.Parse(mots(6), CultureInfo.InvariantCulture))
                    journal.WriteLine(String.Join(" ; ", controle.NumeroCheptel, controle.NomEleveur, controle.Commune, controle.NombreVachesPresentes, controle.TypeFacture, controle.LibelleTypeFacture,
                        controle.TypeContrat, controle.LibelleDateControle, controle.SecteurCL, controle.AnneeMoisFacture, If(controle.PrinonoExemptCotisationBase, "exempté", "non exempté")))
                Next
            Case Else
                ' All other commands: the class gets the services and the year.
                Dim publipostage As Object = Creer(mots(1), services, New Annee(CInt(mots(2))))
                ' Anything other than an order mailing is cast to an invoice mailing; a class that
                ' is neither throws, and Main reports it with exit 2.
                If TypeOf publipostage Is ElevageFacturationBaseMonoGroupPublipostage(Of Commande) Then
                    Publier(DirectCast(publipostage, ElevageFacturationBaseMonoGroupPublipostage(Of Commande)), AddressOf Commande.Load, mots, journal)
                Else
                    Publier(DirectCast(publipostage, ElevageFacturationBaseMonoGroupPublipostage(Of Facture)), AddressOf Facture.Load, mots, journal)
                End If
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' The class of the program with that short name, built with as many of the arguments as its
    ''' constructor takes.
    ''' </summary>
    Private Function Creer(nom As String, ParamArray arguments As Object()) As Object
        ' Names are compared case-sensitively; if two classes share a short name, whichever
        ' GetTypes yields first wins.
        Dim classe As Type = GetType(Program).Assembly.GetTypes().FirstOrDefault(Function(t) t.Name = nom AndAlso Not t.IsAbstract)
        If classe Is Nothing Then
            Throw New ArgumentException("Aucune classe ne s'appelle " & nom & ".", NameOf(nom))
        End If
        ' Takes the public constructor with the most parameters that does not exceed the arguments
        ' given; First throws if there is none. Arguments are taken in order, not matched by type:
        ' for Creer(name, services, annee), a constructor taking one parameter receives services.
        Dim constructeur As ConstructorInfo = classe.GetConstructors().Where(Function(c) c.GetParameters().Length <= arguments.Length).OrderByDescending(Function(c) c.GetParameters().Length).First()
        ' DoNotWrapExceptions lets a constructor's own exception reach Main with its message, not
        ' wrapped in TargetInvocationException.
        Return constructeur.Invoke(BindingFlags.DoNotWrapExceptions, Nothing, arguments.Take(constructeur.GetParameters().Length).ToArray(), CultureInfo.InvariantCulture)
    End Function

    Private Function Entiers(mots As List(Of String), debut As Integer) As IEnumerable(Of Integer)
        ' Lazy: a word that is not an integer fails only when the sequence is enumerated.
        Return mots.Skip(debut).Select(Function(mot) Integer.Parse(mot, CultureInfo.InvariantCulture))
    End Function

    Private Sub Publier(Of T As DataEntity)(publipostage As ElevageFacturationBaseMonoGroupPublipostage(Of T), charger As Func(Of Integer, T), mots As List(Of String), journal As TextWriter)
        Select Case mots(0)
            Case "publipostage"
                ' Ids start at word 3; each element is loaded by charger, a rejected one is logged
                ' and skipped, and the print runs even if none was added.
                For Each element As T In Entiers(mots, 3).Select(charger)
                    If Not publipostage.InternalAjouterElement(element) Then
                        journal.WriteLine("{0} : ignoré, non valide pour {1}", element, mots(1))
                    End If
                Next
                publipostage.Imprimer(journal)
            Case "reimpression"
                ' The ids here are history entries, not invoices or orders.
                publipostage.Reimprimer(Entiers(mots, 3).Select(AddressOf EditHistoFact.Load), journal)
            Case "relance"
                ' Words 3 and 4 are the maximum and the number of days; a class that does not
                ' implement IEditionRelance throws here.
                DirectCast(publipostage, IEditionRelance).RechercheRelance(CInt(mots(3)), CInt(mots(4)))
                publipostage.Imprimer(journal)
            Case "non-reponse"
                ' CType accepts any integer, even one that is not a defined Departement.
                DirectCast(publipostage, ISuiviReponse).RechercheNonReponse(CType(CInt(mots(3)), Departement))
                For Each edit As EditHistoFact In publipostage.Relances
                    journal.WriteLine("{0} sans réponse : {1}, {2}", edit, edit.LinkedFacture, edit.LinkedFacture.CodePostalCommune)
                Next
            Case "reponse"
                ' Word 3 is the response code, so the history ids start at word 4; they are all
                ' added before EnregistreReponse so that it sees them in Relances.
                For Each idEdition As Integer In Entiers(mots, 4)
                    DirectCast(publipostage, IEditionRelance).AjouterElementRelance(EditHistoFact.Load(idEdition))
                Next
                DirectCast(publipostage, ISuiviReponse).EnregistreReponse(mots(3))
                For Each edit As EditHistoFact In publipostage.Relances
                    journal.WriteLine("{0} : réponse {1}", edit, edit.CodeReponse)
                Next
        End Select
    End Sub

    Private Sub Archiver(mots As List(Of String), journal As TextWriter)
        ' An archive model is built from the year alone.
        Dim modele As ElevageBaseArchivePublipostage(Of Cheptel) = DirectCast(Creer(mots(1), New Annee(CInt(mots(2)))), ElevageBaseArchivePublipostage(Of Cheptel))
        ' First and Last throw if the model has no years.
        Dim annees As String = modele.Annees.First().Notation4Chiffres & "-" & modele.Annees.Last().Notation4Chiffres
        journal.WriteLine("{0} : modèle {1}, {2}, {3}, années {4}", modele.Titre, modele.CodeModele, modele.TypeDocument, modele.CodeOrganisme, annees)
        ' The archives are still listed below when the year is out of range.
        If Not modele.AnneeValide Then
            journal.WriteLine("{0} est hors des années {1} : aucune archive.", modele.Annee, annees)
        End If
        For Each edit As EditHistoElevage In modele.Archives()
            Dim cheptel As Cheptel = modele.ChargerEntite(edit)
            journal.WriteLine("{0} du {1} : {2} {3}, {4}", edit, edit.DateEdition.ToShortDateString(), cheptel.NumeroCheptel, cheptel.Denomination, cheptel.Commune)
        Next
    End Sub

    Private Sub Cotiser(mots As List(Of String), options As Dictionary(Of String, String), services As IServiceProvider, journal As TextWriter)
        ' Without options the model is N1 and the mode Normal; Enum.Parse throws on an unknown
        ' name and is case-sensitive.
        Dim modele As NumeroModeleDocument = [Enum].Parse(Of NumeroModeleDocument)(options.GetValueOrDefault("modele", "N1"))
        Dim mode As ModeEditionDocument = [Enum].Parse(Of ModeEditionDocument)(options.GetValueOrDefault("mode", "Normal"))
        ' Arguments go by position: services, the integer 1, the year, then the model number.
        Dim document As LordarenWordDocument(Of Cotisation) = DirectCast(Creer(mots(1), services, 1, New Annee(CInt(mots(2))), modele), LordarenWordDocument(Of Cotisation))
        ' Stays Nothing unless --rang is given.
        Dim vue As Func(Of Cotisation, IEditHistoSuivi) = Nothing
        If options.ContainsKey("rang") Then
            ' A rank outside 0–255 makes Byte.Parse throw.
            Dim rang As Byte = Byte.Parse(options("rang"), CultureInfo.InvariantCulture)
            vue = Function(cotis) cotis.Facture.EditionAppelCotisation.GetSuivi(rang)
        End If
        ' Only the letters Generer returns as written are recorded below.
        Dim ecrits As IList(Of Cotisation) = document.Generer(Entiers(mots, 3).Select(AddressOf Cotisation.Load).ToList(), mode, vue, True, journal)
        ' Modes other than Normal record nothing.
        If mode <> ModeEditionDocument.Normal Then
            Return
        End If
        ' Each letter written is recorded: a call starts the invoice's entry, a reminder adds the rank it printed.
        For Each cotis As Cotisation In ecrits
            Dim edit As EditHistoFact = cotis.Facture.EditionAppelCotisation
            ' A document class whose name ends in "_Rappel" is a reminder: it adds the next rank,
            ' so a last rank of 2 becomes 3; CByte throws once the rank would pass 255.
            If mots(1).EndsWith("_Rappel", StringComparison.Ordinal) Then
                edit.AjouterSuivi(CByte(edit.DernierSuivi.Rang + 1))
            ElseIf edit Is Nothing Then
                EditHistoFact.Enregistrer(EditHistoFact.AppelCotisation, cotis.Facture, Nothing)
            End If
        Next
    End Sub

End Module
