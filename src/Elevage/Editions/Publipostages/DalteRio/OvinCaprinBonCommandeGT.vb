' Presents the sheep and goat order form coded GT to the base archive mail-merge class through
' constant overrides. LoadEntity returns the Cheptel linked to an edit-history entry.
Option Explicit On
Option Strict On
Option Infer Off

Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Editions
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Editions.Publipostages.DalteRio
    Public NotInheritable Class OvinCaprinBonCommandeGT
        Inherits ElevageBaseArchivePublipostage(Of Cheptel)
        ''' <summary>
        ''' Obsolete overload, so any call compiles with a warning. It forwards a fixed Annee to the
        ''' public constructor.
        ''' </summary>
        <Obsolete("Cette surcharge de Sub New() ne doit pas �tre utilis�e directement.")>
        Sub New()
            Me.New(New Annee(1950))
        End Sub
        Public Sub New(ByVal annee As Annee)
            MyBase.New(annee)
        End Sub

        ''' <summary>
        ''' Requires a non-null EditHistoElevage. Anything else raises ArgumentNullException or
        ''' InvalidCastException.
        ''' </summary>
        Protected Overrides Function LoadEntity(ByVal edit As IEditHisto) As Cheptel
            ArgumentNullException.ThrowIfNull(edit, NameOf(edit))
            Return DirectCast(edit, EditHistoElevage).LinkedCheptel
        End Function

        ''' <summary>
        ''' Code 1006 distinguishes this form from OvinCaprinBonCommandeGTAvant2008 (1002), which
        ''' shares its type and years.
        ''' </summary>
        Public Overrides ReadOnly Property CodeModele As Integer
            Get
                Return 1006
            End Get
        End Property
        Public Overrides ReadOnly Property Titre As String
            Get
                Return "Ovins/Caprins - Bon de commande (GT)"
            End Get
        End Property
        ''' <summary>
        ''' OvinCaprinBonDeCommande type, shared by the seven sheep and goat order forms in this
        ''' folder.
        ''' </summary>
        Public Overrides ReadOnly Property TypeDocument As TypeDocEdit
            Get
                Return TypeDocEdit.OvinCaprinBonDeCommande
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
