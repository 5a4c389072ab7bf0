' Wraps one shapefile and its dBase attribute table as a map layer that holds display settings,
' thresholds, selection state and encryption controls. Every shape-file read goes through the lazy
' ShapeFileFunctions property, which rebuilds the ShapeFile object from mShapeFilePath, mPassword
' and UsingIndex whenever the field is Nothing. Attribute reads go through the DBF property, which
' calls OpenDBF on every access and so closes and reopens the dBase file each time. Selection is a
' Hashtable of record numbers, and the data queries turn the caller's one-based record numbers
' into zero-based indexes for GetFieldValue.
Imports MapSuite.Geometry
Imports GalriLix.Drawing
Imports MapSuiteDBF
Imports MapSuiteEncryption
Imports System.IO
Imports MapSuite.DrawingTools
Imports System.Data
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports MapSuiteGeoRaster2005


Partial Public Class Layer
	Inherits BaseLayer
	Implements IDisposable

#Region "Variables"
	Private mDataColumns As DataColumnCollection
	Private mThresholds As New ThresholdCollection
	''' <summary>
	''' mShapeFile is only initialised here; the members below read the shapefile through
	''' mShapeFileFunctions and its lazy property instead.
	''' </summary>
	Private mShapeFile As New ShapeFile
	Private mShapeFileFunctions As ShapeFile
	''' <summary>
	''' Only the obsolete constructors write this field, and the ThresholdUnit property below does
	''' not read it; that property reads mThresholdUnit.
	''' </summary>
	Private mThresholdExtentsUnit As MapLengthUnits
	Private mThresholdUnit As ThresholdUnits = ThresholdUnits.None
	Private mSelectSymbolCollection As SymbolCollection
	Private mSelectTextSymbolCollection As TextSymbolCollection
	Private mMapShapes As New BaseMapShapeCollection
	''' <summary>
	''' Starts as a pastel colour; SetLayer replaces it once the shape type is known.
	''' </summary>
	Private mDefaultRandomColor As Color = GetRandomColor(ColorType.Pastel)
	Private mActive As Boolean = True
	Private mDataFields As String()
	Private mInfoTolerance As Integer
	''' <summary>
	''' The default limit is 5.
	''' </summary>
	Private mMaxFeatures As Integer = 5
	Private mCustomFields As New CustomFieldCollection
	Private mVectorImage As Image
	Private mLabelImage As Image
	Private mDynamicPanImage As Image
	Private mPassword As String
	Private mDoNotDraw As Integer()
	Private mDidAdd As Boolean
	Private mDidDelete As Boolean
	Private mDidUpdate As Boolean
	Private mDBFDidUpdate As Boolean
	Private mDBF As DBaseFile
	Private mShapeFilePath As String
	Private mSelectFeatureMode As Boolean = True
	Private mDynamicPan As Boolean
	Private mUsingIndex As Boolean
	Private mUsingIndexChecked As Boolean = False
	Private mIndexFile As String
	Private mIsWithinMapExtent As Boolean

	''' <summary>
	''' The three tables below are keyed by record number; mIsSelected stores each record number as
	''' both key and value.
	''' </summary>
	Private mVisibleLabels As New Hashtable
	Private mIsVisible As New Hashtable
	Private mIsSelected As New Hashtable
	Private mShapeRenderTime As Double
	Private mLabelRenderTime As Double

	'LabelOrder 要素を保持する変数
	Private mLabelOrder As Integer

	Private mPolygonDrawingMode As PolygonDrawingModeEnum = PolygonDrawingModeEnum.BrushFirst

	''' <summary>If the layer is readonly then return the value as true or else false.</summary>
	''' <value>
	''' <c>true</c> if [readonly]; otherwise, <c>false</c>.
	''' </value>
	Private mReadonly As Boolean

	Private mImageLayers As New ImageLayerCollection
	Private mDisposed As Boolean

	Private mOverrideCodePointer As Boolean

	Private mIsPolyLineMultiPart As Boolean
	Private mRecordsToDelete As ArrayList = New ArrayList

	Private mAlwaysRenderAllRecords As Boolean = False


	Private mSymbolsArrays As ArrayList
	Private mRecordPartsNumber As Integer()
	Private mPointsArrays As ArrayList
	Private mSelectedPointsArrays As ArrayList

	''' <summary>
	''' mRecordsGroupCountForDrawing is kept above zero by the ProgressiveRecordsDrawingGroupCount
	''' setter, which rejects zero and negatives.
	''' </summary>
	Private mStopWatchRender As New Stopwatch
	Private mRecordNumbers As Integer()
	Private mSelectedArray As New ArrayList

	Private mProgressiveRecordsDrawingEnabled As Boolean = True
	Private mRecordsGroupCountForDrawing As Integer = 1

