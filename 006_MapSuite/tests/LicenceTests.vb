Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' The evaluation check: the value written by the device registration decides whether
''' shapes can be made, what the NagScreen shows, and the stamp on every map.
''' </summary>
Public Class LicenceTests

    ''' <summary>
    ''' The Finally block registers again even when an assertion fails, so later tests can still
    ''' make shapes.
    ''' </summary>
    <Fact>
    Public Sub WithoutRegistrationShapesFailAndNagScreenSaysOver()
        Try
            TestSupport.Unregister()
            ' Assert.Throws(Of Exception) needs exactly the Exception type, not a subclass, and
            ' the message must then match word for word.
            Dim Failure As Exception = Assert.Throws(Of Exception)(Function() New PointShape(1, 2))
            Assert.Equal("The evaluation period for this component has expired.", Failure.Message)
            ' ShowDialog returns only once the form closes; the assertions then read what the
            ' DialogCloser recorded while it was open.
            Using Closer As New DialogCloser()
                Call New NagScreen().ShowDialog()
                Assert.Equal({"Evaluation Over"}, Closer.Messages.ToArray())
                Assert.False(Closer.EvaluateEnabled)
            End Using
        Finally
            TestSupport.Register()
        End Try
    End Sub

    <Fact>
    Public Sub AfterRegistrationShapesAreMadeAndMapsStamped()
        ' A registration made today.
        TestSupport.Unregister()
        ' Unregister then Register gives a registration made now, so the full 60 days remain.
        TestSupport.Register()
        Using Closer As New DialogCloser()
            Call New NagScreen().ShowDialog()
            Assert.Equal("60  DAYS LEFT TO EVALUATE", Closer.DaysLeftText)
            Assert.True(Closer.EvaluateEnabled)
            Assert.Empty(Closer.Messages)
        End Using
        Dim Shape As New PointShape(1, 2)
        Using G As New GraphicsX(300, 200)
            ' With no layers, strongly red pixels on the canvas can only come from the evaluation
            ' stamp.
            Call New MapEngine().GetMap(G, New RectangleR(0, 100, 150, 0), 300, 200, MapLengthUnits.metres)
            Dim Canvas As Bitmap = G.ToBitmapX().ToBitmap()
            Dim Stamped As Integer
            For x As Integer = 0 To Canvas.Width - 1
                For y As Integer = 0 To Canvas.Height - 1
                    Dim Pixel As Color = Canvas.GetPixel(x, y)
                    ' R is converted to Integer so the difference may go negative: red gives 255 -
                    ' 0 = 255 and counts, white gives 0 and does not.
                    If CInt(Pixel.R) - Pixel.G > 100 Then Stamped += 1
                Next
            Next
            ' Two copies of the red "Map Suite Evaluation Edition".
            Assert.InRange(Stamped, 200, 30000)
        End Using
    End Sub

    <Fact>
    Public Sub StoredValueMatchingNoDateCountsAsExpired()
        Try
            ' The Finally block unregisters and registers again so the bad value does not outlive
            ' this test.
            Using Key As RegistryKey = Registry.LocalMachine.CreateSubKey(TestSupport.EvaluationKey)
                Key.SetValue(TestSupport.EvaluationValue, "not a registration")
            End Using
            Assert.Throws(Of Exception)(Function() New PointShape(1, 2))
        Finally
            TestSupport.Unregister()
            TestSupport.Register()
        End Try
    End Sub

    <Fact>
    Public Sub NagScreenLinksOpenTheBrowserAtTheirAddresses()
        TestSupport.Register()
        ' The browser stand-in, found on PATH as the README's start commands put it.
        Dim Folder As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not IO.Directory.Exists(IO.Path.Combine(Folder.FullName, "stubs/IExplore"))
            Folder = Folder.Parent
        End While
        ' Prepending the folder with ':' puts it ahead of the rest of PATH for processes started
        ' from here.
        Environment.SetEnvironmentVariable("PATH", IO.Path.Combine(Folder.FullName, "stubs/IExplore") & ":" & Environment.GetEnvironmentVariable("PATH"))
        Dim Log As String = IO.Path.GetTempFileName()
        ' Child processes inherit this variable; the checks expect one line per opened address in
        ' this file.
        Environment.SetEnvironmentVariable("IEXPLORE_LOG", Log)
        Try
            Dim Nag As New NagScreen()
            Nag.Show()
            For Each Name As String In {"lnkWebsite", "lnkEmailSupport", "btnBuyNow"}
                ' OnClick is protected, so reflection calls it on each named control to raise
                ' Click as a real click would.
                GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(DialogCloser.Find(Nag, Name), {EventArgs.Empty})
            Next
            Nag.Close()
            Dim Waited As Integer
            ' Polls every 100 ms, at most 100 times, until the separately running launches have
            ' written three lines.
            While IO.File.ReadAllLines(Log).Length < 3 And Waited < 100
                Threading.Thread.Sleep(100)
                Waited += 1
            End While
            Dim Addresses() As String = IO.File.ReadAllLines(Log)
            ' Sorting removes any dependence on launch order; two of the links lead to the same
            ' address, so it appears twice.
            Array.Sort(Addresses)
            Assert.Equal({"mailto:support@DalreNia.com?subject=Map Suite Winforms Evaluation Edition Support Inquiry", "www.DalreNia.com", "www.DalreNia.com"}, Addresses)
        Finally
            IO.File.Delete(Log)
        End Try
    End Sub

End Class
