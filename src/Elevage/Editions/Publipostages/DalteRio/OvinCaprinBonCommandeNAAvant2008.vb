' Describes the earlier NA sheep and goat order form to the base archive mail-merge class as fixed
' overrides. LoadEntity turns an edit-history entry into its linked Cheptel.
Option Explicit On
Option Strict On
Option Infer Off

Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Editions
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Editions.Publipostages.DalteRio
    Public NotInheritable Class OvinCaprinBonCommandeNAAvant2008
        Inherits ElevageBaseArchivePublipostage(Of Cheptel)
        ''' <summary>
        ''' Direct use compiles with a warning. The body only chains a fixed Annee to the public
        ''' constructor.
        ''' </summary>
        <Obsolete("Cette surcharge de Sub New() ne doit pas �tre utilis�e directement.")>
        Sub New()
            Me.New(New Annee(1950))
        End Sub
        Public Sub New(ByVal annee As Annee)
            MyBase.New(annee)
        End Sub

        ''' <summary>
        ''' ArgumentNullException for Nothing and InvalidCastException for a non-EditHistoElevage.
        ''' Otherwise LinkedCheptel is returned as stored.
        ''' </summary>
        Protected Overrides Function LoadEntity(ByVal edit As IEditHisto) As Cheptel
            ArgumentNullException.ThrowIfNull(edit, NameOf(edit))
            Return DirectCast(edit, EditHistoElevage).LinkedCheptel
        End Function

        ''' <summary>
        ''' Code 1003, set against OvinCaprinBonCommandeNA's 1007. Code and title are the only
        ''' differences between the two classes.
        ''' </summary>
        Public Overrides ReadOnly Property CodeModele As Integer
            Get
                Return 1003
            End Get
        End Property
        Public Overrides ReadOnly Property Titre As String
            Get
                Return "Ovins/Caprins - Bon de commande (Ch�vres naines et moutons Ouessant) (avant 01/07/2008)"
            End Get
        End Property
        Public Overrides ReadOnly Property TypeDocument As TypeDocEdit
            Get
                Return TypeDocEdit.OvinCaprinBonDeCommande
            End Get
        End Property
        ''' <summary>
        ''' Bounds 2007 and 2008, the same as OvinCaprinBonCommandeNA.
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
    End Class
End Namespace
