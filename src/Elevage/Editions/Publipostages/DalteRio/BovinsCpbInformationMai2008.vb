' Presents an archived bovine information letter to the base mail-merge class as fixed overrides.
' LoadEntity maps the edit-history record to the Cheptel it links to.
Option Explicit On
Option Strict On
Option Infer Off

Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Editions
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Editions.Publipostages.DalteRio
    Public NotInheritable Class BovinsCpbInformationMai2008
        Inherits ElevageBaseArchivePublipostage(Of Cheptel)
        ''' <summary>
        ''' Obsolete-marked parameterless form, so any call compiles with a warning. It chains to
        ''' the Annee constructor with a fixed year value.
        ''' </summary>
        <Obsolete("Cette surcharge de Sub New() ne doit pas �tre utilis�e directement.")>
        Sub New()
            Me.New(New Annee(1950))
        End Sub
        Public Sub New(ByVal annee As Annee)
            MyBase.New(annee)
        End Sub

        ''' <summary>
        ''' Nothing raises ArgumentNullException. An IEditHisto that is not an EditHistoElevage
        ''' raises InvalidCastException.
        ''' </summary>
        Protected Overrides Function LoadEntity(ByVal edit As IEditHisto) As Cheptel
            ArgumentNullException.ThrowIfNull(edit, NameOf(edit))
            Return DirectCast(edit, EditHistoElevage).LinkedCheptel
        End Function

        ''' <summary>
        ''' Code 201 appears on no other model in this folder. The base class receives it as this
        ''' model's identifier.
        ''' </summary>
        Public Overrides ReadOnly Property CodeModele As Integer
            Get
                Return 201
            End Get
        End Property
        Public Overrides ReadOnly Property Titre As String
            Get
                Return "Bovins - Courrier d'information CPB - Mai 2008"
            End Get
        End Property
        ''' <summary>
        ''' Information type, shared with the models coded 901 to 907. The order forms use their own
        ''' BonDeCommande types.
        ''' </summary>
        Public Overrides ReadOnly Property TypeDocument As TypeDocEdit
            Get
                Return TypeDocEdit.Information
            End Get
        End Property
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
