' Extracts, herd by herd, the data needed to bill milk recording for a month.
' ControleLaitier2008Collection.Load runs sp_extract_cheptel_for_Controle_Laitier_2008 and fills
' one ControleLaitier2008 per returned row. FillEntityFromDataRow copies the row's columns, then
' loads the herd and derives the invoice type, PrinonoExemptCotisationBase and the contract type
' at the month-end date. The entity can't be reloaded from the database but survives
' serialization, where the write and read methods must keep the same field order. Only the cow
' count, the control date and the comment can be changed afterwards.
Option Explicit On
Option Infer Off
Option Strict On

Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Elevage.Objets.Arsoe.DictionarySpecialized
Imports Lordaren.Facturation.Objets
Imports Lordaren.InterServices.Objets
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports GallaTor.TimeDateHelpers
Imports Microsoft.Data.SqlClient
Imports Lordaren.Core.Data

Namespace Facturation.Objets.Extractions.DalteRio

	''' <summary>
	''' Classe contenant les informations d'extraction des cheptels contrôlés en contrôle laitier
	''' </summary>
	<Serializable()>
	Public NotInheritable Class ControleLaitier2008

		Inherits DataEntity
		Implements ICopyable(Of ControleLaitier2008)

		''' <summary>
		''' Private, so code outside the class can't build an entity; the row and its position go
		''' straight to DataEntity.
		''' </summary>
		Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
			MyBase.New(dRow, rowPosition)
		End Sub

		' Only needed to support custom serialization. May be left blank if nothing is needed.
		Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
			' Pass the SerializationInfo and Context to our parent constructor.
			MyBase.New(info, context)
		End Sub

		<Security.SecurityCritical()> _
		Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
			' Get the proper Info and Context before we call the base
			' class's GetObjectData.
			MyBase.GetObjectData(info, context)

			' No additional data stored for this class.
		End Sub

		''' <summary>
		''' Writes the base data first, then each field in a fixed order.
		''' InternalDeserializeOwnedData reads the values back by position, so any field added,
		''' removed or reordered here needs the same change there, or every later value lands in the
		''' wrong field.
		''' </summary>
		Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As SerializationWriter, ByVal context As Object)
			If writer Is Nothing Then
				Throw New ArgumentNullException("writer")
			End If

			' Let the base call let the base serialize itself!
			MyBase.InternalSerializeOwnedData(writer, context)

			' Serialize the remaining class level variables.
			writer.WriteObject(_Cheptel)
			writer.WriteObject(_NumeroCheptel)
			writer.WriteOptimized(_NbVachesPresentes)
			writer.WriteOptimized(_TypeFacture)
			writer.WriteOptimized(_LibelleTypeFacture)
			' The enum is written as its Int32 value and cast back to TypageProtocolePeseeCL on
			' reading.
			writer.WriteOptimized(CInt(_TypeContrat))
			writer.WriteOptimized(_NatureControle)
			writer.WriteOptimized(_ResponsableMesure)
			writer.WriteOptimized(_NbTraiteObserve)
			writer.WriteOptimized(_FrequencePassage)
			' The Boolean fields use plain Write rather than WriteOptimized, and are read back
			' with ReadBoolean.
			writer.Write(_PresenceRobot)
			writer.WriteOptimized(_DtControle)
			writer.WriteOptimized(_DtFinMois)
			writer.WriteOptimized(_Secteur)
			writer.WriteOptimized(_AnneeMois)
			' Commentaire is the auto-property; it is written with the fields so that an edited
			' comment survives a round trip.
			writer.WriteOptimized(Commentaire)
			writer.Write(_PrinonoExemptCotisationBase)
		End Sub

		Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As SerializationReader, ByVal context As Object)
			If reader Is Nothing Then
				Throw New ArgumentNullException("reader")
			End If

			' Let the base call let the base deserialize itself!
			MyBase.InternalDeserializeOwnedData(reader, context)

			' Deserialize the remaining class level variables.
			With reader
				' The reading order mirrors InternalSerializeOwnedData exactly; the two object
				' fields come back untyped from ReadObject and must be cast.
				_Cheptel = CType(.ReadObject(), Lordaren.Elevage.Objets.Arsoe.Cheptel)
				_NumeroCheptel = CType(.ReadObject(), Lordaren.Elevage.Objets.Arsoe.IdentifiantCheptel)
				_NbVachesPresentes = .ReadOptimizedInt32()
				_TypeFacture = .ReadOptimizedString()
				_LibelleTypeFacture = .ReadOptimizedString()
				_TypeContrat = CType(.ReadOptimizedInt32(), Lordaren.Elevage.Objets.Arsoe.TypageProtocolePeseeCL)
				_NatureControle = .ReadOptimizedString()
				_ResponsableMesure = .ReadOptimizedString()
				_NbTraiteObserve = .ReadOptimizedString()
				_FrequencePassage = .ReadOptimizedString()
				_PresenceRobot = .ReadBoolean()
				_DtControle = .ReadOptimizedDateOnly()
				_DtFinMois = .ReadOptimizedDateOnly()
				_Secteur = .ReadOptimizedString()
				_AnneeMois = .ReadOptimizedString()
				Commentaire = .ReadOptimizedString()
				_PrinonoExemptCotisationBase = .ReadBoolean()
			End With
		End Sub

		''' <summary>
		''' Herd loaded in FillEntityFromDataRow; the Tiers, NumeroCheptel, NomEleveur and Commune
		''' properties read from it, not from the row.
		''' </summary>
		Private _Cheptel As Lordaren.Elevage.Objets.Arsoe.Cheptel

		''' <summary>
		''' Built from the row's Cheptel column with the FR prefix. It only serves as the key for
		''' loading _Cheptel, since the public NumeroCheptel reads the loaded herd instead.
		''' </summary>
		Private _NumeroCheptel As Lordaren.Elevage.Objets.Arsoe.IdentifiantCheptel

		Private _NbVachesPresentes As Integer

		''' <summary>
		''' F or P, set together with _LibelleTypeFacture from the AdhesionPrelAuto count in
		''' FillEntityFromDataRow.
		''' </summary>
		Private _TypeFacture As String

		Private _LibelleTypeFacture As String

		Private _TypeContrat As TypageProtocolePeseeCL

		Private _NatureControle As String

		Private _ResponsableMesure As String

		Private _NbTraiteObserve As String

		Private _FrequencePassage As String

		Private _PresenceRobot As Boolean

		Private _DtControle As DateOnly

		Private _DtFinMois As DateOnly

		Private _Secteur As String

		Private _AnneeMois As String

		''' <summary>
		''' True when the FACL_BAXCO complement type is active for the herd at _DtFinMois.
		''' </summary>
		Private _PrinonoExemptCotisationBase As Boolean

