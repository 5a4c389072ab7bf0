' Holds the settings for drawing an icon with text labels: a bitmap, the name of the field that
' supplies the label text, and a collection of text symbols. Disposing the renderer disposes each
' of those symbols, so it owns whatever collection it is given.
Imports GalriLix.Drawing

Public Class IconRenderer
    Inherits IconRendererBase

    Private mTextFieldName As String
    Private mTextSymbols As New TextSymbolCollection
    Private mIcon As BitmapX
    Private mDisposed As Boolean

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The caller's collection replaces the empty default, so later changes made through either
    ''' reference act on the same collection.
    ''' </summary>
    Public Sub New(ByVal TextFieldName As String, ByVal TextSymbols As TextSymbolCollection, ByVal Icon As BitmapX)
        MyBase.New()
        mTextFieldName = TextFieldName
        mTextSymbols = TextSymbols
        mIcon = Icon
    End Sub

    ''' <summary>
    ''' Adds the one symbol to the default empty collection, which then holds exactly one item.
    ''' </summary>
    Public Sub New(ByVal TextFieldName As String, ByVal TextSymbol As TextSymbol, ByVal Icon As BitmapX)
        MyBase.New()
        mTextFieldName = TextFieldName
        mTextSymbols.Add(TextSymbol)
        mIcon = Icon
    End Sub

    Public Property TextFieldName() As String
        Get
            Return mTextFieldName
        End Get
        Set(ByVal Value As String)
            mTextFieldName = Value
        End Set
    End Property

    Public Property Symbols() As TextSymbolCollection
        Get
            Return mTextSymbols
        End Get
        Set(ByVal Value As TextSymbolCollection)
            mTextSymbols = Value
        End Set
    End Property

    Public Property Icon() As BitmapX
        Get
            Return mIcon
        End Get
        Set(ByVal Value As BitmapX)
            mIcon = Value
        End Set
    End Property

    ''' <summary>
    ''' Symbols are disposed only when disposing is True, not from a finalizer. The base runs in
    ''' Finally even if a symbol throws, and in that case mDisposed stays False.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If mDisposed = False Then
            Try
                If disposing = True Then
                    For i As Integer = 0 To Me.Symbols.Count - 1
                        Me.Symbols.Item(i).Dispose()
                    Next
                End If
                mDisposed = True
            Finally
                MyBase.Dispose(disposing)
            End Try
        End If
    End Sub
End Class
