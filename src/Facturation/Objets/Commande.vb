Option Explicit On
Option Infer Off
Option Strict On

Imports GallaTor.Objets.Core
Imports Lordaren.Core.Data
Imports Microsoft.Data.SqlClient

Namespace Facturation.Objets

    ''' <summary>
    ''' An order, with the code of the manufacturer it goes to.
    ''' </summary>
    Public NotInheritable Class Commande
        Inherits DataEntity

        Private _IdCommande As Integer
        Private _Numero As String
        Private _CodeFabricant As String

        ''' <summary>
        ''' Private, so the shown way to get an order is Load, which hands the row it read to the
        ''' base constructor.
        ''' </summary>
        Private Sub New(row As DataRow, rowPosition As Integer)
            MyBase.New(row, rowPosition)
        End Sub

        ''' <summary>
        ''' Reads the single row for that id; an id with no row raises ArgumentException instead of
        ''' returning Nothing, so an invoice whose id_commande points at no order cannot be loaded.
        ''' </summary>
        Public Shared Function Load(idCommande As Integer) As Commande
            Dim table As DataTable = New NewLordarenDataWorker().GetDataTable(Nothing, CommandType.Text,
                "SELECT id_commande, numero, code_fabricant FROM commande WHERE id_commande = @id", New SqlParameter("@id", idCommande))
            If table.Rows.Count = 0 Then
                Throw New ArgumentException("Aucune commande n'a l'identifiant " & idCommande & ".", NameOf(idCommande))
            End If
            Return New Commande(table.Rows(0), 0)
        End Function

        Protected Overrides Sub FillEntityFromDataRow(row As DataRow, rowPosition As Integer)
            _IdCommande = CInt(row("id_commande"))
            ' CStr on a null numero would throw, so every order row needs a number; only
            ' code_fabricant may be null.
            _Numero = CStr(row("numero"))
            ' A null code stays Nothing: the mailings tell it from an empty one.
            If Not row.IsNull("code_fabricant") Then
                _CodeFabricant = CStr(row("code_fabricant"))
            End If
        End Sub

        Public ReadOnly Property IdCommande As Integer
            Get
                Return _IdCommande
            End Get
        End Property

        ''' <summary>
        ''' Returns the stored numero unchanged, with none of the formatting Facture applies to its
        ''' own order number.
        ''' </summary>
        Public ReadOnly Property LibelleNumeroCommandeComplet As String
            Get
                Return _Numero
            End Get
        End Property

        Public ReadOnly Property CodeFabricant As String
            Get
                Return _CodeFabricant
            End Get
        End Property

        ''' <summary>
        ''' With TypeEntiteMetier "Commande" this forms the key the mailing's CheckElementValidity
        ''' compares, so two separate loads of order 42 both give "42" and count as one element.
        ''' </summary>
        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return _IdCommande.ToString()
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Commande"
            End Get
        End Property

    End Class

End Namespace
