' Stand-in for SQL Server (a server, not to be had): the data worker runs its commands on a SQLite
' file through Microsoft.Data.Sqlite. A stored procedure is the SQL text of the file of its name.
Imports Microsoft.Data.SqlClient
Imports Microsoft.Data.Sqlite

Namespace Data.SqlServer

    Public Class SqlServerDataWorker

        Private ReadOnly _FichierBase As String
        Private ReadOnly _DossierProcedures As String

        Public Sub New(fichierBase As String, dossierProcedures As String)
            _FichierBase = fichierBase
            _DossierProcedures = dossierProcedures
        End Sub

        ''' <summary>
        ''' Runs the command and returns the rows it gives; the handler hears each row read.
        ''' </summary>
        Public Function GetDataTable(handler As EventHandler(Of DataProcessingEventArgs), commandType As CommandType, commandText As String, ParamArray parameters As SqlParameter()) As DataTable
            Dim chaine As New SqliteConnectionStringBuilder() With {.DataSource = _FichierBase, .Mode = SqliteOpenMode.ReadWrite}
            Using connexion As New SqliteConnection(chaine.ToString())
                connexion.Open()
                Using commande As SqliteCommand = connexion.CreateCommand()
                    commande.CommandText = If(commandType = CommandType.StoredProcedure, File.ReadAllText(Path.Combine(_DossierProcedures, commandText & ".sql")), commandText)
                    For Each parametre As SqlParameter In parameters
                        commande.Parameters.AddWithValue(parametre.ParameterName, If(parametre.Value, DBNull.Value))
                    Next
                    Using lecteur As SqliteDataReader = commande.ExecuteReader()
                        Dim table As New DataTable(commandText)
                        For colonne As Integer = 0 To lecteur.FieldCount - 1
                            table.Columns.Add(lecteur.GetName(colonne), GetType(Object))
                        Next
                        While lecteur.Read()
                            Dim valeurs(lecteur.FieldCount - 1) As Object
                            lecteur.GetValues(valeurs)
                            table.Rows.Add(valeurs)
                            handler?.Invoke(Me, New DataProcessingEventArgs(table.Rows.Count))
                        End While
                        Return table
                    End Using
                End Using
            End Using
        End Function

    End Class

End Namespace