#End Region


#Region " Constructors "
	Public Sub New(ByVal ShapeFile As String)
		MyBase.New()
		' Each constructor's Try/Catch only rethrows, so a failure from SetLayer reaches the
		' caller unchanged.
		Try
			SetLayer(ShapeFile)
		Catch ex As Exception
			Throw
		End Try
	End Sub

	Public Sub New(ByVal ShapeFile As String, ByVal Password As String)
		MyBase.New()
		Try
			' The password must be stored before SetLayer, because the lazy ShapeFileFunctions
			' getter passes mPassword to LoadFile.
			mPassword = Password
			SetLayer(ShapeFile)
		Catch ex As Exception
			Throw
		End Try
	End Sub

	Public Sub New(ByVal ShapeFile As String, ByVal [Readonly] As Boolean)
		MyBase.New()
		Try
			' Stored before loading so that any later OpenDBF call picks read-only or read-write
			' access.
			mReadonly = [Readonly]
			SetLayer(ShapeFile)
		Catch ex As Exception
			Throw
		End Try
	End Sub

	Public Sub New(ByVal ShapeFile As String, ByVal Password As String, ByVal [Readonly] As Boolean)
		MyBase.New()
		Try
			mPassword = Password
			mReadonly = [Readonly]
			SetLayer(ShapeFile)
		Catch ex As Exception
			Throw
		End Try
	End Sub

	<Obsolete("This property is obsolete, please add the thresholds and set the threshold unit after you create the Layer.  This API was causing confusion.  Support for this property will end after version 1.9", False)> _
	 Public Sub New(ByVal ShapeFile As String, ByVal Thresholds As ThresholdCollection, ByVal ThresholdUnit As MapLengthUnits)
		Try
			' The unit goes into mThresholdExtentsUnit, not into the value returned by the
			' ThresholdUnit property.
			mThresholdExtentsUnit = ThresholdUnit
			mThresholds = Thresholds
			SetLayer(ShapeFile)
		Catch ex As Exception
			Throw
		End Try
	End Sub

	<Obsolete("This property is obsolete, please add the threshold and set the threshold unit after you create the Layer.  This API was causing confusion.  Support for this property will end after version 1.9", False)> _
	 Public Sub New(ByVal ShapeFile As String, ByVal Threshold As Threshold, ByVal ThresholdUnit As MapLengthUnits)
		Try
			mThresholdExtentsUnit = ThresholdUnit
			mThresholds.Add(Threshold)
			SetLayer(ShapeFile)
		Catch ex As Exception
			Throw
		End Try
	End Sub

	Private Sub SetLayer(ByVal ShapeFile As String)
		' Line types (plain, Z and M) get a bright default colour and every other shape type gets
		' a pastel one, so the shape type has to be read after Load.
		Load(ShapeFile)
		If ShapeFileFunctions.ShapeType = ShapeTypeEnum.PolyLine Or ShapeFileFunctions.ShapeType = ShapeTypeEnum.PolyLineZ Or ShapeFileFunctions.ShapeType = ShapeTypeEnum.PolyLineM Then
			mDefaultRandomColor = GetRandomColor(ColorType.Bright)
		Else
			mDefaultRandomColor = GetRandomColor(ColorType.Pastel)
		End If
	End Sub
#End Region

