/*
 * Builds non-interactive display controls for an XY graph, a scaled image and a stack of bar
 * graphs. Each public factory logs the call, creates a CNonInteractiveIExternGUIControl from the
 * arguments and environment, attaches a static draw routine and sets a default size. The draw
 * routine later receives the same argument array and paints into the given rectangle. Every value
 * is read by a fixed index or by a running counter, so the order of the arguments matters
 * throughout. The image view keeps the last loaded bitmap in static fields that all its controls
 * share.
 */
using System;
using MIDETRA.DTM.PrivateFunctions;
using System.Windows.Forms;
using System.Drawing;
using System.Collections;
using System.Drawing.Drawing2D;

namespace IXRIRIO.DTMCommonTools {
    public class CView {

        #region drawGraph_XY

        /// <summary>
        /// The arguments are not read here. They are stored in the control and handed back to
        /// drawGraph_XYDraw.
        /// </summary>
        public static IExternGUIControl DrawGraph_XY(IFunctionArgument[] a_args, IAppEnvironment a_appEnv) {
            CCommon.logCall(a_args);

            CNonInteractiveIExternGUIControl control = new CNonInteractiveIExternGUIControl(a_args, a_appEnv);

            control.draw += new CNonInteractiveIExternGUIControl.drawDelegate(drawGraph_XYDraw);

            control.Size = new Size(350, 300);
            control.AutoScroll = true;
            control.AutoScrollMinSize = new Size(200, 200);

            return control;
        }

        private static void drawGraph_XYDraw(IFunctionArgument[] a_params, IAppEnvironment a_env, Graphics a_graphics, Rectangle a_rect) {
            // Argument layout: 0 holds the view flags, which always get showBackground added. 1 is
            // the name and 2 the presentation flags. 3 goes to the presentation, 4-5 and 7-8 go to
            // the axes, and 9-10 are the axis formats. 11-12 and 13-14 are the numeric bounds of X
            // and Y, 15 is the point count, and the x,y pairs start at 16.
            TGraphViewFlags viewFlags = ((TGraphViewFlags)CCommon.convertEnum(typeof(TGraphViewFlags), a_params[0].Value)) | TGraphViewFlags.showBackground;

            TGraphPresentationFlags presentationFlags = (TGraphPresentationFlags)CCommon.convertEnum(typeof(TGraphPresentationFlags), a_params[2].Value);

            CAxe X = new CAxe(a_params[11].DoubleValue, a_params[12].DoubleValue, "", a_params[4].Value, a_params[5].Value);
            CAxe Y = new CAxe(a_params[13].DoubleValue, a_params[14].DoubleValue, "", a_params[7].Value, a_params[8].Value);

            X.format = a_params[9].Value;
            Y.format = a_params[10].Value;

            ArrayList points = new ArrayList(); 
            // Point i reads arguments 16+2i and 17+2i. For example, three points use arguments 16
            // to 21.
            for (int i = 0; i < a_params[15].IntValue; i++) {
            	// An empty x or y still adds a point, at double.MaxValue with the flag false, so
            	// the list length always equals the count.
            	if(a_params[16 + i*2].Value=="" || a_params[17 + i*2].Value=="") points.Add(new CGraphPoint(double.MaxValue, double.MaxValue, false));                
            	else points.Add(new CGraphPoint(a_params[16 + i*2].DoubleValue, a_params[17 + i*2].DoubleValue));
            }
            
            CGraphPresentation presentation = new CGraphPresentation(points, X, Y, presentationFlags, Color.Black, a_params[3].Value);
            
            CGraphView graphView = new CGraphView(presentation);
            graphView.flags = viewFlags;
            graphView.name = a_params[1].Value;

            graphView.draw(a_graphics, a_rect);
        }
        #endregion

        #region viewImage

        /// <summary>
        /// The cache is shared by every image control. A bitmap is loaded from disk only when the
        /// resolved path differs from the previous one.
        /// </summary>
        static private Bitmap m_LastImage = null;
        static string m_strLastImagePath = "";
        public static IExternGUIControl ViewImage(IFunctionArgument[] a_args, IAppEnvironment a_appEnv) {
            CCommon.logCall(a_args);

            CNonInteractiveIExternGUIControl control = new CNonInteractiveIExternGUIControl(a_args, a_appEnv);

            control.draw += new CNonInteractiveIExternGUIControl.drawDelegate(viewImageDraw);

            control.Size = new Size(600, 300);

            return control;
        }

