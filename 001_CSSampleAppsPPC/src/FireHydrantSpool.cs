/*
 * Shows a Pocket PC map of street and land-use shapefiles on which the user places and deletes
 * fire hydrant points, each stored as its own XML file. On load, LoadLayers adds three shapefile
 * layers and then rebuilds hydrants from the XML files in the SampleData folder, keeping the
 * highest hydrant number in maxNumberofHF. Add switches the map to point tracking; the finished
 * point is drawn, numbered one past that maximum and written to a new XML file. Remove switches to
 * shape selection; after a Yes answer the chosen hydrant leaves the map and its files are deleted.
 * The toolbar zooms, pans and swaps map modes.
 */
using System;
using System.Drawing;
using System.Reflection;
using System.ComponentModel;
using System.Windows.Forms;
using MapSuite.Geometry;
using MapSuite.PocketPCEdition;
using System.IO;
using MapSuite;

namespace CSSampleAppsPPC
{
    /// <summary>
    /// Summary description for FireHydrantSpool.
    /// </summary>
    public class FireHydrantSpool : System.Windows.Forms.Form
    {
        /// <summary>
        /// Each constant is both a button's ToolTipText, set in InitializeComponent, and the case
        /// label toolBar1_ButtonClick matches on, so changing one string changes both sides.
        /// </summary>
        private const string TEXT_MODE_ZOOMIN = "Zoom In";
        private const string TEXT_MODE_ZOOMOUT = "Zoom Out";
        private const string TEXT_MODE_FULLEXTENT = "Full Extent";
        private const string TEXT_MODE_PAN = "Pan";
        private const string TEXT_MODE_PANLEFT = "Pan Left";
        private const string TEXT_MODE_PANRIGHT = "Pan Right";
        private const string TEXT_MODE_PANUP = "Pan Up";
        private const string TEXT_MODE_PANDOWN = "Pan Down";
        private const string TEXT_MODE_SELECT = "Select";
        /// <summary>
        /// Passed as the percentage argument to map1.Pan (20) and to map1.ZoomIn and ZoomOut (40).
        /// </summary>
        private const int OFFSET_PERCENTAGE = 20;
        private const int ZOOM_PERCENTAGE = 40;

        /// <summary>
        /// Paths relative to AppPath, which already ends with a slash, so plain concatenation gives
        /// the full shapefile path.
        /// </summary>
        private const string STR_MAJORSTREET = @"USA/Austin/austinmajorstreets.shp";
        private const string STR_STREET = @"USA/Austin/austinstreets.shp";
        private const string STR_POLY = @"USA/Austin/austinpoly.shp";
        /// <summary>
        /// The {0} argument is the hydrant number alone, without the FH prefix, as parsed in
        /// map1_SelectMapShapes.
        /// </summary>
        private const string STR_MESSAGE = "Do you really want to remove the FireHydrant {0}?";

        /// <summary>
        /// One text symbol shared by every hydrant shape; AddPointMapShp adds this same instance to
        /// each shape's TextSymbols.
        /// </summary>
        private MapSuite.TextSymbol mShapeName;
        /// <summary>
        /// Highest hydrant number known, and new hydrants take the next value. Starts at 0, is
        /// raised by LoadFirehydrantFile for each file found, and is lowered by one only when the
        /// current highest is removed.
        /// </summary>
        private int maxNumberofHF;
        private System.ComponentModel.IContainer components;
        internal System.Windows.Forms.ImageList imageList1;
        private System.Windows.Forms.ToolBar toolBar1;
        internal System.Windows.Forms.ToolBarButton ToolBarButtonZI;
        internal System.Windows.Forms.ToolBarButton ToolBarButtonZO;
        internal System.Windows.Forms.ToolBarButton ToolBarButtonFE;
        internal System.Windows.Forms.ToolBarButton ToolBarButtonPan;
        internal System.Windows.Forms.ToolBarButton ToolBarButtonPanLeft;
        internal System.Windows.Forms.ToolBarButton ToolBarButtonPanRight;
        internal System.Windows.Forms.ToolBarButton ToolBarButtonPanUp;
        internal System.Windows.Forms.ToolBarButton ToolBarButtonPanDown;
        private System.Windows.Forms.ToolBarButton ToolBarButtonSelect;
        private System.Windows.Forms.Button btnAdd;
        private System.Windows.Forms.Button btnRemove;
        private System.Windows.Forms.Panel panel1;
        /// <summary>
        /// Initial view, applied once in FireHydrantSpool_Load; the Full Extent button uses the
        /// first layer's extent instead.
        /// </summary>
        private MapSuite.Geometry.RectangleR FullExtent = new RectangleR(new PointR(-97.7337523, 30.3074262725), new PointR(-97.7298391, 30.304162071));
        private Map map1;