#Region " Encryption "
	Public Sub EncryptLayer(ByVal Password As String)
		' The full path, directory and name are read before the ShapeFile is released, because the
		' encryptor needs them once the object is gone.
		Dim sTemp As String = ShapeFileFunctions.ShapeFileFull
		Dim sTemp2 As String = ShapeFileFunctions.ShapeFilePath
		Dim sTemp3 As String = ShapeFileFunctions.ShapeName
		' Setting Nothing disposes the current ShapeFile through the property setter before
		' EncryptFile rewrites the shape files.
		ShapeFileFunctions = Nothing
		Dim oEncrypt As New EncryptFile
		oEncrypt.LoadFile(sTemp2, sTemp3, Password, True)
		' Reading DBF runs OpenDBF, which reads ShapeFileFunctions and so rebuilds a ShapeFile
		' with the old password; the table is encrypted only if it was not already.
		If DBF.bWasCrypted = False Then mDBF.Encrypt(Password)
		' The password is stored only after both files are encrypted, so the DBF above was opened
		' with the previous value.
		mPassword = Password
		' Disposes the ShapeFile that the DBF access rebuilt, so SetLayer loads the encrypted
		' files fresh with the new password.
		ShapeFileFunctions = Nothing
		SetLayer(sTemp)
	End Sub

	Public Sub DecryptLayer(ByVal Password As String)
		Dim sTemp As String = ShapeFileFunctions.ShapeFileFull
		Dim sTemp2 As String = ShapeFileFunctions.ShapeFilePath
		Dim sTemp3 As String = ShapeFileFunctions.ShapeName
		ShapeFileFunctions = Nothing
		Dim oEncrypt As New EncryptFile
		' The table is decrypted first, while mPassword still holds the password needed to open
		' it; the shape files are decrypted next.
		If DBF.bWasCrypted = True Then mDBF.Decrypt()
		oEncrypt.LoadFile(sTemp2, sTemp3, Password, False)
		' Clearing the password makes the reload below, and later OpenDBF calls, treat the files
		' as plain.
		mPassword = ""
		ShapeFileFunctions = Nothing
		SetLayer(sTemp)
	End Sub
#End Region

#Region " mShapeRenderTime "

	Public ReadOnly Property ShapeRenderTime() As Double
		Get
			Return mShapeRenderTime
		End Get
	End Property

	Friend Sub setShapeRenderTime(ByVal Value As Double)
		mShapeRenderTime = Value
	End Sub

#End Region

#Region " mLabelRenderTime "

	Public ReadOnly Property LabelRenderTime() As Double
		Get
			Return mLabelRenderTime
		End Get
	End Property

	Friend Sub setLabelRenderTime(ByVal Value As Double)
		mLabelRenderTime = Value
	End Sub

#End Region

#Region " ImageLayers "

	Public Property ImageLayers() As ImageLayerCollection
		Get
			Return mImageLayers
		End Get
		Set(ByVal Value As ImageLayerCollection)
			mImageLayers = Value
		End Set
	End Property

#End Region

#Region " PolygonDrawingMode "

	Public Property PolygonDrawingMode() As PolygonDrawingModeEnum
		Get
			Return mPolygonDrawingMode
		End Get
		Set(ByVal Value As PolygonDrawingModeEnum)
			mPolygonDrawingMode = Value
		End Set
	End Property
#End Region

