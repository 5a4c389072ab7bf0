''' <summary>
''' LabelRendererBase adds only a constructor to RendererBase, and LabelRenderer builds on it to
''' hold a text field name, optional field names for angle and font settings, and a collection of
''' text symbols. Its constructors start with an empty symbol collection, take a given collection,
''' or seed a new one with a single symbol. Dispose disposes each held symbol once, then passes on
''' to the base class's Dispose from a Finally block.
''' </summary>
Public MustInherit Class LabelRendererBase
    Inherits RendererBase

    Public Sub New()
        MyBase.New()
    End Sub
End Class

Public Class LabelRenderer
    Inherits LabelRendererBase

    ''' <summary>
    ''' Set after the symbols are disposed, so later Dispose calls skip both the symbols and the
    ''' base call.
    ''' </summary>
    Private mDisposed As Boolean

    Private mTextFieldName As String
    Private mTextAngleFieldName As String
    Private mFontSizeFieldName As String
    Private mFontNameFieldName As String
    Private mFontColorFieldName As String
    Private mFontStyleFieldName As String

    Private mTextSymbols As TextSymbolCollection

    Public Sub New()
        MyBase.New()
        mTextSymbols = New TextSymbolCollection
    End Sub

    ''' <summary>
    ''' The empty collection created first is replaced by the TextSymbols argument.
    ''' </summary>
    Public Sub New(ByVal TextFieldName As String, ByVal TextSymbols As TextSymbolCollection)
        MyBase.New()
        mTextSymbols = New TextSymbolCollection
        mTextFieldName = TextFieldName
        mTextSymbols = TextSymbols
    End Sub

    ''' <summary>
    ''' The renderer starts with exactly one symbol.
    ''' </summary>
    Public Sub New(ByVal TextFieldName As String, ByVal TextSymbol As TextSymbol)
        MyBase.New()
        mTextSymbols = New TextSymbolCollection
        mTextFieldName = TextFieldName
        mTextSymbols.Add(TextSymbol)
    End Sub

    Public Property TextFieldName() As String
        Get
            Return mTextFieldName
        End Get
        Set(ByVal Value As String)
            mTextFieldName = Value
        End Set
    End Property

    Public Property TextAngleFieldName() As String
        Get
            Return mTextAngleFieldName
        End Get
        Set(ByVal Value As String)
            mTextAngleFieldName = Value
        End Set
    End Property

    Public Property FontSizeFieldName() As String
        Get
            Return mFontSizeFieldName
        End Get
        Set(ByVal Value As String)
            mFontSizeFieldName = Value
        End Set
    End Property

    Public Property FontNameFieldName() As String
        Get
            Return mFontNameFieldName
        End Get
        Set(ByVal Value As String)
            mFontNameFieldName = Value
        End Set
    End Property

    Public Property FontColorFieldName() As String
        Get
            Return mFontColorFieldName
        End Get
        Set(ByVal Value As String)
            mFontColorFieldName = Value
        End Set
    End Property

    Public Property FontStyleFieldName() As String
        Get
            Return mFontStyleFieldName
        End Get
        Set(ByVal Value As String)
            mFontStyleFieldName = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting a new collection changes what Dispose will later dispose.
    ''' </summary>
    Public Property Symbols() As TextSymbolCollection
        Get
            Return mTextSymbols
        End Get
        Set(ByVal Value As TextSymbolCollection)
            mTextSymbols = Value
        End Set
    End Property

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not mDisposed Then
            Try
                ' Symbols are disposed only on an explicit Dispose, not when disposing is False.
                If disposing Then
                    For i As Integer = 0 To Symbols.Count - 1
                        Symbols(i).Dispose()
                    Next
                End If
                ' Reached only if every symbol's Dispose returns; if one throws, the flag stays
                ' False and a later call tries again, while Finally still runs the base Dispose.
                mDisposed = True
            Finally
                MyBase.Dispose(disposing)
            End Try
        End If
    End Sub
End Class