#Region "Surcharges"
		Public Function Copy() As ControleLaitier2008 Implements ICopyable(Of ControleLaitier2008).Copy
			Return DirectCast(CopyCore(), ControleLaitier2008)
		End Function

#End Region

#Region "Chargement"
		''' <summary>
		''' Reloading is refused through ThrowNoReloadSupportException, since the entity only exists
		''' as a row of the extraction procedure; the Return only completes the getter.
		''' </summary>
		Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
			Get
				ThrowNoReloadSupportException()
				Return Nothing
			End Get
		End Property

		''' <summary>
		''' Each column is copied only when it is not DBNull, so a missing value keeps the field's
		''' default: Nothing for strings, 0 for the cow count, False for the robot flag and the
		''' default DateOnly for dates. Text columns are trimmed, except MoisCl. The derived values
		''' below need the herd and _DtFinMois, so they must run after the columns are read.
		''' </summary>
		Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
			If dRow Is Nothing Then
				Throw New ArgumentNullException("dRow")
			End If

			If Not dRow.IsNull("Cheptel") Then
				_NumeroCheptel = New IdentifiantCheptel("FR", dRow("Cheptel").ToString.Trim)
			End If

			If Not dRow.IsNull("NatureControle") Then
				_NatureControle = dRow("NatureControle").ToString.Trim
			End If

			If Not dRow.IsNull("ResponsableMesure") Then
				_ResponsableMesure = dRow("ResponsableMesure").ToString.Trim
			End If

			If Not dRow.IsNull("NbTraiteObserve") Then
				_NbTraiteObserve = dRow("NbTraiteObserve").ToString.Trim
			End If

			If Not dRow.IsNull("FrequencePassage") Then
				_FrequencePassage = dRow("FrequencePassage").ToString.Trim
			End If

			If Not dRow.IsNull("SecteurCl") Then
				_Secteur = dRow("SecteurCl").ToString.Trim
			End If

			If Not dRow.IsNull("PresenceRobot") Then
				_PresenceRobot = CBool(dRow("PresenceRobot"))
			End If

			If Not dRow.IsNull("DatCtle") Then
				_DtControle = DateOnlyHelper.FromDB(dRow, "DatCtle")
			End If

			If Not dRow.IsNull("TroupNbVP") Then
				_NbVachesPresentes = CInt(dRow("TroupNbVP"))
			End If

			If Not dRow.IsNull("MoisCl") Then
				_AnneeMois = dRow("MoisCl").ToString()
			End If

			If Not dRow.IsNull("DtFinMois") Then
				_DtFinMois = DateOnlyHelper.FromDB(dRow, "DtFinMois")
			End If

			' Loads the herd as of the month end; if DtFinMois was null, the default DateOnly is
			' used here and in the lookups below.
			_Cheptel = Cheptel.Load(_NumeroCheptel, _DtFinMois)

			' Subscriptions are counted against the CLAIT category of the ServiceElevage67
			' organisme, the same code that RecuControleLaitier filters on.
			Dim cp As CategoriePrestation = CategoriePrestation.GetCategoriePrestation(Organisme.GetOrganisme(Lordaren.Elevage.DalteRioGlobals.ServiceElevage67), "CLAIT")

			Dim auto As Integer = AdhesionPrelAuto.GetCount(_Cheptel.NumeroCheptel, cp, _DtFinMois, True)

			' A count of zero at the month end gives F and Facture; any positive count, 2 for
			' example, gives P and Prélèvement.
			If auto = 0 Then
				_TypeFacture = "F"
				_LibelleTypeFacture = "Facture"
			Else
				_TypeFacture = "P"
				_LibelleTypeFacture = "Prélèvement"
			End If

			Dim type As Lordaren.Elevage.Objets.GestionCheptel.TypeComplementCheptel = Lordaren.Elevage.Objets.GestionCheptel.TypeComplementCheptel.Load("FACL_BAXCO", Lordaren.Elevage.DalteRioGlobals.ServiceElevage67)

			' The exemption is checked at _DtFinMois, as the herd stood in the billed month.
			_PrinonoExemptCotisationBase = type.IsComplementActif(_Cheptel, _DtFinMois)

			' The contract type is looked up from the ResponsableMesure, NbTraiteObserve and
			' FrequencePassage values just read, so this line must stay after them.
			_TypeContrat = TypeProtocolePeseeCLDictionary.GetTypeContratCL(_ResponsableMesure, _NbTraiteObserve, _FrequencePassage, False)
		End Sub

		''' <summary>
		''' Built from the NumeroCheptel property, that is from the loaded herd rather than from
		''' _NumeroCheptel.
		''' </summary>
		Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
			Get
				Return _
					NumeroCheptel.ToString()
			End Get
		End Property

		Public Overrides ReadOnly Property TypeEntiteMetier() As String
			Get
				Return "Cheptel à facturer en Contrôle Laitier"
			End Get
		End Property

