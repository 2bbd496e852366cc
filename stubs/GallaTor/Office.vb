' Stand-in for Word (a host program, not rebuilt): one document keeps its template path, the form
' fields and bookmarks in the order they are set, and each shape's visibility and height. Saving
' writes the filled copy as a UTF-8 text file; no template is read.
Imports System.Text

Namespace Office.Interop

    Public NotInheritable Class LoadingDocumentsInteropEventArgs
        Inherits EventArgs

        Public Property ModeleFileName As String

    End Class

    ''' <summary>
    ''' As in Word, one document serves every element of a run: a value stays until it is written
    ''' again.
    ''' </summary>
    Public NotInheritable Class WordDocument

        Private ReadOnly _Modele As String
        Private ReadOnly _Valeurs As New OrderedDictionary(Of String, String)()
        Private ReadOnly _Formes As New SortedDictionary(Of Integer, Forme)()

        Private NotInheritable Class Forme
            Public Property Visible As Boolean = True
            Public Property Hauteur As Single = 1
        End Class

        Public Sub New(modeleFileName As String)
            _Modele = modeleFileName
        End Sub

        Public Sub FormFieldSetValue(name As String, value As String)
            _Valeurs(name) = value
        End Sub

        Public Sub BookmarkSetTexte(name As String, texte As String)
            _Valeurs(name) = texte
        End Sub

        Public Sub ShapeSetVisible(index As Integer, visible As Boolean)
            GetForme(index).Visible = visible
        End Sub

        ''' <summary>
        ''' Multiplies the height: the inverse factor restores it.
        ''' </summary>
        Public Sub ShapeScaleHeight(index As Integer, facteur As Single)
            Dim forme As Forme = GetForme(index)
            forme.Hauteur *= facteur
        End Sub

        Private Function GetForme(index As Integer) As Forme
            If Not _Formes.ContainsKey(index) Then
                _Formes(index) = New Forme()
            End If
            Return _Formes(index)
        End Function

        ''' <summary>
        ''' Writes the filled copy, or adds it after the copies already in the file.
        ''' </summary>
        Public Sub Save(fileName As String, copies As Integer, ajouter As Boolean)
            Dim texte As New StringBuilder()
            texte.AppendLine("Modele = " & _Modele)
            texte.AppendLine("Exemplaires = " & copies.ToString(CultureInfo.InvariantCulture))
            For Each valeur As KeyValuePair(Of String, String) In _Valeurs
                texte.AppendLine(valeur.Key & " = " & valeur.Value)
            Next
            For Each forme As KeyValuePair(Of Integer, Forme) In _Formes
                texte.AppendLine(String.Format(CultureInfo.InvariantCulture, "Forme {0} = {1}, hauteur {2}", forme.Key, If(forme.Value.Visible, "visible", "masquee"), forme.Value.Hauteur))
            Next
            texte.AppendLine()
            If ajouter Then
                File.AppendAllText(fileName, texte.ToString())
            Else
                File.WriteAllText(fileName, texte.ToString())
            End If
        End Sub

    End Class

End Namespace
