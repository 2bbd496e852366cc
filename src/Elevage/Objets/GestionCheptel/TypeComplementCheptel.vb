Option Explicit On
Option Infer Off
Option Strict On

Imports GallaTor.Objets.Core
Imports Lordaren.Core.Data
Imports Lordaren.Elevage.Objets.Arsoe
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.GestionCheptel

    ''' <summary>
    ''' A kind of complement an organisation records on herds over a period, such as an exemption.
    ''' </summary>
    Public NotInheritable Class TypeComplementCheptel
        Inherits DataEntity

        ''' <summary>
        ''' Together the two parts name the complement type; IsComplementActif and
        ''' IdentiteEntiteMetier always use them as a pair.
        ''' </summary>
        Private _Code As String
        Private _CodeOrganisme As String

        Private Sub New(row As DataRow, rowPosition As Integer)
            MyBase.New(row, rowPosition)
        End Sub

        ''' <summary>
        ''' Nothing when the organisation has no complement of that code.
        ''' </summary>
        Public Shared Function Load(code As String, codeOrganisme As String) As TypeComplementCheptel
            ' Looks the type up by both code and organisation; when no row matches, the result is
            ' Nothing.
            Dim table As DataTable = New NewLordarenDataWorker().GetDataTable(Nothing, CommandType.Text,
                "SELECT code, code_organisme FROM type_complement_cheptel WHERE code = @code AND code_organisme = @organisme",
                New SqlParameter("@code", code), New SqlParameter("@organisme", codeOrganisme))
            Return If(table.Rows.Count = 0, Nothing, New TypeComplementCheptel(table.Rows(0), 0))
        End Function

        Protected Overrides Sub FillEntityFromDataRow(row As DataRow, rowPosition As Integer)
            _Code = CStr(row("code"))
            _CodeOrganisme = CStr(row("code_organisme"))
        End Sub

        ''' <summary>
        ''' True when the herd has a complement of this kind running at that date.
        ''' </summary>
        Public Function IsComplementActif(cheptel As Cheptel, dateEffet As DateOnly) As Boolean
            ArgumentNullException.ThrowIfNull(cheptel, NameOf(cheptel))
            ' Counts this herd's complements of this type and organisation whose period holds
            ' dateEffet. Both ends are included, and no end means still running. A complement from
            ' 1 Jan to 31 Dec is active on 31 Dec but not on the day after.
            Dim table As DataTable = New NewLordarenDataWorker().GetDataTable(Nothing, CommandType.Text,
                "SELECT COUNT(*) FROM complement_cheptel WHERE code_type = @code AND code_organisme = @organisme AND pays = @pays AND numero_cheptel = @numero AND date_debut <= @date AND (date_fin IS NULL OR date_fin >= @date)",
                New SqlParameter("@code", _Code), New SqlParameter("@organisme", _CodeOrganisme),
                New SqlParameter("@pays", cheptel.NumeroCheptel.Pays), New SqlParameter("@numero", cheptel.NumeroCheptel.Numero), New SqlParameter("@date", dateEffet))
            ' COUNT(*) yields exactly one row, so Rows(0) exists even when the herd has no
            ' complement. Any count above zero, duplicates included, means active.
            Return CInt(table.Rows(0)(0)) > 0
        End Function

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                ' Organisation, then code, split by a slash: code EXO of organisation X gives
                ' "X/EXO".
                Return _CodeOrganisme & "/" & _Code
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Type de complément cheptel"
            End Get
        End Property

    End Class

End Namespace