        public FireHydrantSpool()
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
            // Built in the constructor, before the Load event, so hydrants read from files during
            // Load already have their label symbol.
            GalriLix.Drawing.FontX fnt = new GalriLix.Drawing.FontX("Arial", 7, FontStyle.Bold);
            GalriLix.Drawing.SolidBrushX brush = new GalriLix.Drawing.SolidBrushX(Color.BlueViolet);
            mShapeName = new TextSymbol(fnt, brush);
            maxNumberofHF = 0;
        }
        #region Events...
        private void FireHydrantSpool_Load(object sender, System.EventArgs e)
        {
            // The wait cursor covers the loading of all layers and hydrant files below.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
            //Set MapUnit
            map1.MapUnit = MapLengthUnits.miles;

            //Set background
            map1.CanvasColor = Color.White;

            //Add layers
            LoadLayers();

            //disable progressive drawing
            map1.ProgressiveDrawingEnabled = false;

            //Zoom to full extent.
            map1.CurrentExtent = FullExtent;
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
        }

        public string AppPath
        {
            get
            {
                // CodeBase is the file URI of the running assembly, so data is read from the
                // SampleData folder beside the program. The result ends with a slash.
                string path = System.IO.Path.GetDirectoryName(new System.Uri(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath);
                path += "/SampleData/";
                return path;
            }
        }

        private void LoadFirehydrantFile()
        {
            // Only the top level of SampleData is searched; every .xml file there is considered,
            // and the check below keeps only point files.
            string[] fileNames = System.IO.Directory.GetFiles(AppPath, "*.xml");

            foreach (string f in fileNames)
            {
                // Point files are recognized by the PointShape type name appearing in the full
                // path after its first character; other XML files are skipped.
                int shapeIndex = f.IndexOf(typeof(MapSuite.Geometry.PointShape).Name);
                if (shapeIndex > 0)
                {
                    //Load Point File
                    PointShape p = new PointShape();
                    // The hydrant number sits between the first and last percent signs, after the
                    // FH prefix. For a name ending PointShape%FH12%guid.xml, fromIndex+3 skips
                    // "%FH" and the length endIndex-fromIndex-3 leaves "12". Both indexes are
                    // taken over the whole path.
                    int fromIndex = f.ToLower().IndexOf("%");
                    int endIndex = f.ToLower().LastIndexOf("%");
                    string fhNum = f.Substring(fromIndex + 3, endIndex -fromIndex -3);
                    // Keeping the maximum lets map1_FinishedTrackShape number the next hydrant
                    // above every one on disk; with files for FH3 and FH7, the next one added is
                    // FH8.
                    if (maxNumberofHF < Convert.ToInt32(fhNum))
                    {
                        maxNumberofHF = Convert.ToInt32(fhNum);
                    }
                    string fhName = string.Format("FH{0}",fhNum);
                    // FromXMLFile rebuilds the point from the file, and the name is rebuilt from
                    // the number so it matches the one used when saving.
                    AddPointMapShp(p.FromXMLFile(f), fhName);
                    
                }

            }
            // One refresh after all hydrants are added, rather than one per shape.
            map1.Refresh();
        }

        #endregion

        #region Draw Layers..
        /// <summary>
        /// This order sets layer positions: the polygon layer ends up first in map1.Layers, which
        /// the Full Extent button reads. Hydrants go into map1.MapShapes, not into the layer list.
        /// </summary>
        private void LoadLayers()
        {
            LoadPoly();
            LoadStreet();
            LoadMajorStreet();
            LoadFirehydrantFile();
        }
        private void LoadPoly()
        {
            //Parks, hospital, schools
            MapSuite.Layer polygonLayer;
            polygonLayer = new MapSuite.Layer(AppPath + STR_POLY, true);
            polygonLayer.ThresholdUnit = ThresholdUnits.kilometres;

            // A single threshold from 0 to 100 in kilometres, per ThresholdUnit, so polygons use
            // the same symbols and labels across that whole range.
            MapSuite.Threshold polyThreshold = new MapSuite.Threshold();
            polyThreshold.UpperExtent = 100;
            polyThreshold.LowerExtent = 0;

            //Make a new collection of symbols and labels for all possible values for Type
            MapSuite.SymbolValueCollection polyCollection = new MapSuite.SymbolValueCollection();

            //Symbols
            GalriLix.Drawing.PenX outline = new GalriLix.Drawing.PenX(Color.Black);
            GalriLix.Drawing.PenX polygonOutline = new GalriLix.Drawing.PenX(Color.Brown);
            GalriLix.Drawing.SolidBrushX lightBlueBrush = new GalriLix.Drawing.SolidBrushX(Color.CadetBlue);
            GalriLix.Drawing.SolidBrushX lightGreenBrush = new GalriLix.Drawing.SolidBrushX(Color.LightSeaGreen);
            GalriLix.Drawing.SolidBrushX lightPurpleBrush = new GalriLix.Drawing.SolidBrushX(Color.LightPink);
            GalriLix.Drawing.SolidBrushX darkGreenBrush = new GalriLix.Drawing.SolidBrushX(Color.DarkGreen);
            GalriLix.Drawing.SolidBrushX airportBrush = new GalriLix.Drawing.SolidBrushX(Color.FromArgb(222, 215, 202));
            // Each entry maps one value of the type field, named in the SymbolValueRenderer below,
            // to a fill; only airport uses the brown outline.
            polyCollection.Add(new MapSuite.SymbolValueRenderer.Value("mil", new MapSuite.AreaSymbol(outline, lightBlueBrush)));
            polyCollection.Add(new MapSuite.SymbolValueRenderer.Value("edu", new MapSuite.AreaSymbol(outline, lightGreenBrush)));
            polyCollection.Add(new MapSuite.SymbolValueRenderer.Value("pri", new MapSuite.AreaSymbol(outline, lightPurpleBrush)));
            polyCollection.Add(new MapSuite.SymbolValueRenderer.Value("park", new MapSuite.AreaSymbol(outline, darkGreenBrush)));
            polyCollection.Add(new MapSuite.SymbolValueRenderer.Value("airport", new MapSuite.AreaSymbol(polygonOutline, airportBrush)));

            //Labels
            MapSuite.TextSymbol labelTextSymbol = new MapSuite.TextSymbol(new GalriLix.Drawing.FontX("Arial", 8, FontStyle.Bold), new GalriLix.Drawing.SolidBrushX(Color.Black));
            // Polygon labels are read from the landname field.
            MapSuite.LabelRenderer labelRenderer = new MapSuite.LabelRenderer("landname", labelTextSymbol);

            //Add our labels and symbols to our threshold
            polyThreshold.LabelRenderers.Add(labelRenderer);
            polyThreshold.SymbolRenderers.Add(new MapSuite.SymbolValueRenderer("type", polyCollection));

            //Add the threshold to our layer
            polygonLayer.Thresholds.Add(polyThreshold);

            //Add the layer
            map1.Layers.Add(polygonLayer);

            map1.Refresh();
        }

        private void LoadMajorStreet()
        {
            //major Streets
            MapSuite.Layer majorStreetLayer;
            majorStreetLayer = new MapSuite.Layer(AppPath + STR_MAJORSTREET, true);

            //Specify the unit of measurement that is used for the thresholds in this layer
            majorStreetLayer.ThresholdUnit = ThresholdUnits.kilometres;

            //Symbols for the Highway thick with orange inside
            MapSuite.Threshold highwayThreshold1 = new MapSuite.Threshold(15, .5);
            // Each road threshold adds a black pen before a coloured pen; keep that order if the
            // coloured line is meant to be drawn after the black one.
            highwayThreshold1.SymbolRenderers.Add(GetSymbolRender(Color.Black, 4));
            highwayThreshold1.SymbolRenderers.Add(GetSymbolRender(Color.FromArgb(196, 98, 0), 3));

            //Labels created at this threshold for red roads
            MapSuite.Threshold highwayThreshold2 = new MapSuite.Threshold(.5, .25);
            // Highway names are added only in this second threshold, raised by a YOffset of 6
            // through GetLabelRenderer.
            highwayThreshold2.LabelRenderers.Add(GetLabelRenderer("Hwyname", 6));
            highwayThreshold2.SymbolRenderers.Add(GetSymbolRender(Color.Black, 5));
            highwayThreshold2.SymbolRenderers.Add(GetSymbolRender(Color.FromArgb(196, 98, 0), 7));

            majorStreetLayer.Thresholds.Add(highwayThreshold1);
            majorStreetLayer.Thresholds.Add(highwayThreshold2);

            //Add the layer to the selected map
            map1.Layers.Add(majorStreetLayer);

            // Each Load method refreshes the map on its own, so loading runs several refreshes in
            // a row.
            map1.Refresh();
        }

        private void LoadStreet()
        {
            //Streets
            MapSuite.Layer streetLayer;
            streetLayer = new MapSuite.Layer(AppPath + STR_STREET, true);

            //Specify the unit of measurement that is used for the thresholds
            streetLayer.ThresholdUnit = ThresholdUnits.kilometres;

            // Threshold(.5, .3) and Threshold(.3, 0) share the .3 bound; both use the same pens,
            // and only the second adds name labels with offset 8.
            MapSuite.Threshold street1 = new MapSuite.Threshold(.5, .3);
            street1.SymbolRenderers.Add(GetSymbolRender(Color.Black, 4));
            street1.SymbolRenderers.Add(GetSymbolRender(Color.FromArgb(216, 171, 33), 3));

            //Labels created at this threshold
            MapSuite.Threshold street2 = new MapSuite.Threshold(.3, 0);
            street2.SymbolRenderers.Add(GetSymbolRender(Color.Black, 4));
            street2.SymbolRenderers.Add(GetSymbolRender(Color.FromArgb(216, 171, 33), 3));
            street2.LabelRenderers.Add(GetLabelRenderer("name", 8));


            streetLayer.Thresholds.Add(street1);
            streetLayer.Thresholds.Add(street2);
            map1.Layers.Add(streetLayer);
            map1.Refresh();
        }


        /// <summary>
        /// Builds a new pen and renderer on every call, so each threshold gets its own instances;
        /// round caps are set on both ends of each line.
        /// </summary>
        private SymbolRenderer GetSymbolRender(Color color, float width)
        {
            //Symbols for the Highway thick with orange inside
            GalriLix.Drawing.PenX pen = new GalriLix.Drawing.PenX(color, width);
            pen.StartCap = GalriLix.Drawing.LineCapX.Round;
            pen.EndCap = GalriLix.Drawing.LineCapX.Round;

            MapSuite.LineSymbol lineSymbol = new MapSuite.LineSymbol(pen);

            MapSuite.SymbolRenderer renderer = new MapSuite.SymbolRenderer(lineSymbol);
            return renderer;
        }

        /// <summary>
        /// Every label uses the same 7-point bold black Arial; only the field name and the vertical
        /// offset differ between callers.
        /// </summary>
        private LabelRenderer GetLabelRenderer(string fieldName, int yOffset)
        {
            //Labels for the streets
            GalriLix.Drawing.FontX fnt = new GalriLix.Drawing.FontX("Arial", 7, FontStyle.Bold);
            MapSuite.TextSymbol textSymbol = new MapSuite.TextSymbol(fnt, new GalriLix.Drawing.SolidBrushX(Color.Black));
            // yOffset shifts the label vertically so it sits off the line instead of on top of it.
            textSymbol.YOffset = yOffset;

            //Render the name field
            MapSuite.LabelRenderer streetLabelRenderer = new MapSuite.LabelRenderer(fieldName, textSymbol);
            return streetLabelRenderer;
        }
        #endregion

        #region Toolbar...
        /// <summary>
        /// Buttons in the toolbar
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void toolBar1_ButtonClick(object sender, System.Windows.Forms.ToolBarButtonClickEventArgs e)
        {
            // All buttons are released first, so at most the one mode button set below stays
            // pushed; zoom and pan buttons leave none pushed.
            foreach (ToolBarButton btn in toolBar1.Buttons)
            {
                btn.Pushed = false;
            }
            // Dispatch is on ToolTipText, so a button's tooltip must equal one of the TEXT_MODE
            // constants or the click does nothing.
            switch (e.Button.ToolTipText)
            {
                case TEXT_MODE_ZOOMIN:
                    //Zoom 40%
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
                    map1.ZoomIn(ZOOM_PERCENTAGE);
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
                    break;
                case TEXT_MODE_ZOOMOUT:
                    //Zoom 40%
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
                    map1.ZoomOut(ZOOM_PERCENTAGE);
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
                    break;
                case TEXT_MODE_FULLEXTENT:
                    //Change map extent change to layer extent.
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
                    // Layers[0] is the polygon layer because LoadPoly runs first in LoadLayers;
                    // this extent can differ from the FullExtent field used at load.
                    map1.CurrentExtent = map1.Layers[0].Extent;
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
                    break;
                case TEXT_MODE_PAN:
                    //Toggle to pan mode
                    toolBar1.Buttons[3].Pushed = true;
                    map1.Mode = ModeType.Pan;
                    break;
                case TEXT_MODE_PANLEFT:
                    //Pan left 20%
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
                    map1.Pan(PanDirection.Left, OFFSET_PERCENTAGE);
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
                    break;
                case TEXT_MODE_PANRIGHT:
                    //Pan right 20%
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
                    map1.Pan(PanDirection.Right, OFFSET_PERCENTAGE);
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
                    break;
                case TEXT_MODE_PANUP:
                    //Pan up 20%
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
                    map1.Pan(PanDirection.Up, OFFSET_PERCENTAGE);
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
                    break;
                case TEXT_MODE_PANDOWN:
                    //Pan down 20%
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
                    map1.Pan(PanDirection.Down, OFFSET_PERCENTAGE);
                    System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
                    break;
                case TEXT_MODE_SELECT:
                    //Toggle to Normal mode
                    toolBar1.Buttons[8].Pushed = true;
                    map1.Mode = ModeType.Selection;
                    break;
            }
        }

        #endregion

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Button image indexes 0 to 8 match both the buttons' toolbar positions and the nine
        /// images loaded here. The map's SelectMapShapes and FinishedTrackShape events are wired
        /// here to the handlers that finish Remove and Add.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FireHydrantSpool));
            this.imageList1 = new System.Windows.Forms.ImageList();
            this.toolBar1 = new System.Windows.Forms.ToolBar();
            this.ToolBarButtonZI = new System.Windows.Forms.ToolBarButton();
            this.ToolBarButtonZO = new System.Windows.Forms.ToolBarButton();
            this.ToolBarButtonFE = new System.Windows.Forms.ToolBarButton();
            this.ToolBarButtonPan = new System.Windows.Forms.ToolBarButton();
            this.ToolBarButtonPanLeft = new System.Windows.Forms.ToolBarButton();
            this.ToolBarButtonPanRight = new System.Windows.Forms.ToolBarButton();
            this.ToolBarButtonPanUp = new System.Windows.Forms.ToolBarButton();
            this.ToolBarButtonPanDown = new System.Windows.Forms.ToolBarButton();
            this.ToolBarButtonSelect = new System.Windows.Forms.ToolBarButton();
            this.btnAdd = new System.Windows.Forms.Button();
            this.btnRemove = new System.Windows.Forms.Button();
            this.panel1 = new System.Windows.Forms.Panel();
            this.map1 = new MapSuite.PocketPCEdition.Map();
            this.panel1.SuspendLayout();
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
            this.imageList1.Images.Add(((System.Drawing.Image)(resources.GetObject("resource8"))));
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
            this.toolBar1.Buttons.Add(this.ToolBarButtonSelect);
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
            // ToolBarButtonSelect
            // 
            this.ToolBarButtonSelect.ImageIndex = 8;
            this.ToolBarButtonSelect.ToolTipText = TEXT_MODE_SELECT;
            // 
            // btnAdd
            // 
            this.btnAdd.Location = new System.Drawing.Point(33, 3);
            this.btnAdd.Name = "btnAdd";
            this.btnAdd.Size = new System.Drawing.Size(75, 20);
            this.btnAdd.TabIndex = 1;
            this.btnAdd.Text = "Add";
            this.btnAdd.Click += new System.EventHandler(this.btnAdd_Click);
            // 
            // btnRemove
            // 
            this.btnRemove.Location = new System.Drawing.Point(133, 3);
            this.btnRemove.Name = "btnRemove";
            this.btnRemove.Size = new System.Drawing.Size(75, 20);
            this.btnRemove.TabIndex = 1;
            this.btnRemove.Text = "Remove";
            this.btnRemove.Click += new System.EventHandler(this.btnRemove_Click);
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.btnAdd);
            this.panel1.Controls.Add(this.btnRemove);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel1.Location = new System.Drawing.Point(0, 240);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(240, 28);
            // 
            // map1
            // 
            this.map1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.map1.Location = new System.Drawing.Point(0, 0);
            this.map1.Name = "map1";
            this.map1.Size = new System.Drawing.Size(240, 240);
            this.map1.TabIndex = 2;
            this.map1.SelectMapShapes += new MapSuite.PocketPCEdition.Map.SelectMapShapesEventHandler(this.map1_SelectMapShapes);
            this.map1.FinishedTrackShape += new MapSuite.PocketPCEdition.Map.FinishedTrackShapeEventHandler(this.map1_FinishedTrackShape);
            // 
            // FireHydrantSpool
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.AutoScroll = true;
            this.ClientSize = new System.Drawing.Size(240, 268);
            this.Controls.Add(this.map1);
            this.Controls.Add(this.panel1);
            this.Controls.Add(this.toolBar1);
            this.Name = "FireHydrantSpool";
            this.Text = "FireHydrant";
            this.Load += new System.EventHandler(this.FireHydrantSpool_Load);
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        private void btnAdd_Click(object sender, EventArgs e)
        {
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
            // Only the mode changes here; the point itself arrives later through
            // map1_FinishedTrackShape when the user finishes tracking.
            map1.Mode = ModeType.TrackPoint;
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
        }

