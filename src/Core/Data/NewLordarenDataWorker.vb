Option Explicit On
Option Infer Off
Option Strict On

Imports System.IO
Imports GallaTor.Data.SqlServer

Namespace Core.Data

    ''' <summary>
    ''' Lordaren's data worker, on the database the start names. Its stored procedures are the SQL
    ''' files copied beside the program.
    ''' </summary>
    Public NotInheritable Class NewLordarenDataWorker
        Inherits SqlServerDataWorker

        Public Shared Property FichierBase As String

        Public Sub New()
            MyBase.New(FichierBase, Path.Combine(AppContext.BaseDirectory, "Data"))
        End Sub

    End Class

End Namespace

Namespace Data

    ''' <summary>
    ''' The worker of the data shared between services: Lordaren's own.
    ''' </summary>
    Public NotInheritable Class NewInterServicesDataWorker

        Public Shared Function NewInstance() As SqlServerDataWorker
            Return New Core.Data.NewLordarenDataWorker()
        End Function

    End Class

End Namespace
