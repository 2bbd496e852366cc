' Defines the archived bovine letter about breeding-bull sampling as a mail-merge model with
' constant metadata. LoadEntity fetches the Cheptel linked to each edit-history entry.
Option Explicit On
Option Strict On
Option Infer Off

Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Editions
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Editions.Publipostages.DalteRio
    Public NotInheritable Class BovinsCpbListeTaureauxSaillie
        Inherits ElevageBaseArchivePublipostage(Of Cheptel)
        ''' <summary>
        ''' Direct use triggers a compiler warning. The body only forwards a fixed Annee to the
        ''' public overload.
        ''' </summary>
        <Obsolete("Cette surcharge de Sub New() ne doit pas �tre utilis�e directement.")>
        Sub New()
            Me.New(New Annee(1950))
        End Sub
        Public Sub New(ByVal annee As Annee)
            MyBase.New(annee)
        End Sub

        ''' <summary>
        ''' Checks for Nothing before the cast, so a missing edit gives ArgumentNullException rather
        ''' than a NullReferenceException on LinkedCheptel.
        ''' </summary>
        Protected Overrides Function LoadEntity(ByVal edit As IEditHisto) As Cheptel
            ArgumentNullException.ThrowIfNull(edit, NameOf(edit))
            Return DirectCast(edit, EditHistoElevage).LinkedCheptel
        End Function

        ''' <summary>
        ''' Code 907 is the highest of the 901 to 907 letters that share TypeDocEdit.Information.
        ''' </summary>
        Public Overrides ReadOnly Property CodeModele As Integer
            Get
                Return 907
            End Get
        End Property
        Public Overrides ReadOnly Property Titre As String
            Get
                Return "Bovins - Courrier pr�l�vement taureaux de saillie - CPB"
            End Get
        End Property
        Public Overrides ReadOnly Property TypeDocument As TypeDocEdit
            Get
                Return TypeDocEdit.Information
            End Get
        End Property
        ''' <summary>
        ''' Both bounds are 2008, like BovinsCpbInformationMai2008, the other CPB model.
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
