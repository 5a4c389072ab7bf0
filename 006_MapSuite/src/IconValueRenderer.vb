' Holds the settings for drawing a different icon per attribute value. The renderer keeps the
' field to match (FieldName), the field that supplies label text, and an IconValueCollection of
' IconValue entries. Each entry pairs a value string with a bitmap and its own text symbols, plus
' an Active flag, an optional Name and minimum and maximum length settings that are only stored
' here. Disposing the renderer disposes each entry, and each entry in turn disposes its text
' symbols.
Imports GalriLix.Drawing

Public Class IconValueRenderer
    Inherits IconRendererBase

    Private mFieldName As String
    Private mTextFieldName As String
    Private mIconValues As New IconValueCollection
    Private mDisposed As Boolean

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The passed collection is stored as is, replacing the empty default one, so the caller and
    ''' the renderer share it.
    ''' </summary>
    Public Sub New(ByVal FieldName As String, ByVal TextFieldName As String, ByVal IconValues As IconValueCollection)
        MyBase.New()
        mFieldName = FieldName
        mTextFieldName = TextFieldName
        mIconValues = IconValues
    End Sub

    Public Property TextFieldName() As String
        Get
            Return mTextFieldName
        End Get
        Set(ByVal value As String)
            mTextFieldName = value
        End Set
    End Property

    Public Property FieldName() As String
        Get
            Return mFieldName
        End Get
        Set(ByVal Value As String)
            mFieldName = Value
        End Set
    End Property

    Public Property IconValues() As IconValueCollection
        Get
            Return mIconValues
        End Get
        Set(ByVal Value As IconValueCollection)
            mIconValues = Value
        End Set
    End Property

    ''' <summary>
    ''' Entries are disposed only when disposing is True, and the base always runs in Finally. If an
    ''' entry throws, mDisposed stays False, so a later call repeats the loop; IconValue entries
    ''' already disposed skip their work through their own mDisposed flag.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If mDisposed = False Then
            Try
                If disposing = True Then
                    For i As Integer = 0 To Me.IconValues.Count - 1
                        Me.IconValues.Item(i).Dispose()
                    Next
                End If
                mDisposed = True
            Finally
                MyBase.Dispose(disposing)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' One mapping from an attribute value to an icon and label symbols. Active starts True, while
    ''' both length settings start at 0 until set.
    ''' </summary>
    Public Class IconValue
        Inherits GeneralBase
        Implements IDisposable

        Private mActive As Boolean = True
        Private mName As String
        Private mValue As String
        Private mTextSymbols As New TextSymbolCollection
        Private mTextFieldValueStringLengthMin As Integer
        Private mTextFieldValueStringLengthMax As Integer
        Private mIcon As BitmapX
        Private mDisposed As Boolean

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Takes the caller's symbol collection in place of the default empty one. The two Name
        ''' overloads below differ only by also setting Name.
        ''' </summary>
        Public Sub New(ByVal Value As String, ByVal Icon As BitmapX, ByVal TextSymbols As TextSymbolCollection)
            MyBase.New()
            mValue = Value
            mIcon = Icon
            mTextSymbols = TextSymbols
        End Sub

        ''' <summary>
        ''' Wraps the single symbol in the entry's own collection, giving it a count of one.
        ''' </summary>
        Public Sub New(ByVal Value As String, ByVal Icon As BitmapX, ByVal TextSymbol As TextSymbol)
            MyBase.New()
            mValue = Value
            mIcon = Icon
            mTextSymbols.Add(TextSymbol)
        End Sub

        Public Sub New(ByVal Value As String, ByVal Icon As BitmapX, ByVal TextSymbols As TextSymbolCollection, ByVal Name As String)
            MyBase.New()
            mValue = Value
            mIcon = Icon
            mTextSymbols = TextSymbols
            mName = Name
        End Sub

        Public Sub New(ByVal Value As String, ByVal Icon As BitmapX, ByVal TextSymbol As TextSymbol, ByVal Name As String)
            MyBase.New()
            mValue = Value
            mIcon = Icon
            mTextSymbols.Add(TextSymbol)
            mName = Name
        End Sub

        Public Property Name() As String
            Get
                Return mName
            End Get
            Set(ByVal Value As String)
                mName = Value
            End Set
        End Property

        Public Property Active() As Boolean
            Get
                Return mActive
            End Get
            Set(ByVal Value As Boolean)
                mActive = Value
            End Set
        End Property

        Public Property TextFieldValueStringLengthMin() As Integer
            Get
                Return mTextFieldValueStringLengthMin
            End Get
            Set(ByVal Value As Integer)
                mTextFieldValueStringLengthMin = Value
            End Set
        End Property

        Public Property TextFieldValueStringLengthMax() As Integer
            Get
                Return mTextFieldValueStringLengthMax
            End Get
            Set(ByVal Value As Integer)
                mTextFieldValueStringLengthMax = Value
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

        Public Property TextSymbols() As TextSymbolCollection
            Get
                Return mTextSymbols
            End Get
            Set(ByVal Value As TextSymbolCollection)
                mTextSymbols = Value
            End Set
        End Property

        Public Property Value() As String
            Get
                Return mValue
            End Get
            Set(ByVal Value As String)
                mValue = Value
            End Set
        End Property

        ''' <summary>
        ''' Dispose entry point: releases the symbols through Dispose(True), then tells the garbage
        ''' collector not to run a finalizer for this object.
        ''' </summary>
        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Any exception from a symbol is swallowed. Because the Catch sits outside the loop, the
        ''' exception also ends the loop, so symbols after the failing one stay undisposed.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(ByVal Disposing As Boolean)
            If mDisposed = False Then
                If Disposing = True Then
                    Try
                        For i As Integer = 0 To mTextSymbols.Count - 1
                            mTextSymbols.Item(i).Dispose()
                        Next
                    Catch
                    End Try
                End If
            End If
            ' Set even when Disposing is False, so a Dispose(False) followed by Dispose(True)
            ' never releases the symbols.
            mDisposed = True
        End Sub
    End Class
End Class