#Region "mLabelOrder()"
	''' <summary>
	'''  Layerごとに 表示順番を保持するプロパティ
	''' </summary>
	Public Property LabelOrder() As Integer
		Get
			Return mLabelOrder
		End Get
		Set(ByVal value As Integer)
			mLabelOrder = value
		End Set
	End Property
#End Region

#Region " HasIndex "

	Public ReadOnly Property HasIndex() As Boolean
		Get
			Return UsingIndex
		End Get
	End Property

#End Region

#Region " ProgressiveRecordsDrawingEnabled "

	Private Property ProgressiveRecordsDrawingEnabled() As Boolean
		Get
			Return mProgressiveRecordsDrawingEnabled
		End Get
		Set(ByVal value As Boolean)
			mProgressiveRecordsDrawingEnabled = value
		End Set
	End Property

	Private Property ProgressiveRecordsDrawingGroupCount() As Integer
		Get
			Return mRecordsGroupCountForDrawing
		End Get
		Set(ByVal value As Integer)
			' Zero and negative counts are rejected, so grouping always covers at least one
			' record.
			If value <= 0 Then
				Throw New Exception("The RecordsGroupCountForDrawing cannot be less or equal than 0")
			End If
			mRecordsGroupCountForDrawing = value
		End Set
	End Property

#End Region

#Region " CustomFields "

	Public Property CustomFields() As CustomFieldCollection
		Get
			Return mCustomFields
		End Get
		Set(ByVal Value As CustomFieldCollection)
			mCustomFields = Value
		End Set
	End Property

	Friend Property DynamicPanImage() As Image
		Get
			Return mDynamicPanImage
		End Get
		Set(ByVal Value As Image)
			mDynamicPanImage = Value
		End Set
	End Property
#End Region

#Region " Editing Property "

	Public ReadOnly Property Editing() As Boolean
		Get
			' Like the other pass-through properties below, reading this loads the shapefile
			' through the lazy getter if it is not loaded yet.
			Return ShapeFileFunctions.Editing
		End Get
	End Property

#End Region ' End of Editing Property

#Region " Active Property "

	Public Property Active() As Boolean
		Get
			Return mActive
		End Get
		Set(ByVal Value As Boolean)
			mActive = Value
		End Set
	End Property

#End Region ' End of Active Property

#Region " LabelImage "

	Public Property LabelImage() As Image
		Get
			Return mLabelImage
		End Get
		Set(ByVal Value As Image)
			mLabelImage = Value
		End Set
	End Property

#End Region ' End of LabelImage Property

#Region " SelectFeatureMode Property"

	Public Property SelectFeatureMode() As Boolean
		Get
			Return mSelectFeatureMode
		End Get
		Set(ByVal Value As Boolean)
			mSelectFeatureMode = Value
		End Set
	End Property

#End Region

#Region " InfoTolerance Property "

	Public Property InfoTolerance() As Integer
		Get
			Return mInfoTolerance
		End Get
		Set(ByVal Tolerance As Integer)
			mInfoTolerance = Tolerance
		End Set
	End Property

	Public Property InfoMaxNumberOfFeatures() As Integer
		Get
			Return mMaxFeatures
		End Get
		Set(ByVal Value As Integer)
			mMaxFeatures = Value
		End Set
	End Property


#End Region ' End of InfoTolerance

#Region " DoNotDraw Property "
	Public Property DoNotDraw() As Integer()
		Get
			Return mDoNotDraw
		End Get
		Set(ByVal Value As Integer())
			mDoNotDraw = Value
		End Set
	End Property
#End Region


#Region " AlwaysRenderAllRecords property "
	Public Property AlwaysRenderAllRecords() As Boolean
		Get
			Return mAlwaysRenderAllRecords
		End Get
		Set(ByVal Value As Boolean)
			mAlwaysRenderAllRecords = Value
		End Set
	End Property

#End Region

#Region " Selects Methods "

	'''<summary>Set this Record as the only selected Record</summary>
	'''<param name="RecordNumber">The RecordNumber to set as selected</param>
	Public Sub Selects(ByVal RecordNumber As Integer)
		' Clearing first makes this record the whole selection.
		mIsSelected.Clear()
		mIsSelected.Add(RecordNumber, RecordNumber)
	End Sub

	'''<summary>Set these Records as the only selected Records</summary>
	'''<param name="RecordNumbers">The RecordNumbers to set as selected</param>
	Public Sub Selects(ByVal RecordNumbers As Integer())
		' The old selection is cleared even when Nothing is passed, so Nothing leaves the layer
		' with nothing selected.
		mIsSelected.Clear()
		If RecordNumbers Is Nothing Then
			Exit Sub
		End If
		Dim I As Integer
		For I = 0 To RecordNumbers.Length - 1
			' Hashtable.Add throws on a duplicate key, so the same record number twice in the
			' array raises an exception.
			mIsSelected.Add(RecordNumbers(I), RecordNumbers(I))
		Next
	End Sub

	'''<summary>Clear all selected Records</summary>
	Public Sub Deselects()
		mIsSelected.Clear()
	End Sub

	'''<summary>Clear a selected Record</summary>
	'''<param name="RecordNumber">The selected Record to clear</param>
	Public Sub Deselects(ByVal RecordNumber As Integer)
		' Hashtable.Remove ignores a key that is not present, so deselecting an unselected record
		' does nothing.
		mIsSelected.Remove(RecordNumber)
	End Sub

	'''<summary>Clear selected Records</summary>
	'''<param name="RecordNumbers">Selected Records to clear</param>
	Public Sub Deselects(ByVal RecordNumbers As Integer())
		Dim I As Integer
		For I = 0 To RecordNumbers.Length - 1
			mIsSelected.Remove(RecordNumbers(I))
		Next
	End Sub

	'''<summary>Set this Record as one of the selected Records</summary>
	'''<param name="RecordNumber">The RecordNumber to set its state as selected</param>
	Public Sub AddSelects(ByVal RecordNumber As Integer)
		' Hashtable.Add throws if this record is already selected; the array overload below checks
		' first.
		mIsSelected.Add(RecordNumber, RecordNumber)
	End Sub

	'''<summary>Set these Record as the only selected Records</summary>
	'''<param name="RecordNumbers">The RecordNumbers to set as selected</param>
	Public Sub AddSelects(ByVal RecordNumbers As Integer())
		Dim I As Integer
		For I = 0 To RecordNumbers.Length - 1
			' Records that are already selected are skipped, so overlapping arrays add only new
			' records.
			If mIsSelected.ContainsKey(RecordNumbers(I)) = False Then
				mIsSelected.Add(RecordNumbers(I), RecordNumbers(I))
			End If
		Next
	End Sub

	''' <summary>Get all selected Records (Sorted)</summary>
	''' <returns>Return all selected Records as an array of Integer</returns>
	Public Function GetSelected() As Integer()
		' With nothing selected this declares an array with upper bound -1, an empty array, and
		' returns it.
		Dim nIDs(mIsSelected.Count - 1) As Integer
		mIsSelected.Keys.CopyTo(nIDs, 0)
		' Hashtable key order is undefined, so the keys are sorted; selected records {7, 2, 5}
		' come back as {2, 5, 7}.
		Array.Sort(nIDs)
		Return nIDs
	End Function

	'''<summary>Whether there are records that were selected by the GeoCanvas.Select property</summary>
	'''<returns>Return true if there are any records that were selected</returns>
	Public ReadOnly Property HasSelectedRecords() As Boolean
		Get
			If mIsSelected.Count > 0 Then
				Return True
			Else
				Return False
			End If
		End Get
	End Property

	''' <summary>Get all visible Records (Sorted)</summary>
	''' <returns>Return all visible Records as an array of Integer</returns>
	Public Function GetVisible() As Integer()
		' Same pattern as GetSelected, applied to the visible-record table.
		Dim nIDs(mIsVisible.Count - 1) As Integer
		mIsVisible.Keys.CopyTo(nIDs, 0)
		Array.Sort(nIDs)
		Return nIDs
	End Function

