// Plain stand-in for System.Web.UI.DataVisualization.Charting (System.Web.DataVisualization), the chart
// renderer that Mono does not ship. Only the members the portal's dashboard charts set. The chart
// renders a plain image: the title and one bar per point of each series, written as a PNG to
// ImageLocation (#SEQ(max,digits) numbered) and shown with an <img> tag. Styling settings are kept but not drawn.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Globalization;
using System.Drawing.Imaging;
using System.IO;
using System.Text.RegularExpressions;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace System.Web.UI.DataVisualization.Charting
{
    public enum ImageStorageMode { UseImageLocation }
    public enum ChartImageType { Bmp, Jpeg, Png, Emf }
    public enum TextAntiAliasingQuality { High }
    public enum ChartColorPalette { None, Bright, Grayscale, Excel, Light, Pastel, EarthTones, SemiTransparent, Berry, Chocolate, Fire, SeaGreen, BrightPastel }
    public enum BorderSkinStyle { None, Emboss, Raised, Sunken, FrameThin1, FrameThin2, FrameThin3, FrameThin4, FrameThin5, FrameThin6, FrameTitle1, FrameTitle2, FrameTitle3, FrameTitle4, FrameTitle5, FrameTitle6, FrameTitle7, FrameTitle8 }
    public enum ChartDashStyle { NotSet, Dash, DashDot, DashDotDot, Dot, Solid }
    public enum GradientStyle { None, LeftRight, TopBottom, Center, DiagonalLeft, DiagonalRight, HorizontalCenter, VerticalCenter }
    public enum Docking { Top, Right, Bottom, Left }
    public enum AreaAlignmentOrientations { All }
    public enum ChartImageWrapMode { Scaled }
    public enum AntiAliasingStyles { All }
    public enum AxisType { Primary }
    public enum SeriesChartType { Bar, Column, Pie, Line, Funnel }

    public class BorderSkin { public BorderSkinStyle SkinStyle { get; set; } }

    public class Title
    {
        public string Text { get; set; }
        public Font Font { get; set; }
        public Color ForeColor { get; set; }
        public Docking Docking { get; set; }
        public ContentAlignment Alignment { get; set; }
        public bool Visible { get; set; } = true;
    }

    public class Legend
    {
        public string Name { get; set; }
        public string Title { get; set; }
        public bool IsTextAutoFit { get; set; }
        public Font TitleFont { get; set; }
        public Color TitleForeColor { get; set; }
        public Color ForeColor { get; set; }
        public Color BackColor { get; set; }
        public Font Font { get; set; }
        public Docking Docking { get; set; }
        public bool Enabled { get; set; } = true;
    }

    public class DataPoint
    {
        public object XValue;
        public double YValue;
    }

    public class DataPointCollection : Collection<DataPoint>
    {
        public int AddXY(object xValue, object yValue)
        {
            double y;
            double.TryParse(Convert.ToString(yValue, CultureInfo.InvariantCulture), NumberStyles.Any, CultureInfo.InvariantCulture, out y);
            Add(new DataPoint { XValue = xValue, YValue = y });
            return Count - 1;
        }
    }

    public class Series
    {
        private readonly Dictionary<string, string> custom = new Dictionary<string, string>();
        public string Name { get; set; }
        public bool IsValueShownAsLabel { get; set; }
        public Font Font { get; set; }
        public Color LabelForeColor { get; set; }
        public SeriesChartType ChartType { get; set; } = SeriesChartType.Column;
        public ChartColorPalette Palette { get; set; }
        public Color Color { get; set; } = Color.Empty;
        public AxisType XAxisType { get; set; }
        public DataPointCollection Points { get; } = new DataPointCollection();
        public string this[string name]
        {
            get { string v; return custom.TryGetValue(name, out v) ? v : null; }
            set { custom[name] = value; }
        }
    }

    public class LabelStyle { public Color ForeColor { get; set; } public Font Font { get; set; } }
    public class Grid { public Color LineColor { get; set; } }
    public class TickMark { public Color LineColor { get; set; } }

    public class Axis
    {
        public Color LineColor { get; set; }
        public LabelStyle LabelStyle { get; } = new LabelStyle();
        public Grid MajorGrid { get; } = new Grid();
        public TickMark MajorTickMark { get; } = new TickMark();
        public string Title { get; set; }
        public Font TitleFont { get; set; }
        public Color TitleForeColor { get; set; }
        public double Interval { get; set; }
    }

    public class ChartArea3DStyle { public bool Enable3D { get; set; } public int Inclination { get; set; } }

    public class ChartArea
    {
        public string Name { get; set; }
        public AreaAlignmentOrientations AlignmentOrientation { get; set; }
        public ChartImageWrapMode BackImageWrapMode { get; set; }
        public int BorderWidth { get; set; }
        public Color BorderColor { get; set; }
        public ChartDashStyle BorderDashStyle { get; set; }
        public Color BackSecondaryColor { get; set; }
        public Color BackColor { get; set; }
        public Color ShadowColor { get; set; }
        public GradientStyle BackGradientStyle { get; set; }
        public Axis AxisX { get; } = new Axis();
        public Axis AxisX2 { get; } = new Axis();
        public Axis AxisY { get; } = new Axis();
        public Axis AxisY2 { get; } = new Axis();
        public ChartArea3DStyle Area3DStyle { get; } = new ChartArea3DStyle();
    }

    public class Chart : WebControl
    {
        private static int sequence;
        public int Compression { get; set; }
        public string ImageLocation { get; set; } = "ChartPic_#SEQ(300,3)";
        public ImageStorageMode ImageStorageMode { get; set; }
        public ChartImageType ImageType { get; set; } = ChartImageType.Png;
        public TextAntiAliasingQuality TextAntiAliasingQuality { get; set; }
        public ChartColorPalette Palette { get; set; }
        public BorderSkin BorderSkin { get; } = new BorderSkin();
        public Color BorderlineColor { get; set; }
        public ChartDashStyle BorderlineDashStyle { get; set; }
        public int BorderlineWidth { get; set; }
        public Color BackSecondaryColor { get; set; }
        public GradientStyle BackGradientStyle { get; set; }
        public AntiAliasingStyles AntiAliasing { get; set; }
        public Collection<Title> Titles { get; } = new Collection<Title>();
        public Collection<Legend> Legends { get; } = new Collection<Legend>();
        public Collection<Series> Series { get; } = new Collection<Series>();
        public Collection<ChartArea> ChartAreas { get; } = new Collection<ChartArea>();

        protected override void Render(HtmlTextWriter writer)
        {
            int width = Width.IsEmpty ? 300 : (int)Width.Value, height = Height.IsEmpty ? 300 : (int)Height.Value;
            string url = Regex.Replace(ImageLocation, @"#SEQ\((\d+),(\d+)\)", m =>
                ((System.Threading.Interlocked.Increment(ref sequence) - 1) % int.Parse(m.Groups[1].Value) + 1).ToString(new string('0', int.Parse(m.Groups[2].Value)))) + ".png";
            string file = Page.Server.MapPath(url);
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            using (var bmp = new Bitmap(Math.Max(width, 1), Math.Max(height, 1)))
            using (var g = Graphics.FromImage(bmp))
            {
                g.Clear(BackColor.IsEmpty ? Color.White : BackColor);
                int top = 4;
                foreach (Title t in Titles)
                    if (t.Visible) { g.DrawString(t.Text ?? "", SystemFonts.DefaultFont, Brushes.Black, 4, top); top += 16; }
                var points = new List<DataPoint>();
                foreach (Series s in Series) points.AddRange(s.Points);
                double max = 0;
                foreach (DataPoint p in points) max = Math.Max(max, p.YValue);
                if (points.Count > 0 && max > 0)
                {
                    float barWidth = (float)(width - 8) / points.Count;
                    for (int i = 0; i < points.Count; i++)
                    {
                        float h = (float)(points[i].YValue / max * (height - top - 8));
                        g.FillRectangle(Brushes.SteelBlue, 4 + i * barWidth + 1, height - 4 - h, Math.Max(barWidth - 2, 1), h);
                    }
                }
                bmp.Save(file, ImageFormat.Png);
            }
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID);
            writer.AddAttribute(HtmlTextWriterAttribute.Src, ResolveUrl(url));
            writer.AddAttribute(HtmlTextWriterAttribute.Alt, ToolTip);
            if (!string.IsNullOrEmpty(CssClass)) writer.AddAttribute(HtmlTextWriterAttribute.Class, CssClass);
            writer.AddAttribute(HtmlTextWriterAttribute.Width, width.ToString());
            writer.AddAttribute(HtmlTextWriterAttribute.Height, height.ToString());
            writer.RenderBeginTag(HtmlTextWriterTag.Img);
            writer.RenderEndTag();
        }
    }
}