        private static void viewImageDraw(IFunctionArgument[] a_params, IAppEnvironment a_env, Graphics a_graphics, Rectangle a_rect) {
            // Any exception inside the block, such as a file that cannot be loaded, is drawn as
            // red text at the top-left instead of the image.
            try {
                a_graphics.Clear(Color.White);

                // Nearest-neighbour sampling keeps pixels sharp when the image is enlarged.
                a_graphics.InterpolationMode = InterpolationMode.NearestNeighbor;
                
                string strImage = a_params[0].Value;
                // An optional second argument is a folder, which is joined to the file name with a
                // backslash.
                if (a_params.Length > 1) {
                    strImage = a_params[1].Value + @"\" + strImage;
                }
                
                // A name without any backslash is resolved against the resource path of the
                // environment's VersionInformationName.
                if (strImage.IndexOf('\\') < 0) {
                    strImage = CCommon.getResourcePath(a_env.VersionInformationName) + strImage;
                }

                Bitmap image = null;
                if (strImage == m_strLastImagePath) { 
                    image = m_LastImage;
                } else {
                    image = new Bitmap(strImage);
                    m_strLastImagePath = strImage;
                    m_LastImage = image;
                }

                // The image is fitted while keeping its aspect ratio, anchored at the rectangle's
                // top-left. Example: a 400x200 image in a 300x300 rectangle gives ratios 2 and 1,
                // so the height becomes 150 and the image is drawn at 300x150.
                double dImageRatio = (double)image.Width / (double)image.Height;
                double dRectRatio = (double)a_rect.Width / (double)a_rect.Height;

                if (dImageRatio > dRectRatio) {
                    a_rect.Height = (int)(a_rect.Width / dImageRatio);
                } else {
                    a_rect.Width = (int)(a_rect.Height * dImageRatio);
                }

                a_graphics.DrawImage(image, a_rect, new Rectangle(0, 0, image.Width, image.Height), GraphicsUnit.Pixel);
            } catch (Exception arg) {
                // Oula ==> Message d'erreur
                Font font = new Font("Arial", 8.0f, FontStyle.Regular);
                Brush brush = new SolidBrush(Color.Red);
                a_graphics.DrawString(arg.ToString(), font, brush, 0.0f, 0.0f);
                brush.Dispose();
                font.Dispose();
            }
        }
        #endregion

        #region drawBarGraph

        public static IExternGUIControl DrawBarGraph(IFunctionArgument[] a_args, IAppEnvironment a_appEnv) {
            CCommon.logCall(a_args);

            CNonInteractiveIExternGUIControl control = new CNonInteractiveIExternGUIControl(a_args, a_appEnv);

            control.draw += new CNonInteractiveIExternGUIControl.drawDelegate(drawBarGraphDraw);

            control.Size = new Size(600, 300);

            return control;
        }

        /// <summary>
        /// Argument 0 is the graph count. Each graph then reads a block in order: name, short name,
        /// unit, format, min, max, two colours, base value, min bar, max bar, marker count, that
        /// many markers, and the value. A graph with m markers therefore consumes 13+m arguments.
        /// </summary>
        private static void drawBarGraphDraw(IFunctionArgument[] a_params, IAppEnvironment a_env, Graphics a_graphics, Rectangle a_rect) {
            int countGraph = a_params[0].IntValue;

            int startArg = 1;

            int y = a_rect.Top;
            // Each graph's height is the width divided by 9.375. For example, a width of 600 gives
            // 64 pixels, and the graphs stack downward from the top with no gap.
            int h = (int)(a_rect.Width / 9.375);

            for (int i = 0; i < countGraph; i++) {
                CBarGraph graph = new CBarGraph();


                graph.location = new Point(a_rect.Left, y);
                graph.Size = new Size(a_rect.Width, h);

                graph.name = a_params[startArg].Value; startArg++;
                graph.shortName = a_params[startArg].Value; startArg++;
                graph.unit = a_params[startArg].Value; startArg++;
                graph.formatString = a_params[startArg].Value; startArg++;

                graph.min = a_params[startArg].DoubleValue; startArg++;
                graph.max = a_params[startArg].DoubleValue; startArg++;

                graph.barColor = CCommon.colorFromString(a_params[startArg]); startArg++;
                graph.barColor2 = CCommon.colorFromString(a_params[startArg]); startArg++;

                graph.baseValue = a_params[startArg].DoubleValue; startArg++;
                graph.minBar = a_params[startArg].DoubleValue; startArg++;
                graph.maxBar = a_params[startArg].DoubleValue; startArg++;

                // startArg carries over between graphs, so a wrong marker count shifts every later
                // field.
                int countMarkers = a_params[startArg].IntValue; startArg++;

                double[] markers = new double[countMarkers];
                for (int indexMarkers = 0; indexMarkers < markers.Length; indexMarkers++) {
                    markers[indexMarkers] = a_params[startArg].DoubleValue; startArg++;
                }
                graph.markers = markers;

                double dTmpValue;
                // A value that parses as a number is shown as that number. Otherwise the bar shows
                // 0, and any non-blank text is passed on as valueText.
                if (CCommon.tryParseDouble(a_params[startArg].Value, out dTmpValue)) {
                    graph.Value = a_params[startArg].DoubleValue;
                } else {
                    graph.Value = 0;
                    if (a_params[startArg].Value.Trim().Length != 0) {
                        graph.valueText = a_params[startArg].Value;
                    }
                }
                startArg++;

                y += graph.Size.Height;

                graph.draw(a_graphics);
                // Each graph is disposed right after drawing, because a new one is created on
                // every pass.
                graph.Dispose();
            }
        }
        #endregion

    }
}
