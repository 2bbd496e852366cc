' Registers the sheep and goat order form for a second tag as an archive mail-merge model with
' constant metadata. LoadEntity maps each edit-history entry to its Cheptel.
Option Explicit On
Option Strict On
Option Infer Off

Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Editions
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Editions.Publipostages.DalteRio
    Public NotInheritable Class OvinCaprinBonCommandeDeuxiemeRepere
        Inherits ElevageBaseArchivePublipostage(Of Cheptel)
        ''' <summary>
        ''' Warns at compile time when used directly. It passes a fixed Annee to the public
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
        ''' The null guard precedes DirectCast so that a Nothing edit reports ArgumentNullException
        ''' instead of failing on LinkedCheptel.
        ''' </summary>
        Protected Overrides Function LoadEntity(ByVal edit As IEditHisto) As Cheptel
            ArgumentNullException.ThrowIfNull(edit, NameOf(edit))
            Return DirectCast(edit, EditHistoElevage).LinkedCheptel
        End Function

        ''' <summary>
        ''' Code 1201 sits outside the 1002 to 1008 span used by the other sheep and goat order
        ''' forms.
        ''' </summary>
        Public Overrides ReadOnly Property CodeModele As Integer
            Get
                Return 1201
            End Get
        End Property
        Public Overrides ReadOnly Property Titre As String
            Get
                Return "Ovins/Caprins - Bon de commande (2eme rep�re)"
            End Get
        End Property
        Public Overrides ReadOnly Property TypeDocument As TypeDocEdit
            Get
                Return TypeDocEdit.OvinCaprinBonDeCommande
            End Get
        End Property
        ''' <summary>
        ''' Bounds 2007 and 2008, the same as the GT, NA and NV forms.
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