#End Region ' End of the Select Methods

#Region " Select Symbol Collection "

	Public Property SelectSymbols() As SymbolCollection
		Get
			Return mSelectSymbolCollection
		End Get
		Set(ByVal Value As SymbolCollection)
			mSelectSymbolCollection = Value
		End Set
	End Property

	Public Property SelectTextSymbols() As TextSymbolCollection
		Get
			Return mSelectTextSymbolCollection
		End Get
		Set(ByVal Value As TextSymbolCollection)
			mSelectTextSymbolCollection = Value
		End Set
	End Property

#End Region ' End of Select Symbol Collection

#Region " Shape File Details "

#Region " Shape File Type "

	Public ReadOnly Property ShapeType() As ShapeTypeEnum
		Get
			Return ShapeFileFunctions.ShapeType
		End Get
	End Property

#End Region

#Region " ShapeFileExtents "

	Public ReadOnly Property Extent() As RectangleR
		Get
			Return ShapeFileFunctions.Extent
		End Get
	End Property

#End Region

#Region " Threshold Unit "

	Public Property ThresholdUnit() As ThresholdUnits
		Get
			Return mThresholdUnit
		End Get
		Set(ByVal Value As ThresholdUnits)
			mThresholdUnit = Value
		End Set
	End Property

#End Region

#Region " ShapeFile "

	Public Property ShapeFile() As String
		Get
			Return ShapeFileFunctions.ShapeFileFull
		End Get
		Set(ByVal Value As String)
			Try
				Load(Value)
			Catch ex As Exception
				Throw
			End Try
		End Set
	End Property

	Public ReadOnly Property ShapeName() As String
		Get
			Return ShapeFileFunctions.ShapeName
		End Get
	End Property

	Public ReadOnly Property ShapePath() As String
		Get
			Return ShapeFileFunctions.ShapeFilePath
		End Get
	End Property

	Friend Property ShapeFileFunctions() As ShapeFile
		Get
			' The ShapeFile is rebuilt on demand, so any member that reads this property after it
			' was set to Nothing reopens the file from mShapeFilePath with the current password
			' and index setting.
			If mShapeFileFunctions Is Nothing Then
				mShapeFileFunctions = New ShapeFile
				mShapeFileFunctions.InitShapeFile(mShapeFilePath)
				mShapeFileFunctions.LoadFile(mShapeFilePath, mPassword, UsingIndex)
			End If
			Return mShapeFileFunctions
		End Get
		Set(ByVal Value As ShapeFile)
			' Assigning Nothing disposes the current instance; assigning a new object does not
			' dispose the old one.
			If Value Is Nothing AndAlso mShapeFileFunctions IsNot Nothing Then
				mShapeFileFunctions.Dispose()
			End If
			mShapeFileFunctions = Value
		End Set
	End Property

