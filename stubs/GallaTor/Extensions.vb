' Stand-in for the GallaTor framework (the maker's, not to be had): the format extensions.
' Each follows the current culture unless its name says Invariant.
Imports System.Runtime.CompilerServices

Namespace Extensions

    Public Module FormatExtensions

        <Extension()>
        Public Function ToFormatInvariant(format As String, ParamArray args As Object()) As String
            Return String.Format(CultureInfo.InvariantCulture, format, args)
        End Function

        <Extension()>
        Public Function ToFormat(format As String, ParamArray args As Object()) As String
            Return String.Format(CultureInfo.CurrentCulture, format, args)
        End Function

        ''' <summary>
        ''' Zero-padded to the width: 37 gives "0037" for 4.
        ''' </summary>
        <Extension()>
        Public Function ToNumberFixedString(value As Integer, width As Integer) As String
            Return value.ToString("D" & width, CultureInfo.InvariantCulture)
        End Function

        <Extension()>
        Public Function ToNumberString(value As Byte) As String
            Return value.ToString("N0", CultureInfo.CurrentCulture)
        End Function

        <Extension()>
        Public Function ToNumberString(value As Integer, Optional decimals As Integer = 0) As String
            Return value.ToString("N" & decimals, CultureInfo.CurrentCulture)
        End Function

        <Extension()>
        Public Function ToNumberInvariantString(value As Integer) As String
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function

        <Extension()>
        Public Function ToCurrencyString(value As Decimal, Optional decimals As Integer = 2) As String
            Return value.ToString("C" & decimals, CultureInfo.CurrentCulture)
        End Function

        ''' <summary>
        ''' A fraction as a percentage: 0.85 gives "85,00 %" in French.
        ''' </summary>
        <Extension()>
        Public Function ToPourcentString(value As Decimal, decimals As Integer) As String
            Return value.ToString("P" & decimals, CultureInfo.CurrentCulture)
        End Function

        ''' <summary>
        ''' The lines of an address, one under the other.
        ''' </summary>
        <Extension()>
        Public Function ToPrintString(lignes As IEnumerable(Of String)) As String
            Return String.Join(Environment.NewLine, lignes)
        End Function

    End Module

End Namespace
