' Stand-in for the GallaTor framework (the maker's, not to be had): the DateOnly helpers.
Namespace TimeDateHelpers

    Public NotInheritable Class DateOnlyHelper

        ''' <summary>
        ''' Reads a date column as the database returns it: a date, or its ISO text.
        ''' </summary>
        Public Shared Function FromDB(row As DataRow, column As String) As DateOnly
            Return DateOnly.FromDateTime(Convert.ToDateTime(row(column), CultureInfo.InvariantCulture))
        End Function

    End Class

End Namespace
