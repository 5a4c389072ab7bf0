''' <summary>
''' A class for custom rendering.
''' </summary>
Public Class LabelCustomRenderer
	Inherits LabelRendererBase

	''' <summary>
	''' This starts as an empty string rather than Nothing.
	''' </summary>
	Private mTextFieldName As String = ""

	Public Sub New()
	End Sub

	Public Sub New(ByVal TextFieldName As String)
		mTextFieldName = TextFieldName
	End Sub

	''' <summary>
	''' This event is fired when the layer is custom rendered.
	''' </summary>
	Public Event RenderCustomLabel As RenderCustomLabelEventHandler

	''' <summary>
	''' TextSymbols is a reference, so handlers change the label by changing the collection's
	''' contents.
	''' </summary>
	Public Delegate Sub RenderCustomLabelEventHandler(ByVal RecordNumber As Integer, ByVal Layer As Layer, ByVal TextSymbols As TextSymbolCollection)

	Public Sub RenderCustomRecord(ByVal RecordNumber As Integer, ByVal Layer As Layer, ByVal TextSymbols As TextSymbolCollection)
		' With no handler attached this does nothing.
		RaiseEvent RenderCustomLabel(RecordNumber, Layer, TextSymbols)
	End Sub

	''' <summary>
	''' This event is fired to modify the text from the data source.  This is useful for changing the case of the text.
	''' </summary>
	Public Event ModifyText As ModifyTextEventHandler

	''' <summary>
	''' Text is passed ByRef, so a handler that assigns a new string to Text changes the
	''' caller's variable.
	''' </summary>
	Public Delegate Sub ModifyTextEventHandler(ByVal RecordNumber As Integer, ByVal Layer As Layer, ByRef Text As String)

	Public Sub ModifyCustomText(ByVal RecordNumber As Integer, ByVal Layer As Layer, ByRef Text As String)
		RaiseEvent ModifyText(RecordNumber, Layer, Text)
	End Sub

	''' <summary>
	''' The text field name.
	''' </summary>
	Public Property TextFieldName() As String
		Get
			Return mTextFieldName
		End Get
		Set(ByVal Value As String)
			mTextFieldName = Value
		End Set
	End Property
End Class
