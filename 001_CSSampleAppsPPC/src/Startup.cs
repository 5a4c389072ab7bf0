/*
 * A launcher form whose link labels each open one sample form as a modal dialog, with an Exit
 * button that ends the application. The designer code wires each label's Click event to a handler.
 * Each handler creates a new form instance and blocks in ShowDialog until that form closes, so
 * only one sample runs at a time.
 */
using System;
using System.Windows.Forms;

namespace CSSampleAppsPPC
{
	public class Startup : System.Windows.Forms.Form
	{
		private System.ComponentModel.IContainer components;
		internal System.Windows.Forms.LinkLabel lnkStreetMap;
		internal System.Windows.Forms.PictureBox PictureBox1;
		private System.Windows.Forms.LinkLabel linkSelectInfo;
		private System.Windows.Forms.LinkLabel VehicleTruck1;
		private System.Windows.Forms.LinkLabel FireHydrantSpool;
		private System.Windows.Forms.LinkLabel VehicleTruck2;
		internal System.Windows.Forms.LinkLabel lnkImageApp;
		private System.Windows.Forms.Button btnExit;
		private System.Windows.Forms.Panel panel1;
		private System.Windows.Forms.Panel panel2;

		public Startup()
		{
			InitializeComponent();
		}

		private void lnkImageApp_Click(object sender, System.EventArgs e)
		{
			ImageLayerApp i = new ImageLayerApp();
			// ShowDialog returns only after the sample form closes, so the launcher cannot be used
			// while a sample is open.
			i.ShowDialog();
		}

		private void lnkStreetMap_Click(object sender, System.EventArgs e)
		{
			StreetMapApp i = new StreetMapApp();
			i.ShowDialog();
		} 		

		private void linkSelectInfo_Click(object sender, System.EventArgs e)
		{
			SelectInfo i = new SelectInfo();
			i.ShowDialog();
		}

		private void VehicleTruck1_Click(object sender, System.EventArgs e)
		{
			VehicleTruck1 i = new VehicleTruck1();
			i.ShowDialog();
		}

		private void FireHydrantSpool_Click(object sender, System.EventArgs e)
		{
			FireHydrantSpool i = new FireHydrantSpool();
			i.ShowDialog();
		}

		private void VehicleTruck2_Click(object sender, System.EventArgs e)
		{
			VechicleTruck2 i = new VechicleTruck2();
			i.ShowDialog();
		}

		private void btnExit_Click(object sender, System.EventArgs e)
		{
			// Forces a garbage collection, and then asks the application message loop to end.
			System.GC.Collect();
			Application.Exit();
		}

