/*
 * Shows a Pocket PC map of downtown Austin with polygon, street, major-street and highway layers,
 * and moves a truck marker along positions read from a colon-separated text file. The constructor
 * sets the starting box and opens the GPS reader. The Load handler adds the layers, sets the
 * extent and starts a 750 ms timer. On each tick, DrawTruck creates or looks up the "Truck" map
 * shape, GetTruckData reads the next usable line into a one-row table, and SetCoordinate moves,
 * rotates and recenters on the marker. mAreaOfInterest and mGPSData hold the state shared between
 * ticks and the toolbar handler.
 */
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using System.Data;
using System.Reflection;

using MapSuite;
using MapSuite.Geometry;
using MapSuite.PocketPCEdition;

using GalriLix;
using GalriLix.Drawing;

namespace CSSampleAppsPPC
{
	public class VechicleTruck2 : System.Windows.Forms.Form
	{
		#region t string
		const string TEXT_MODE_ZOOMIN								= "Zoom In";
		const string TEXT_MODE_ZOOMOUT								= "Zoom Out";
		const string TEXT_MODE_FULLEXTENT							= "Full Extent";
		const string TEXT_MODE_PAN									= "Pan";
		const string TEXT_MODE_PANLEFT								= "Pan Left";
		const string TEXT_MODE_PANRIGHT								= "Pan Right";
		const string TEXT_MODE_PANUP								= "Pan Up";
		const string TEXT_MODE_PANDOWN								= "Pan Down";
		#endregion

		#region const int 
		/// <summary>
		/// Passed to Pan by the four arrow buttons, while ZOOM_PERCENTAGE is passed to ZoomIn and
		/// ZoomOut.
		/// </summary>
		const int OFFSET_PERCENTAGE									= 20;
		const int ZOOM_PERCENTAGE									= 40;				
		const int GPS_LONGTITUDE_ID									= 0;
		const int GPS_LATTITUDE_ID									= 1;
		const int GPS_HEADING_ID									= 2;
		#endregion

		#region String Constant
		/// <summary>
		/// Relative to AppPath, which already ends in a slash.
		/// </summary>
		const string STR_POLY											= @"USA/Austin/austinpoly.shp";
		const string STR_MAJORSTREET									= @"USA/Austin/austinmajorstreets.shp";
		const string STR_STREET											= @"USA/Austin/austinstreets.shp";
		const string STR_HIGHWAY										= @"USA/Austin/austinhighway.shp";
		const string STR_BITMAP_TRUCK1									= @"images/Truck1.gif";
		const string STR_BITMAP_TRUCK2									= @"images/Truck2.gif";
		/// <summary>
		/// Read one line per tick by GetTruckData and reopened when it runs out, so the truck loops
		/// over the same track.
		/// </summary>
		const string STR_GPS											= @"images/GPS.txt";
		/// <summary>
		/// Key of the truck in map1.MapShapes; DrawTruck, AddTruck and SetCoordinate all look the
		/// shape up by this name.
		/// </summary>
		const string TRUCK												= "Truck";
		#endregion

		#region Private Member
		private System.ComponentModel.IContainer components;
		private MapSuite.PocketPCEdition.Map map1;
		private System.Windows.Forms.ToolBar toolBar1;
		private System.Windows.Forms.ToolBarButton ToolBarButtonZI;
		private System.Windows.Forms.ToolBarButton ToolBarButtonZO;
		private System.Windows.Forms.ToolBarButton ToolBarButtonFE;
		private System.Windows.Forms.ToolBarButton ToolBarButtonPan;		
		private System.Windows.Forms.ToolBarButton ToolBarButtonPanLeft;
		private System.Windows.Forms.ToolBarButton ToolBarButtonPanRight;
		private System.Windows.Forms.ToolBarButton ToolBarButtonPanUp;
		private System.Windows.Forms.ToolBarButton ToolBarButtonPanDown;
		internal System.Windows.Forms.ImageList imageList1;
		private System.Windows.Forms.Timer timer1;
				
		/// <summary>
		/// Starts as the box set in the constructor and is replaced on every tick that reads a
		/// non-zero position, by the extent recentered on the truck.
		/// </summary>
		private RectangleR mAreaOfInterest;
		/// <summary>
		/// Opened in the constructor and replaced by a new reader whenever GetTruckData finds it at
		/// end of file.
		/// </summary>
		private StreamReader mGPSData;		
		#endregion

