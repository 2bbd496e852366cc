' Registers the pre-printed bovine order form as an archive mail-merge model with a constant code,
' title, document type, year bounds and organisme. LoadEntity resolves the herd from the edit
' history.
Option Explicit On
Option Strict On
Option Infer Off

Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Editions
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Editions.Publipostages.DalteRio
    Public NotInheritable Class BovinsBonCommandePretabule
        Inherits ElevageBaseArchivePublipostage(Of Cheptel)
        ''' <summary>
        ''' Parameterless overload that warns at compile time when called. It passes a fixed Annee
        ''' to the public constructor.
        ''' </summary>
        <Obsolete("Cette surcharge de Sub New() ne doit pas �tre utilis�e directement.")>
        Sub New()
            Me.New(New Annee(1950))
        End Sub
        Public Sub New(ByVal annee As Annee)
            MyBase.New(annee)
        End Sub

        ''' <summary>
        ''' Requires a non-null EditHistoElevage, whose LinkedCheptel is returned unchanged. Any
        ''' other IEditHisto type fails the DirectCast.
        ''' </summary>
        Protected Overrides Function LoadEntity(ByVal edit As IEditHisto) As Cheptel
            ArgumentNullException.ThrowIfNull(edit, NameOf(edit))
            Return DirectCast(edit, EditHistoElevage).LinkedCheptel
        End Function

        ''' <summary>
        ''' Code 3 is the third bovine order form sharing BovinBonDeCommande, after 1
        ''' (BonCommandeIpg) and 2 (BonCommandeCL).
        ''' </summary>
        Public Overrides ReadOnly Property CodeModele As Integer
            Get
                Return 3
            End Get
        End Property
        Public Overrides ReadOnly Property Titre As String
            Get
                Return "Bovins - Bon de commande pr�tabul�"
            End Get
        End Property
        Public Overrides ReadOnly Property TypeDocument As TypeDocEdit
            Get
                Return TypeDocEdit.BovinBonDeCommande
            End Get
        End Property
        ''' <summary>
        ''' Both arguments are 2008, whereas BonCommandeCL and BonCommandeIpg pass 2006 and 2007.
        ''' </summary>
        Public Overrides ReadOnly Property Annees As AnneeCollection
            Get
                Return Annee.GetAnnees(2008, 2008)
            End Get
        End Property

        Public Overrides ReadOnly Property CodeOrganisme As String
            Get
                Return DalteRioGlobals.ServiceElevage67
            End Get
        End Property
    End Class
End Namespace