		protected override void Dispose(bool disposing)
		{
			// The components container is disposed only on an explicit Dispose, and only when it
			// exists.
			if(disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose( disposing );
        }

		#region "Designer Code"
		/// <summary>
		/// A top panel holds the picture and a filling panel holds the launch links and Exit; both
		/// docked panels size the 240-wide client area.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Startup));
			this.lnkStreetMap = new System.Windows.Forms.LinkLabel();
			this.PictureBox1 = new System.Windows.Forms.PictureBox();
			this.linkSelectInfo = new System.Windows.Forms.LinkLabel();
			this.VehicleTruck1 = new System.Windows.Forms.LinkLabel();
			this.FireHydrantSpool = new System.Windows.Forms.LinkLabel();
			this.VehicleTruck2 = new System.Windows.Forms.LinkLabel();
			this.lnkImageApp = new System.Windows.Forms.LinkLabel();
			this.btnExit = new System.Windows.Forms.Button();
			this.panel1 = new System.Windows.Forms.Panel();
			this.panel2 = new System.Windows.Forms.Panel();
			this.panel1.SuspendLayout();
			this.panel2.SuspendLayout();
			this.SuspendLayout();
			// 
			// lnkStreetMap
			// 
			this.lnkStreetMap.BackColor = System.Drawing.Color.White;
			this.lnkStreetMap.Location = new System.Drawing.Point(122, 52);
			this.lnkStreetMap.Name = "lnkStreetMap";
			this.lnkStreetMap.Size = new System.Drawing.Size(85, 20);
			this.lnkStreetMap.TabIndex = 10;
			this.lnkStreetMap.Text = "Street Map";
			this.lnkStreetMap.Click += new System.EventHandler(this.lnkStreetMap_Click);
			// 
			// PictureBox1
			// 
			this.PictureBox1.BackColor = System.Drawing.Color.White;
			this.PictureBox1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.PictureBox1.Image = ((System.Drawing.Image)(resources.GetObject("PictureBox1.Image")));
			this.PictureBox1.Location = new System.Drawing.Point(0, 0);
			this.PictureBox1.Name = "PictureBox1";
			this.PictureBox1.Size = new System.Drawing.Size(240, 74);
			this.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
			// 
			// linkSelectInfo
			// 
			this.linkSelectInfo.Location = new System.Drawing.Point(122, 19);
			this.linkSelectInfo.Name = "linkSelectInfo";
			this.linkSelectInfo.Size = new System.Drawing.Size(85, 20);
			this.linkSelectInfo.TabIndex = 19;
			this.linkSelectInfo.Text = "SelectInfo";
			this.linkSelectInfo.Click += new System.EventHandler(this.linkSelectInfo_Click);
			// 
			// VehicleTruck1
			// 
			this.VehicleTruck1.Location = new System.Drawing.Point(29, 86);
			this.VehicleTruck1.Name = "VehicleTruck1";
			this.VehicleTruck1.Size = new System.Drawing.Size(94, 20);
			this.VehicleTruck1.TabIndex = 21;
			this.VehicleTruck1.Text = "VehicleTruck1";
			this.VehicleTruck1.Click += new System.EventHandler(this.VehicleTruck1_Click);
			// 
			// FireHydrantSpool
			// 
			this.FireHydrantSpool.Location = new System.Drawing.Point(29, 52);
			this.FireHydrantSpool.Name = "FireHydrantSpool";
			this.FireHydrantSpool.Size = new System.Drawing.Size(94, 20);
			this.FireHydrantSpool.TabIndex = 21;
			this.FireHydrantSpool.Text = "FireHydrant";
			this.FireHydrantSpool.Click += new System.EventHandler(this.FireHydrantSpool_Click);
			// 
			// VehicleTruck2
			// 
			this.VehicleTruck2.Location = new System.Drawing.Point(122, 86);
			this.VehicleTruck2.Name = "VehicleTruck2";
			this.VehicleTruck2.Size = new System.Drawing.Size(85, 20);
			this.VehicleTruck2.TabIndex = 23;
			this.VehicleTruck2.Text = "VehicleTruck2";
			this.VehicleTruck2.Click += new System.EventHandler(this.VehicleTruck2_Click);
			// 
			// lnkImageApp
			// 
			this.lnkImageApp.Location = new System.Drawing.Point(29, 19);
			this.lnkImageApp.Name = "lnkImageApp";
			this.lnkImageApp.Size = new System.Drawing.Size(94, 20);
			this.lnkImageApp.TabIndex = 17;
			this.lnkImageApp.Text = "Image App";
			this.lnkImageApp.Click += new System.EventHandler(this.lnkImageApp_Click);
			// 
			// btnExit
			// 
			this.btnExit.Location = new System.Drawing.Point(126, 109);
			this.btnExit.Name = "btnExit";
			this.btnExit.Size = new System.Drawing.Size(81, 20);
			this.btnExit.TabIndex = 27;
			this.btnExit.Text = "Exit";
			this.btnExit.Click += new System.EventHandler(this.btnExit_Click);
			// 
			// panel1
			// 
			this.panel1.Controls.Add(this.PictureBox1);
			this.panel1.Dock = System.Windows.Forms.DockStyle.Top;
			this.panel1.Location = new System.Drawing.Point(0, 0);
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(240, 74);
			// 
			// panel2
			// 
			this.panel2.Controls.Add(this.VehicleTruck2);
			this.panel2.Controls.Add(this.lnkStreetMap);
			this.panel2.Controls.Add(this.btnExit);
			this.panel2.Controls.Add(this.lnkImageApp);
			this.panel2.Controls.Add(this.linkSelectInfo);
			this.panel2.Controls.Add(this.FireHydrantSpool);
			this.panel2.Controls.Add(this.VehicleTruck1);
			this.panel2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.panel2.Location = new System.Drawing.Point(0, 74);
			this.panel2.Name = "panel2";
			this.panel2.Size = new System.Drawing.Size(240, 220);
			// 
			// Startup
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			this.AutoScroll = true;
			this.ClientSize = new System.Drawing.Size(240, 294);
			this.Controls.Add(this.panel2);
			this.Controls.Add(this.panel1);
			this.Name = "Startup";
			this.Text = "C#SampleApps";
			this.panel1.ResumeLayout(false);
			this.panel2.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion
	}
}
