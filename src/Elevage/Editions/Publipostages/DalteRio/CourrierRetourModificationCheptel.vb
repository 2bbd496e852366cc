' Supplies the base archive mail-merge class with the constants of the herd modification
' acknowledgement letter. LoadEntity resolves the Cheptel linked to each edit-history entry.
Option Explicit On
Option Strict On
Option Infer Off

Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Editions
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Editions.Publipostages.DalteRio
    Public NotInheritable Class CourrierRetourModificationCheptel
        Inherits ElevageBaseArchivePublipostage(Of Cheptel)
        ''' <summary>
        ''' Obsolete overload that warns on direct use and delegates to the Annee constructor with a
        ''' fixed year.
        ''' </summary>
        <Obsolete("Cette surcharge de Sub New() ne doit pas �tre utilis�e directement.")>
        Sub New()
            Me.New(New Annee(1950))
        End Sub
        Public Sub New(ByVal annee As Annee)
            MyBase.New(annee)
        End Sub

        ''' <summary>
        ''' Rejects Nothing with ArgumentNullException before DirectCast, so LinkedCheptel is read
        ''' only from a real EditHistoElevage.
        ''' </summary>
        Protected Overrides Function LoadEntity(ByVal edit As IEditHisto) As Cheptel
            ArgumentNullException.ThrowIfNull(edit, NameOf(edit))
            Return DirectCast(edit, EditHistoElevage).LinkedCheptel
        End Function

        ''' <summary>
        ''' Code 9002, one above CourrierRetourEnregistrementCheptel's 9001.
        ''' </summary>
        Public Overrides ReadOnly Property CodeModele As Integer
            Get
                Return 9002
            End Get
        End Property
        Public Overrides ReadOnly Property Titre As String
            Get
                Return "Cheptel - Courrier retour modification cheptel"
            End Get
        End Property
        ''' <summary>
        ''' Same type and year bounds, 2007 and 2008, as CourrierRetourEnregistrementCheptel. The
        ''' two differ only in code and title.
        ''' </summary>
        Public Overrides ReadOnly Property TypeDocument As TypeDocEdit
            Get
                Return TypeDocEdit.CorrespondanceEDE67
            End Get
        End Property
        Public Overrides ReadOnly Property Annees As AnneeCollection
            Get
                Return Annee.GetAnnees(2007, 2008)
            End Get
        End Property

        Public Overrides ReadOnly Property CodeOrganisme As String
            Get
                Return DalteRioGlobals.ServiceElevage67
            End Get
        End Property
    End Class
End Namespace