		/// <summary>
		/// Releases the designer's components container before the base form cleanup.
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
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CSSampleAppsPPC.VechicleTruck2));
			this.map1 = new MapSuite.PocketPCEdition.Map();
			this.toolBar1 = new System.Windows.Forms.ToolBar();
			this.ToolBarButtonZI = new System.Windows.Forms.ToolBarButton();
			this.ToolBarButtonZO = new System.Windows.Forms.ToolBarButton();
			this.ToolBarButtonFE = new System.Windows.Forms.ToolBarButton();
			this.ToolBarButtonPan = new System.Windows.Forms.ToolBarButton();
			this.ToolBarButtonPanLeft = new System.Windows.Forms.ToolBarButton();
			this.ToolBarButtonPanRight = new System.Windows.Forms.ToolBarButton();
			this.ToolBarButtonPanUp = new System.Windows.Forms.ToolBarButton();
			this.ToolBarButtonPanDown = new System.Windows.Forms.ToolBarButton();
			this.imageList1 = new System.Windows.Forms.ImageList();
			this.timer1 = new System.Windows.Forms.Timer();
			this.SuspendLayout();
			// 
			// map1
			// 
			this.map1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.map1.Location = new System.Drawing.Point(0, 0);
			this.map1.Name = "map1";
			this.map1.Size = new System.Drawing.Size(240, 268);
			this.map1.TabIndex = 0;
			// 
			// toolBar1
			// 
			this.toolBar1.Buttons.Add(this.ToolBarButtonZI);
			this.toolBar1.Buttons.Add(this.ToolBarButtonZO);
			this.toolBar1.Buttons.Add(this.ToolBarButtonFE);
			this.toolBar1.Buttons.Add(this.ToolBarButtonPan);
			this.toolBar1.Buttons.Add(this.ToolBarButtonPanLeft);
			this.toolBar1.Buttons.Add(this.ToolBarButtonPanRight);
			this.toolBar1.Buttons.Add(this.ToolBarButtonPanUp);
			this.toolBar1.Buttons.Add(this.ToolBarButtonPanDown);
			this.toolBar1.ImageList = this.imageList1;
			this.toolBar1.Name = "toolBar1";
			this.toolBar1.ButtonClick += new System.Windows.Forms.ToolBarButtonClickEventHandler(this.toolBar1_ButtonClick);
			// 
			// ToolBarButtonZI
			// 
			this.ToolBarButtonZI.ImageIndex = 0;
			this.ToolBarButtonZI.ToolTipText = VechicleTruck2.TEXT_MODE_ZOOMIN;
			// 
			// ToolBarButtonZO
			// 
			this.ToolBarButtonZO.ImageIndex = 1;
			this.ToolBarButtonZO.ToolTipText = VechicleTruck2.TEXT_MODE_ZOOMOUT;
			// 
			// ToolBarButtonFE
			// 
			this.ToolBarButtonFE.ImageIndex = 2;
			this.ToolBarButtonFE.ToolTipText = VechicleTruck2.TEXT_MODE_FULLEXTENT;
			// 
			// ToolBarButtonPan
			// 
			this.ToolBarButtonPan.ImageIndex = 3;
			this.ToolBarButtonPan.ToolTipText = VechicleTruck2.TEXT_MODE_PAN;
			// 
			// ToolBarButtonPanLeft
			// 
			this.ToolBarButtonPanLeft.ImageIndex = 4;
			this.ToolBarButtonPanLeft.ToolTipText = VechicleTruck2.TEXT_MODE_PANLEFT;
			// 
			// ToolBarButtonPanRight
			// 
			this.ToolBarButtonPanRight.ImageIndex = 5;
			this.ToolBarButtonPanRight.ToolTipText = VechicleTruck2.TEXT_MODE_PANRIGHT;
			// 
			// ToolBarButtonPanUp
			// 
			this.ToolBarButtonPanUp.ImageIndex = 6;
			this.ToolBarButtonPanUp.ToolTipText = VechicleTruck2.TEXT_MODE_PANUP;
			// 
			// ToolBarButtonPanDown
			// 
			this.ToolBarButtonPanDown.ImageIndex = 7;
			this.ToolBarButtonPanDown.ToolTipText = VechicleTruck2.TEXT_MODE_PANDOWN;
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
			// 
			// timer1
			// 
			this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
			// 
			// VechicleTruck2
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			this.AutoScroll = true;
			this.ClientSize = new System.Drawing.Size(240, 268);
			this.Controls.Add(this.toolBar1);
			this.Controls.Add(this.map1);
			this.Name = "VechicleTruck2";
			this.Text = "VechicleTruck2";
			this.Load += new System.EventHandler(this.VechicleTruck2_Load);
			this.ResumeLayout(false);

		}
		#endregion

		#region Constructor
		public VechicleTruck2()
		{
			InitializeComponent();		

			// The starting box spans 0.006 degrees of longitude (-97.7463 to -97.7403) and 0.0051
			// degrees of latitude (30.2784 to 30.2733).
			PointR upperLeft = new PointR(-97.7463, 30.2784);
			PointR lowerRight = new PointR(-97.7403, 30.2733);

			mAreaOfInterest = new RectangleR(upperLeft, lowerRight);	
			// The reader must exist before Load starts the timer, since every tick reads from it.
			mGPSData = new System.IO.StreamReader(AppPath + STR_GPS);
		}
		#endregion

		#region Public Function		

		private void VechicleTruck2_Load(object sender, EventArgs e)
		{
			Cursor.Current = Cursors.WaitCursor;
			map1.MapUnit = MapSuite.Geometry.MapLengthUnits.DecimalDegrees;
			map1.CanvasColor = System.Drawing.Color.LightGoldenrodYellow;
			// Layers are added before the extent is set and the timer is started, so the truck is
			// first drawn over a map that already has its layers.
			LoadLayers();					
			map1.ProgressiveDrawingEnabled = false;
			
			map1.CurrentExtent = mAreaOfInterest;
 
			// Each tick, 750 ms apart, advances the truck by one line of the GPS file.
			timer1.Interval = 750;
			timer1.Enabled = true;
			Cursor.Current = Cursors.Default;
		}
		#endregion

		#region Property
		public string AppPath
		{
			get
			{
				// CodeBase is the assembly's file URI, so this gives its folder plus "/SampleData/".
				string appPath = System.IO.Path.GetDirectoryName(new System.Uri(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath); 
				appPath += "/SampleData/";
				return appPath;
			}
		}
		#endregion

		#region Event Handlers
		
		/// <summary>
		/// DrawTruck updates the truck's symbol and position first; RefreshDynamic then asks the
		/// map to redraw with them.
		/// </summary>
		private void timer1_Tick(object sender, EventArgs e)
		{
			DrawTruck();
			map1.RefreshDynamic();
		}
		
		/// <summary>
		/// On the first tick the Truck shape is missing, so AddTruck builds it around the fresh
		/// symbol and shape; on later ticks they are read back from the existing shape, and in both
		/// cases SetCoordinate then updates them.
		/// </summary>
		private void DrawTruck()
		{
			PointSymbol truckSymbol = new PointSymbol(PointStyleEnum.BitMap);
			PointShape truckShp = new PointShape();
 
			if (map1.MapShapes[TRUCK] == null)
			{
				AddTruck(truckSymbol, truckShp);
			}
			else
			{
				// The zero indexes rely on AddTruck adding exactly one threshold, holding one
				// symbol renderer with one symbol; changing that layout breaks this lookup.
				Threshold threshold = map1.MapShapes[TRUCK].Thresholds[0];
				SymbolRenderer symbolRender = threshold.SymbolRenderers[0] as SymbolRenderer;
				truckSymbol = symbolRender.Symbols[0] as PointSymbol;
				truckShp = (map1.MapShapes[TRUCK].BaseShape as PointShape);
			}
			
			SetCoordinate(truckSymbol, truckShp);
		}
		#endregion

		#region Private Function

		private void AddTruck(PointSymbol truckSymbol, PointShape truckShp)
		{
			// Initial Truck Shape object
			PointMapShape truck = new PointMapShape();
			truck.BaseShape = truckShp;			
			truck.ThresholdUnit = ThresholdUnits.DecimalDegrees;
			
			// Initial default Threshold
			Threshold threshold = new Threshold();
			// The shape's threshold runs from 0 to 100, in the decimal degrees set as its unit
			// above.
			threshold.UpperExtent = 100;
			threshold.LowerExtent = 0;
				
			// Add Label Render
			FontX font = new FontX("Arial", 8, FontStyle.Bold);
			SolidBrushX brush =  new SolidBrushX(Color.Black);
			TextSymbol text = new TextSymbol(font, brush);
			text.HasMask = true;
			text.Mask.Pen = new PenX(Color.Black, 2);

			text.XOffset = -34;
			text.YOffset = -30;
			LabelRenderer label = new LabelRenderer();			
			// The bracketed names match the NAME and SPEED columns that GetTruckData builds;
			// SetCoordinate attaches that table to the shape each tick, so the label can show
			// "Truck 1" and "Speed: 45mh".
			label.TextFieldName = "[NAME]\nSpeed: [SPEED]";
			label.Symbols.Add(text);
			threshold.LabelRenderers.Add(label);
			
			SymbolRenderer render = new SymbolRenderer(truckSymbol);
			threshold.SymbolRenderers.Add(render);

			truck.Thresholds.Add(threshold);
			// Added under TRUCK, which is how DrawTruck tells on later ticks that the shape
			// already exists.
			map1.MapShapes.Add(TRUCK, truck);
		}
		
		/// <summary>
		/// Attaches a fresh one-row table to the shape. When both coordinates are non-zero, it
		/// picks the bitmap by heading, moves the point and recenters the map on it.
		/// </summary>
		private void SetCoordinate(PointSymbol pointSymbol, PointShape pointShp)
		{
			DataTable truckData = GetTruckData();	
			DataRow drCurRow = truckData.Rows[0];			
						
			map1.MapShapes[TRUCK].DataTable = truckData;
			double latitude = Convert.ToDouble((drCurRow)["LAT"], System.Globalization.CultureInfo.InvariantCulture);
			double longtitude = Convert.ToDouble((drCurRow)["LONG"], System.Globalization.CultureInfo.InvariantCulture);

			// Convert.ToBoolean on a double is false only for zero, so a position with zero
			// latitude or longitude leaves the truck and the extent unchanged for this tick.
			bool bExist = (Convert.ToBoolean(latitude) && Convert.ToBoolean(longtitude));
			
			if (bExist)
			{
				float heading = Convert.ToSingle((drCurRow)["HEADING"], System.Globalization.CultureInfo.InvariantCulture);
				// Headings 0 through 180 use Truck1 rotated by heading minus 90, and other
				// headings use Truck2 rotated by heading plus 90; for example, heading 90 gives
				// Truck1 at 0 degrees and heading 270 gives Truck2 at 360.
				if (heading >= 0 && heading <= 180)
				{
					pointSymbol.BitMap = new GalriLix.Drawing.BitmapX(AppPath + STR_BITMAP_TRUCK1);
					pointSymbol.Rotation = heading - 90;
				}
				else
				{
					pointSymbol.BitMap = new GalriLix.Drawing.BitmapX(AppPath + STR_BITMAP_TRUCK2);
					pointSymbol.Rotation = heading + 90;
				}

				// X is longitude and Y is latitude, matching the PointR built below.
				pointShp.X = longtitude;
				pointShp.Y = latitude;
				
				// Center Truck and Refresh Map
				PointR ptr = new PointR(longtitude, latitude);
				// The recentered extent is also stored in mAreaOfInterest, so the Full Extent
				// button returns to the latest truck-centered view rather than the constructor's
				// box.
				mAreaOfInterest = map1.CurrentExtent.CenterAt(ptr);							
				map1.CurrentExtent = mAreaOfInterest;
			}			
		}

		/// <summary>
		/// Builds a table with untyped columns LAT, LONG, SPEED, HEADING and NAME and fills one row
		/// from the next usable GPS line; speed and name are fixed values.
		/// </summary>
		private DataTable GetTruckData()
		{
			DataTable truck			= new DataTable();						
			truck.Columns.Add("LAT");
			truck.Columns.Add("LONG");
			truck.Columns.Add("SPEED");				
			truck.Columns.Add("HEADING");
			truck.Columns.Add("NAME");

			string	strLat			= "";
			string	strLong			= "";
			string  strHeading		= "";

			string speed			= "45mh";
			string name				= "Truck 1";
			
			// Peek returns -1 at end of stream, so a reader left at the end by the previous tick
			// is replaced to restart the file.
			if (mGPSData.Peek() == -1)
			{
				mGPSData = new System.IO.StreamReader(AppPath + STR_GPS);	
			}

			string gpsLine;
			string[] fields = null;
			string seps = ":";
			bool reopened = false;
			
			gpsLine = mGPSData.ReadLine();

			// Lines that are just "/" or hold fewer than three colon-separated fields are skipped.
			// If no data line is left, the file is reopened once; if it holds no data line at all,
			// the fields stay empty strings.
			while (gpsLine != null)
			{
				// Each data line is split on ':' into longitude, latitude and heading, in that
				// order.
				fields = gpsLine.Split(seps.ToCharArray()[0]);
				if (gpsLine != "/" && fields.Length > 2)
				{
					strLat = fields[1];
					strLong = fields[0];	
					strHeading = fields[2];
					break;									
				}
				else
				{
					gpsLine = mGPSData.ReadLine();
					if (gpsLine == null && !reopened)
					{
						mGPSData = new System.IO.StreamReader(AppPath + STR_GPS);
						reopened = true;
						gpsLine = mGPSData.ReadLine();
					}
				}
			}
			
			// The order follows the columns added above: LAT, LONG, SPEED, HEADING, NAME.
			object[] item = {strLat ,strLong, speed, strHeading, name};
								
			truck.Rows.Add(item);					
			
			return truck;				
		}
		#endregion

		#region Load Layer
		
		/// <summary>
		/// Layers are added in this order, so the Layers collection holds polygons first and
		/// highways last.
		/// </summary>
		private void LoadLayers()
		{
			LoadPoly();
			LoadStreet();
			LoadMajorStreet();			
			LoadHighWay();			
		}
		
		private void LoadHighWay()
		{				
			Layer hwyShape = new Layer(AppPath + STR_HIGHWAY, true);
			hwyShape.ThresholdUnit = ThresholdUnits.DecimalDegrees;
			// A single threshold from 15 down to 0 covers every range that the other road layers
			// use.
			Threshold hwyThreshold = new Threshold(15, 0);
			
			// Each road layer pairs a black pen one unit wider with a colored pen, here widths 7
			// and 6.
			hwyThreshold.SymbolRenderers.Add(GetSymbolRender(Color.Black, 7));
			hwyThreshold.SymbolRenderers.Add(GetSymbolRender(Color.DarkRed, 6));			
			hwyThreshold.LabelRenderers.Add(GetLabelRenderer("name", 10));          	
			hwyShape.Thresholds.Add(hwyThreshold);
			map1.Layers.Add(hwyShape);			
		}
		
		private void LoadPoly()
		{
			Layer PolyShape = new Layer(AppPath + STR_POLY, true);
			PolyShape.ThresholdUnit = ThresholdUnits.DecimalDegrees;
			Threshold thrshPolyPoly = new Threshold(15, 0);				
			
			Color seashellcolor = Color.Silver;
			SolidBrushX fillSeaShell = new SolidBrushX(seashellcolor);
			AreaSymbol triSeaShell = new AreaSymbol(fillSeaShell);
			
			SymbolRenderer seaShellRender = new SymbolRenderer(triSeaShell);
			
			// Labels come from the LANDNAME field with no vertical offset.
			thrshPolyPoly.LabelRenderers.Add(GetLabelRenderer("LANDNAME", 0));

			thrshPolyPoly.SymbolRenderers.Add(seaShellRender);
			PolyShape.Thresholds.Add(thrshPolyPoly);
			map1.Layers.Add(PolyShape);
		}
		
		private void LoadMajorStreet()
		{
			Layer majorStreetShape = new Layer(AppPath + STR_MAJORSTREET, true);
			majorStreetShape.ThresholdUnit = ThresholdUnits.DecimalDegrees;
			// From 15 to 0.5 major streets draw without labels; from 0.5 to 0.25 they draw wider,
			// at 8 and 7 instead of 4 and 3, with Hwyname labels.
			Threshold thrshmjrstrMajorStreet = new Threshold(15, 0.5);
			thrshmjrstrMajorStreet.SymbolRenderers.Add(GetSymbolRender(Color.Black, 4));
			thrshmjrstrMajorStreet.SymbolRenderers.Add(GetSymbolRender(Color.FromArgb(196,98,0), 3));
				
			Threshold thrshmjrstrLblMajorStreet = new Threshold(0.5, 0.25);
			thrshmjrstrLblMajorStreet.LabelRenderers.Add(GetLabelRenderer("Hwyname", 9));
			thrshmjrstrLblMajorStreet.SymbolRenderers.Add(GetSymbolRender(Color.Black, 8));			
			thrshmjrstrLblMajorStreet.SymbolRenderers.Add(GetSymbolRender(Color.FromArgb(196,98,0), 7));
		        
			majorStreetShape.Thresholds.Add(thrshmjrstrMajorStreet);
			majorStreetShape.Thresholds.Add(thrshmjrstrLblMajorStreet);
			map1.Layers.Add(majorStreetShape);
			map1.Refresh();
		}
		
		private void LoadStreet()
		{
			Layer streetsShape = new Layer(AppPath + STR_STREET, true);
			streetsShape.ThresholdUnit = ThresholdUnits.DecimalDegrees;

			// Add the first threshold (0.5..0.25 range)
			Threshold threshStreets = new Threshold(0.5, 0.25);
			threshStreets.SymbolRenderers.Add(GetSymbolRender(Color.Black, 4));
			threshStreets.SymbolRenderers.Add(GetSymbolRender(Color.FromArgb(216,171,33), 3));

			// Add the second threshold (0.25..0 range)
			Threshold threshStreetsVisible = new Threshold(0.25, 0);
			threshStreetsVisible.SymbolRenderers.Add(GetSymbolRender(Color.Black, 4));
			threshStreetsVisible.SymbolRenderers.Add(GetSymbolRender(Color.FromArgb (216, 171, 33), 3));
			// Street names are labeled only in the lower range, while both ranges draw the same 4
			// and 3 lines.
			threshStreetsVisible.LabelRenderers.Add(GetLabelRenderer("name", 10));
			
			streetsShape.Thresholds.Add(threshStreets);
			streetsShape.Thresholds.Add(threshStreetsVisible);			
			map1.Layers.Add(streetsShape);
			map1.Refresh();			
		}
		#endregion

		#region Get General Method

		/// <summary>
		/// Builds a line symbol renderer from a pen of the given color and width with round start
		/// and end caps.
		/// </summary>
		private SymbolRenderer GetSymbolRender(Color color, float width)
		{
			PenX pen = new PenX(color, width);
			pen.StartCap = LineCapX.Round;
			pen.EndCap = LineCapX.Round;
			LineSymbol line = new LineSymbol(pen);
			SymbolRenderer linerender = new SymbolRenderer(line);
			return linerender;
		}

		/// <summary>
		/// Builds a bold 8-point black Arial label renderer for the given field, shifted vertically
		/// by yOffset.
		/// </summary>
		private LabelRenderer GetLabelRenderer(string fieldName, int yOffset)
		{
			FontX destFont = new FontX("Arial", 8 , FontStyle.Bold);
			SolidBrushX destFontBrush = new SolidBrushX(Color.Black);
			TextSymbol destFontSymbol = new TextSymbol (destFont, destFontBrush);
			destFontSymbol.YOffset = yOffset;
			LabelRenderer destLabelRender = new LabelRenderer(fieldName, destFontSymbol);
			return destLabelRender;
		}
		#endregion

		#region Toolbar Setup

		private void toolBar1_ButtonClick(object sender, System.Windows.Forms.ToolBarButtonClickEventArgs e)
		{
			// Evaluate which Pan mode should be turned on.
			foreach(ToolBarButton btn in toolBar1.Buttons) 
			{
				// Every button is released first, so only Pan, when chosen, stays shown as pushed.
				btn.Pushed = false;
			}

			// Dispatch is on ToolTipText, so the tooltip constants also act as command keys, and
			// changing a tooltip string changes which case runs.
			switch (e.Button.ToolTipText) 
			{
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
					map1.CurrentExtent = mAreaOfInterest;
					Cursor.Current = Cursors.Default;
					break; 																						
				case TEXT_MODE_PAN:
					// Index 3 is the Pan button, given the order in which InitializeComponent adds
					// the buttons.
					toolBar1.Buttons[3].Pushed = true;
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
			}
		}
		
		#endregion
	}
}
