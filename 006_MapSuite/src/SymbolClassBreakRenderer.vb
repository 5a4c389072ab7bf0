' Holds the settings for drawing features by numeric class breaks: a field name, a
' SymbolClassBreakCollection of breaks and a BreakValueInclusive flag. Each ClassBreak pairs a
' Double break value with a collection of symbols and a name for its below-break side, and
' ClassBreakCap adds a second collection, name and active flag for the above-break side. No symbol
' is chosen here; the types only store these settings and release them. Disposing the renderer
' disposes each break, each break disposes its own symbols, and the chain then reaches the base
' renderer.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System
Imports System.ComponentModel.Design
Imports MapSuite.Geometry

''' <summary> This type of symbol renderer takes the attributes value of each feature, and determines which Symbol to use. </summary>
<Serializable()> _
Public Class SymbolClassBreakRenderer
    Inherits SymbolRendererBase

#Region "Private Varaibles"
    ''' <summary>
    ''' Starts empty, so a renderer built with the parameterless constructor has no breaks until
    ''' this collection is filled or replaced.
    ''' </summary>
    Private mClassBreaks As New SymbolClassBreakCollection
    Private mFieldName As String
    Private mBreakValueInclusive As Boolean
    ''' <summary>
    ''' Separate from the flag the base class keeps, so each level of the hierarchy guards its own
    ''' Dispose work.
    ''' </summary>
    Private mDisposed As Boolean
#End Region

#Region "Constructors"
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Replaces the empty collection made by the field initializer with the one passed in.
    ''' </summary>
    Public Sub New(ByVal FieldName As String, ByVal ClassBreaks As SymbolClassBreakCollection)
        mFieldName = FieldName
        mClassBreaks = ClassBreaks
    End Sub
#End Region

#Region "Nested Class - ClassBreak"
    Public Class ClassBreak
        Inherits GeneralBase
        Implements IDisposable

#Region "Private Variables"
        ''' <summary>
        ''' Breaks start active.
        ''' </summary>
        Private mActive As Boolean = True
        ''' <summary>
        ''' Starts empty; the single-symbol constructors add to it, while the collection
        ''' constructors replace it.
        ''' </summary>
        Private mBelowBreakSymbols As New SymbolCollection
        Private mBreakValue As Double
        Private mBelowBreakName As String
        Private mDisposed As Boolean
#End Region

#Region "Contructors"
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Puts the caller's collection in place of the empty one from the field initializer.
        ''' </summary>
        Public Sub New(ByVal BreakValue As Double, ByVal BelowBreakSymbols As SymbolCollection)
            mBreakValue = BreakValue
            mBelowBreakSymbols = BelowBreakSymbols
        End Sub

        ''' <summary>
        ''' Adds to the collection created by the field initializer, so the break starts out holding
        ''' the given symbol.
        ''' </summary>
        Public Sub New(ByVal BreakValue As Double, ByVal BelowBreakSymbol As BaseSymbol)
            mBreakValue = BreakValue
            mBelowBreakSymbols.Add(BelowBreakSymbol)
        End Sub

        Public Sub New(ByVal BreakValue As Double, ByVal BelowBreakSymbols As SymbolCollection, ByVal BelowBreakName As String)
            mBreakValue = BreakValue
            mBelowBreakSymbols = BelowBreakSymbols
            mBelowBreakName = BelowBreakName
        End Sub

        Public Sub New(ByVal BreakValue As Double, ByVal BelowBreakSymbol As BaseSymbol, ByVal BelowBreakName As String)
            mBreakValue = BreakValue
            mBelowBreakSymbols.Add(BelowBreakSymbol)
            mBelowBreakName = BelowBreakName
        End Sub
#End Region

