''' <summary>
''' A value renderer for labeling.
''' </summary>
Public Class LabelValueRenderer
	Inherits LabelRendererBase

	Private mFieldName As String
	Private mTextFieldName As String
	''' <summary>
	''' The collection is created here so the parameterless constructor yields a usable renderer.
	''' Dispose reads LabelValues.Count, so it must not be Nothing at that point.
	''' </summary>
	Private mLabelValues As New LabelValueCollection
	Private mDisposed As Boolean
	Private mTextAngleFieldName As String
	Private mFontSizeFieldName As String
	Private mFontNameFieldName As String
	Private mFontColorFieldName As String
	Private mFontStyleFieldName As String

	Public Sub New()
	End Sub

	Public Sub New(ByVal FieldName As String, ByVal TextFieldName As String, ByVal LabelValues As LabelValueCollection)
		mFieldName = FieldName
		mTextFieldName = TextFieldName
		' The collection is kept by reference, not copied. Disposing this renderer disposes each
		' value in it.
		mLabelValues = LabelValues
	End Sub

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
	''' The labeled values.
	''' </summary>
	Public Property LabelValues() As LabelValueCollection
		Get
			Return mLabelValues
		End Get
		Set(ByVal Value As LabelValueCollection)
			mLabelValues = Value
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
	''' This class a highlited value and its label symbols.
	''' </summary>
	Public Class LabelValue
		Inherits GeneralBase
		Implements IDisposable

		''' <summary>
		''' New values start active.
		''' </summary>
		Private mActive As Boolean = True
		Private mValue As String
		Private mName As String
		Private mTextSymbols As New TextSymbolCollection
		Private mDisposed As Boolean

		Public Sub New()
		End Sub

		Public Sub New(ByVal Value As String, ByVal TextSymbols As TextSymbolCollection)
			mValue = Value
			' The symbol collection is kept by reference. Disposing this value disposes every
			' symbol in it, including symbols another owner still holds.
			mTextSymbols = TextSymbols
		End Sub

		Public Sub New(ByVal Value As String, ByVal TextSymbol As TextSymbol)
			mValue = Value
			mTextSymbols.Add(TextSymbol)
		End Sub

		Public Sub New(ByVal Value As String, ByVal TextSymbols As TextSymbolCollection, ByVal Name As String)
			mValue = Value
			mTextSymbols = TextSymbols
			mName = Name
		End Sub

		Public Sub New(ByVal Value As String, ByVal TextSymbol As TextSymbol, ByVal Name As String)
			mValue = Value
			mTextSymbols.Add(TextSymbol)
			mName = Name
		End Sub

		''' <summary>
		''' The name applied to the value.
		''' </summary>
		Public Property Name() As String
			Get
				Return mName
			End Get
			Set(ByVal Value As String)
				mName = Value
			End Set
		End Property

		''' <summary>
		''' The label value is active.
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
		''' The label symbols for the value.
		''' </summary>
		Public Property TextSymbols() As TextSymbolCollection
			Get
				Return mTextSymbols
			End Get
			Set(ByVal Value As TextSymbolCollection)
				mTextSymbols = Value
			End Set
		End Property

		''' <summary>
		''' The value that triggers the label symbols.
		''' </summary>
		Public Property Value() As String
			Get
				Return mValue
			End Get
			Set(ByVal Value As String)
				mValue = Value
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
			' Only the first call does any work.
			If Not mDisposed Then
				If Disposing Then
					' dispose managed resources such as other objects and framework elements
					Try
						Dim I As Integer
						For I = 0 To mTextSymbols.Count - 1
							mTextSymbols(I).Dispose()
						Next
					Catch
					End Try
				End If
			End If

			' This is set whether or not Disposing is True.
			mDisposed = True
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
					' The loop goes through the property, so the collection disposed is whichever
					' one was last assigned to LabelValues.
					For I = 0 To LabelValues.Count - 1
						LabelValues(I).Dispose()
					Next
				End If

				mDisposed = True
			Finally
				' The base cleanup runs even if a value's Dispose throws.
				MyBase.Dispose(Disposing)
			End Try
		End If
	End Sub
End Class
