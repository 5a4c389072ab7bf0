Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System
Imports System.ComponentModel.Design
Imports MapSuite.Geometry

''' <summary> This type of symbol renderer takes the attributes value of each feature, and determines which Symbol to use. </summary>
<Serializable()> _
Public Class SymbolValueRenderer
    Inherits SymbolRendererBase

#Region "Private Varaibles"
    Private mFieldName As String
    Private mValues As New SymbolValueCollection
    ''' <summary>
    ''' Nothing unless a constructor or the setter supplies it, unlike the other collections,
    ''' which start empty. Dispose below releases these symbols when they are set.
    ''' </summary>
    Private mDefaultSymbols As SymbolCollection
    Private mDisposed As Boolean
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal FieldName As String, ByVal Values As SymbolValueCollection)
        mFieldName = FieldName
        mValues = Values
    End Sub

    Public Sub New(ByVal FieldName As String, ByVal Values As SymbolValueCollection, ByVal DefaultSymbols As SymbolCollection)
        mFieldName = FieldName
        mValues = Values
        mDefaultSymbols = DefaultSymbols
    End Sub

    Public Sub New(ByVal FieldName As String, ByVal Values As SymbolValueCollection, ByVal DefaultSymbol As BaseSymbol)
        mFieldName = FieldName
        mValues = Values
        ' A single default symbol is wrapped in a new collection.
        mDefaultSymbols = New SymbolCollection
        mDefaultSymbols.Add(DefaultSymbol)
    End Sub
#End Region

#Region "Nested Class - Value"
    ''' <summary>
    ''' One attribute value with its symbols. It disposes those symbols when it is disposed.
    ''' </summary>
    Public Class Value
        Inherits GeneralBase
        Implements IDisposable

#Region "Private Variables"
        Private mActive As Boolean = True
        Private mValue As String
        Private mName As String
        Private mSymbols As New SymbolCollection
        Private mAliasName As String
        Private mDisposed As Boolean
#End Region

#Region "Constructors"
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal Value As String, ByVal Symbols As SymbolCollection)
            mValue = Value
            mSymbols = Symbols
            ' Without an explicit name, Name starts as the value string. The parameterless
            ' constructor leaves both as Nothing.
            mName = mValue
        End Sub

        Public Sub New(ByVal Value As String, ByVal Symbol As BaseSymbol)
            mValue = Value
            mSymbols.Add(Symbol)
            mName = mValue
        End Sub

        Public Sub New(ByVal Value As String, ByVal Symbols As SymbolCollection, ByVal Name As String)
            mValue = Value
            mSymbols = Symbols
            mName = Name
        End Sub

        Public Sub New(ByVal Value As String, ByVal Symbol As BaseSymbol, ByVal Name As String)
            mValue = Value
            mSymbols.Add(Symbol)
            mName = Name
        End Sub
#End Region

#Region "Public Properties"
        ''' <summary>Represents the class break value.</summary>
        ''' <value>String - Represents the value at which symbol changes.</value>
        ''' <remarks></remarks>
        Public Property Name() As String
            Get
                Return mName
            End Get
            Set(ByVal value As String)
                mName = value
            End Set
        End Property

        ''' <summary>Represents a value that specifies whether the rendering tag is active.</summary>
        ''' <value>Boolean - Set to True if active otherwise, False.</value>
        ''' <remarks></remarks>
        Public Property [Active]() As Boolean
            Get
                Return mActive
            End Get
            Set(ByVal value As Boolean)
                mActive = value
            End Set
        End Property

        ''' <summary>Gets or sets the alternate value which user entered to the field.</summary>
        ''' <value>String - Represents the alias</value>
        ''' <remarks></remarks>
        Public Property AliasName() As String
            Get
                Return mAliasName
            End Get
            Set(ByVal value As String)
                mAliasName = value
            End Set
        End Property

        ''' <summary>Represents a collection of symbols used for rendering.</summary>
        ''' <value>SymbolCollection - Represents a collection of symbols.</value>
        ''' <remarks></remarks>
        Public Property Symbols() As SymbolCollection
            Get
                Return mSymbols
            End Get
            Set(ByVal value As SymbolCollection)
                mSymbols = value
            End Set
        End Property

        Public Property Value() As String
            Get
                Return mValue
            End Get
            Set(ByVal value As String)
                mValue = value
            End Set
        End Property
#End Region

#Region "Dispose Sub"
        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Exceptions from symbol disposal are swallowed. mDisposed is set on every call, so
        ''' only the first call does work.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(ByVal Disposing As Boolean)
            If Not Me.mDisposed Then
                If Disposing Then
                    Try
                        Dim i As Integer
                        For i = 0 To Symbols.Count - 1
                            Symbols(i).Dispose()
                        Next
                    Catch
                    End Try
                End If
            End If
            Me.mDisposed = True
        End Sub
#End Region

    End Class
#End Region

#Region "Public Properties"
    ''' <summary>Represents the name of the field.</summary>
    ''' <value>String- Represents the field name.</value>
    ''' <remarks></remarks>
    Public Property FieldName() As String
        Get
            Return mFieldName
        End Get
        Set(ByVal value As String)
            mFieldName = value
        End Set
    End Property

    ''' <summary>Represents a collection of Values.</summary>
    ''' <value>SymbolValueCollection - Represents a collection of Values.</value>
    ''' <remarks></remarks>
    Public Property Values() As SymbolValueCollection
        Get
            Return mValues
        End Get
        Set(ByVal value As SymbolValueCollection)
            mValues = value
        End Set
    End Property

    ''' <summary>Represents the default SymbolCollection.</summary>
    ''' <value>SymbolCollection - Represents a default SymbolCollection.</value>
    ''' <remarks></remarks>
    Public Property DefaultSymbols() As SymbolCollection
        Get
            Return mDefaultSymbols
        End Get
        Set(ByVal value As SymbolCollection)
            mDefaultSymbols = value
        End Set
    End Property
#End Region

#Region "Dispose Sub"
    ''' <summary>
    ''' Releases the symbols of each Value and the default symbols. The base runs in Finally even if one throws.
    ''' </summary>
    Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.mDisposed Then
            Try
                If disposing Then
                    Dim i As Integer
                    For i = 0 To Values.Count - 1
                        Values(i).Dispose()
                    Next i
                    If mDefaultSymbols IsNot Nothing Then
                        For i = 0 To mDefaultSymbols.Count - 1
                            mDefaultSymbols(i).Dispose()
                        Next i
                    End If
                End If
                mDisposed = True
            Finally
                MyBase.Dispose(disposing)
            End Try
        End If
    End Sub
#End Region

End Class
