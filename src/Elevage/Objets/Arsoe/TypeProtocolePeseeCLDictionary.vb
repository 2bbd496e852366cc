Option Explicit On
Option Infer Off
Option Strict On

Imports Lordaren.Core.Data
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.Arsoe.DictionarySpecialized

    ''' <summary>
    ''' The milk-recording protocol of each combination of who weighs, the milkings weighed and the
    ''' frequency of the visits, as the mapping table gives it.
    ''' </summary>
    Public NotInheritable Class TypeProtocolePeseeCLDictionary

        ''' <summary>
        ''' A combination the table does not hold is Inconnu, or an error where it must be known.
        ''' </summary>
        Public Shared Function GetTypeContratCL(responsableMesure As String, nbTraiteObserve As String, frequencePassage As String, exceptionSiInconnu As Boolean) As TypageProtocolePeseeCL
            Dim table As DataTable = New NewLordarenDataWorker().GetDataTable(Nothing, CommandType.Text,
                "SELECT type_contrat FROM protocole_pesee_cl WHERE responsable_mesure IS @responsable AND nb_traite_observe IS @traites AND frequence_passage IS @frequence",
                New SqlParameter("@responsable", responsableMesure), New SqlParameter("@traites", nbTraiteObserve), New SqlParameter("@frequence", frequencePassage))
            If table.Rows.Count > 0 Then
                Return CType(CInt(table.Rows(0)(0)), TypageProtocolePeseeCL)
            End If
            If exceptionSiInconnu Then
                Throw New KeyNotFoundException(String.Format("Aucun protocole de pesée pour {0} / {1} / {2}.", responsableMesure, nbTraiteObserve, frequencePassage))
            End If
            Return TypageProtocolePeseeCL.Inconnu
        End Function

    End Class

End Namespace
