' Registers the ECB invoice cover letter as a fixed archive mail-merge model: code, title, type,
' years and organisme. LoadEntity turns an edit-history entry into the herd it concerns.
Option Explicit On
Option Strict On
Option Infer Off

Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Editions
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Editions.Publipostages.DalteRio
    Public NotInheritable Class CourrierFactureEcb
        Inherits ElevageBaseArchivePublipostage(Of Cheptel)
        ''' <summary>
        ''' Compiles with a warning when called directly. It only chains to the Annee constructor
        ''' with a fixed year.
        ''' </summary>
        <Obsolete("Cette surcharge de Sub New() ne doit pas �tre utilis�e directement.")>
        Sub New()
            Me.New(New Annee(1950))
        End Sub
        Public Sub New(ByVal annee As Annee)
            MyBase.New(annee)
        End Sub

        ''' <summary>
        ''' Requires a non-null EditHistoElevage. Nothing raises ArgumentNullException and other
        ''' types raise InvalidCastException.
        ''' </summary>
        Protected Overrides Function LoadEntity(ByVal edit As IEditHisto) As Cheptel
            ArgumentNullException.ThrowIfNull(edit, NameOf(edit))
            Return DirectCast(edit, EditHistoElevage).LinkedCheptel
        End Function

        ''' <summary>
        ''' Code 903, one below CourrierContratEcb's 904.
        ''' </summary>
        Public Overrides ReadOnly Property CodeModele As Integer
            Get
                Return 903
            End Get
        End Property
        Public Overrides ReadOnly Property Titre As String
            Get
                Return "Bovins - Courrier Fact. ECB (Hors CL)"
            End Get
        End Property
        Public Overrides ReadOnly Property TypeDocument As TypeDocEdit
            Get
                Return TypeDocEdit.Information
            End Get
        End Property
        ''' <summary>
        ''' Both bounds are 2006, the only model in this folder with that pair.
        ''' </summary>
        Public Overrides ReadOnly Property Annees As AnneeCollection
            Get
                Return Annee.GetAnnees(2006, 2006)
            End Get
        End Property

        Public Overrides ReadOnly Property CodeOrganisme As String
            Get
                Return DalteRioGlobals.ServiceElevage67
            End Get
        End Property
    End Class
End Namespace
