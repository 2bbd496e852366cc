' Describes the sheep and goat order form coded BS to the base archive mail-merge class as fixed
' overrides. LoadEntity resolves the Cheptel linked to each edit-history entry.
Option Explicit On
Option Strict On
Option Infer Off

Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Editions
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Editions.Publipostages.DalteRio
    Public NotInheritable Class OvinCaprinBonCommandeBS
        Inherits ElevageBaseArchivePublipostage(Of Cheptel)
        ''' <summary>
        ''' Marked Obsolete, so direct calls warn at compile time. It chains to the Annee overload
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
        ''' A Nothing edit fails with ArgumentNullException. Other IEditHisto types fail the
        ''' DirectCast.
        ''' </summary>
        Protected Overrides Function LoadEntity(ByVal edit As IEditHisto) As Cheptel
            ArgumentNullException.ThrowIfNull(edit, NameOf(edit))
            Return DirectCast(edit, EditHistoElevage).LinkedCheptel
        End Function

        ''' <summary>
        ''' Code 1008 is the highest of the 1002 to 1008 sheep and goat order forms.
        ''' </summary>
        Public Overrides ReadOnly Property CodeModele As Integer
            Get
                Return 1008
            End Get
        End Property
        Public Overrides ReadOnly Property Titre As String
            Get
                Return "Ovins/Caprins - Bon de commande (BS)"
            End Get
        End Property
        Public Overrides ReadOnly Property TypeDocument As TypeDocEdit
            Get
                Return TypeDocEdit.OvinCaprinBonDeCommande
            End Get
        End Property
        ''' <summary>
        ''' Both bounds are 2008, whereas every other OvinCaprinBonDeCommande model passes 2007 and
        ''' 2008.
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
