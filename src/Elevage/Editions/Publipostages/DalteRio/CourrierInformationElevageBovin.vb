' Defines the new-holder bovine information letter as an archive mail-merge model with constant
' overrides. LoadEntity returns the Cheptel linked to each edit-history entry, and its properties
' are listed in a different order from the sibling files without any change in behaviour.
Option Explicit On
Option Strict On
Option Infer Off

Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Editions
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Editions.Publipostages.DalteRio
    Public NotInheritable Class CourrierInformationElevageBovin
        Inherits ElevageBaseArchivePublipostage(Of Cheptel)

        ''' <summary>
        ''' Obsolete-marked, so any direct call warns at compile time. It forwards a fixed Annee to
        ''' the public overload.
        ''' </summary>
        <Obsolete("Cette surcharge de Sub New() ne doit pas �tre utilis�e directement.")>
        Sub New()
            Me.New(New Annee(1950))
        End Sub

        Public Sub New(ByVal annee As Annee)
            MyBase.New(annee)
        End Sub

        ''' <summary>
        ''' ArgumentNullException on Nothing, InvalidCastException on a non-EditHistoElevage,
        ''' otherwise LinkedCheptel as stored.
        ''' </summary>
        Protected Overrides Function LoadEntity(ByVal edit As IEditHisto) As Cheptel
            ArgumentNullException.ThrowIfNull(edit, NameOf(edit))
            Return DirectCast(edit, EditHistoElevage).LinkedCheptel
        End Function

        ''' <summary>
        ''' Code 905 sits between CourrierContratEcb (904) and ContratDetenteurElevageBovin (906).
        ''' </summary>
        Public Overrides ReadOnly Property CodeModele As Integer
            Get
                Return 905
            End Get
        End Property
        Public Overrides ReadOnly Property Titre As String
            Get
                Return "Bovin - Courrier d'information - Nouveau d�tenteur"
            End Get
        End Property
        ''' <summary>
        ''' Bounds 2007 and 2008, as in ContratDetenteurElevageBovin.
        ''' </summary>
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
        Public Overrides ReadOnly Property TypeDocument As TypeDocEdit
            Get
                Return TypeDocEdit.Information
            End Get
        End Property
    End Class
End Namespace
