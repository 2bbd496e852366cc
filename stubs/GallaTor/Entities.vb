' Stand-in for the GallaTor framework (the maker's, not to be had): an address to write to.
Namespace Domain.Entities

    Public Interface IAdresse
        ReadOnly Property Destinataire1 As String
        ReadOnly Property AdresseSeuleFormatted As IEnumerable(Of String)
        ReadOnly Property CodePostalCommune As String
    End Interface

End Namespace
