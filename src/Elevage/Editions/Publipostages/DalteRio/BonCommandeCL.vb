' Describes one archived mail-merge model to the base class ElevageBaseArchivePublipostage through
' constant overrides: model code, title, document type, year bounds and organisme code. The
' LoadEntity override turns an edit-history entry into the Cheptel the letter is built from.
Option Explicit On
Option Strict On
Option Infer Off

Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Editions
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Editions.Publipostages.DalteRio
    Public NotInheritable Class BonCommandeCL
        Inherits ElevageBaseArchivePublipostage(Of Cheptel)
        ''' <summary>
        ''' Any direct call to this constructor compiles with a warning carrying the attribute's
        ''' message. It forwards to the Annee overload with a fixed year, so base setup happens in
        ''' one place.
        ''' </summary>
        <Obsolete("Cette surcharge de Sub New() ne doit pas �tre utilis�e directement.")>
        Sub New()
            Me.New(New Annee(1950))
        End Sub
        Public Sub New(ByVal annee As Annee)
            MyBase.New(annee)
        End Sub

        ''' <summary>
        ''' A Nothing argument raises ArgumentNullException. An edit that is not an EditHistoElevage
        ''' makes DirectCast raise InvalidCastException.
        ''' </summary>
        Protected Overrides Function LoadEntity(ByVal edit As IEditHisto) As Cheptel
            ArgumentNullException.ThrowIfNull(edit, NameOf(edit))
            Return DirectCast(edit, EditHistoElevage).LinkedCheptel
        End Function

        ''' <summary>
        ''' Code 2 tells this form apart from BonCommandeIpg (1) and BovinsBonCommandePretabule (3),
        ''' which return the same TypeDocument.
        ''' </summary>
        Public Overrides ReadOnly Property CodeModele As Integer
            Get
                Return 2
            End Get
        End Property
        Public Overrides ReadOnly Property Titre As String
            Get
                Return "Bovins - Bon de commande (CL)"
            End Get
        End Property
        Public Overrides ReadOnly Property TypeDocument As TypeDocEdit
            Get
                Return TypeDocEdit.BovinBonDeCommande
            End Get
        End Property
        Public Overrides ReadOnly Property Annees As AnneeCollection
            Get
                Return Annee.GetAnnees(2006, 2007)
            End Get
        End Property

        Public Overrides ReadOnly Property CodeOrganisme As String
            Get
                Return DalteRioGlobals.ServiceElevage67
            End Get
        End Property
    End Class

End Namespace
