Option Explicit On
Option Infer Off
Option Strict On

Imports GallaTor.Objets.Core
Imports Lordaren.Core.Data
Imports Lordaren.InterServices.Objets
Imports Microsoft.Data.SqlClient

Namespace Facturation.Objets

    ''' <summary>
    ''' A service that is billed, in its category.
    ''' </summary>
    Public NotInheritable Class Prestation
        Inherits DataEntity

        ''' <summary>
        ''' The service's key as read from its row; IdentiteEntiteMetier gives it back as text.
        ''' </summary>
        Private _IdPrestation As Integer
        Private _CodeCategorie As String

        ''' <summary>
        ''' Private, so Load is the only way to obtain a Prestation: it hands the first row of its
        ''' query to the base constructor at position 0.
        ''' </summary>
        Private Sub New(row As DataRow, rowPosition As Integer)
            MyBase.New(row, rowPosition)
        End Sub

        ''' <summary>
        ''' Looks the service up by its identifier; if the query ever returned several rows, only
        ''' the first would be used.
        ''' </summary>
        Public Shared Function Load(idPrestation As Integer) As Prestation
            Dim table As DataTable = New NewLordarenDataWorker().GetDataTable(Nothing, CommandType.Text,
                "SELECT id_prestation, code_categorie FROM prestation WHERE id_prestation = @id", New SqlParameter("@id", idPrestation))
            ' An unknown identifier is an error here, whereas
            ' CategoriePrestation.GetCategoriePrestation and Organisme.GetOrganisme return Nothing
            ' for a missing row.
            If table.Rows.Count = 0 Then
                Throw New ArgumentException("Aucune prestation n'a l'identifiant " & idPrestation & ".", NameOf(idPrestation))
            End If
            Return New Prestation(table.Rows(0), 0)
        End Function

        Protected Overrides Sub FillEntityFromDataRow(row As DataRow, rowPosition As Integer)
            ' Columns are read by name, so they must stay in Load's SELECT; CStr on a DBNull
            ' category would throw InvalidCastException.
            _IdPrestation = CInt(row("id_prestation"))
            _CodeCategorie = CStr(row("code_categorie"))
        End Sub

        Public ReadOnly Property IdPrestation As Integer
            Get
                Return _IdPrestation
            End Get
        End Property

        Public ReadOnly Property CodeCategorie As String
            Get
                Return _CodeCategorie
            End Get
        End Property

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                ' The identity is the bare number, so service 42 is "42".
                Return _IdPrestation.ToString()
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Prestation"
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A category of services of an organisation, such as CLAIT, the milk recording of EDE67.
    ''' </summary>
    Public NotInheritable Class CategoriePrestation
        Inherits DataEntity

        Private _CodeOrganisme As String
        Private _Code As String

        Private Sub New(row As DataRow, rowPosition As Integer)
            MyBase.New(row, rowPosition)
        End Sub

        ''' <summary>
        ''' Nothing when the organisation has no category of that code.
        ''' </summary>
        Public Shared Function GetCategoriePrestation(organisme As Organisme, code As String) As CategoriePrestation
            ' Only the organisation is checked; the code goes to the query as given.
            ArgumentNullException.ThrowIfNull(organisme, NameOf(organisme))
            Dim table As DataTable = New NewLordarenDataWorker().GetDataTable(Nothing, CommandType.Text,
                "SELECT code_organisme, code FROM categorie_prestation WHERE code_organisme = @organisme AND code = @code",
                New SqlParameter("@organisme", organisme.Code), New SqlParameter("@code", code))
            ' Nothing when the organisation has no category with that code; otherwise the first
            ' matching row.
            Return If(table.Rows.Count = 0, Nothing, New CategoriePrestation(table.Rows(0), 0))
        End Function

        Protected Overrides Sub FillEntityFromDataRow(row As DataRow, rowPosition As Integer)
            _CodeOrganisme = CStr(row("code_organisme"))
            _Code = CStr(row("code"))
        End Sub

        Public ReadOnly Property CodeOrganisme As String
            Get
                Return _CodeOrganisme
            End Get
        End Property

        Public ReadOnly Property Code As String
            Get
                Return _Code
            End Get
        End Property

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                ' The identity pairs organisation and code with a slash, so category CLAIT of
                ' EDE67 is "EDE67/CLAIT".
                Return _CodeOrganisme & "/" & _Code
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Catégorie de prestation"
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The memberships of herds to the direct debit of a category of services.
    ''' </summary>
    Public NotInheritable Class AdhesionPrelAuto

        ''' <summary>
        ''' The memberships of the herd to the category: those running at the date, or all of them.
        ''' </summary>
        Public Shared Function GetCount(numeroCheptel As Elevage.Objets.Arsoe.IdentifiantCheptel, categorie As CategoriePrestation, dateEffet As DateOnly, activesSeulement As Boolean) As Integer
            ArgumentNullException.ThrowIfNull(numeroCheptel, NameOf(numeroCheptel))
            ArgumentNullException.ThrowIfNull(categorie, NameOf(categorie))
            ' When @actives is false it compares equal to 0 and the whole date clause is skipped,
            ' so every membership counts; when true, only memberships started on or before the
            ' date and not yet ended count, an open end (NULL) counting as running. Example: a
            ' membership from 2023-01-01 to 2023-12-31, asked about 2024-03-01, counts 1 with
            ' activesSeulement False and 0 with True.
            Dim table As DataTable = New NewLordarenDataWorker().GetDataTable(Nothing, CommandType.Text,
                "SELECT COUNT(*) FROM adhesion_prel_auto WHERE pays = @pays AND numero_cheptel = @numero AND code_organisme = @organisme AND code_categorie = @categorie " &
                "AND (@actives = 0 OR (date_debut <= @date AND (date_fin IS NULL OR date_fin >= @date)))",
                New SqlParameter("@pays", numeroCheptel.Pays), New SqlParameter("@numero", numeroCheptel.Numero),
                New SqlParameter("@organisme", categorie.CodeOrganisme), New SqlParameter("@categorie", categorie.Code),
                New SqlParameter("@actives", activesSeulement), New SqlParameter("@date", dateEffet))
            ' COUNT(*) always yields exactly one row, so Rows(0) exists and the result is 0 when
            ' nothing matches.
            Return CInt(table.Rows(0)(0))
        End Function

    End Class

End Namespace
