' Fills the 2006 IPG notice template for one Cotisation by writing the tiers number and shrinking
' up to two shapes, depending on the entity. OnDocumentResetWrittenData scales the same shapes
' back. Both handlers recompute the same two conditions from the entity, so each shape shrunk at
' write time is scaled with 100.0F at reset. The two methods must keep the same conditions and
' shape indexes.
Imports System.IO
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.Office.Interop
Imports Lordaren.Core.Editions
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Facturation.Objets

Namespace Facturation.Editions.Documents.DalteRio

    Friend NotInheritable Class Doc_NoticeIPG_2006
        Inherits LordarenWordDocument(Of Cotisation)

        ''' <summary>
        ''' Year fixed at construction; only 2006 gets a template here, while Description always
        ''' names 2006.
        ''' </summary>
        Private ReadOnly _Annee As Annee

        Public Sub New(services As IServiceProvider, nombreExemplaires As Int32, annee As Annee)
            MyBase.New(services, nombreExemplaires)

            ArgumentNullException.ThrowIfNull(annee, NameOf(annee))

            _Annee = annee

        End Sub

        Public Overrides ReadOnly Property Description As String
            Get
                Return "Notice d'information IPG - Année 2006"
            End Get
        End Property

        Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)

            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            'Lettre standard
            '******************

            MyBase.OnLoadingDocuments(e)

            ' For any other year no template name is set here, so ModeleFileName keeps whatever
            ' the base call left.
            If _Annee = 2006 Then
                e.ModeleFileName = Path.Combine(ModeleDirectory.FullName, "Cotisation", "2006", "COTIS_EDE_Notice 2006.doc")
            End If

        End Sub

        Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            MyBase.OnDocumentBeginWriteData(e)

            Dim cotisation As Cotisation = e.DataEntity
            Dim facture As Facture = cotisation.Facture
            ' TryCast yields Nothing when Tiers is not a Cheptel, which then counts as zero
            ' available tags.
            Dim chpt As Cheptel = TryCast(facture.Tiers, Cheptel)

            ' Zero when there is no Cheptel or StockN98Disponible is Nothing; otherwise its Count.
            Dim nbBouclesDisponibles As Int32 = If(chpt Is Nothing OrElse chpt.StockN98Disponible Is Nothing, 0, chpt.StockN98Disponible.Count)

            With e.Document

                .FormFieldSetValue("Cheptel", facture.Tiers.FormattedNumeroTiers)

                ' Shape 2 is scaled by 0.01F when the count is zero, and shape 1 when the member
                ' uses electronic notification; both can apply to the same notice.
                If nbBouclesDisponibles = 0 Then
                    .ShapeScaleHeight(2, 0.01F)
                End If
                If cotisation.AdherantNotificationElectronique Then
                    .ShapeScaleHeight(1, 0.01F)
                End If

            End With

            e.Handled = True

        End Sub

        Protected Overrides Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))

            ArgumentNullException.ThrowIfNull(e, NameOf(e))

            MyBase.OnDocumentResetWrittenData(e)

            Dim cotisation As Cotisation = e.DataEntity
            Dim chpt As Cheptel = TryCast(cotisation.Facture.Tiers, Cheptel)

            ' Recomputed the same way as at write time, so only the shapes that were shrunk are
            ' scaled back.
            Dim nbBouclesDisponibles As Int32 = If(chpt Is Nothing OrElse chpt.StockN98Disponible Is Nothing, 0, chpt.StockN98Disponible.Count)

            With e.Document

                If nbBouclesDisponibles = 0 Then
                    ' Scaled with 100.0F, under the same conditions as the 0.01F calls in
                    ' OnDocumentBeginWriteData.
                    .ShapeScaleHeight(2, 100.0F)
                End If
                If cotisation.AdherantNotificationElectronique Then
                    .ShapeScaleHeight(1, 100.0F)
                End If

            End With

            e.Handled = True

        End Sub

    End Class

End Namespace