#End Region ' End of ShapeFile Property

#Region " Thresholds "

	Public Property Thresholds() As ThresholdCollection
		Get
			Return mThresholds
		End Get
		Set(ByVal Value As ThresholdCollection)
			mThresholds = Value
		End Set
	End Property

#End Region

#Region " RecordCount "

	Public ReadOnly Property RecordCount() As Integer
		Get
			Try
				' A ShapeFile that exists but reports it is not loaded raises an error instead of
				' returning a count.
				If ShapeFileFunctions.ShapeFileLoaded Then
					Return ShapeFileFunctions.RecordCount
				Else
					Throw New Exception("Shape file not loaded.")
				End If
			Catch ex As Exception
				Throw
			End Try
		End Get
	End Property

#End Region

#End Region ' End of Shape File Details

#Region " SetDefaultSelectSymbols "

	Private Sub SetDefaultSelectSymbols()
		mSelectSymbolCollection = New SymbolCollection
		' Each shape family gets a yellow highlight: filled area, a 3-pixel line, or a 10-size
		' circle. Any other shape type leaves the collection empty.
		Select Case ShapeFileFunctions.ShapeType
			Case ShapeTypeEnum.Polygon, ShapeTypeEnum.PolygonM, ShapeTypeEnum.PolygonZ
				mSelectSymbolCollection.Add(New AreaSymbol(New PenX(Color.Black, 1), New SolidBrushX(Color.Yellow)))
			Case ShapeTypeEnum.PolyLine, ShapeTypeEnum.PolyLineM, ShapeTypeEnum.PolyLineZ
				mSelectSymbolCollection.Add(New LineSymbol(New PenX(Color.Yellow, 3)))
			Case ShapeTypeEnum.Point, ShapeTypeEnum.PointM, ShapeTypeEnum.PointZ
				mSelectSymbolCollection.Add(New PointSymbol(PointStyleEnum.Circle, New PenX(Color.Black, 2), New SolidBrushX(Color.Yellow), 10))
			Case ShapeTypeEnum.MultiPoint, ShapeTypeEnum.MultiPointM, ShapeTypeEnum.MultiPointZ
				mSelectSymbolCollection.Add(New PointSymbol(PointStyleEnum.Circle, New PenX(Color.Black, 2), New SolidBrushX(Color.Yellow), 10))
		End Select
	End Sub

#End Region ' End of SetDefaultSelectSymbols Function

#Region " SetDefaultSelectTextSymbols "

	Private Sub SetDefaultSelectTextSymbols()
		mSelectTextSymbolCollection = New TextSymbolCollection
		' Selected labels default to bold 12-point Arial in red.
		Dim oTextFont As New FontX("Arial", 12, FontStyle.Bold)
		mSelectTextSymbolCollection.Add(New TextSymbol(oTextFont, New SolidBrushX(Color.Red)))
	End Sub
#End Region ' End of SetDefaultSelectTextSymbols Function

#Region " IDisposable.Dispose Function "

	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		' The managed cleanup runs first; SuppressFinalize then takes the object off the
		' finalization queue.
		Dispose(True)
		' Take yourself off of the Finalization queue 
		' to prevent finalization code for this object
		' from executing a second time.
		GC.SuppressFinalize(Me)
	End Sub

