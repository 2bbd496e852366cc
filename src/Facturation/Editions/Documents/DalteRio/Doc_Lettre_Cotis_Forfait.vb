' Produces a Word letter calling for a flat-rate contribution for one Cotisation, and the year
' given to the constructor selects both the template and the way it is filled. OnLoadingDocuments
' picks a template file under the model directory's Cotisation folder. OnDocumentBeginWriteData
' then hands the event to the writer for the same year, which copies values from the Cotisation
' and its Facture into form fields or bookmarks. Both switches cover only 2007 to 2010. For any
' other year no template is chosen and the write event is left unhandled. Preview mode cancels
' writing, and a reset of written data is marked handled once the base has run.
#Region "Imports"

Option Explicit On
Option Infer Off
Option Strict On

Imports System.IO
Imports System.IO.Abstractions
Imports GallaTor.Extensions
Imports GallaTor.Objets.References
Imports GallaTor.Objets.Editions
Imports GallaTor.Office.Interop

Imports Lordaren.Facturation.Objets
Imports Lordaren.Core.Editions

#End Region 'Imports

Namespace Facturation.Editions.Documents.DalteRio
    Friend NotInheritable Class Doc_Lettre_Cotis_Forfait : Inherits LordarenWordDocument(Of Cotisation)

#Region "Fields - Private/Protected"

        ''' <summary>
        ''' Set once at construction and read by both year switches, so adding a year means
        ''' extending the template choice and the writer dispatch together.
        ''' </summary>
        Private ReadOnly _Annee As Annee

#End Region 'Fields - Private/Protected

#Region "Constructors - Public"

        Public Sub New(services As IServiceProvider, nombreExemplaires As Integer, annee As Annee)

            MyBase.New(services, nombreExemplaires)

            ' The null check follows the base call because MyBase.New must be the first statement
            ' of a Visual Basic constructor.
            ArgumentNullException.ThrowIfNull(annee)

            _Annee = annee

        End Sub

#End Region 'Constructors - Public

#Region "Properties - Public"

        Public Overrides ReadOnly Property Description As String
            Get
                ' Embeds the year's four-digit notation through an invariant-culture format, so
                ' the description does not vary with the user's culture.
                Return "Lettre - Appel Cotisation Forfaitaire - Ann�e {0}".ToFormatInvariant(_Annee.Notation4Chiffres)
            End Get
        End Property

#End Region 'Properties - Public

