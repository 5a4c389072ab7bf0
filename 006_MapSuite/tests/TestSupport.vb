Imports System.Reflection
Imports Microsoft.Win32

' The tests share one registry value and open modal forms, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers shared by the MapSuite tests: the evaluation registration, done by the device
''' registration program's own code, and a Map whose NagScreen is closed as a user would.
''' </summary>
Public Module TestSupport

    Public Const EvaluationKey As String = "SOFTWARE\DalreNia\PocketPCEdtion"
    Public Const EvaluationValue As String = "Expiration 2.0"

    ''' <summary>
    ''' Runs RegisterForMapSuite's own BuildSHA1Expiration (007), the step that writes the
    ''' evaluation value. It writes only when the value is absent, so an existing registration is
    ''' left as it is.
    ''' </summary>
    Public Sub Register()
        Dim Program As Type = GetType(RegisterForMapSuite.SHA1).Assembly.GetType("RegisterForMapSuite.RegisterForMapSuite")
        Program.GetMethod("BuildSHA1Expiration", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Removes the evaluation value. A test that calls it must call Register in a Finally.
    ''' </summary>
    Public Sub Unregister()
        Using Key As RegistryKey = Registry.LocalMachine.CreateSubKey(EvaluationKey)
            Key.DeleteValue(EvaluationValue, False)
        End Using
    End Sub

    ''' <summary>
    ''' Creates a PocketPCEdition.Map after the registration. Its constructor shows the modal
    ''' NagScreen, which is closed through its Evaluate button.
    ''' </summary>
    Public Function NewMap() As PocketPCEdition.Map
        Register()
        Using Closer As New DialogCloser()
            Return New PocketPCEdition.Map()
        End Using
    End Function

End Module

''' <summary>
''' While it lives, closes the modal forms this library opens, as a user would, and records what
''' they showed: a message box is read and closed; a NagScreen is read and closed with its Evaluate
''' button, or with its close box when that button is disabled. It works through a WinForms timer,
''' which ticks inside the modal loop of ShowDialog.
''' </summary>
Public Class DialogCloser
    Implements IDisposable

    ''' <summary>Texts of the message boxes closed, in order.</summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>The days-left text and the Evaluate button state of the last NagScreen closed.</summary>
    Public DaysLeftText As String
    Public EvaluateEnabled As Boolean
    ''' <summary>The last NagScreen seen, for clicking its links.</summary>
    Public NagScreen As NagScreen

    Private WithEvents mTimer As New Timer()

    Public Sub New()
        mTimer.Interval = 50
        mTimer.Start()
    End Sub

    ''' <summary>A control of an open form by name, such as "lnkWebsite".</summary>
    Public Shared Function Find(ByVal Form As Form, ByVal Name As String) As Control
        Return Form.Controls.Find(Name, True)(0)
    End Function

    Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mTimer.Tick
        Dim Forms As New List(Of Form)
        For Each OpenForm As Form In Application.OpenForms
            Forms.Add(OpenForm)
        Next
        ' A message box opened from NagScreen's Load comes first: the NagScreen is not yet shown.
        For Each OpenForm As Form In Forms
            If OpenForm.GetType().Name.Contains("MessageBox") Then
                Messages.Add(MessageText(OpenForm))
                OpenForm.Close()
                Return
            End If
        Next
        For Each OpenForm As Form In Forms
            If TypeOf OpenForm Is NagScreen AndAlso OpenForm.Visible Then
                NagScreen = DirectCast(OpenForm, NagScreen)
                DaysLeftText = Find(OpenForm, "lblDaysLeft").Text
                Dim Evaluate As Button = DirectCast(Find(OpenForm, "btnUseEvaluationEdition"), Button)
                EvaluateEnabled = Evaluate.Enabled
                If Evaluate.Enabled Then Evaluate.PerformClick() Else OpenForm.Close()
            End If
        Next
    End Sub

    ''' <summary>The text a message box shows: its label, or else the string field that holds it.</summary>
    Private Shared Function MessageText(ByVal Box As Form) As String
        For Each Field As FieldInfo In Box.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic)
            If Field.FieldType Is GetType(String) AndAlso Field.Name.ToLower().Contains("text") Then
                Return CStr(Field.GetValue(Box))
            End If
        Next
        Return Box.Text
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Dispose()
    End Sub

End Class