#Region " Dispose(Boolean Disposing) Override Function "
	Protected Overloads Overridable Sub Dispose(ByVal Disposing As Boolean)
		' The flag makes a second Dispose call do nothing; it is set even when Disposing is False.
		If Not mDisposed Then
			If Disposing Then
				Try
					If mVectorImage IsNot Nothing Then
						mVectorImage.Dispose()
					End If
					' Releases the ShapeFile before CloseDBF and the collection loops.
					ShapeFileFunctions = Nothing
					CloseDBF()
					Dim I As Integer

					For I = 0 To Thresholds.Count - 1
						Thresholds(I).Dispose()
					Next
					For I = 0 To ImageLayers.Count - 1
						ImageLayers(I).Dispose()
					Next
					For I = 0 To MapShapes.Count - 1
						MapShapes(I).Dispose()
					Next
					For I = 0 To SelectSymbols.Count - 1
						SelectSymbols(I).Dispose()
					Next
					' The loops above can read ShapeFileFunctions through the lazy getter and
					' rebuild it, so it is released again at the end.
					ShapeFileFunctions = Nothing
				Catch
				End Try
			End If
		End If
		mDisposed = True
	End Sub
#End Region ' End of Dispose(Boolean Disposing) Override Function

#End Region ' End of IDisposable.Dispose Function

#Region " Dbf File "

	Friend Property DBF() As DBaseFile
		Get
			' Every read reopens the table, so repeated DBF accesses each close the current handle
			' and open a new one.
			OpenDBF()
			Return mDBF
		End Get
		Set(ByVal value As DBaseFile)
			mDBF = value
		End Set
	End Property

#Region " OpenDBF Function "

	Friend Sub OpenDBF()
		' The previous handle is closed before a new DBaseFile replaces it.
		If mDBF IsNot Nothing Then
			mDBF.Close()
		End If
		Try
			' Read-only layers open with FileAccess.Read and others with ReadWrite; the password
			' overloads are used only when a password is set. RecordCount is passed so the table's
			' record count can be checked against the shape count.
			If mReadonly Then
				If mPassword = Nothing Or mPassword = "" Then
					DBF = New DBaseFile(ShapeFileFunctions.ShapeFilePath & ShapeFileFunctions.ShapeName & ".dbf", FILE_MODE.OTHER, FileAccess.Read, RecordCount)
				Else
					DBF = New DBaseFile(ShapeFileFunctions.ShapeFilePath & ShapeFileFunctions.ShapeName & ".dbf", FILE_MODE.OTHER, FileAccess.Read, RecordCount, mPassword)
				End If
			Else
				If mPassword = Nothing Or mPassword = "" Then
					DBF = New DBaseFile(ShapeFileFunctions.ShapeFilePath & ShapeFileFunctions.ShapeName & ".dbf", FILE_MODE.OTHER, FileAccess.ReadWrite, RecordCount)
				Else
					DBF = New DBaseFile(ShapeFileFunctions.ShapeFilePath & ShapeFileFunctions.ShapeName & ".dbf", FILE_MODE.OTHER, FileAccess.ReadWrite, RecordCount, mPassword)
				End If
			End If
		Catch ex As Exception
			Dim sError As String = ex.Message
			' This library message is turned into an explanation of the DBF and shape count
			' mismatch; any other error is rethrown carrying only its message.
			If sError = "The records number is inconsistent with your input" Then
				Throw New Exception("The number of records in the DBF file does not match the number of shapes in the shape file. Note that Map Suite does not support deleted records in the DBF file; Layer.PackDBF can be used to remove deleted records.")
			Else
				Throw New Exception(ex.Message)
			End If
		End Try
	End Sub
#End Region ' End of OpenDBF Function

	Friend Sub CloseDBF()
		' Safe to call repeatedly, because the field is cleared after closing.
		If mDBF IsNot Nothing Then
			mDBF.Close()
			mDBF = Nothing
		End If
	End Sub

	Public ReadOnly Property IsReadOnly() As Boolean
		Get
			Return mReadonly
		End Get
	End Property

#End Region ' End of Dbf File

