/*
 * Shows street data from Austin shapefiles on a MapSuite Map control, with a toolbar for zooming
 * and panning. On Load, the form sets the map units and canvas colour, and LoadLayers adds five
 * layers: water, polygons, streets, major streets and highways. Each layer gets mile-based
 * thresholds that choose line pens, fills and labels for a range of scale. The map then starts at
 * the water layer's extent. Toolbar clicks are dispatched on each button's ToolTipText, which
 * InitializeComponent sets from the same constants, so the button text and the switch cases stay
 * in step.
 */
using System;
using System.Drawing;
using MapSuite;
using MapSuite.PocketPCEdition;
using GalriLix.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Reflection;
using System.IO;
using System.Drawing.Imaging;
using System.Resources;
namespace CSSampleAppsPPC
{
    public class StreetMapApp : System.Windows.Forms.Form
    {
        /// <summary>
        /// These strings serve as the toolbar tooltips and as the case labels in
        /// toolBar1_ButtonClick. Editing one constant changes both places together.
        /// </summary>
        private const string TEXT_MODE_ZOOMIN = "Zoom In";
        private const string TEXT_MODE_ZOOMOUT = "Zoom Out";
        private const string TEXT_MODE_FULLEXTENT = "Full Extent";
        private const string TEXT_MODE_PAN = "Pan";
        private const string TEXT_MODE_PANLEFT = "Pan Left";
        private const string TEXT_MODE_PANRIGHT = "Pan Right";
        private const string TEXT_MODE_PANUP = "Pan Up";
        private const string TEXT_MODE_PANDOWN = "Pan Down";

        /// <summary>
        /// OFFSET_PERCENTAGE is passed to every Pan call and ZOOM_PERCENTAGE to both ZoomIn and
        /// ZoomOut.
        /// </summary>
        private const int OFFSET_PERCENTAGE = 20;
        private const int ZOOM_PERCENTAGE = 40;

        /// <summary>
        /// These paths are relative and have no leading slash, because AppPath already ends with a
        /// separator.
        /// </summary>
        private const string STR_HIGHWAY = "USA/Austin/austinhighway.shp";
        private const string STR_POLY = "USA/Austin/austinpoly.shp";
        private const string STR_MAJORSTREET = "USA/Austin/austinmajorstreets.shp";
        private const string STR_STREET = "USA/Austin/austinstreets.shp";
        private const string STR_WATER = "USA/Austin/austinwater.shp";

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
        /// <summary>
        /// The map's layer order matters: Layers[0] is the water layer because LoadWater runs
        /// first, and both Load and Full Extent use it.
        /// </summary>
        private MapSuite.PocketPCEdition.Map map1;

        public StreetMapApp()
        {
            // Required for Windows Form Designer support
            InitializeComponent();

        }

        /// <summary>
        /// The wait cursor is shown while all five shapefiles are opened and styled.
        /// </summary>
        private void StreetMapApp_Load(object sender, System.EventArgs e)
        {
            Cursor.Current = Cursors.WaitCursor;

            map1.MapUnit = MapSuite.Geometry.MapLengthUnits.DecimalDegrees;
            map1.CanvasColor = Color.LightGoldenrodYellow;

            LoadLayers();
            map1.ProgressiveDrawingEnabled = false;
            // The starting view is the water layer's extent, which is also what Full Extent
            // restores.
            map1.CurrentExtent = map1.Layers[0].Extent;

            Cursor.Current = Cursors.Default;
        }

