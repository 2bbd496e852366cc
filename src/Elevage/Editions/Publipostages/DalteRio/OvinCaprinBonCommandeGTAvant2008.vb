' Declares the earlier GT sheep and goat order form as an archive mail-merge model with fixed
' code, title, type, years and organisme. LoadEntity maps an edit-history entry to its herd.
Option Explicit On
Option Strict On
Option Infer Off

Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Editions
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Editions.Publipostages.DalteRio
    Public NotInheritable Class OvinCaprinBonCommandeGTAvant2008
        Inherits ElevageBaseArchivePublipostage(Of Cheptel)
        ''' <summary>
        ''' Compiler warning on direct use. It delegates to the Annee overload with a fixed year
        ''' value.
        ''' </summary>
        <Obsolete("Cette surcharge de Sub New() ne doit pas �tre utilis�e directement.")>
        Sub New()
            Me.New(New Annee(1950))
        End Sub
        Public Sub New(ByVal annee As Annee)
            MyBase.New(annee)
        End Sub

        ''' <summary>
        ''' ArgumentNullException on Nothing. DirectCast raises InvalidCastException unless edit is
        ''' an EditHistoElevage.
        ''' </summary>
        Protected Overrides Function LoadEntity(ByVal edit As IEditHisto) As Cheptel
            ArgumentNullException.ThrowIfNull(edit, NameOf(edit))
            Return DirectCast(edit, EditHistoElevage).LinkedCheptel
        End Function

        ''' <summary>
        ''' Code 1002, the lowest sheep and goat order code, set against 1006 for
        ''' OvinCaprinBonCommandeGT.
        ''' </summary>
        Public Overrides ReadOnly Property CodeModele As Integer
            Get
                Return 1002
            End Get
        End Property
        ''' <summary>
        ''' The title is the only other value that differs from OvinCaprinBonCommandeGT. The type,
        ''' years and organisme are the same.
        ''' </summary>
        Public Overrides ReadOnly Property Titre As String
            Get
                Return "Ovins/Caprins - Bon de commande (GT) (avant 01/07/2008)"
            End Get
        End Property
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