#Region " Data Query "

	''' <summary>Return the data in the Datatable of FieldName(s) where the RecordNumber(s) is equal to the ObjectID(s) in the Datatable.</summary>
	''' <param name="RecordNumbers">RecordNumber(s) of the object(s) to get data of.</param>
	''' <param name="FieldNames">Field(s) to return data from.</param>
	''' <returns>A two dimentional array of strings.</returns>
	''' <remarks>The two dimentional array is returned in the following format(RecordNumber =ObjectID)
	''' [RecordNumber,0][Value for FieldName1]  [RecordNumber,1][Value for FieldName2]   [RecordNumber,2][Value for FieldName3]
	''' [RecordNumber,0][Value for FieldName1]  [RecordNumber,1][Value for FieldName2]   [RecordNumber,2][Value for FieldName3]
	''' [RecordNumber,0][Value for FieldName1]  [RecordNumber,1][Value for FieldName2]   [RecordNumber,2][Value for FieldName3]</remarks>
	Public Function DataQuery(ByVal RecordNumbers As Integer(), ByVal FieldNames As String()) As System.Array
		If ShapeFileFunctions.ShapeFileLoaded = False Then
			Throw New Exception("Shape file not loaded.")
		End If
		Try
			' A Nothing or empty field list gives Nothing instead of an empty array.
			If FieldNames Is Nothing Then
				Return Nothing
			End If
			If FieldNames.Length = 0 Then Return Nothing
			'Setting Up the Return Array
			Dim oData(RecordNumbers.Length - 1) As System.Array
			Dim I As Integer
			For I = 0 To RecordNumbers.Length - 1
				Dim RecordData(FieldNames.Length - 1) As String
				Dim J As Integer
				For J = 0 To FieldNames.Length - 1
					'Setting The Records
					RecordData(J) = GetFieldValue(RecordNumbers(I) - 1, FieldNames(J))
				Next
				oData(I) = RecordData
			Next
			Return oData

		Catch ex As Exception
			Throw
		End Try
	End Function


	''' <summary>Return the data in the Datatable for a specific Field where the RecordNumber(s) matches the ObjectID(s) in the DataTable.</summary>
	''' <param name="RecordNumber">RecordNumbers to return the data From.</param>
	''' <param name="FieldName">Field to return the data from.</param>
	''' <returns>A string Array.</returns>
	Public Function DataQuery(ByVal RecordNumber As Integer, ByVal FieldName As String) As String
		If ShapeFileFunctions.ShapeFileLoaded = False Then
			Throw New Exception("Shape file not loaded.")
		End If
		Try
			' Same one-based to zero-based shift as above: RecordNumber 3 reads row 2.
			Return GetFieldValue(RecordNumber - 1, FieldName)
		Catch ex As Exception
			Throw
		End Try

	End Function

	''' <summary>Return the data in the DataTable where the RecordNumber(s) matches the ObjectID(s) in the DataTable.</summary>
	''' <param name="RecordNumbers">RecordNumbers to return the data from.</param>
	''' <param name="IncludeShape">If the option is true the BaseShape for each record is included, otherwise they are not included.</param>
	''' <returns>System.Data.DataTable</returns>
	Public Function DataQuery(ByVal RecordNumbers As Integer(), ByVal IncludeShape As Boolean) As DataTable
		If ShapeFileFunctions.ShapeFileLoaded = False Then
			Throw New Exception("Shape file not loaded.")
		End If
		Try
			Dim dt As New DataTable
			' Each DBF access here, including those in the loop, reopens the table through
			' OpenDBF.
			Dim nFieldCount As Integer = DBF.nFields
			Dim I As Integer
			For I = 0 To nFieldCount - 1
				dt.Columns.Add(DBF.GetFieldName(I))
			Next
			' One buffer is reused for every row; DataRowCollection.Add copies its values into the
			' new row, so later rows do not overwrite earlier ones.
			Dim oRowData(DBF.nFields - 1) As System.Object
			Dim J As Integer
			For J = 0 To RecordNumbers.Length - 1
				For I = 0 To dt.Columns.Count - 1
					' Columns are named after the DBF fields, so ColumnName doubles as the field
					' name passed to GetFieldValue.
					oRowData(I) = GetFieldValue(RecordNumbers(J) - 1, dt.Columns(I).ColumnName)
				Next
				dt.Rows.Add(oRowData)
			Next
			If IncludeShape = True Then
				' Both extra columns are added after the rows exist, so existing rows get them as
				' empty cells that the loop below fills.
				dt.Columns.Add("MapSuiteShape", (New Object).GetType)
				dt.Columns.Add("RECNO5", (New Object).GetType)
				Dim drTemp As DataRow
				Dim i2 As Integer
				For Each drTemp In dt.Rows
					' Rows were added in RecordNumbers order, so the counter i2 pairs each row
					' with its record number. GetShape receives the one-based number unchanged.
					drTemp("RECNO5") = RecordNumbers(i2)
					drTemp("MapSuiteShape") = GetShape(RecordNumbers(i2))
					i2 = i2 + 1
				Next
			End If
			Return dt
		Catch ex As Exception
			Throw ex
		End Try

	End Function

#End Region ' End of Data Query

End Class
