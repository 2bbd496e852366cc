' Stand-in for the GallaTor framework (the maker's, not to be had): the edition modes, history and
' mailing interfaces, and the arguments of a document run.
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References

Namespace Objets.Editions

    Public Enum ModeEditionDocument
        Normal
        Preview
        ''' <summary>
        ''' The reprint of a history entry: each letter reads EditHistoView.
        ''' </summary>
        Reimpression
        PreparerImportationCourriers
        Facture
        Simulation
        Sommaire
    End Enum

    Public Enum NumeroModeleDocument
        N1 = 1
        N2 = 2
    End Enum

    ''' <summary>
    ''' One sending of a history entry: rank 0 is the first, then 1, 2... for the reminders.
    ''' </summary>
    Public Interface IEditHistoSuivi
        ReadOnly Property Rang As Byte
        ReadOnly Property DateHeureEdition As Date
    End Interface

    Public Interface IEditHisto
        ReadOnly Property IdEdition As Integer
    End Interface

    Public MustInherit Class BaseEditHisto
        Inherits DataEntity
        Implements IEditHisto

        Protected Sub New(row As DataRow, rowPosition As Integer)
            MyBase.New(row, rowPosition)
        End Sub

        Public MustOverride ReadOnly Property IdEdition As Integer Implements IEditHisto.IdEdition

    End Class

    Public Interface IEditionPonctuelle(Of T)
        Sub AjouterElement(entity As T)
        Sub SupprimerElement(entity As T)
    End Interface

    Public Interface ISuiviReponse
        Sub EnregistreReponse(codeReponse As String)
        Sub RechercheNonReponse(dept As Departement)
    End Interface

    Public Interface IEditionRelance
        Sub RechercheRelance(maxRecords As Integer, nbJoursDernierEnvoi As Integer)
        Sub AjouterElementRelance(edit As BaseEditHisto)
        Sub SupprimerElementRelance(edit As BaseEditHisto)
    End Interface

    Public Class DocumentWriteDataEventArgs(Of TEntity, TDocument)
        Inherits EventArgs

        Public Sub New(dataEntity As TEntity, document As TDocument, modeEdition As ModeEditionDocument, editHistoView As IEditHistoSuivi)
            Me.DataEntity = dataEntity
            Me.Document = document
            Me.ModeEdition = modeEdition
            Me.EditHistoView = editHistoView
        End Sub

        Public ReadOnly Property DataEntity As TEntity
        Public ReadOnly Property Document As TDocument
        Public ReadOnly Property ModeEdition As ModeEditionDocument
        Public ReadOnly Property EditHistoView As IEditHistoSuivi
        Public Property Cancel As Boolean
        Public Property Handled As Boolean

    End Class

End Namespace