        /// <summary>
        /// Get the app path of the app
        /// </summary>
        public string AppPath
        {
            // This getter recomputes the path on every access, and each Load method reads it once.
            get
            {
                // CodeBase gives the executable's file URI; only its directory is kept, and SampleData
                // is appended with a trailing separator.
                string path = System.IO.Path.GetDirectoryName(new System.Uri(Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath);
                // For example, an executable in "\Program Files\App" yields "\Program
                // Files\App/SampleData/".
                path = path + "/SampleData/";
                return path;
            }
        }

        #region "load layers"

        /// <summary>
        /// Layers are added in this order, so index 0 is water and the highway layer is added last.
        /// </summary>
        private void LoadLayers()
        {
            LoadWater();
            LoadPoly();
            LoadStreet();
            LoadMajorStreet();
            LoadHighWay();
        }

        /// <summary>
        /// This layer has a single threshold with a light blue fill and no label. It is the only
        /// layer that is given a Key.
        /// </summary>
        private void LoadWater()
        {
            MapSuite.Layer layer = new MapSuite.Layer(AppPath + STR_WATER, true);
            layer.ThresholdUnit = MapSuite.Geometry.ThresholdUnits.miles;
            layer.Key = "River";
            //threshold 1
            MapSuite.Threshold threshold = new MapSuite.Threshold(15.0, 0.0);
            GalriLix.Drawing.SolidBrushX areaBrush = new GalriLix.Drawing.SolidBrushX(Color.LightBlue);
            MapSuite.AreaSymbol areaSymbol = new MapSuite.AreaSymbol(areaBrush);
            MapSuite.SymbolRenderer symbolRenderer = new MapSuite.SymbolRenderer(areaSymbol);
            threshold.SymbolRenderers.Add(symbolRenderer);
            layer.Thresholds.Add(threshold);
            //add the layer
            map1.Layers.Add(layer);
        }

        private void LoadHighWay()
        {
            MapSuite.Layer layer = new MapSuite.Layer(AppPath + STR_HIGHWAY, true);
            layer.ThresholdUnit = MapSuite.Geometry.ThresholdUnits.miles;
            MapSuite.Threshold threshold = new MapSuite.Threshold(15.0, 0.0);

            // The wide black pen and the narrower coloured pen form the paired-pen pattern used by
            // every line layer in this form.
            threshold.SymbolRenderers.Add(GetSymbolRender(Color.Black, 7.0f));
            threshold.SymbolRenderers.Add(GetSymbolRender(Color.DarkRed, 6.0f));

            // Highway names come from the "name" field and are offset by 10.
            threshold.LabelRenderers.Add(GetLabelRenderer("name", 10));
            //add zoom levels
            layer.Thresholds.Add(threshold);
            //add the layer
            map1.Layers.Add(layer);
        }

        private void LoadPoly()
        {
            //load the data
            MapSuite.Layer layer = new MapSuite.Layer(AppPath + STR_POLY, true);
            layer.ThresholdUnit = MapSuite.Geometry.ThresholdUnits.miles;
            MapSuite.Threshold threshold = new MapSuite.Threshold(15.0, 0.0);
            GalriLix.Drawing.SolidBrushX areaBrush = new GalriLix.Drawing.SolidBrushX(Color.Silver);
            MapSuite.AreaSymbol areaSymbol = new MapSuite.AreaSymbol(areaBrush);
            MapSuite.SymbolRenderer symbolRenderer = new MapSuite.SymbolRenderer(areaSymbol);
            
            // Land names come from the "LANDNAME" field with no offset. Here the label renderer is
            // added before the fill, unlike the other layers.
            threshold.LabelRenderers.Add(GetLabelRenderer("LANDNAME",0));
            threshold.SymbolRenderers.Add(symbolRenderer);
            //add zoom levels
            layer.Thresholds.Add(threshold);
            //add the layer
            map1.Layers.Add(layer);
        }

        private void LoadMajorStreet()
        {
            MapSuite.Layer layer = new MapSuite.Layer(AppPath + STR_MAJORSTREET, true);
            layer.ThresholdUnit = MapSuite.Geometry.ThresholdUnits.miles;

            // Across 15.0 to 0.5 miles, the lines are thin, with widths of 4 and 3 and no labels.
            MapSuite.Threshold threshold1 = new MapSuite.Threshold(15.0, 0.5);
            threshold1.SymbolRenderers.Add(GetSymbolRender(Color.Black, 4.0f));
            threshold1.SymbolRenderers.Add(GetSymbolRender(Color.FromArgb(196, 98, 0), 3.0f));

            // From 0.5 to 0.25 miles: wider lines with "Hwyname" labels.
            MapSuite.Threshold threshold2 = new MapSuite.Threshold(0.5, 0.25);
            threshold2.LabelRenderers.Add(GetLabelRenderer("Hwyname", 9));
            threshold2.SymbolRenderers.Add(GetSymbolRender(Color.Black, 8.0f));
            threshold2.SymbolRenderers.Add(GetSymbolRender(Color.FromArgb(196, 98, 0), 7.0f));

            // Below 0.25 miles: the same lines, labelled by the street layer.
            MapSuite.Threshold threshold3 = new MapSuite.Threshold(0.25, 0.0);
            threshold3.SymbolRenderers.Add(GetSymbolRender(Color.Black, 8.0f));
            threshold3.SymbolRenderers.Add(GetSymbolRender(Color.FromArgb(196, 98, 0), 7.0f));
            //add zoom levels
            layer.Thresholds.Add(threshold1);
            layer.Thresholds.Add(threshold2);
            layer.Thresholds.Add(threshold3);
            //add the layer
            map1.Layers.Add(layer);
        }
        
        private void LoadStreet()
        {
            MapSuite.Layer layer = new MapSuite.Layer(AppPath + STR_STREET, true);
            layer.ThresholdUnit = MapSuite.Geometry.ThresholdUnits.miles;

            // No threshold covers the range above 0.5 miles, unlike the other layers, which start
            // at 15.0. Streets get 4/3 pens in both of their ranges.
            MapSuite.Threshold threshold1 = new MapSuite.Threshold(0.50, 0.25);
            threshold1.SymbolRenderers.Add(GetSymbolRender(Color.Black, 4.0f));
            threshold1.SymbolRenderers.Add(GetSymbolRender(Color.FromArgb(216, 171, 33), 3.0f));

            MapSuite.Threshold threshold2 = new MapSuite.Threshold(0.25, 0.0);
            threshold2.SymbolRenderers.Add(GetSymbolRender(Color.Black, 4.0f));
            threshold2.SymbolRenderers.Add(GetSymbolRender(Color.FromArgb(216, 171, 33), 3.0f));

            // Street names appear only below 0.25 miles, which is the range where the major street
            // layer adds no labels.
            threshold2.LabelRenderers.Add(GetLabelRenderer("name", 10));
            //add zoom levels
            layer.Thresholds.Add(threshold1);
            layer.Thresholds.Add(threshold2);
            //add the layer
            map1.Layers.Add(layer);
        }

        /// <summary>
        /// Each call builds a new pen with round caps at both ends and wraps it in a line symbol
        /// and renderer, so no two renderers share a pen.
        /// </summary>
        private SymbolRenderer GetSymbolRender(System.Drawing.Color color, float width)
        {
            GalriLix.Drawing.PenX bmapPen = new GalriLix.Drawing.PenX(color, width);
            bmapPen.StartCap = GalriLix.Drawing.LineCapX.Round;
            bmapPen.EndCap = GalriLix.Drawing.LineCapX.Round;
            LineSymbol lineSymbol = new LineSymbol(bmapPen);
            SymbolRenderer symbolRenderer = new SymbolRenderer(lineSymbol);
            return symbolRenderer;
        }

        /// <summary>
        /// Every label uses 8-point bold Arial in black. Only the field and the vertical offset
        /// vary: 0 for land, 9 for major streets, and 10 for streets and highways.
        /// </summary>
        private MapSuite.LabelRenderer GetLabelRenderer(string fieldName, int yOffset)
        {            
            GalriLix.Drawing.FontX _font1 = new GalriLix.Drawing.FontX("Arial", 8, FontStyle.Bold);
            GalriLix.Drawing.SolidBrushX _brush1 = new GalriLix.Drawing.SolidBrushX(Color.Black);
            MapSuite.TextSymbol ft1 = new MapSuite.TextSymbol(_font1, _brush1);
            ft1.YOffset = yOffset;
            MapSuite.LabelRenderer labelRenderer = new MapSuite.LabelRenderer(fieldName, ft1);
            return labelRenderer;
        }
        #endregion

        private void toolBar1_ButtonClick(object sender, System.Windows.Forms.ToolBarButtonClickEventArgs e)
        {
            // All buttons are released first, so after any click only Pan can remain pushed.
            foreach (System.Windows.Forms.ToolBarButton button in this.toolBar1.Buttons)
            {
                button.Pushed = false;
            }
            // A tooltip that matches no case falls through, and the click does nothing.
            switch (e.Button.ToolTipText)
            {
            case TEXT_MODE_ZOOMIN :
            {
                Cursor.Current = Cursors.WaitCursor;
                map1.ZoomIn(ZOOM_PERCENTAGE);
                Cursor.Current = Cursors.Default;

                break;
            }
            case TEXT_MODE_ZOOMOUT:
            {
                Cursor.Current = Cursors.WaitCursor;
                map1.ZoomOut(ZOOM_PERCENTAGE);
                Cursor.Current = Cursors.Default;

                break;
            }
            case TEXT_MODE_FULLEXTENT:
            {
                Cursor.Current = Cursors.WaitCursor;
                // This resets the view to the water layer's extent, the same one set on Load.
                map1.CurrentExtent = map1.Layers[0].Extent;
                Cursor.Current = Cursors.Default;
                break;
            }
            case TEXT_MODE_PAN:
            {
                // Index 3 is ToolBarButtonPan because of the order in which InitializeComponent
                // adds the buttons. Reordering the buttons would push the wrong one.
                this.toolBar1.Buttons[3].Pushed = true;
                // The map's Mode is set only here, and the other buttons do not reset it; they
                // only clear the pushed look.
                map1.Mode = MapSuite.PocketPCEdition.ModeType.Pan;
                break;
            }
            case TEXT_MODE_PANLEFT:
            {                
                Cursor.Current = Cursors.WaitCursor;
                // With OFFSET_PERCENTAGE at 20, each directional click passes 20 to Pan.
                map1.Pan(MapSuite.PanDirection.Left, OFFSET_PERCENTAGE);
                Cursor.Current = Cursors.Default;
                 break;        
            }
            case TEXT_MODE_PANRIGHT:
            {     
                Cursor.Current = Cursors.WaitCursor;
                map1.Pan(MapSuite.PanDirection.Right, OFFSET_PERCENTAGE);
                Cursor.Current = Cursors.Default;
                break;
            }
            case TEXT_MODE_PANUP:
            {
                Cursor.Current = Cursors.WaitCursor;
                map1.Pan(MapSuite.PanDirection.Up, OFFSET_PERCENTAGE);
                Cursor.Current = Cursors.Default;
                break;
            }
            case TEXT_MODE_PANDOWN:
            {
                Cursor.Current = Cursors.WaitCursor;
                map1.Pan(MapSuite.PanDirection.Down, OFFSET_PERCENTAGE);
                Cursor.Current = Cursors.Default;
                break;
            }
            }
        }      

        /// <summary>
        /// The components container is disposed only on an explicit Dispose, and only when it
        /// exists.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if(disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose( disposing );
        }

        #region "Designer Code"
        /// <summary>
        /// The image order must match ImageIndex 0 to 7, and the order in which buttons are added
        /// fixes the indexes that the click handler uses.
        /// </summary>
        private void InitializeComponent() 
        {
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(StreetMapApp));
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
			this.map1 = new MapSuite.PocketPCEdition.Map();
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
			// map1
			// 
			this.map1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.map1.Location = new System.Drawing.Point(0, 0);
			this.map1.Name = "map1";
			this.map1.Size = new System.Drawing.Size(240, 268);
			this.map1.TabIndex = 3;
			// 
			// StreetMapApp
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			this.AutoScroll = true;
			this.ClientSize = new System.Drawing.Size(240, 268);
			this.Controls.Add(this.map1);
			this.Controls.Add(this.toolBar1);
			this.Name = "StreetMapApp";
			this.Text = "StreetMapApp";
			this.Load += new System.EventHandler(this.StreetMapApp_Load);
			this.ResumeLayout(false);
		}
        #endregion
    }
}
