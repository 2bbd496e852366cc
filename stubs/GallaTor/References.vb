' Stand-in for the GallaTor framework (the maker's, not to be had): the years and departments.
Imports System.Collections.ObjectModel

Namespace Objets.References

    ''' <summary>
    ''' A year of the program, written in four or in two digits.
    ''' </summary>
    Public NotInheritable Class Annee

        Public Sub New(valeur As Integer)
            Me.Valeur = valeur
        End Sub

        Public ReadOnly Property Valeur As Integer

        Public ReadOnly Property Notation4Chiffres As String
            Get
                Return Valeur.ToString("0000", CultureInfo.InvariantCulture)
            End Get
        End Property

        Public ReadOnly Property Notation2Chiffres As String
            Get
                Return (Valeur Mod 100).ToString("00", CultureInfo.InvariantCulture)
            End Get
        End Property

        Public Function DonneJour(mois As Integer, jour As Integer) As Date
            Return New Date(Valeur, mois, jour)
        End Function

        Public Shared Function GetAnnees(premiere As Integer, derniere As Integer) As AnneeCollection
            Dim annees As New AnneeCollection()
            For valeur As Integer = premiere To derniere
                annees.Add(New Annee(valeur))
            Next
            Return annees
        End Function

        Public Shared Operator =(annee As Annee, valeur As Integer) As Boolean
            Return annee.Valeur = valeur
        End Operator

        Public Shared Operator <>(annee As Annee, valeur As Integer) As Boolean
            Return annee.Valeur <> valeur
        End Operator

        Public Shared Operator -(annee As Annee, nombre As Integer) As Annee
            Return New Annee(annee.Valeur - nombre)
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim autre As Annee = TryCast(obj, Annee)
            Return autre IsNot Nothing AndAlso autre.Valeur = Valeur
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Valeur
        End Function

        Public Overrides Function ToString() As String
            Return Notation4Chiffres
        End Function

    End Class

    Public NotInheritable Class AnneeCollection
        Inherits Collection(Of Annee)
    End Class

    Public Enum Departement
        BasRhin = 67
        HautRhin = 68
    End Enum

End Namespace
