/*
 * A Pocket PC form that draws the Texas county shapefile on a map, moves the view from a toolbar,
 * and lists details of the features the map reports as selected. The constructor sets the full
 * extent in mFullExtent, and Load applies it after the layer is added. The map's SelectFeatures
 * event stores the features in mFeatureInfos and passes them to UpdateInfoForm, which writes four
 * rows per feature into listBox1 and outlines each shape in red. Choosing a row in listBox1 maps
 * it back to its feature and fills listBox2 with that feature's column values.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;
using GalriLix.Drawing;
using MapSuite.Geometry;
using MapSuite;   
using MapSuite.PocketPCEdition;
namespace CSSampleAppsPPC
{
	public class SelectInfo : System.Windows.Forms.Form
	{
        #region static strings
        /// <summary>
        /// Relative path under the folder AppPath returns; it is appended as is, so it must not
        /// start with a slash.
        /// </summary>
        private const string STR_POLY = @"USA/Texas/texascounties.shp";

        /// <summary>
        /// These texts are both button tooltips and the case labels in ToolBar1_ButtonClick, so a
        /// button's action follows its tooltip and every text must stay distinct.
        /// </summary>
        private const string TEXT_MODE_ZOOMIN = "Zoom In";
        private const string TEXT_MODE_ZOOMOUT = "Zoom Out";
        private const string TEXT_MODE_FULLEXTENT = "Full Extent";
        private const string TEXT_MODE_PAN = "Pan";
        private const string TEXT_MODE_PANLEFT = "Pan Left";
        private const string TEXT_MODE_PANRIGHT = "Pan Right";
        private const string TEXT_MODE_PANUP = "Pan Up";
        private const string TEXT_MODE_PANDOWN = "Pan Down";
        private const string TEXT_MODE_INFO = "Information";

        // Define the delta for zoom in/out and pan
        private const int OFFSET_PERCENTAGE = 20;
        /// <summary>
        /// ZOOM_PERCENTAGE goes to ZoomIn and ZoomOut, OFFSET_PERCENTAGE to each Pan call.
        /// </summary>
        private const int ZOOM_PERCENTAGE = 40;
        #endregion

		private System.ComponentModel.IContainer components;
		private MapSuite.PocketPCEdition.Map map1;
		private System.Windows.Forms.Panel panel1;
		private System.Windows.Forms.ListBox listBox1;
		private System.Windows.Forms.ListBox listBox2;
		internal System.Windows.Forms.ImageList imageList1;
		private System.Windows.Forms.ToolBar ToolBar1;
		/// <summary>
		/// The order in which these buttons are added to ToolBar1 fixes their indexes, and
		/// ToolBar1_ButtonClick relies on Pan being index 3 and Info index 8.
		/// </summary>
		internal System.Windows.Forms.ToolBarButton ToolBarButtonZI;
		internal System.Windows.Forms.ToolBarButton ToolBarButtonZO;
		internal System.Windows.Forms.ToolBarButton ToolBarButtonFE;
		internal System.Windows.Forms.ToolBarButton ToolBarButtonPan;
		internal System.Windows.Forms.ToolBarButton ToolBarButtonPanLeft;
		internal System.Windows.Forms.ToolBarButton ToolBarButtonPanRight;
		internal System.Windows.Forms.ToolBarButton ToolBarButtonPanUp;
		internal System.Windows.Forms.ToolBarButton ToolBarButtonPanDown;
		private System.Windows.Forms.ToolBarButton ToolBarButtonInfo;
		private System.Windows.Forms.Panel panel2;
		// list of the FeatureInfoDetail
		private FeatureInfo[] mFeatureInfos;
		// full extent of the texas layer
		private RectangleR mFullExtent;
		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SelectInfo));
			this.map1 = new MapSuite.PocketPCEdition.Map();
			this.panel1 = new System.Windows.Forms.Panel();
			this.listBox2 = new System.Windows.Forms.ListBox();
			this.listBox1 = new System.Windows.Forms.ListBox();
			this.imageList1 = new System.Windows.Forms.ImageList();
			this.ToolBar1 = new System.Windows.Forms.ToolBar();
			this.ToolBarButtonZI = new System.Windows.Forms.ToolBarButton();
			this.ToolBarButtonZO = new System.Windows.Forms.ToolBarButton();
			this.ToolBarButtonFE = new System.Windows.Forms.ToolBarButton();
			this.ToolBarButtonPan = new System.Windows.Forms.ToolBarButton();
			this.ToolBarButtonPanLeft = new System.Windows.Forms.ToolBarButton();
			this.ToolBarButtonPanRight = new System.Windows.Forms.ToolBarButton();
			this.ToolBarButtonPanUp = new System.Windows.Forms.ToolBarButton();
			this.ToolBarButtonPanDown = new System.Windows.Forms.ToolBarButton();
			this.ToolBarButtonInfo = new System.Windows.Forms.ToolBarButton();
			this.panel2 = new System.Windows.Forms.Panel();
			this.panel1.SuspendLayout();
			this.panel2.SuspendLayout();
			this.SuspendLayout();
			// 
			// map1
			// 
			this.map1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.map1.Location = new System.Drawing.Point(0, 0);
			this.map1.Name = "map1";
			this.map1.Size = new System.Drawing.Size(240, 186);
			this.map1.TabIndex = 0;
			this.map1.SelectFeatures += new MapSuite.PocketPCEdition.Map.SelectFeaturesEventHandler(this.map1_SelectFeatures);
			// 
			// panel1
			// 
			this.panel1.Controls.Add(this.listBox2);
			this.panel1.Controls.Add(this.listBox1);
			this.panel1.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.panel1.Location = new System.Drawing.Point(0, 186);
			this.panel1.Name = "panel1";
			this.panel1.Size = new System.Drawing.Size(240, 82);
			// 
			// listBox2
			// 
			this.listBox2.Location = new System.Drawing.Point(115, 4);
			this.listBox2.Name = "listBox2";
			this.listBox2.Size = new System.Drawing.Size(122, 72);
			this.listBox2.TabIndex = 1;
			// 
			// listBox1
			// 
			this.listBox1.Location = new System.Drawing.Point(3, 5);
			this.listBox1.Name = "listBox1";
			this.listBox1.Size = new System.Drawing.Size(106, 72);
			this.listBox1.TabIndex = 0;
			this.listBox1.SelectedIndexChanged += new System.EventHandler(this.listBox1_SelectedIndexChanged);
			// 
			// imageList1
			// 
			this.imageList1.Images.Clear();
			this.imageList1.Images.Add(((System.Drawing.Image)(resources.GetObject("resource"))));
			this.imageList1.Images.Add(((System.Drawing.Image)(resources.GetObject("resource1"))));
			this.imageList1.Images.Add(((System.Drawing.Image)(resources.GetObject("resource2"))));
			this.imageList1.Images.Add(((System.Drawing.Image)(resources.GetObject("resource3"))));
			this.imageList1.Images.Add(((System.Drawing.Image)(resources.GetObject("resource4"))));
			this.imageList1.Images.Add(((System.Drawing.Image)(resources.GetObject("resource5"))));
			this.imageList1.Images.Add(((System.Drawing.Image)(resources.GetObject("resource6"))));
			this.imageList1.Images.Add(((System.Drawing.Image)(resources.GetObject("resource7"))));
			this.imageList1.Images.Add(((System.Drawing.Image)(resources.GetObject("resource8"))));
			// 
			// ToolBar1
			// 
			this.ToolBar1.Buttons.Add(this.ToolBarButtonZI);
			this.ToolBar1.Buttons.Add(this.ToolBarButtonZO);
			this.ToolBar1.Buttons.Add(this.ToolBarButtonFE);
			this.ToolBar1.Buttons.Add(this.ToolBarButtonPan);
			this.ToolBar1.Buttons.Add(this.ToolBarButtonPanLeft);
			this.ToolBar1.Buttons.Add(this.ToolBarButtonPanRight);
			this.ToolBar1.Buttons.Add(this.ToolBarButtonPanUp);
			this.ToolBar1.Buttons.Add(this.ToolBarButtonPanDown);
			this.ToolBar1.Buttons.Add(this.ToolBarButtonInfo);
			this.ToolBar1.ImageList = this.imageList1;
			this.ToolBar1.Name = "ToolBar1";
			this.ToolBar1.ButtonClick += new System.Windows.Forms.ToolBarButtonClickEventHandler(this.ToolBar1_ButtonClick);
			// 
			// ToolBarButtonZI
			// 
			this.ToolBarButtonZI.ImageIndex = 0;
			this.ToolBarButtonZI.ToolTipText = TEXT_MODE_ZOOMIN;
			// 
			// ToolBarButtonZO
			// 
			this.ToolBarButtonZO.ImageIndex = 1;
			this.ToolBarButtonZO.ToolTipText = TEXT_MODE_ZOOMOUT;
			// 
			// ToolBarButtonFE
			// 
			this.ToolBarButtonFE.ImageIndex = 2;
			this.ToolBarButtonFE.ToolTipText = TEXT_MODE_FULLEXTENT;
			// 
			// ToolBarButtonPan
			// 
			this.ToolBarButtonPan.ImageIndex = 3;
			this.ToolBarButtonPan.ToolTipText = TEXT_MODE_PAN;
			// 
			// ToolBarButtonPanLeft
			// 
			this.ToolBarButtonPanLeft.ImageIndex = 4;
			this.ToolBarButtonPanLeft.ToolTipText = TEXT_MODE_PANLEFT;
			// 
			// ToolBarButtonPanRight
			// 
			this.ToolBarButtonPanRight.ImageIndex = 5;
			this.ToolBarButtonPanRight.ToolTipText = TEXT_MODE_PANRIGHT;
			// 
			// ToolBarButtonPanUp
			// 
			this.ToolBarButtonPanUp.ImageIndex = 6;
			this.ToolBarButtonPanUp.ToolTipText = TEXT_MODE_PANUP;
			// 
			// ToolBarButtonPanDown
			// 
			this.ToolBarButtonPanDown.ImageIndex = 7;
			this.ToolBarButtonPanDown.ToolTipText = TEXT_MODE_PANDOWN;
			// 
			// ToolBarButtonInfo
			// 
			this.ToolBarButtonInfo.ImageIndex = 8;
			this.ToolBarButtonInfo.ToolTipText = TEXT_MODE_INFO;
			// 
			// panel2
			// 
			this.panel2.Controls.Add(this.map1);
			this.panel2.Dock = System.Windows.Forms.DockStyle.Fill;
			this.panel2.Location = new System.Drawing.Point(0, 0);
			this.panel2.Name = "panel2";
			this.panel2.Size = new System.Drawing.Size(240, 186);
			// 
			// SelectInfo
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			this.AutoScroll = true;
			this.ClientSize = new System.Drawing.Size(240, 268);
			this.Controls.Add(this.panel2);
			this.Controls.Add(this.ToolBar1);
			this.Controls.Add(this.panel1);
			this.Name = "SelectInfo";
			this.Text = "SelectInfo";
			this.Load += new System.EventHandler(this.SelectInfo_Load);
			this.panel1.ResumeLayout(false);
			this.panel2.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion

		/// <summary>
		/// InitializeComponent runs first so map1 exists before Load uses it; the extent is only
		/// stored here and applied in SelectInfo_Load.
		/// </summary>
		public SelectInfo()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
			// texas full extent
                double texas_xmin = -101.3085;
                double texas_ymax = 30.6432;
                double texas_xmax = -95.9229;
                double texas_ymin = 25.7410;
                // Corners are upper-left (xmin, ymax) and lower-right (xmax, ymin) in decimal
                // degrees, giving a box 5.3856 degrees wide and 4.9022 degrees high.
                mFullExtent = new RectangleR(new PointR(texas_xmin, texas_ymax), new PointR(texas_xmax, texas_ymin));
		}
        /// <summary>
        /// Loads the texas county shapefile. Then, it makes the map display the whole Texascounty layer by applying
        /// the full extent to the CurrentExtent property.
        /// </summary>
		private void SelectInfo_Load(object sender, System.EventArgs e)
		{
			Cursor.Current = Cursors.WaitCursor;
			// set maplengthunit decimal degrees, the unit of the county data
			map1.MapUnit = MapSuite.Geometry.MapLengthUnits.DecimalDegrees;
			// add the county layer as background
			LoadTexasLayer();
			// The extent is set after the layer is added, and Refresh then draws the counties at
			// that extent.
			map1.CurrentExtent = mFullExtent;
			map1.Refresh();
			Cursor.Current=Cursors.Default;
		}
		/// <summary>
		/// Each read rebuilds the path: the executing assembly's CodeBase becomes a local path
		/// through Uri, its directory is taken, and "/SampleData/" is appended.
		/// </summary>
		public string AppPath {
			get 
			{
				// Gets application path.
				string strPath = System.IO.Path.GetDirectoryName(new System.Uri(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath);
				// The trailing slash lets STR_POLY be appended with no separator.
				strPath += "/SampleData/";
				return strPath;
			}
		}
		private void LoadTexasLayer() {
			// create the TexasLayer which is a background
			string fileName = AppPath + STR_POLY;
			MapSuite.Layer shapeLayer = new MapSuite.Layer(fileName,true);
			// Scale units make the Threshold bounds below read as map scale values.
			shapeLayer.ThresholdUnit=MapSuite.Geometry.ThresholdUnits.Scale;
            // The threshold spans 0 to Double.MaxValue in scale units, so the county symbol
            // applies at every zoom level.
            MapSuite.Threshold regularThreshold = new Threshold(System.Double.MaxValue, 0);
            // Each county is drawn with a gray outline and a fill of RGB 224, 201, 208.
            GalriLix.Drawing.PenX grayPen = new GalriLix.Drawing.PenX(System.Drawing.Color.Gray);
            System.Drawing.Color bcolor = System.Drawing.Color.FromArgb(224,201,208);
            GalriLix.Drawing.SolidBrushX redBrush = new GalriLix.Drawing.SolidBrushX(bcolor);
            MapSuite.AreaSymbol areaSymbol1 = new MapSuite.AreaSymbol(grayPen, redBrush);
            MapSuite.SymbolRenderer symbolRenderer1 = new SymbolRenderer(areaSymbol1);
            // The renderer reaches the layer only through the threshold, so both Add calls are
            // needed for the counties to get a symbol.
            regularThreshold.SymbolRenderers.Add(symbolRenderer1);
            shapeLayer.Thresholds.Add(regularThreshold);
			// add the layer to the map
			map1.Layers.Add(shapeLayer);
		}

		/// <summary>
		/// A null array leaves the earlier mFeatureInfos in place, but UpdateInfoForm still clears
		/// both lists and the red shapes.
		/// </summary>
		private void map1_SelectFeatures(FeatureInfo[] FeatureInfos)
		{
			Cursor.Current=Cursors.WaitCursor;
			if (FeatureInfos != null)
			{
				mFeatureInfos = new FeatureInfo[FeatureInfos.Length];
				// The field holds the same array the event passed, replacing the one just
				// allocated.
				mFeatureInfos = FeatureInfos;
			}
			// Called for null too, so an empty selection clears the display.
			UpdateInfoForm(FeatureInfos);
			Cursor.Current=Cursors.Default;
		}
		/// <summary>
		/// Cleare the map shapes and add feature.
		/// </summary>
		private void UpdateInfoForm(FeatureInfo[] FeatureInfos)
		{
			// Clearing first removes the previous selection's rows and red shapes; clearing
			// listBox1 also drops its selection to -1.
			listBox1.Items.Clear();
			listBox2.Items.Clear();
			// clear out the map shapes and then load the info details
			map1.MapShapes.Clear();
			if (FeatureInfos != null)
			{
				// Each feature adds exactly four rows (label, ShapeName, label, RecordNumber), the
				// stride listBox1_SelectedIndexChanged divides by; setting SelectedIndex to 0
				// afterward shows the first feature's data in listBox2.
				for (int i = 0; i < FeatureInfos.Length;i ++)
				{
					// A feature that throws, for example when its shape is not a BaseAreaShape and
					// the cast in AddAreaMapShp fails, shows a message and the loop continues with
					// the next one.
					try
					{
						string str;
						str = "Layer Name:";
						listBox1.Items.Add(str);
						str = FeatureInfos[i].Layer.ShapeName;
						listBox1.Items.Add(str);
						str = "Record Number:";
						listBox1.Items.Add(str);
						str = FeatureInfos[i].RecordNumber.ToString();
						listBox1.Items.Add(str);
						// add the selected area to the map
						AddAreaMapShp(FeatureInfos[i]);
					}
					catch(System.Exception ex)
					{
						MessageBox.Show(ex.Message);
					}
				}
				// set the selected index of the list box
				if (listBox1.Items.Count > 0)
					listBox1.SelectedIndex = 0;
			}
			// refresh the map
			map1.Refresh();
		}
		/// <summary>
		///  Add a new area map shape which color is red to the map.
		/// </summary>
		/// <param name="featureInfo"></param>
		private void AddAreaMapShp(FeatureInfo featureInfo)
		{
			// create a new area from the shape of the selected featureinfo
			BaseAreaShape area = (BaseAreaShape)featureInfo.Shape;
			// get the area symbol
			AreaSymbol symbol = GetAreaSymbol(Color.Red);
			// create the new area map shape with the area symbol
			AreaMapShape areaMapShape = new AreaMapShape(area,symbol);
			// add the area to the map
			map1.MapShapes.Add(areaMapShape);
		}

		/// <summary>
		/// Returns an area symbol with the specified color.
		/// </summary>
		private AreaSymbol GetAreaSymbol(System.Drawing.Color color)
		{
            // A new symbol is built per call: a black outline with a fill of the given color.
            PenX outlinePen1 = new PenX(System.Drawing.Color.Black);
            SolidBrushX fillBrush1 = new SolidBrushX(color);
            MapSuite.AreaSymbol areaSymbol1 = new AreaSymbol(outlinePen1, fillBrush1);
			return areaSymbol1;
		}
		/// <summary>
		/// This method is fired when the selected index of the listbox is changed and populates a new listbox
		/// with the current features column names and the record values.
		/// </summary>
		private void listBox1_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			// Cleared before the guard so listBox2 stays empty when there is nothing to show.
			listBox2.Items.Clear();
			// each feature takes four rows in the first list box
			int featureIndex = listBox1.SelectedIndex / 4;
			// SelectedIndex is -1 after the list is cleared; with two features (8 rows), row 6
			// gives 6 / 4 = 1, the second feature.
			if (listBox1.SelectedIndex < 0 || mFeatureInfos == null || featureIndex >= mFeatureInfos.Length)
				return;
			System.Data.DataTable table = mFeatureInfos[featureIndex].Data;
			for (int i = 0; i < table.Columns.Count;i++)
			{
				// Only the first row of the feature's Data table is read, one "column:value" line
				// per column.
				string str = string.Format("{0}:{1}", table.Columns[i].ColumnName,table.Rows[0][i].ToString());
				listBox2.Items.Add(str);
			}
		}

        private void ToolBar1_ButtonClick(object sender, ToolBarButtonClickEventArgs e)
        {
            // Every button is released first, so after a click only Pan or Info can stay pushed,
            // marking the current map mode.
            foreach (ToolBarButton button in ToolBar1.Buttons)
                button.Pushed = false;

            // check the mode and operate the map
            switch (e.Button.ToolTipText)
            {
                // Zoom and pan cases act once on the view and leave the map's mode unchanged.
                case TEXT_MODE_ZOOMIN:
                    Cursor.Current = Cursors.WaitCursor;
                    map1.ZoomIn(ZOOM_PERCENTAGE);
                    Cursor.Current = Cursors.Default;
                    break;
                case TEXT_MODE_ZOOMOUT:
                    Cursor.Current = Cursors.WaitCursor;
                    map1.ZoomOut(ZOOM_PERCENTAGE);
                    Cursor.Current = Cursors.Default;
                    break;
                case TEXT_MODE_FULLEXTENT:
                    Cursor.Current = Cursors.WaitCursor;
                    map1.CurrentExtent = mFullExtent;
                    Cursor.Current = Cursors.Default;
                    break;
                case TEXT_MODE_PAN:
                    // Index 3 is ToolBarButtonPan by the order the buttons were added.
                    ToolBar1.Buttons[3].Pushed = true;
                    map1.Mode = ModeType.Pan;
                    break;
                case TEXT_MODE_PANLEFT:
                    Cursor.Current = Cursors.WaitCursor;
                    map1.Pan(PanDirection.Left, OFFSET_PERCENTAGE);
                    Cursor.Current = Cursors.Default;
                    break;
                case TEXT_MODE_PANRIGHT:
                    Cursor.Current = Cursors.WaitCursor;
                    map1.Pan(PanDirection.Right, OFFSET_PERCENTAGE);
                    Cursor.Current = Cursors.Default;
                    break;
                case TEXT_MODE_PANUP:
                    Cursor.Current = Cursors.WaitCursor;
                    map1.Pan(PanDirection.Up, OFFSET_PERCENTAGE);
                    Cursor.Current = Cursors.Default;
                    break;
                case TEXT_MODE_PANDOWN:
                    Cursor.Current = Cursors.WaitCursor;
                    map1.Pan(PanDirection.Down, OFFSET_PERCENTAGE);
                    Cursor.Current = Cursors.Default;
                    break;
                case TEXT_MODE_INFO:
                    ((ToolBarButton)ToolBar1.Buttons[8]).Pushed = true;
                    // In this mode the map raises SelectFeatures, which map1_SelectFeatures
                    // handles.
                    map1.Mode = ModeType.SelectFeatures;
                    break;
            }


        }
	}
}
