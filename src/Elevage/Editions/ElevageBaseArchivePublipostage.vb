Option Explicit On
Option Infer Off
Option Strict On

Imports System.Globalization
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Core.Data
Imports Lordaren.Elevage.Objets.Arsoe
Imports Microsoft.Data.SqlClient

Namespace Elevage.Editions

    ''' <summary>
    ''' These numbers are what Load sends to the type_document column through CInt, so changing one
    ''' would stop the archive from finding the letters already stored under it.
    ''' </summary>
    Public Enum TypeDocEdit
        BovinBonDeCommande = 1
        Information = 2
        CorrespondanceEDE67 = 3
        OvinCaprinBonDeCommande = 4
    End Enum

    ''' <summary>
    ''' A letter sent to a herd, kept in the archive of its model, organisation, document type and
    ''' year.
    ''' </summary>
    Public NotInheritable Class EditHistoElevage
        Inherits BaseEditHisto

        ''' <summary>
        ''' Filled from a row of edit_histo_elevage by FillEntityFromDataRow; the herd is kept only
        ''' as its number and becomes a Cheptel only when LinkedCheptel is read.
        ''' </summary>
        Private _IdEdition As Integer
        Private _NumeroCheptel As IdentifiantCheptel
        Private _DateEdition As Date

        Private Sub New(row As DataRow, rowPosition As Integer)
            MyBase.New(row, rowPosition)
        End Sub

        ''' <summary>
        ''' Reads the letters that match all four keys, ordered by id_edition so the oldest come
        ''' first; the type goes in as its enum number and the year as annee.Valeur. A Nothing year
        ''' throws before any query is made.
        ''' </summary>
        Public Shared Function Load(codeModele As Integer, codeOrganisme As String, typeDocument As TypeDocEdit, annee As Annee) As BaseDataEntityCollection(Of EditHistoElevage)
            ArgumentNullException.ThrowIfNull(annee, NameOf(annee))
            Dim edits As New BaseDataEntityCollection(Of EditHistoElevage)()
            edits.Fill(True, New NewLordarenDataWorker().GetDataTable(Nothing, CommandType.Text,
                "SELECT id_edition, pays, numero_cheptel, date_edition FROM edit_histo_elevage WHERE code_modele = @modele AND code_organisme = @organisme AND type_document = @type AND annee = @annee ORDER BY id_edition",
                New SqlParameter("@modele", codeModele), New SqlParameter("@organisme", codeOrganisme), New SqlParameter("@type", CInt(typeDocument)), New SqlParameter("@annee", annee.Valeur)))
            Return edits
        End Function

        Protected Overrides Sub FillEntityFromDataRow(row As DataRow, rowPosition As Integer)
            _IdEdition = CInt(row("id_edition"))
            ' Rebuilds the herd number from the same two parts, country and number, that
            ' Cheptel.Load searches on.
            _NumeroCheptel = New IdentifiantCheptel(CStr(row("pays")), CStr(row("numero_cheptel")))
            _DateEdition = Convert.ToDateTime(row("date_edition"), CultureInfo.InvariantCulture)
        End Sub

        Public Overrides ReadOnly Property IdEdition As Integer
            Get
                Return _IdEdition
            End Get
        End Property

        Public ReadOnly Property DateEdition As Date
            Get
                Return _DateEdition
            End Get
        End Property

        ''' <summary>
        ''' The herd as it stood when the letter was sent.
        ''' </summary>
        Public ReadOnly Property LinkedCheptel As Cheptel
            Get
                ' Queries the database on each read, using the edition date cut to its day. The
                ' herd comes back with the name it had on that day, or as Nothing if no period of
                ' the herd covers that day.
                Return Cheptel.Load(_NumeroCheptel, DateOnly.FromDateTime(_DateEdition))
            End Get
        End Property

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return _IdEdition.ToString()
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Édition"
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The archive of a letter model sent to herds: the letters of its year, each with its herd. A
    ''' year outside the model's years has none.
    ''' </summary>
    Public MustInherit Class ElevageBaseArchivePublipostage(Of T)

        Protected Sub New(annee As Annee)
            ArgumentNullException.ThrowIfNull(annee, NameOf(annee))
            Me.Annee = annee
        End Sub

        Public ReadOnly Property Annee As Annee

        Protected MustOverride Function LoadEntity(edit As IEditHisto) As T

        Public MustOverride ReadOnly Property CodeModele As Integer
        Public MustOverride ReadOnly Property Titre As String
        Public MustOverride ReadOnly Property TypeDocument As TypeDocEdit
        Public MustOverride ReadOnly Property Annees As AnneeCollection
        Public MustOverride ReadOnly Property CodeOrganisme As String

        ''' <summary>
        ''' True only when the year given at construction is among the model's years, as
        ''' Annees.Contains decides.
        ''' </summary>
        Public ReadOnly Property AnneeValide As Boolean
            Get
                Return Annees.Contains(Annee)
            End Get
        End Property

        ''' <summary>
        ''' Outside the model's years the list is empty and no query runs; otherwise the letters
        ''' come from EditHistoElevage.Load with the keys the subclass supplies.
        ''' </summary>
        Public Function Archives() As IList(Of EditHistoElevage)
            If Not AnneeValide Then
                Return New List(Of EditHistoElevage)()
            End If
            Return EditHistoElevage.Load(CodeModele, CodeOrganisme, TypeDocument, Annee)
        End Function

        ''' <summary>
        ''' The public way into the subclass's LoadEntity, which turns one archived letter into its
        ''' element.
        ''' </summary>
        Public Function ChargerEntite(edit As IEditHisto) As T
            Return LoadEntity(edit)
        End Function

    End Class

End Namespace
