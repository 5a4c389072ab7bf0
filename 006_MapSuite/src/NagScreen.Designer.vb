<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NagScreen
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(NagScreen))
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.btnBuyNow = New System.Windows.Forms.Button
        Me.btnUseEvaluationEdition = New System.Windows.Forms.Button
        Me.lblDaysLeft = New System.Windows.Forms.Label
        Me.lblCopyright = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.lnkEmailSupport = New System.Windows.Forms.LinkLabel
        Me.lblProduct = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.lnkWebsite = New System.Windows.Forms.LinkLabel
        Me.lblProductName = New System.Windows.Forms.Label
        Me.lblWebsite = New System.Windows.Forms.Label
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.btnBuyNow)
        Me.Panel2.Controls.Add(Me.btnUseEvaluationEdition)
        Me.Panel2.Controls.Add(Me.lblDaysLeft)
        Me.Panel2.Controls.Add(Me.lblCopyright)
        Me.Panel2.Controls.Add(Me.Label1)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel2.Location = New System.Drawing.Point(0, 165)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(240, 129)
        '
        'btnBuyNow
        '
        Me.btnBuyNow.Location = New System.Drawing.Point(139, 69)
        Me.btnBuyNow.Name = "btnBuyNow"
        Me.btnBuyNow.Size = New System.Drawing.Size(72, 20)
        Me.btnBuyNow.TabIndex = 13
        Me.btnBuyNow.Text = "&Buy Now!"
        '
        'btnUseEvaluationEdition
        '
        Me.btnUseEvaluationEdition.Location = New System.Drawing.Point(21, 69)
        Me.btnUseEvaluationEdition.Name = "btnUseEvaluationEdition"
        Me.btnUseEvaluationEdition.Size = New System.Drawing.Size(72, 20)
        Me.btnUseEvaluationEdition.TabIndex = 12
        Me.btnUseEvaluationEdition.Text = "Evaluate"
        '
        'lblDaysLeft
        '
        Me.lblDaysLeft.ForeColor = System.Drawing.Color.Red
        Me.lblDaysLeft.Location = New System.Drawing.Point(4, 43)
        Me.lblDaysLeft.Name = "lblDaysLeft"
        Me.lblDaysLeft.Size = New System.Drawing.Size(233, 21)
        Me.lblDaysLeft.Text = "60 DAYS LEFT TO EVALUATE."
        '
        'lblCopyright
        '
        Me.lblCopyright.Location = New System.Drawing.Point(6, 92)
        Me.lblCopyright.Name = "lblCopyright"
        Me.lblCopyright.Size = New System.Drawing.Size(234, 16)
        Me.lblCopyright.Text = "Copyright © 2007 DalreNia LLC.  "
        '
        'Label1
        '
        Me.Label1.ForeColor = System.Drawing.Color.Red
        Me.Label1.Location = New System.Drawing.Point(3, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(233, 34)
        Me.Label1.Text = "THIS VERSION IS FOR EVALUATION PURPOSES ONLY :"
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.White
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(0, 3)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(233, 45)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        '
        'lnkEmailSupport
        '
        Me.lnkEmailSupport.Location = New System.Drawing.Point(0, 137)
        Me.lnkEmailSupport.Name = "lnkEmailSupport"
        Me.lnkEmailSupport.Size = New System.Drawing.Size(233, 16)
        Me.lnkEmailSupport.TabIndex = 22
        Me.lnkEmailSupport.Text = "support@DalreNia.com"
        '
        'lblProduct
        '
        Me.lblProduct.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblProduct.Location = New System.Drawing.Point(0, 51)
        Me.lblProduct.Name = "lblProduct"
        Me.lblProduct.Size = New System.Drawing.Size(50, 13)
        Me.lblProduct.Text = "Product:"
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.Label2.Location = New System.Drawing.Point(0, 119)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(89, 13)
        Me.Label2.Text = "Email Support:"
        '
        'lnkWebsite
        '
        Me.lnkWebsite.Location = New System.Drawing.Point(0, 93)
        Me.lnkWebsite.Name = "lnkWebsite"
        Me.lnkWebsite.Size = New System.Drawing.Size(233, 16)
        Me.lnkWebsite.TabIndex = 21
        Me.lnkWebsite.Text = "http://www.DalreNia.com"
        '
        'lblProductName
        '
        Me.lblProductName.Location = New System.Drawing.Point(59, 51)
        Me.lblProductName.Name = "lblProductName"
        Me.lblProductName.Size = New System.Drawing.Size(174, 16)
        Me.lblProductName.Text = "PocketPC Edition 2.0"
        '
        'lblWebsite
        '
        Me.lblWebsite.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblWebsite.Location = New System.Drawing.Point(0, 74)
        Me.lblWebsite.Name = "lblWebsite"
        Me.lblWebsite.Size = New System.Drawing.Size(57, 13)
        Me.lblWebsite.Text = "Website:"
        '
        'NagScreen
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(240, 294)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.lnkEmailSupport)
        Me.Controls.Add(Me.lblProduct)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lnkWebsite)
        Me.Controls.Add(Me.lblProductName)
        Me.Controls.Add(Me.lblWebsite)
        Me.Controls.Add(Me.Panel2)
        Me.Name = "NagScreen"
        Me.Text = "NagScreen"
        Me.Panel2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents lblCopyright As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnBuyNow As System.Windows.Forms.Button
    Friend WithEvents btnUseEvaluationEdition As System.Windows.Forms.Button
    Friend WithEvents lblDaysLeft As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lnkEmailSupport As System.Windows.Forms.LinkLabel
    Friend WithEvents lblProduct As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lnkWebsite As System.Windows.Forms.LinkLabel
    Friend WithEvents lblProductName As System.Windows.Forms.Label
    Friend WithEvents lblWebsite As System.Windows.Forms.Label
End Class
