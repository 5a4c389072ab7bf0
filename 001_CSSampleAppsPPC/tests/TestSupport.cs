using System;
using System.Collections.Generic;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using Xunit;

// The screens share the sample data folder and open modal forms, so the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace CSSampleAppsPPC.Tests
{
    /// <summary>
    /// Helpers for driving the sample screens: the evaluation registration by 007's own code, their
    /// private controls, toolbar clicks and taps on the map.
    /// </summary>
    static class Sample
    {
        const BindingFlags Any = BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic;

        /// <summary>
        /// Runs RegisterForMapSuite's own BuildSHA1Expiration (007), as the device does before the
        /// samples are started. It writes the evaluation value only when it is absent.
        /// </summary>
        public static void Register()
        {
            Type program = typeof(RegisterForMapSuite.SHA1).Assembly.GetType("RegisterForMapSuite.RegisterForMapSuite");
            program.GetMethod("BuildSHA1Expiration", Any).Invoke(null, null);
        }

        /// <summary>A private field of a screen, or null when it has none.</summary>
        public static T Get<T>(object o, string field)
        {
            FieldInfo f = o.GetType().GetField(field, Any);
            return f == null ? default(T) : (T)f.GetValue(o);
        }

        public static object Call(object o, Type type, string method, params object[] args)
        {
            return type.GetMethod(method, Any).Invoke(o, args);
        }

        /// <summary>Creates and shows a screen; its map's NagScreen is closed with the Evaluate button.</summary>
        public static T Open<T>() where T : Form, new()
        {
            Register();
            T form;
            using (new DialogCloser())
            {
                form = new T();
            }
            form.Show();
            Application.DoEvents();
            return form;
        }

        public static MapSuite.PocketPCEdition.Map Map(Form form)
        {
            return Get<MapSuite.PocketPCEdition.Map>(form, "map1");
        }

        /// <summary>Clicks the toolbar button with this tooltip, as the ToolBar raises it.</summary>
        public static void Tool(Form form, string toolTip)
        {
            foreach (Control c in form.Controls)
                if (c is ToolBar)
                    foreach (ToolBarButton b in ((ToolBar)c).Buttons)
                        if (b.ToolTipText == toolTip)
                            Call(c, typeof(ToolBar), "OnButtonClick", new ToolBarButtonClickEventArgs(b));
            Application.DoEvents();
        }

        /// <summary>Clicks Zoom In Times times; each click must narrow the view (40 percent: to 0.6).</summary>
        public static void ZoomIn(Form form, int times)
        {
            for (int i = 0; i < times; i++)
            {
                double before = Map(form).CurrentExtent.Width;
                Tool(form, "Zoom In");
                Assert.True(Map(form).CurrentExtent.Width < before * 0.7);
            }
        }

        /// <summary>A tap (left button down and up) on the map at a control point.</summary>
        public static void Tap(Control map, int x, int y)
        {
            MouseEventArgs e = new MouseEventArgs(MouseButtons.Left, 1, x, y, 0);
            Call(map, typeof(Control), "OnMouseDown", e);
            Call(map, typeof(Control), "OnMouseUp", e);
            Application.DoEvents();
        }

        /// <summary>What the control shows on screen.</summary>
        public static Bitmap Picture(Control c)
        {
            Bitmap b = new Bitmap(c.Width, c.Height);
            c.DrawToBitmap(b, new Rectangle(0, 0, c.Width, c.Height));
            return b;
        }

        public static int Count(Bitmap b, Color color)
        {
            int n = 0;
            for (int y = 0; y < b.Height; y++)
                for (int x = 0; x < b.Width; x++)
                    if (b.GetPixel(x, y).ToArgb() == color.ToArgb())
                        n++;
            return n;
        }
    }

    /// <summary>
    /// While it lives, a WinForms timer (it ticks inside modal loops) closes the NagScreen with its
    /// Evaluate button, answers message boxes with Answer (texts kept in Messages), and hands any
    /// other new modal form to OnDialog.
    /// </summary>
    class DialogCloser : IDisposable
    {
        public DialogResult Answer = DialogResult.OK;
        public readonly List<string> Messages = new List<string>();
        public Action<Form> OnDialog;
        readonly Timer timer = new Timer();
        readonly List<Form> seen = new List<Form>();

        public DialogCloser()
        {
            timer.Interval = 50;
            timer.Tick += Tick;
            timer.Start();
        }

        void Tick(object sender, EventArgs e)
        {
            List<Form> forms = new List<Form>();
            foreach (Form f in Application.OpenForms)
                forms.Add(f);
            foreach (Form f in forms)
            {
                if (!f.Visible || !f.Modal || seen.Contains(f))
                    continue;
                if (f.GetType().Name == "NagScreen")
                {
                    ((Button)f.Controls.Find("btnUseEvaluationEdition", true)[0]).PerformClick();
                }
                else if (f.GetType().Name.Contains("MessageBox"))
                {
                    seen.Add(f);
                    Messages.Add(f.Text);
                    foreach (Control c in f.Controls)
                        if (c is Button && c.Text.Replace("&", "") == Answer.ToString())
                            ((Button)c).PerformClick();
                }
                else if (OnDialog != null)
                {
                    seen.Add(f);
                    OnDialog(f);
                }
            }
        }

        public void Dispose()
        {
            timer.Dispose();
        }
    }
}