        private void map1_FinishedTrackShape(BaseShape Shape)
        {
            // A null shape adds nothing and leaves the counter unchanged.
            if (Shape != null)
            {
                //Add MapShape
                maxNumberofHF += 1;
                // With maxNumberofHF at 7, this hydrant becomes FH8.
                string fhName = string.Format("FH{0}", maxNumberofHF);
                AddPointMapShp(Shape, fhName);

                //Save Point File xml
                string filename = string.Format(AppPath + @"{0}%{1}%{2}.xml", Shape, fhName, Guid.NewGuid());
                Shape.ToXMLFile(filename);

            }
        }
        private void AddPointMapShp(BaseShape basePoint, string fhName)
        {
            GalriLix.Drawing.PenX outline = new GalriLix.Drawing.PenX(Color.Black);
            GalriLix.Drawing.SolidBrushX brush = new GalriLix.Drawing.SolidBrushX(Color.DarkRed);
            MapSuite.PointSymbol ps = new MapSuite.PointSymbol(MapSuite.PointStyleEnum.Triangle, outline, brush, 9f);
            // The cast needs a point shape; any other BaseShape throws InvalidCastException here.
            MapSuite.PointMapShape p = new PointMapShape((BasePointShape)basePoint, ps);
            p.Name = fhName;
            p.TextSymbols.Add(mShapeName);
            // Name and Key are both the hydrant name; the remove handler reads Name and passes it
            // to MapShapes.Remove.
            p.Key = fhName;
            map1.MapShapes.Add(p);
        }