#Region "Methods - Protected"

        Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)
            ArgumentNullException.ThrowIfNull(e)

            ' The template name is assigned after the base handler, so the value set here is the
            ' one left on e.
            MyBase.OnLoadingDocuments(e)

            Dim dossier As String = Path.Combine(ModeleDirectory.FullName, "Cotisation")

            ' For example, 2009 resolves to the model directory, then
            ' Cotisation\2009\COTIS_GDS_FORFAIT_Courrier 2009.doc. Any year outside 2007 to 2010
            ' leaves ModeleFileName as it was.
            If _Annee = 2007 Then
                e.ModeleFileName = Path.Combine(dossier, "2007", "COTIS_FORFAIT_Courrier 2007.doc")
            ElseIf _Annee = 2008 Then
                e.ModeleFileName = Path.Combine(dossier, "2008", "COTIS_FORFAIT_Courrier 2008.doc")
            ElseIf _Annee = 2009 Then
                e.ModeleFileName = Path.Combine(dossier, "2009", "COTIS_GDS_FORFAIT_Courrier 2009.doc")
            ElseIf _Annee = 2010 Then
                e.ModeleFileName = Path.Combine(dossier, "2010", "COTIS_GDS_FORFAIT_Courrier 2010.doc")
            End If

        End Sub

        Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
            ArgumentNullException.ThrowIfNull(e)

            MyBase.OnDocumentBeginWriteData(e)

            ' In preview, writing is both cancelled and marked handled, so none of the year
            ' writers run.
            If e.ModeEdition = ModeEditionDocument.Preview Then
                e.Cancel = True
                e.Handled = True

            Else

                ' Handled is set only after a writer has run. For a year with no writer, the event
                ' returns unhandled.
                If _Annee = 2007 Then
                    Write2007(e)
                    e.Handled = True
                ElseIf _Annee = 2008 Then
                    Write2008(e)
                    e.Handled = True
                ElseIf _Annee = 2009 Then
                    Write2009(e)
                    e.Handled = True
                ElseIf _Annee = 2010 Then
                    Write2010(e)
                    e.Handled = True
                End If

            End If

        End Sub

        ''' <summary>
        ''' Fills the 2007 template through form fields. The same values are written under several
        ''' names (NumCheptel, NumCheptel1 and NumCheptel2; NumFact and NumFact2; Montant and
        ''' Montant2), so a renamed field in the template must be matched here.
        ''' </summary>
        Private Shared Sub Write2007(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            Dim cotisation As Cotisation = e.DataEntity
            Dim facture As Facture = cotisation.Facture
            Dim tiers As String = facture.Tiers.FormattedNumeroTiers
            ' The invoice number is the order number passed through ToNumberFixedString(4),
            ' followed by "-GDS" and the year code. Write2008 builds the same value through an
            ' invariant format.
            Dim num As String = facture.NumeroOrdre.ToNumberFixedString(4) & "-GDS" & facture.CodeAnnee
            Dim doc As WordDocument = e.Document

            ' A reprint shows the date recorded in the edit history, so it keeps its original
            ' edition date; every other mode stamps today's date.
            If e.ModeEdition = ModeEditionDocument.Reimpression Then
                doc.FormFieldSetValue("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString())
            Else
                doc.FormFieldSetValue("DtEdition", Date.Now.ToShortDateString())
            End If

            doc.FormFieldSetValue("Annee", facture.Annee.Notation4Chiffres)
            doc.FormFieldSetValue("Annee2", facture.Annee.Notation4Chiffres)
            doc.FormFieldSetValue("DtEditLivre", cotisation.DateEditionLivreBovin.ToShortDateString)
            doc.FormFieldSetValue("NumCheptel1", tiers)
            doc.FormFieldSetValue("NumFact", num)

            ' A null or empty sector writes an empty value instead of a bare "Sect. : " prefix.
            If Not String.IsNullOrEmpty(facture.SecteurCL) Then
                doc.FormFieldSetValue("Secteur", "Sect. : " & facture.SecteurCL)
            Else
                doc.FormFieldSetValue("Secteur", "")
            End If

            doc.FormFieldSetValue("NomEleveur", facture.Destinataire1)
            doc.FormFieldSetValue("Adresse", facture.AdresseSeuleFormatted.ToPrintString)
            doc.FormFieldSetValue("CPVille", facture.CodePostalCommune)
            doc.FormFieldSetValue("Montant", facture.Net.Ttc.ToCurrencyString(2))
            doc.FormFieldSetValue("DtLimite", facture.DateLimitePaiement.ToShortDateString)
            doc.FormFieldSetValue("NumCheptel", tiers)
            doc.FormFieldSetValue("NumCheptel2", tiers)
            doc.FormFieldSetValue("NomEleveur2", facture.Destinataire1)
            doc.FormFieldSetValue("NumFact2", num)
            doc.FormFieldSetValue("Montant2", facture.Net.Ttc.ToCurrencyString(2))
            doc = Nothing

        End Sub

        ''' <summary>
        ''' Carries the same data as Write2007 but writes bookmarks instead of form fields. The one
        ''' exception is MontantCotVariable, which lists the optional contribution parts.
        ''' </summary>
        Private Shared Sub Write2008(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            Dim cotisation As Cotisation = e.DataEntity
            Dim facture As Facture = cotisation.Facture
            Dim tiers As String = facture.Tiers.FormattedNumeroTiers
            Dim num As String = "{0}-GDS{1}".ToFormatInvariant(facture.NumeroOrdre.ToNumberFixedString(4), facture.CodeAnnee)
            Dim montantVariable As String = String.Empty

            Dim doc As WordDocument = e.Document

            ' The two flags select the lines. FDSEA only gives one line, solidarity only gives the
            ' other, and both give the two lines joined by a newline. With neither flag the text
            ' stays empty.
            If (Not cotisation.AvecPartCaisseSolidarite) And cotisation.AvecPartFdsea Then

                montantVariable = "- Cotisation F.D.S.E.A.               : " & vbTab & "0,50 �"

            ElseIf (cotisation.AvecPartCaisseSolidarite) And (Not cotisation.AvecPartFdsea) Then

                montantVariable = "- Caisse solidarit� sanitaire        : " & vbTab & "1,35 � (voir document joint)"

            ElseIf (cotisation.AvecPartCaisseSolidarite) And (cotisation.AvecPartFdsea) Then

                montantVariable = "- Cotisation F.D.S.E.A.               : " & vbTab & "0,50 �"
                montantVariable &= Environment.NewLine
                montantVariable &= "- Caisse solidarit� sanitaire        : " & vbTab & "1,35 � (voir document joint)"

            End If

            ' The trailing space means the field always receives at least one character, even when
            ' no optional part applies.
            doc.FormFieldSetValue("MontantCotVariable", montantVariable & " ")

            If e.ModeEdition = ModeEditionDocument.Reimpression Then
                doc.BookmarkSetTexte("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString())
            Else
                doc.BookmarkSetTexte("DtEdition", Date.Now.ToShortDateString())
            End If

            doc.BookmarkSetTexte("Annee", facture.Annee.Notation4Chiffres)
            doc.BookmarkSetTexte("Annee1", facture.Annee.Notation4Chiffres)
            doc.BookmarkSetTexte("Annee2", facture.Annee.Notation4Chiffres)
            doc.BookmarkSetTexte("NumCheptel1", tiers)
            doc.BookmarkSetTexte("NumFact", num)
            doc.BookmarkSetTexte("NomEleveur", facture.Destinataire1)
            doc.BookmarkSetTexte("Adresse", facture.AdresseSeuleFormatted.ToPrintString)
            doc.BookmarkSetTexte("CPVille", facture.CodePostalCommune)
            doc.BookmarkSetTexte("Montant", facture.Net.Ttc.ToCurrencyString(2))
            doc.BookmarkSetTexte("DtLimite", facture.DateLimitePaiement.ToShortDateString)
            doc.BookmarkSetTexte("NumCheptel", tiers)
            doc.BookmarkSetTexte("NumCheptel2", tiers)
            doc.BookmarkSetTexte("NomEleveur2", facture.Destinataire1)
            doc.BookmarkSetTexte("NumFact2", num)
            doc.BookmarkSetTexte("Montant2", facture.Net.Ttc.ToCurrencyString(2))
            doc = Nothing

        End Sub

        ''' <summary>
        ''' Fills the 2009 template, including a page count for the mailing. The count starts at 1
        ''' and is then raised by one more page plus the cattle book pages printed two per sheet.
        ''' </summary>
        Private Shared Sub Write2009(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            Dim cotisation As Cotisation = e.DataEntity
            Dim facture As Facture = cotisation.Facture
            Dim tiers As String = facture.Tiers.FormattedNumeroTiers
            Dim nombrePages As Integer = 1


            nombrePages += 1


            ' This is a ceiling division of the book pages by two. For example, 5 book pages add
            ' Truncate(2.5) + 1 = 3, for a total of 5. With 4 book pages, 2 are added, for a total
            ' of 4.
            If cotisation.NombrePagesLivreBovins Mod 2 > 0 Then
                nombrePages += CInt(Math.Truncate(cotisation.NombrePagesLivreBovins / 2) + 1)
            Else
                nombrePages += CInt(Fix(cotisation.NombrePagesLivreBovins / 2))
            End If

            Dim doc As WordDocument = e.Document

            doc.FormFieldSetValue("Cheptel1", tiers)
            doc.FormFieldSetValue("Categorie", cotisation.Categorie)
            doc.FormFieldSetValue("Cheptel2", tiers)
            ' The count is written with an invariant format, prefixed by "P: ".
            doc.FormFieldSetValue("NbPages", "P: {0}".ToFormatInvariant(nombrePages))
            doc.FormFieldSetValue("NomEleveur", facture.Destinataire1)
            doc.FormFieldSetValue("Adresse", facture.AdresseSeuleFormatted.ToPrintString)
            doc.FormFieldSetValue("CPVille", facture.CodePostalCommune)

            If e.ModeEdition = ModeEditionDocument.Reimpression Then
                doc.FormFieldSetValue("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString())
            Else
                doc.FormFieldSetValue("DtEdition", Date.Now.ToShortDateString())
            End If

            doc = Nothing

        End Sub

        ''' <summary>
        ''' Fills the 2010 template with the herd number, recipient block and edition date. It uses
        ''' the same reprint rule as the other years and adds the cattle count.
        ''' </summary>
        Private Shared Sub Write2010(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            Dim cotisation As Cotisation = e.DataEntity
            Dim facture As Facture = cotisation.Facture
            Dim tiers As String = facture.Tiers.FormattedNumeroTiers

            Dim doc As WordDocument = e.Document
            doc.FormFieldSetValue("Cheptel1", tiers)
            doc.FormFieldSetValue("Cheptel2", tiers)
            doc.FormFieldSetValue("NomEleveur", facture.Destinataire1)
            doc.FormFieldSetValue("Adresse", facture.AdresseSeuleFormatted.ToPrintString)
            doc.FormFieldSetValue("CPVille", facture.CodePostalCommune)

            If e.ModeEdition = ModeEditionDocument.Reimpression Then
                doc.FormFieldSetValue("DtEdition", e.EditHistoView.DateHeureEdition.ToShortDateString())
            Else
                doc.FormFieldSetValue("DtEdition", Date.Now.ToShortDateString())
            End If

            ' The standard N2 format writes the count with two decimals and group separators.
            doc.FormFieldSetValue("NbBovins", "{0:N2}".ToFormat(cotisation.NombreBovins))
            doc = Nothing

        End Sub

        ''' <summary>
        ''' Marks the reset as handled once the base reset has run.
        ''' </summary>
        Protected Overrides Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            MyBase.OnDocumentResetWrittenData(e)

            e.Handled = True

        End Sub

#End Region 'Methods - Protected

    End Class
End Namespace