#End Region

		''' <summary>
		''' Returns the same herd object, typed as Tiers.
		''' </summary>
		Public ReadOnly Property Tiers() As Tiers
			Get
				Return _Cheptel
			End Get
		End Property

		Public ReadOnly Property NumeroCheptel As Lordaren.Elevage.Objets.Arsoe.IdentifiantCheptel
			Get
				' Nothing when no herd was loaded, through the null-conditional operator.
				Return _Cheptel?.NumeroCheptel
			End Get
		End Property

		Public ReadOnly Property NomEleveur() As String
			Get
				' Gives an empty string rather than Nothing when no herd is loaded; Commune below
				' follows the same rule.
				If _Cheptel IsNot Nothing Then
					Return _Cheptel.Denomination
				Else
					Return String.Empty
				End If
			End Get
		End Property

		Public ReadOnly Property Commune() As String
			Get
				If _Cheptel IsNot Nothing Then
					Return _Cheptel.Commune
				Else
					Return String.Empty
				End If
			End Get
		End Property

		Public Property NombreVachesPresentes() As Integer
			Get
				Return _NbVachesPresentes
			End Get
			Set(ByVal Value As Integer)
				' Values outside 0 to 500 are ignored without any error and the previous count
				' stays: setting 600 leaves it unchanged, while setting 0 stores 0.
				If (Value >= 0) And (Value <= 500) Then
					_NbVachesPresentes = Value
				End If
			End Set
		End Property

		Public ReadOnly Property TypeFacture() As String
			Get
				Return _TypeFacture
			End Get
		End Property

		Public ReadOnly Property LibelleTypeFacture() As String
			Get
				Return _LibelleTypeFacture
			End Get
		End Property

		Public ReadOnly Property TypeContrat() As TypageProtocolePeseeCL
			Get
				Return _TypeContrat
			End Get
		End Property

		Public ReadOnly Property DateControle() As DateOnly
			Get
				Return _DtControle
			End Get
		End Property

		<SortTypeAttribute(SortType.StringLikeDate)> _
		Public Property LibelleDateControle() As String
			Get
				' DateOnly.MinValue, which is also the structure's default, marks an unknown date
				' and is reported as Nothing.
				If _DtControle <> DateOnly.MinValue Then
					Return _DtControle.ToShortDateString
				Else
					Return Nothing
				End If
			End Get
			Set(value As String)
				Dim _temp As DateOnly
				' Blank input resets the date to its default, which the getter then reports as
				' Nothing. Text that fails TryParse leaves the previous date in place. Parsing
				' uses the current culture, like ToShortDateString in the getter.
				If String.IsNullOrWhiteSpace(value) Then
					_DtControle = Nothing
				ElseIf DateOnly.TryParse(value.Trim, _temp) Then
					_DtControle = _temp
				End If
			End Set
		End Property

		Public ReadOnly Property SecteurCL() As String
			Get
				Return _Secteur
			End Get
		End Property

		Public ReadOnly Property DateFinMois() As DateOnly
			Get
				Return _DtFinMois
			End Get
		End Property

		Public ReadOnly Property AnneeMoisFacture() As String
			Get
				Return _AnneeMois
			End Get
		End Property

		''' <summary>
		''' No row column fills this auto-property; it starts as Nothing and is kept by
		''' serialization.
		''' </summary>
		Public Property Commentaire() As String

		Public ReadOnly Property NatureControle As String
			Get
				Return _NatureControle
			End Get
		End Property

		Public ReadOnly Property ResponsableMesure As String
			Get
				Return _ResponsableMesure
			End Get
		End Property

		Public ReadOnly Property CodeTraiteObserve As String
			Get
				Return _NbTraiteObserve
			End Get
		End Property

		Public ReadOnly Property FrequencePassage As String
			Get
				Return _FrequencePassage
			End Get
		End Property

		Public ReadOnly Property PresenceRobot As Boolean
			Get
				Return _PresenceRobot
			End Get
		End Property

		Public ReadOnly Property PrinonoExemptCotisationBase As Boolean
			Get
				Return _PrinonoExemptCotisationBase
			End Get
		End Property
	End Class

	''' <summary>
	''' Collection of ControleLaitier2008 rows from the extraction procedure; both constructors are
	''' private, so instances come only from NewInstance or Load.
	''' </summary>
	<Serializable()>
	Public NotInheritable Class ControleLaitier2008Collection

		Inherits BaseDataEntityCollection(Of ControleLaitier2008)

#Region "Helpers"

		Private Sub New()
			MyBase.New()
		End Sub

		' Only needed to support custom serialization. May be left blank if nothing is needed.
		Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
			' Pass the SerializationInfo and Context to our parent constructor.
			MyBase.New(info, context)
		End Sub

		<Security.SecurityCritical()> _
		Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
			' Get the proper Info and Context before we call the base class's GetObjectData.
			MyBase.GetObjectData(info, context)

			' No additional data stored for this class.
		End Sub

		Public Shared Shadows Function NewInstance() As ControleLaitier2008Collection
			Return New ControleLaitier2008Collection
		End Function

		''' <summary>
		''' Wraps an existing sequence, such as a query result, in a fresh collection through
		''' InitializeCollection.
		''' </summary>
		Public Shared Shadows Function NewInstance(ByVal queryResult As IEnumerable(Of ControleLaitier2008)) As ControleLaitier2008Collection
			Dim ctle As ControleLaitier2008Collection = NewInstance()
			ctle.InitializeCollection(queryResult)
			Return ctle
		End Function

#End Region

		''' <summary>
		''' Both Load overloads reject a missing year or prestation and then share LoadDtActif; this
		''' one runs without a progress handler.
		''' </summary>
		Public Shared Function Load(an As Annee, prest As Facturation.Objets.Prestation, departement As GallaTor.Objets.References.Departement, nbMax As Integer, periode As String, dtFinMois As Date) As ControleLaitier2008Collection
			If an Is Nothing Then
				Throw New ArgumentNullException("an")
			End If
			If prest Is Nothing Then
				Throw New ArgumentNullException("prest")
			End If
			Return LoadDtActif(an, prest, departement, nbMax, periode, dtFinMois, Nothing)
		End Function

		''' <summary>
		''' handler is both connected to the collection's processing events and passed on to
		''' GetDataTable.
		''' </summary>
		Public Shared Function Load(an As Annee, prest As Facturation.Objets.Prestation, departement As GallaTor.Objets.References.Departement, nbMax As Integer, periode As String, dtFinMois As Date, handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As ControleLaitier2008Collection
			If an Is Nothing Then
				Throw New ArgumentNullException("an")
			End If
			If prest Is Nothing Then
				Throw New ArgumentNullException("prest")
			End If
			Return LoadDtActif(an, prest, departement, nbMax, periode, dtFinMois, handler)
		End Function

		Private Shared Function LoadDtActif(an As Annee, prest As Facturation.Objets.Prestation, departement As GallaTor.Objets.References.Departement, nbMax As Integer, periode As String, dtFinMois As Date, handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As ControleLaitier2008Collection
			' Department filter for the procedure: 67% for BasRhin, 68% for HautRhin and a lone %
			' for any other value.
			Dim dept As String = String.Empty
			If (departement = GallaTor.Objets.References.Departement.BasRhin) Then
				dept = "67%"
			ElseIf (departement = GallaTor.Objets.References.Departement.HautRhin) Then
				dept = "68%"
			Else
				dept = "%"
			End If

			' The cast fails at run time if the worker returned is not a NewLordarenDataWorker.
			Dim dw As NewLordarenDataWorker = CType(Lordaren.Data.NewInterServicesDataWorker.NewInstance(), NewLordarenDataWorker)

			Dim cSfs As ControleLaitier2008Collection = NewInstance()

			' Events are connected before the query and disconnected after the fill, so handler
			' only follows this load.
			ConnectDataProcessingEvents(cSfs, dw, handler)

			' @MoisCl is the year's four-digit notation directly followed by periode, while
			' @CdAnnee uses the two-digit notation and @MaxElev carries nbMax.
			Dim dt As DataTable = dw.GetDataTable(handler, CommandType.StoredProcedure, _
			 "dbo.sp_extract_cheptel_for_Controle_Laitier_2008", _
			 New SqlParameter("@CdAnnee", an.Notation2Chiffres), _
			 New SqlParameter("@CdPrestation", prest.IdPrestation), _
			 New SqlParameter("@Departement", dept), _
			 New SqlParameter("@MaxElev", nbMax), _
			 New SqlParameter("@MoisCl", an.Notation4Chiffres & periode), _
			 New SqlParameter("@DtFinMois", dtFinMois))

			' A null table makes this return Nothing instead of an empty collection, so callers
			' must test the result.
			If dt Is Nothing Then
				cSfs = Nothing
			Else
				cSfs.Fill(True, dt)
			End If

			DisconnectDataProcessingEvents(cSfs, dw, handler)

			Return cSfs
		End Function

	End Class

End Namespace