        private void btnRemove_Click(object sender, EventArgs e)
        {
            // As with Add, only the mode changes here; the removal runs in map1_SelectMapShapes.
            map1.Mode = ModeType.SelectMapShapes;
        }

        private void map1_SelectMapShapes(BaseMapShape[] MapShapes)
        {
            if (MapShapes != null && MapShapes.Length > 0)
            {
                // Only the first selected shape is handled. Its name must be FH followed by
                // digits: Substring(2) drops FH, and anything that is not a number or is outside
                // the Int16 range makes Convert.ToInt16 throw.
                string name = MapShapes[0].Name;
                int fhNum = Convert.ToInt16(name.Substring(2));

                string msg = string.Format(STR_MESSAGE, fhNum);
                // Button2 makes No the default answer.
                DialogResult dialogResult = MessageBox.Show(msg,"Allert", MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button2);
                if (dialogResult == DialogResult.Yes)
                {
                    
                    map1.MapShapes.Remove(name);
                    // The percent signs on both sides keep FH1 from matching FH12's files, since
                    // the pattern needs %FH1%.
                    string fileFilter = string.Format("*%{0}%*.xml", name);
                    string[] fileNames = System.IO.Directory.GetFiles(AppPath, fileFilter);
                    foreach (string f in fileNames)
                    {
                        File.Delete(f);
                    }
                    // The maximum is lowered only when the top number goes: removing FH8 with a
                    // maximum of 8 lets the next add reuse FH8, while removing FH3 keeps the
                    // maximum at 8.
                    if (fhNum == maxNumberofHF)
                    {
                        maxNumberofHF--;
                    }
                }
                
                // The refresh runs whether or not the user confirmed.
                map1.Refresh();
            }
        }
    }
}