#Region "Public Properties"
        Public Property BelowBreakName() As String
            Get
                Return mBelowBreakName
            End Get
            Set(ByVal value As String)
                mBelowBreakName = value
            End Set
        End Property

        ''' <summary> Represens the value at which symbol changes.</summary>
        ''' <value> Double - Represents the value at which symbol changes.</value>
        ''' <remarks></remarks>
        Public Property BreakValue() As Double
            Get
                Return mBreakValue
            End Get
            Set(ByVal value As Double)
                mBreakValue = value
            End Set
        End Property

        ''' <summary>Represents a value that specifies whether the rendering tag is active.</summary>
        ''' <value>Boolean -True if active otherwise, False</value>
        Public Property [Active]() As Boolean
            Get
                Return mActive
            End Get
            Set(ByVal value As Boolean)
                mActive = value
            End Set
        End Property

        ''' <summary>Represents a SymbolCollection.</summary>
        ''' <remarks></remarks>
        Public Property BelowBreakSymbols() As SymbolCollection
            Get
                Return mBelowBreakSymbols
            End Get
            Set(ByVal value As SymbolCollection)
                mBelowBreakSymbols = value
            End Set
        End Property
#End Region

#Region "Dispose Sub"
        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' Disposes the below-break symbols only when reached through Dispose(); with Disposing
        ''' False it just marks the object disposed. An exception from any symbol ends the loop and
        ''' is discarded, and mDisposed is still set, so a later call does nothing.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(ByVal Disposing As Boolean)
            If Not Me.mDisposed Then
                If Disposing Then
                    Try
                        Dim i As Integer
                        ' With an empty collection the loop runs from 0 To -1 and does nothing.
                        For i = 0 To BelowBreakSymbols.Count - 1
                            BelowBreakSymbols(i).Dispose()
                        Next i
                    Catch
                    End Try
                End If
            End If
            mDisposed = True
        End Sub
#End Region

    End Class
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Represens a collection of symbol classBreak values.
    ''' </summary>
    ''' <value>SymbolClassBreakCollection - Represents the value at which symbol changes.</value>
    Public Property ClassBreaks() As SymbolClassBreakCollection
        Get
            Return mClassBreaks
        End Get
        Set(ByVal value As SymbolClassBreakCollection)
            mClassBreaks = value
        End Set
    End Property

    ''' <summary>Represents the name of the field.</summary>
    ''' <value>String - Represents the field name.</value>
    Public Property FieldName() As String
        Get
            Return mFieldName
        End Get
        Set(ByVal value As String)
            mFieldName = value
        End Set
    End Property

    ''' <summary>Represents a flag whether the break value is inclusive.</summary>
    ''' <value>Boolean - True if is inclusive otherwise, False.</value>
    ''' <remarks></remarks>
    Public Property BreakValueInclusive() As Boolean
        Get
            Return mBreakValueInclusive
        End Get
        Set(ByVal value As Boolean)
            mBreakValueInclusive = value
        End Set
    End Property
#End Region

#Region "Nested Class - ClassBreakCap"
    ''' <summary>
    ''' A break with symbols on both sides: it uses the inherited BreakValue and BelowBreakSymbols
    ''' and keeps its own above-break symbols, name and active flag.
    ''' </summary>
    Public Class ClassBreakCap
        Inherits SymbolClassBreakRenderer.ClassBreak

