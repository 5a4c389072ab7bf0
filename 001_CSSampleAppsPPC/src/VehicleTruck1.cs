/*
 * Shows a street map of a small area on a Pocket PC form and moves a truck icon across it, driven
 * by a text file of GPS fixes. The constructor fixes the area of interest and opens a reader on
 * the GPS file. The Load handler sets up the map, stacks the layers and starts a 750 ms timer.
 * Each tick reads the next usable line into a one-row DataTable, then updates the truck's bitmap,
 * rotation and position. The truck map shape is created on the first tick and reused on later
 * ticks. The toolbar handler zooms and pans by fixed percentages, choosing the action from each
 * button's tooltip text.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Data;
using System.IO;
using System.Reflection;

using MapSuite;
using MapSuite.PocketPCEdition;
using MapSuite.Geometry;
using GalriLix.Drawing;

namespace CSSampleAppsPPC
{
public class VehicleTruck1 : System.Windows.Forms.Form
{
	#region Variable declarations

	private const string TEXT_MODE_ZOOMIN = "Zoom In";
	private const string TEXT_MODE_ZOOMOUT = "Zoom Out";
	private const string TEXT_MODE_FULLEXTENT = "Full Extent";
	private const string TEXT_MODE_PAN = "Pan";
	private const string TEXT_MODE_PANLEFT = "Pan Left";
	private const string TEXT_MODE_PANRIGHT = "Pan Right";
	private const string TEXT_MODE_PANUP = "Pan Up";
	private const string TEXT_MODE_PANDOWN = "Pan Down";
	/// <summary>
	/// Percentage passed to Pan for the four pan buttons; ZOOM_PERCENTAGE below goes to ZoomIn and
	/// ZoomOut.
	/// </summary>
	private const int OFFSET_PERCENTAGE = 20;
	private const int ZOOM_PERCENTAGE = 40;
	/// <summary>
	/// Field positions after a GPS line is split on ':', with longitude first, then latitude, then
	/// heading.
	/// </summary>
	private const int GPS_LONGTITUDE_ID = 0;
	private const int GPS_LATTITUDE_ID = 1;
	private const int GPS_HEADING_ID = 2;
	
	private const string STR_POLY = @"USA/Austin/austinpoly.shp";
	private const string STR_MAJORSTREET = @"USA/Austin/austinmajorstreets.shp";
	private const string STR_STREET = @"USA/Austin/austinstreets.shp";
	private const string STR_HIGHWAY = @"USA/Austin/austinhighway.shp";
	private const string STR_BITMAP_TRUCK1 = @"images/Truck1.gif";
	private const string STR_BITMAP_TRUCK2 = @"images/Truck2.gif";
	private const string STR_GPS = @"images/GPS.txt";
	private const string TRUCK = "Truck";

	/// <summary>
	/// Both the starting extent set in Load and the extent that the Full Extent button restores.
	/// </summary>
	RectangleR mAreaOfInterest;
	/// <summary>
	/// Always positioned at the next unread GPS line; GetTruckData replaces it with a fresh reader
	/// when the file runs out.
	/// </summary>
	System.IO.StreamReader mGPSData;

	private System.ComponentModel.IContainer components;
	internal System.Windows.Forms.ImageList imageList1;
	private MapSuite.PocketPCEdition.Map map1;
	private System.Windows.Forms.ToolBar toolBar1;
	private System.Windows.Forms.ToolBarButton ToolBarButtonZI;
	private System.Windows.Forms.ToolBarButton ToolBarButtonZO;
	private System.Windows.Forms.ToolBarButton ToolBarButtonFE;
	private System.Windows.Forms.ToolBarButton ToolBarButtonPan;
	private System.Windows.Forms.Timer timer1;
	private System.Windows.Forms.ToolBarButton ToolBarButtonPanLeft;
	private System.Windows.Forms.ToolBarButton ToolBarButtonPanRight;
	private System.Windows.Forms.ToolBarButton ToolBarButtonPanUp;
	private System.Windows.Forms.ToolBarButton ToolBarButtonPanDown;
	#endregion

    #region Constructor for the sample

	public VehicleTruck1()
	{
		//
		// Required for Windows Form Designer support
		//
		InitializeComponent();
		// X is longitude and Y is latitude, so the upper-left corner has the smaller longitude and
		// the larger latitude.
		PointR upperLeft = new PointR(-97.7463, 30.2784);
		PointR lowerRight = new PointR(-97.7403, 30.2733);
		mAreaOfInterest = new RectangleR(upperLeft, lowerRight);
		// Opened before Load runs, so the first timer tick reads from the start of the file.
		mGPSData = new StreamReader(AppPath + STR_GPS);
	}
	#endregion

	#region Form Load event handler

	private void VehicleTruck1_Load(object sender, System.EventArgs e)
	{
		Cursor.Current = Cursors.WaitCursor;
		map1.MapUnit = MapSuite.Geometry.MapLengthUnits.miles;
		map1.CanvasColor = Color.LightGoldenrodYellow;
		LoadLayers();

		map1.ProgressiveDrawingEnabled = false;
		map1.CurrentExtent = mAreaOfInterest;

		//Show refreshed data for truck
		timer1.Interval = 750;
		// Enabled only after the layers and extent are in place; the first tick creates the truck
		// shape.
		timer1.Enabled = true;

		Cursor.Current = Cursors.Default;
	}
	#endregion

	#region Property

	//App path in name /SampleData
	public string AppPath
	{
		// The path is the folder of the executing assembly with /SampleData/ appended, so every
		// data and image path above is relative to it.
		get
		{	
			//Get Application Directory path
			string appPath = 
			System.IO.Path.GetDirectoryName(new System.Uri(Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath);               
		
			//Add subdirectory
			appPath += "/SampleData/";                
			return appPath;
			}
	}
	#endregion

	#region Truck draw event
	
		private void timer1_Tick(object sender, System.EventArgs e)
		{
			// DrawTruck has to run before RefreshDynamic, so that the redraw shows the position
			// just read.
			DrawTruck();
			map1.RefreshDynamic();
		}
		
		private void DrawTruck()
		{
			//Draw truck icon based on new GPS data (LAT, LONG, HEADING)

			PointSymbol truckSymbol = new PointSymbol(PointStyleEnum.BitMap);
			PointShape truckShp = new PointShape();

			//Truck layer already exist; so, we need to get its symbol to change
			if(map1.MapShapes[TRUCK] == null)
			{
				// On the first tick no shape is registered under TRUCK, so the fresh symbol and
				// shape are added. Later ticks fetch them back through Thresholds[0] and
				// SymbolRenderers[0], the only ones AddTruck creates, and change them in place.
				AddTruck(truckSymbol, truckShp);
			}
			else
			{
				Threshold tempThreshold = map1.MapShapes[TRUCK].Thresholds[0];
				SymbolRenderer tempRenderer = tempThreshold.SymbolRenderers[0] as SymbolRenderer;
				truckSymbol = tempRenderer.Symbols[0] as PointSymbol;
				truckShp = map1.MapShapes[TRUCK].BaseShape as PointShape;
			}

			// SetCoordinate needs the shape already in MapShapes, because it attaches the
			// DataTable to it.
			SetCoordinate(truckSymbol, truckShp);
		}

		/// <summary>
		/// Builds one point shape with a single 0–100 mile threshold. The threshold holds a label
		/// renderer for the text and a symbol renderer for the bitmap.
		/// </summary>
		private void AddTruck(PointSymbol truckSymbol, PointShape truckShp)
		{

			MapSuite.PointMapShape truckPointMapShape = new MapSuite.PointMapShape();
	
			truckPointMapShape.BaseShape = truckShp;

			truckPointMapShape.ThresholdUnit = ThresholdUnits.miles;
		
			Threshold threshold = new Threshold();
			threshold.UpperExtent = 100;
			threshold.LowerExtent = 0;

			GalriLix.Drawing.FontX fontX = new GalriLix.Drawing.FontX("Arial",8,FontStyle.Bold);
			GalriLix.Drawing.SolidBrushX solidBrushX = new GalriLix.Drawing.SolidBrushX(Color.Black); 
			TextSymbol textSymbol = new TextSymbol(fontX, solidBrushX);
			textSymbol.HasMask = true; //adds white background for text
			textSymbol.Mask.Pen = new GalriLix.Drawing.PenX(System.Drawing.Color.Black, 2f);
			textSymbol.XOffset = -34;
			textSymbol.YOffset = -30;

			LabelRenderer labelRenderer  = new LabelRenderer();
			// Field names in brackets pull from the DataTable that SetCoordinate attaches; with
			// GetTruckData's values the label reads "Truck 1" over "Speed: 45mh".
			labelRenderer.TextFieldName = "[NAME]\nSpeed: [SPEED]";
			labelRenderer.Symbols.Add(textSymbol);
			threshold.LabelRenderers.Add(labelRenderer);

			SymbolRenderer symRender = new SymbolRenderer(truckSymbol);
			threshold.SymbolRenderers.Add(symRender);
			truckPointMapShape.Thresholds.Add(threshold);
		
			//add 
			map1.MapShapes.Add(TRUCK, truckPointMapShape);

		}
		
		private void SetCoordinate(PointSymbol pointSymbol, PointShape pointShp)
		{
			//this loads truck data 
			DataTable dtGPS = GetTruckData();
			// GetTruckData always adds exactly one row, so Rows[0] exists.
			DataRow rowGPS = dtGPS.Rows[0];
			map1.MapShapes[TRUCK].DataTable = dtGPS;

			// The columns hold strings, so InvariantCulture makes a '.' decimal point parse the
			// same on any device locale.
			double Latd = Convert.ToDouble(rowGPS["LAT"], System.Globalization.CultureInfo.InvariantCulture);
			double Longd = Convert.ToDouble(rowGPS["LONG"], System.Globalization.CultureInfo.InvariantCulture);

			//Make sure valid lat long values are received
			bool goodCoords = Convert.ToBoolean(Latd) && Convert.ToBoolean(Longd);
			// Convert.ToBoolean on a double is true for any nonzero value. A fix with latitude or
			// longitude exactly 0 therefore leaves the icon and position as they were on the
			// previous tick.
			if (goodCoords)
			{
				float htdg = Convert.ToSingle(rowGPS["HEADING"], System.Globalization.CultureInfo.InvariantCulture);

				// Headings 0 through 180 use the first bitmap, rotated by heading−90; all other
				// headings use the second, rotated by heading+90. For example, heading 90 gives
				// rotation 0, heading 270 gives 360, and heading −10 gives 80.
				if (0 <= htdg && htdg <= 180)
				{
					// A new BitmapX is loaded from disk on every tick.
					pointSymbol.BitMap = new GalriLix.Drawing.BitmapX(AppPath + STR_BITMAP_TRUCK1);
					//the bitmap images heading to the left by default
					//so substract up to 90 degree amount
					pointSymbol.Rotation = htdg - 90;
				}
				else
				{
					pointSymbol.BitMap = new GalriLix.Drawing.BitmapX(AppPath + STR_BITMAP_TRUCK2);
					//the bitmap images heading to the left by default
					//so substract up to 90 degree amount
					pointSymbol.Rotation = htdg + 90;					
				}

				//IMPORTANT>>>> make sure that row[x] POINT is lon/lat not lat/lon
				pointShp.X = Longd;
				pointShp.Y = Latd;
			}
		}

		/// <summary>
		/// Only position and heading come from the file; speed and name are the same for every row.
		/// </summary>
		private DataTable GetTruckData()
		{			
			DataTable dt = new DataTable();

			// Columns.Add with only a name makes string columns, which is why SetCoordinate
			// converts each value.
			dt.Columns.Add("LAT");
			dt.Columns.Add("LONG");
			dt.Columns.Add("SPEED");
			dt.Columns.Add("HEADING");
			dt.Columns.Add("NAME");

			string la = "";
			string lo = "";
			string hd = "";

			string speed = "45mh";
			string name = "Truck 1";

			//Check GPS file is EOF and if so switch back to begining of GPS file
			if (mGPSData.Peek() == -1)
			{	
				// Peek returns -1 at end of file; reopening the file loops the route back to its
				// first fix.
				mGPSData.Close();
				mGPSData = new StreamReader(AppPath + STR_GPS);
			}

			//Read the row in GPS file
			string sData;
			string[] data=null;
			char[] TokenX = {':'};
			sData = mGPSData.ReadLine();

			// Lines that are exactly "/" act as separators and are skipped, as are lines with fewer
			// than three fields; each call consumes one
			// data line, so one timer tick moves the truck by one fix.
			bool rewound = false;
			while (sData != null)
			{
				if (sData != "/")
				{
					//Split the data by token
					data=sData.Split(TokenX);

					// A line needs at least three fields, and any fields after the heading are
					// ignored, so "a:b:c:d" still uses a, b and c.
					if (data.Length > GPS_HEADING_ID)
					{
						//Get the value by index
						lo = data[GPS_LONGTITUDE_ID];
						la = data[GPS_LATTITUDE_ID];
						hd = data[GPS_HEADING_ID];
						break;
					}
				}
				//Read the next row
				sData = mGPSData.ReadLine();
				// The rewound flag allows one reopen per call, so a file with no usable line
				// cannot keep this loop running forever.
				if (sData == null && !rewound)
				{
					//Switch back to begining of GPS file once
					rewound = true;
					mGPSData.Close();
					mGPSData = new StreamReader(AppPath + STR_GPS);
					sData = mGPSData.ReadLine();
				}
			}

			//Set GPS data to data table
			object[] values = {la, lo, speed, hd, name};
			// Value order matches the column order LAT, LONG, SPEED, HEADING, NAME; la goes into
			// LAT even though the file lists longitude first.
			dt.Rows.Add(values);

			//Get data table
			return dt;			
		}	
		#endregion

	#region method for loading

	private void LoadLayers()
	{
		//need layers in reverse order, so that highway goes to top, then major
		//streets, streets, and finally polygons

		LoadPoly();
		LoadStreet();
		LoadMajorStreet();
		LoadHighWay();
	}

	/// <summary>
	/// Pairs a wider black pen with a narrower colored pen on the same lines, and labels each line
	/// from its "name" field.
	/// </summary>
	private void LoadHighWay()
	{
		//set up highway layer 
		Layer lyr = new Layer(AppPath + STR_HIGHWAY, true);
		lyr.ThresholdUnit = ThresholdUnits.miles;
		
		Threshold thre = new Threshold(15.0,0.0);
		thre.SymbolRenderers.Add(GetSymbolRender(Color.Black, 7f));
		thre.SymbolRenderers.Add(GetSymbolRender(Color.DarkRed, 6f));
		thre.LabelRenderers.Add(GetLabelRenderer("name", 10));

		//add to threshold
		lyr.Thresholds.Add(thre);
		//add to layer
		map1.Layers.Add(lyr);
	}


	private void LoadPoly()
	{
		Layer lyr = new Layer(AppPath +STR_POLY, true);
		lyr.ThresholdUnit = ThresholdUnits.miles;

		Threshold thre = new Threshold(15.0,0.0);
		Color polyColor = Color.Silver;
		SolidBrushX polyBrush = new SolidBrushX(polyColor);
		AreaSymbol polySymb = new AreaSymbol(polyBrush);
		SymbolRenderer polyRndr = new SymbolRenderer(polySymb);
		// Polygon labels come from LANDNAME with no vertical offset, while the line layers use
		// offsets of 9 or 10.
		thre.LabelRenderers.Add(GetLabelRenderer("LANDNAME", 0));
		thre.SymbolRenderers.Add(polyRndr);
		lyr.Thresholds.Add(thre);
		map1.Layers.Add(lyr);
	}
		
	private void LoadMajorStreet()
	{
		Layer ml = new Layer(AppPath+ STR_MAJORSTREET, true);
		ml.ThresholdUnit = ThresholdUnits.miles;

		Threshold thre = new Threshold(15.0 , 0.5);
		thre.SymbolRenderers.Add(GetSymbolRender(Color.Black, 4f));
		thre.SymbolRenderers.Add(GetSymbolRender(Color.FromArgb(196, 98, 0), 3f));

		// This second threshold shares the 0.5 boundary with the first and switches to wider 8/7
		// pens, adding labels from Hwyname.
		Threshold thre1 = new Threshold(0.5,0.25);
		thre1.LabelRenderers.Add(GetLabelRenderer("Hwyname", 9));	
		thre1.SymbolRenderers.Add(GetSymbolRender(Color.Black,8f));
		thre1.SymbolRenderers.Add(GetSymbolRender(Color.FromArgb(196, 98, 0), 7f));

		//add threshold
		ml.Thresholds.Add(thre);
		ml.Thresholds.Add(thre1);

		//add layer
		map1.Layers.Add(ml);
		map1.Refresh();
	}

	private void LoadStreet()
	{
		Layer sl = new Layer(AppPath + STR_STREET, true);
		sl.ThresholdUnit = ThresholdUnits.miles;

		Threshold thre = new Threshold(0.5, 0.25);	
		thre.SymbolRenderers.Add(GetSymbolRender(Color.Black,4f));
		thre.SymbolRenderers.Add(GetSymbolRender(Color.FromArgb(216, 171, 33), 3f));

		// Street labels are attached only to this second band below 0.25, so names appear only at
		// the closest zoom.
		Threshold thre1 = new Threshold(.25,0.0);
		thre1.SymbolRenderers.Add(GetSymbolRender(Color.Black, 4f));
		thre1.SymbolRenderers.Add(GetSymbolRender(Color.FromArgb(216, 171, 33), 3f));
		thre1.LabelRenderers.Add(GetLabelRenderer("name", 10));

		//add threshold
		sl.Thresholds.Add(thre);
		sl.Thresholds.Add(thre1);

		map1.Layers.Add(sl);
		map1.Refresh();
	}

	/// <summary>
	/// Each call builds a new pen with round caps at both ends. Callers add two renderers in a row,
	/// and the second is narrower.
	/// </summary>
	private SymbolRenderer GetSymbolRender(Color color, float width)
	{
		GalriLix.Drawing.PenX pen = new GalriLix.Drawing.PenX(color, width);
		pen.StartCap = GalriLix.Drawing.LineCapX.Round;
		pen.EndCap = GalriLix.Drawing.LineCapX.Round;
		
		LineSymbol lineSybl = new LineSymbol(pen);
		SymbolRenderer symblRndr = new SymbolRenderer(lineSybl);
		return symblRndr;
	}

	/// <summary>
	/// Every label uses the same 8 pt bold black Arial; only the field and the vertical offset
	/// change per layer.
	/// </summary>
	private LabelRenderer GetLabelRenderer(string fieldName, int yOffset)
	{
		GalriLix.Drawing.FontX fntLbl = new GalriLix.Drawing.FontX("Arial", 8, FontStyle.Bold);
		GalriLix.Drawing.SolidBrushX brshLbl = new GalriLix.Drawing.SolidBrushX(Color.Black);
		TextSymbol txtLbl = new TextSymbol(fntLbl, brshLbl);
		txtLbl.YOffset = yOffset;
		LabelRenderer lblRndr = new LabelRenderer(fieldName, txtLbl);
		return lblRndr;
	}

	#endregion
	#region Toolbar event handler

	/// <summary>
	/// Every button's Pushed state is cleared first; only the Pan case sets one again. That keeps
	/// Pan as the only button that ever shows as pushed.
	/// </summary>
	private void toolBar1_ButtonClick(object sender, System.Windows.Forms.ToolBarButtonClickEventArgs e)
	{
		//toggle the push state of the tools
		foreach(ToolBarButton button in toolBar1.Buttons)
		{
			button.Pushed = false;
		}

		// Dispatches on tooltip text, which InitializeComponent sets from the same constants, so
		// the case labels and the buttons must stay in step.
		switch(e.Button.ToolTipText)
		{
			case TEXT_MODE_ZOOMIN:      
				Cursor.Current = Cursors.WaitCursor;
				map1.ZoomIn(ZOOM_PERCENTAGE); //zoom in by 40%
				Cursor.Current = Cursors.Default;
				break;

			case TEXT_MODE_ZOOMOUT:      
				Cursor.Current = Cursors.WaitCursor;
				map1.ZoomOut(ZOOM_PERCENTAGE); //zoom out by 40%
				Cursor.Current = Cursors.Default;
				break;

			case TEXT_MODE_FULLEXTENT:
				Cursor.Current = Cursors.WaitCursor;
				// Restores the same rectangle the constructor built, undoing any zoom or pan.
				map1.CurrentExtent = mAreaOfInterest;
				Cursor.Current = Cursors.Default;
				break;

			case TEXT_MODE_PAN:
				//Set to Pan
				toolBar1.Buttons[3].Pushed = true;
				// Mode stays Pan after other buttons are clicked, because no other case changes
				// it; only the pushed look is cleared.
				map1.Mode = ModeType.Pan;
				break;
			
			case TEXT_MODE_PANLEFT:
				Cursor.Current = Cursors.WaitCursor;
				map1.Pan(PanDirection.Left, OFFSET_PERCENTAGE); //pan left by 20%
				Cursor.Current = Cursors.Default;
				break;

			case TEXT_MODE_PANRIGHT:
				Cursor.Current = Cursors.WaitCursor;
				map1.Pan(PanDirection.Right, OFFSET_PERCENTAGE); //pan right by 20%
				Cursor.Current = Cursors.Default;
				break;

			case TEXT_MODE_PANUP:
				Cursor.Current = Cursors.WaitCursor;
				map1.Pan(PanDirection.Up, OFFSET_PERCENTAGE); //pan up by 20%
				Cursor.Current = Cursors.Default;
				break;

			case TEXT_MODE_PANDOWN:
				Cursor.Current = Cursors.WaitCursor;
				map1.Pan(PanDirection.Down, OFFSET_PERCENTAGE); //pan down by 20%
				Cursor.Current = Cursors.Default;
				break;

        }
	}
		#endregion

	#region Initialize Component

		protected override void Dispose( bool disposing )
		{
			// Child components are disposed only on an explicit Dispose call, not when called from
			// a finalizer.
			if( disposing )
			{
				if ( components != null )
					components.Dispose();
			}
			base.Dispose( disposing );
		}

		/// <summary>
		/// The buttons take ImageIndex 0–7 in the same order the eight images are added. The
		/// timer's Tick is wired here, but its Interval is set in Load.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(VehicleTruck1));
			this.imageList1 = new System.Windows.Forms.ImageList();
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
			this.timer1 = new System.Windows.Forms.Timer();
			this.SuspendLayout();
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
			// map1
			// 
			this.map1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.map1.Location = new System.Drawing.Point(0, 0);
			this.map1.Name = "map1";
			this.map1.Size = new System.Drawing.Size(240, 268);
			this.map1.TabIndex = 6;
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
			// timer1
			// 
			this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
			// 
			// VehicleTruck1
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			this.AutoScroll = true;
			this.ClientSize = new System.Drawing.Size(240, 268);
			this.Controls.Add(this.toolBar1);
			this.Controls.Add(this.map1);
			this.Name = "VehicleTruck1";
			this.Text = "VehicleTruck1";
			this.Load += new System.EventHandler(this.VehicleTruck1_Load);
			this.ResumeLayout(false);

		}
		#endregion
}
}
