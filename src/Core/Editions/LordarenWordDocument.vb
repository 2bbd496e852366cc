Option Explicit On
Option Infer Off
Option Strict On

Imports System.IO
Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.Office.Interop

Namespace Core.Editions

    ''' <summary>
    ''' The folders of the editions: where the Word templates are, and where the filled copies go.
    ''' </summary>
    Public NotInheritable Class ParametresEdition

        Public Sub New(modeleDirectory As DirectoryInfo, sortieDirectory As DirectoryInfo)
            Me.ModeleDirectory = modeleDirectory
            Me.SortieDirectory = sortieDirectory
        End Sub

        Public ReadOnly Property ModeleDirectory As DirectoryInfo
        Public ReadOnly Property SortieDirectory As DirectoryInfo

    End Class

    ''' <summary>
    ''' A Word letter written for each element of a run. The run asks the template, then for each
    ''' element writes the data, saves the copy unless the element was cancelled, and lets the
    ''' letter undo what it wrote: the same document serves every element, as Word reuses it.
    ''' </summary>
    Public MustInherit Class LordarenWordDocument(Of T)

        Private ReadOnly _Parametres As ParametresEdition
        Private ReadOnly _NombreExemplaires As Integer
        Private _NombreSorties As Integer

        Protected Sub New(services As IServiceProvider, nombreExemplaires As Integer)
            _Parametres = DirectCast(services?.GetService(GetType(ParametresEdition)), ParametresEdition)
            _NombreExemplaires = nombreExemplaires
        End Sub

        Public MustOverride ReadOnly Property Description As String

        Protected ReadOnly Property ModeleDirectory As DirectoryInfo
            Get
                Return _Parametres.ModeleDirectory
            End Get
        End Property

        ''' <summary>
        ''' The letters set the template of their year; the base sets none.
        ''' </summary>
        Protected Overridable Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)
        End Sub

        Protected Overridable Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of T, WordDocument))
        End Sub

        Protected Overridable Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of T, WordDocument))
        End Sub

        ''' <summary>
        ''' Writes the elements and returns those written. The copies go to one file per element, or
        ''' all into one file; the journal gets a line for each element and where it went.
        ''' </summary>
        Friend Function Generer(elements As IEnumerable(Of T), modeEdition As ModeEditionDocument, vue As Func(Of T, IEditHistoSuivi), fichierParElement As Boolean, journal As TextWriter) As IList(Of T)
            Dim ecrits As New List(Of T)
            If Not elements.Any() Then
                Return ecrits
            End If

            Dim chargement As New LoadingDocumentsInteropEventArgs()
            OnLoadingDocuments(chargement)
            If String.IsNullOrEmpty(chargement.ModeleFileName) Then
                journal.WriteLine("{0} : aucun modèle pour cette année, rien n'est écrit.", Description)
                Return ecrits
            End If
            journal.WriteLine("{0} : modèle {1}", Description, chargement.ModeleFileName)

            Dim document As New WordDocument(chargement.ModeleFileName)
            Dim fichier As String = Nothing
            For Each element As T In elements
                Dim vueElement As IEditHistoSuivi = If(vue Is Nothing, Nothing, vue(element))
                Dim ecriture As New DocumentWriteDataEventArgs(Of T, WordDocument)(element, document, modeEdition, vueElement)
                OnDocumentBeginWriteData(ecriture)
                If ecriture.Cancel Then
                    journal.WriteLine("{0} : ignoré", element)
                Else
                    Dim ajouter As Boolean = fichier IsNot Nothing AndAlso Not fichierParElement
                    If Not ajouter Then
                        _NombreSorties += 1
                        fichier = Path.Combine(_Parametres.SortieDirectory.FullName, "{0}-{1}.txt".ToFormatInvariant(Me.GetType().Name, _NombreSorties))
                    End If
                    document.Save(fichier, _NombreExemplaires, ajouter)
                    ecrits.Add(element)
                    journal.WriteLine("{0} : écrit dans {1}", element, fichier)
                End If
                OnDocumentResetWrittenData(New DocumentWriteDataEventArgs(Of T, WordDocument)(element, document, modeEdition, vueElement))
            Next
            Return ecrits
        End Function

    End Class

    ''' <summary>
    ''' The documents of one mailing, for its year.
    ''' </summary>
    Public MustInherit Class GroupeDocuments(Of T)

        Protected Sub New(annee As Annee, ParamArray documents() As LordarenWordDocument(Of T))
            ArgumentNullException.ThrowIfNull(annee, NameOf(annee))
            Me.Annee = annee
            Me.Documents = documents
        End Sub

        Public ReadOnly Property Annee As Annee
        Public ReadOnly Property Documents As IReadOnlyList(Of LordarenWordDocument(Of T))

    End Class

End Namespace
