''' <summary>
''' A startup form for an evaluation period that shows the days left before the date from
''' Misc.GetExpirationDate, and closes when the user chooses to keep evaluating. If computing that
''' count throws, the form instead reports the evaluation as over and disables the continue button,
''' while the purchase and support buttons still launch Internet Explorer.
''' </summary>
Public Class NagScreen

    Private Sub lnkWebsite_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkWebsite.Click
        System.Diagnostics.Process.Start("IExplore.exe", "www.DalreNia.com")
    End Sub

    Private Sub lnkEmailSupport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkEmailSupport.Click
        ' The subject line is prefilled through the mailto query string.
        System.Diagnostics.Process.Start("IExplore.exe", "mailto:support@DalreNia.com?subject=Map Suite Winforms Evaluation Edition Support Inquiry")
    End Sub

    Private Sub btnUseEvaluationEdition_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUseEvaluationEdition.Click
        Me.Close()
    End Sub

    Private Sub btnBuyNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBuyNow.Click

        System.Diagnostics.Process.Start("IExplore.exe", "www.DalreNia.com")
    End Sub

    Private Sub NagScreen_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim DaysLeft As Integer
            ' Days keeps only whole days, so 2.9 days remaining shows 2. A past date gives a
            ' negative value, which is clamped to 0.
            DaysLeft = Misc.GetExpirationDate().Subtract(Date.Now).Days
            If DaysLeft < 0 Then DaysLeft = 0
            lblDaysLeft.Text = DaysLeft & "  DAYS LEFT TO EVALUATE"
        Catch ex As Exception
            ' Any exception in the Try block, not only an expired date, leads here.
            MessageBox.Show("Evaluation Over")
            btnUseEvaluationEdition.Enabled = False
        End Try

    End Sub
End Class
