''' <summary>
''' A class breaks renderer for labeling.
''' </summary>
Public Class LabelClassBreakRenderer
	Inherits LabelRendererBase

	''' <summary>
	''' The collection is created here so a renderer built with the parameterless constructor can
	''' take breaks at once. Dispose reads its Count, so ClassBreaks must not be Nothing when the
	''' renderer is disposed.
	''' </summary>
	Private mLabelClassBreaks As New LabelClassBreakCollection
	Private mFieldName As String
	Private mTextFieldName As String
	Private mBreakValueInclusive As Boolean
	Private mDisposed As Boolean
	Private mTextAngleFieldName As String
	Private mFontSizeFieldName As String
	Private mFontNameFieldName As String
	Private mFontColorFieldName As String
	Private mFontStyleFieldName As String

	Public Sub New()
	End Sub

	Public Sub New(ByVal FieldName As String, ByVal TextFieldName As String, ByVal LabelClassBreaks As LabelClassBreakCollection)
		mFieldName = FieldName
		mTextFieldName = TextFieldName
		' The collection is kept by reference, not copied. Breaks the caller adds to it later are
		' seen here, and disposing this renderer disposes every break in it.
		mLabelClassBreaks = LabelClassBreaks
	End Sub

	''' <summary>
	''' This is the field name used to determine class breaks.
	''' </summary>
	Public Property FieldName() As String
		Get
			Return mFieldName
		End Get
		Set(ByVal Value As String)
			mFieldName = Value
		End Set
	End Property

	''' <summary>
	''' This is the field name containing the text that will be labeled.
	''' </summary>
	Public Property TextFieldName() As String
		Get
			Return mTextFieldName
		End Get
		Set(ByVal Value As String)
			mTextFieldName = Value
		End Set
	End Property

	''' <summary>
	''' This determines is the BreakValue is inclusive with the classification, or inclusive with the minimum break above it.
	''' </summary>
	Public Property BreakValueInclusive() As Boolean
		Get
			Return mBreakValueInclusive
		End Get
		Set(ByVal Value As Boolean)
			mBreakValueInclusive = Value
		End Set
	End Property

	''' <summary>
	''' The class breaks.
	''' </summary>
	Public Property ClassBreaks() As LabelClassBreakCollection
		Get
			Return mLabelClassBreaks
		End Get
		Set(ByVal Value As LabelClassBreakCollection)
			mLabelClassBreaks = Value
		End Set
	End Property

	Public Property TextAngleFieldName() As String
		Get
			Return mTextAngleFieldName
		End Get
		Set(ByVal value As String)
			mTextAngleFieldName = value
		End Set
	End Property

	Public Property FontSizeFieldName() As String
		Get
			Return mFontSizeFieldName
		End Get
		Set(ByVal value As String)
			mFontSizeFieldName = value
		End Set
	End Property

	Public Property FontNameFieldName() As String
		Get
			Return mFontNameFieldName
		End Get
		Set(ByVal value As String)
			mFontNameFieldName = value
		End Set
	End Property

	Public Property FontColorFieldName() As String
		Get
			Return mFontColorFieldName
		End Get
		Set(ByVal value As String)
			mFontColorFieldName = value
		End Set
	End Property

	Public Property FontStyleFieldName() As String
		Get
			Return mFontStyleFieldName
		End Get
		Set(ByVal value As String)
			mFontStyleFieldName = value
		End Set
	End Property

	''' <summary>
	''' This class a break class and it's symbols.
	''' </summary>
	Public Class ClassBreak
		Inherits GeneralBase
		Implements IDisposable

		''' <summary>
		''' New breaks start active.
		''' </summary>
		Private mActive As Boolean = True
		Private mBelowBreakTextSymbols As New TextSymbolCollection
		Private mBreakValue As Double
		Private mBelowBreakName As String
		Private mDisposed As Boolean

		Public Sub New()
		End Sub

		Public Sub New(ByVal BreakValue As Double, ByVal BelowBreakTextSymbols As TextSymbolCollection)
			mBreakValue = BreakValue
			' The symbol collection is kept by reference, and Dispose disposes every symbol in it.
			' A collection shared between breaks is disposed by whichever break is disposed first.
			mBelowBreakTextSymbols = BelowBreakTextSymbols
		End Sub

		Public Sub New(ByVal BreakValue As Double, ByVal BelowBreakTextSymbol As TextSymbol)
			mBreakValue = BreakValue
			mBelowBreakTextSymbols.Add(BelowBreakTextSymbol)
		End Sub

		Public Sub New(ByVal BreakValue As Double, ByVal BelowBreakTextSymbols As TextSymbolCollection, ByVal BelowBreakName As String)
			mBreakValue = BreakValue
			mBelowBreakTextSymbols = BelowBreakTextSymbols
			mBelowBreakName = BelowBreakName
		End Sub

		Public Sub New(ByVal BreakValue As Double, ByVal BelowBreakTextSymbol As TextSymbol, ByVal BelowBreakName As String)
			mBreakValue = BreakValue
			mBelowBreakTextSymbols.Add(BelowBreakTextSymbol)
			mBelowBreakName = BelowBreakName
		End Sub

		''' <summary>
		''' The name assigned to the break that is applicable for break values that fall below it.
		''' </summary>
		Public Property BelowBreakName() As String
			Get
				Return mBelowBreakName
			End Get
			Set(ByVal Value As String)
				mBelowBreakName = Value
			End Set
		End Property

		''' <summary>
		''' This class breaks symbol is active.
		''' </summary>
		Public Property Active() As Boolean
			Get
				Return mActive
			End Get
			Set(ByVal Value As Boolean)
				mActive = Value
			End Set
		End Property

		''' <summary>
		''' The minimum value of the break.
		''' </summary>
		Public Property BreakValue() As Double
			Get
				Return mBreakValue
			End Get
			Set(ByVal Value As Double)
				mBreakValue = Value
			End Set
		End Property

		''' <summary>
		''' The break symbol for the class.
		''' </summary>
		Public Property BelowBreakTextSymbols() As TextSymbolCollection
			Get
				Return mBelowBreakTextSymbols
			End Get
			Set(ByVal Value As TextSymbolCollection)
				mBelowBreakTextSymbols = Value
			End Set
		End Property

		Public Sub Dispose() Implements IDisposable.Dispose
			' Do not change the code in this sub.  Put cleanup code in Dispose(ByVal Disposing As Boolean) below.
			Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub

		' Leave out the finalizer altogether if this class doesn't
		' own unmanaged resources itself, but leave the other methods
		' exactly as they are. 
		Protected Overridable Sub Dispose(ByVal Disposing As Boolean)
			' Only the first call does any work. Later calls skip straight to setting the flag.
			If Not mDisposed Then
				If Disposing Then
					' dispose managed resources such as other objects and framework elements
					Try
						Dim I As Integer
						For I = 0 To mBelowBreakTextSymbols.Count - 1
							mBelowBreakTextSymbols(I).Dispose()
						Next
					Catch
					End Try
				End If
			End If

			' This is set even when Disposing is False. A later Dispose(True) after Dispose(False)
			' therefore leaves the symbols undisposed.
			mDisposed = True
		End Sub
	End Class

	''' <summary>
	''' A break class that has additional support for a cap/finish break value.
	''' </summary>
	Public Class ClassBreakCap
		Inherits ClassBreak

		Private mAboveBreakActive As Boolean = True
		Private mAboveBreakTextSymbols As New TextSymbolCollection
		Private mAboveBreakName As String
		''' <summary>
		''' Each level keeps its own flag, so the above-break cleanup and the base cleanup each run
		''' once.
		''' </summary>
		Private mDisposed As Boolean

		Public Sub New()
		End Sub

		Public Sub New(ByVal BreakValue As Double, ByVal AboveBreakTextSymbols As TextSymbolCollection, ByVal BelowBreakTextSymbols As TextSymbolCollection)
			' The base fields are private, so the below-break members are set through the base
			' properties. The collection the base created at construction is replaced here.
			mAboveBreakTextSymbols = AboveBreakTextSymbols
			Me.BelowBreakTextSymbols = BelowBreakTextSymbols
			Me.BreakValue = BreakValue
		End Sub

		Public Sub New(ByVal BreakValue As Double, ByVal AboveBreakTextSymbols As TextSymbolCollection, ByVal AboveBreakName As String, ByVal BelowBreakTextSymbols As TextSymbolCollection, ByVal BelowBreakName As String)
			mAboveBreakTextSymbols = AboveBreakTextSymbols
			mAboveBreakName = AboveBreakName
			Me.BelowBreakTextSymbols = BelowBreakTextSymbols
			Me.BelowBreakName = BelowBreakName
			Me.BreakValue = BreakValue
		End Sub

		''' <summary>
		''' The name assigned to the break that is applicable for break values that fall above it.
		''' </summary>
		Public Property AboveBreakName() As String
			Get
				Return mAboveBreakName
			End Get
			Set(ByVal Value As String)
				mAboveBreakName = Value
			End Set
		End Property

		''' <summary>
		''' This class breaks symbol is active.
		''' </summary>
		Public Property AboveBreakActive() As Boolean
			Get
				Return mAboveBreakActive
			End Get
			Set(ByVal Value As Boolean)
				mAboveBreakActive = Value
			End Set
		End Property

		''' <summary>
		''' The break symbol for the class.
		''' </summary>
		Public Property AboveBreakTextSymbols() As TextSymbolCollection
			Get
				Return mAboveBreakTextSymbols
			End Get
			Set(ByVal Value As TextSymbolCollection)
				mAboveBreakTextSymbols = Value
			End Set
		End Property

		' Leave out the finalizer altogether if this class doesn't
		' own unmanaged resources itself, but leave the other methods
		' exactly as they are. 
		Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
			If Not mDisposed Then
				Try
					If Disposing Then
						' dispose managed resources such as other objects and framework elements
						Dim I As Integer
						' There is no Catch here, so an exception from a symbol's Dispose
						' propagates. It does so only after the Finally has run the base cleanup.
						For I = 0 To mAboveBreakTextSymbols.Count - 1
							mAboveBreakTextSymbols(I).Dispose()
						Next
					End If

					' If a symbol's Dispose throws, this flag stays False and a later call runs
					' the loop again.
					mDisposed = True
				Finally
					' This runs even when the loop throws, so the below-break symbols are still
					' disposed.
					MyBase.Dispose(Disposing)
				End Try
			End If
		End Sub
	End Class

	' Leave out the finalizer altogether if this class doesn't
	' own unmanaged resources itself, but leave the other methods
	' exactly as they are. 
	Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Not mDisposed Then
			Try
				If Disposing Then
					' dispose managed resources such as other objects and framework elements
					Dim I As Integer
					' Dispose(Boolean) is overridable, so entries that are ClassBreakCap also
					' dispose their above-break symbols through this call.
					For I = 0 To mLabelClassBreaks.Count - 1
						mLabelClassBreaks(I).Dispose()
					Next
				End If

				mDisposed = True
			Finally
				' The base renderer's cleanup runs even if a break's Dispose throws.
				MyBase.Dispose(Disposing)
			End Try
		End If
	End Sub
End Class
