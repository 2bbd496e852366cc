Option Explicit On
Option Infer Off
Option Strict On

Imports GallaTor.Objets.References
Imports Lordaren.Core.Editions
Imports Lordaren.Facturation.Editions.Documents.DalteRio
Imports Lordaren.Facturation.Objets

Namespace Facturation.Editions.GroupeDocuments.DalteRio

    ''' <summary>
    ''' The receipts of one service category and the direct-debit notices: each differs only in its
    ''' template.
    ''' </summary>
    Public NotInheritable Class GrpRecu_AnalyseFourrage
        Inherits GroupeDocuments(Of Facture)

        ''' <summary>
        ''' The class name, not the label passed to Doc_Recu, becomes the history type of any
        ''' mailing built on this group, because the mailing base reads its TypeEdition from the
        ''' group's type name; renaming the class leaves earlier history entries out of that
        ''' mailing's reminder and non-response searches.
        ''' </summary>
        Public Sub New(services As IServiceProvider, annee As Annee)
            MyBase.New(annee, New Doc_Recu(services, 1, "Analyse fourrage"))
        End Sub

    End Class

    ''' <summary>
    ''' Same construction as GrpRecu_AnalyseFourrage with the label "Bovin"; its own class name
    ''' keeps its sendings in a history separate from the other receipt groups.
    ''' </summary>
    Public NotInheritable Class GrpRecu_Bovin
        Inherits GroupeDocuments(Of Facture)

        Public Sub New(services As IServiceProvider, annee As Annee)
            MyBase.New(annee, New Doc_Recu(services, 1, "Bovin"))
        End Sub

    End Class

    ''' <summary>
    ''' Built like the other receipt groups; only the label "Controle laitier" handed to Doc_Recu
    ''' differs.
    ''' </summary>
    Public NotInheritable Class GrpRecu_ControleLaitier
        Inherits GroupeDocuments(Of Facture)

        Public Sub New(services As IServiceProvider, annee As Annee)
            MyBase.New(annee, New Doc_Recu(services, 1, "Controle laitier"))
        End Sub

    End Class

    Public NotInheritable Class GrpRecu_ControleMAT
        Inherits GroupeDocuments(Of Facture)

        Public Sub New(services As IServiceProvider, annee As Annee)
            MyBase.New(annee, New Doc_Recu(services, 1, "Controle MAT"))
        End Sub

    End Class

    Public NotInheritable Class GrpRecu_Divers
        Inherits GroupeDocuments(Of Facture)

        Public Sub New(services As IServiceProvider, annee As Annee)
            MyBase.New(annee, New Doc_Recu(services, 1, "Divers"))
        End Sub

    End Class

    Public NotInheritable Class GrpRecu_OvinCaprin
        Inherits GroupeDocuments(Of Facture)

        Public Sub New(services As IServiceProvider, annee As Annee)
            MyBase.New(annee, New Doc_Recu(services, 1, "Ovin caprin"))
        End Sub

    End Class

    ''' <summary>
    ''' Last receipt group; as with the others, the constructor passes the year on to the base and
    ''' builds a single Doc_Recu.
    ''' </summary>
    Public NotInheritable Class GrpRecu_Porcins
        Inherits GroupeDocuments(Of Facture)

        Public Sub New(services As IServiceProvider, annee As Annee)
            MyBase.New(annee, New Doc_Recu(services, 1, "Porcins"))
        End Sub

    End Class

    ''' <summary>
    ''' Base of the mailing AvisPrelevementAutoAnalyseFourrage, which admits only invoices of
    ''' category ANFOU; it passes Doc_Avis_Prelevement_Auto the same label as
    ''' GrpRecu_AnalyseFourrage, yet its history stays apart from that receipt group's because the
    ''' class names differ.
    ''' </summary>
    Public NotInheritable Class GrpAvisPrelevementAutoAnalyseFourrage
        Inherits GroupeDocuments(Of Facture)

        Public Sub New(services As IServiceProvider, annee As Annee)
            MyBase.New(annee, New Doc_Avis_Prelevement_Auto(services, 1, "Analyse fourrage"))
        End Sub

    End Class

    ''' <summary>
    ''' Base of AvisPrelevementAutoDivers, which admits only invoices of category DIVER; its history
    ''' type is this class name, distinct from GrpRecu_Divers, so notices and receipts are reminded
    ''' separately.
    ''' </summary>
    Public NotInheritable Class GrpAvisPrelevementAutoDivers
        Inherits GroupeDocuments(Of Facture)

        Public Sub New(services As IServiceProvider, annee As Annee)
            MyBase.New(annee, New Doc_Avis_Prelevement_Auto(services, 1, "Divers"))
        End Sub

    End Class

End Namespace