#Region "Private Variables"
        ''' <summary>
        ''' The above side starts active, just as Active does on the base break.
        ''' </summary>
        Private mAboveBreakActive As Boolean = True
        Private mAboveBreakSymbols As New SymbolCollection
        Private mAboveBreakName As String
        Private mDisposed As Boolean
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Each constructor here first runs ClassBreak's parameterless constructor implicitly, so
        ''' BelowBreakSymbols already holds an empty collection.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal BreakValue As Double, ByVal AboveBreakSymbols As SymbolCollection, ByVal BelowBreakSymbols As SymbolCollection)
            mAboveBreakSymbols = AboveBreakSymbols
            Me.BelowBreakSymbols = BelowBreakSymbols
            Me.BreakValue = BreakValue
        End Sub

        Public Sub New(ByVal BreakValue As Double, ByVal AboveBreakSymbol As BaseSymbol, ByVal BelowBreakSymbol As BaseSymbol)
            mAboveBreakSymbols.Add(AboveBreakSymbol)
            ' Works because the base field initializer has already created the below-break
            ' collection.
            BelowBreakSymbols.Add(BelowBreakSymbol)
            Me.BreakValue = BreakValue
        End Sub

        ''' <summary>
        ''' Neither this overload nor the next sets BreakValue, so it stays 0.0 until assigned.
        ''' </summary>
        Public Sub New(ByVal AboveBreakSymbols As SymbolCollection, ByVal AboveBreakName As String, ByVal BelowBreakSymbols As SymbolCollection, ByVal BelowBreakName As String)
            mAboveBreakSymbols = AboveBreakSymbols
            mAboveBreakName = AboveBreakName
            Me.BelowBreakSymbols = BelowBreakSymbols
            Me.BelowBreakName = BelowBreakName
        End Sub

        Public Sub New(ByVal AboveBreakSymbol As BaseSymbol, ByVal AboveBreakName As String, ByVal BelowBreakSymbol As BaseSymbol, ByVal BelowBreakName As String)
            mAboveBreakSymbols.Add(AboveBreakSymbol)
            mAboveBreakName = AboveBreakName
            BelowBreakSymbols.Add(BelowBreakSymbol)
            Me.BelowBreakName = BelowBreakName
        End Sub
#End Region

#Region "Public Properties"
        Public Property AboveBreakName() As String
            Get
                Return mAboveBreakName
            End Get
            Set(ByVal value As String)
                mAboveBreakName = value
            End Set
        End Property

        ''' <summary>Represents a value that specifies whether the rendering tag is active.</summary>
        ''' <value>Boolean - Set to True if active otherwise, False.</value>
        ''' <remarks></remarks>
        Public Property AboveBreakActive() As Boolean
            Get
                Return mAboveBreakActive
            End Get
            Set(ByVal value As Boolean)
                mAboveBreakActive = value
            End Set
        End Property

        ''' <summary>Represents a collection of symbols used for rendering.</summary>
        ''' <value>SymbolCollection - Represents a collection of symbols.</value>
        ''' <remarks></remarks>
        Public Property AboveBreakSymbols() As SymbolCollection
            Get
                Return mAboveBreakSymbols
            End Get
            Set(ByVal value As SymbolCollection)
                mAboveBreakSymbols = value
            End Set
        End Property
#End Region

#Region "Dispose Sub"
        ''' <summary>
        ''' Disposes the above-break symbols, marks this level disposed, then in Finally lets
        ''' ClassBreak dispose the below-break symbols. If an above symbol throws, the base still
        ''' runs and the exception propagates with this flag still False, so a second Dispose
        ''' retries the above symbols while the already flagged base skips its work.
        ''' </summary>
        Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
            If Not Me.mDisposed Then
                Try
                    If disposing Then
                        Dim i As Integer
                        For i = 0 To AboveBreakSymbols.Count - 1
                            mAboveBreakSymbols(i).Dispose()
                        Next
                    End If
                    mDisposed = True
                Finally
                    MyBase.Dispose(disposing)
                End Try
            End If
        End Sub
#End Region
    End Class
#End Region

#Region "Dispose Sub"
    ''' <summary>
    ''' Disposes each ClassBreak, which in turn releases its own symbols; Finally passes on to the
    ''' base renderer even if a break throws. After a complete run the flag makes a second call skip
    ''' everything, the base call included.
    ''' </summary>
    Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.mDisposed Then
            Try
                If disposing Then
                    Dim i As Integer
                    For i = 0 To ClassBreaks.Count - 1
                        ClassBreaks(i).Dispose()
                    Next i
                End If
                mDisposed = True
            Finally
                MyBase.Dispose(disposing)
            End Try
        End If
    End Sub
#End Region

End Class
