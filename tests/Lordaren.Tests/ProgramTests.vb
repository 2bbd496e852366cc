Imports System.IO
Imports Xunit

Public Class ProgramTests
    Inherits BaseDeTest

    <Fact>
    Public Sub SansCommandeDonneLUsage()
        Dim journal As New StringWriter()
        ' An unknown command returns 1, not 0, and prints the usage; Lancer can't be used because
        ' it asserts 0.
        Assert.Equal(1, Program.Executer({"--base", Base, "inconnue", "x"}, journal))
        Assert.StartsWith("Lordaren --base <file.db>", journal.ToString())
    End Sub

End Class
