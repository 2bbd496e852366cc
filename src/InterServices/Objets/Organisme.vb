Option Explicit On
Option Infer Off
Option Strict On

Imports GallaTor.Objets.Core
Imports Lordaren.Core.Data
Imports Microsoft.Data.SqlClient

Namespace InterServices.Objets

    ''' <summary>
    ''' An organisation of the services, such as EDE67 or GDS67.
    ''' </summary>
    Public NotInheritable Class Organisme
        Inherits DataEntity

        ''' <summary>
        ''' The organisation's code is its only state: CategoriePrestation.GetCategoriePrestation
        ''' filters on it, and it is also the identity.
        ''' </summary>
        Private _Code As String

        ''' <summary>
        ''' Private, so GetOrganisme is the only way to obtain an Organisme.
        ''' </summary>
        Private Sub New(row As DataRow, rowPosition As Integer)
            MyBase.New(row, rowPosition)
        End Sub

        ''' <summary>
        ''' Nothing when no organisation has that code.
        ''' </summary>
        Public Shared Function GetOrganisme(code As String) As Organisme
            Dim table As DataTable = New NewLordarenDataWorker().GetDataTable(Nothing, CommandType.Text,
                "SELECT code FROM organisme WHERE code = @code", New SqlParameter("@code", code))
            ' Nothing rather than an error when no row has the code; a caller must check before
            ' passing the result to CategoriePrestation.GetCategoriePrestation, which throws on
            ' Nothing.
            Return If(table.Rows.Count = 0, Nothing, New Organisme(table.Rows(0), 0))
        End Function

        Protected Overrides Sub FillEntityFromDataRow(row As DataRow, rowPosition As Integer)
            _Code = CStr(row("code"))
        End Sub

        Public ReadOnly Property Code As String
            Get
                Return _Code
            End Get
        End Property

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return _Code
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Organisme"
            End Get
        End Property

    End Class

End Namespace
