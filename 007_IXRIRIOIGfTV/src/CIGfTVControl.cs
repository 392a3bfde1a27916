namespace IXRIRIO.IGfTV
{
   using System;
   using System.Drawing;
   using System.Drawing.Drawing2D;
   using System.Collections;
   using System.ComponentModel;
   using System.Windows.Forms;
   using System.Runtime.InteropServices;
   using IXRIRIO;
   using IXRIRIO.TurboDataSet;
   using IXRIRIO.MyGridControl;
   using IXRIRIO.DTMCommonTools;
   using IXRIRIO.ResourceManager;

   /// <summary>
   /// Class CIGfTVControl is the main component of the IGfTV module. 
   /// It handles all user mouse and keyboard interactions. It invokes object <see cref="CLayoutManager"/> to build the whole display area. 
   /// Moreover CIGfTVControl is a <see cref="System.Windows.Forms.Control"/> so it can handle all the event due to the <see cref="System.Windows.Forms.Control"/> class in addition to the new events.
   /// </summary>
   public partial class CIGfTVControl : Control, IDisposable
   {
      [DllImport("user32.dll", EntryPoint="LoadCursorFromFile")] 
      public static extern IntPtr LoadCursorFromFile(string fileName);

      /// <summary>
      /// This variable is used to access language resources.		
      /// </summary>
      private static CLanguageResourceManager m_rm = null;

      /// <summary>
      /// This variable is the scroll bar used in the X-Axis.
      /// </summary>
      private HScrollBar m_ctrlXScrollBar;

      /// <summary>
      /// Required designer variable.
      /// </summary>
      private System.ComponentModel.IContainer components;

      /// <summary>
      /// This variable is used bya all the registred handlers of event valuesModeChanged.
      /// </summary>
      public event System.EventHandler valuesModeChanged;

      /// <summary>
      /// This variable is a button which is used to change the display to values mode. In this mode the user can view all display values in a table.
      /// </summary>
      private Button m_ctrlValuesButton;

      /// <summary>
      /// This variable is the radio button of zoom-in. IGfTV supports five tools and this is one. The zoom-in tool is used to increase / zoom-in the display area.
      /// </summary>
      private RadioButton m_ctrlZoomInRadioButton;

      /// <summary>
      /// This variable is the radio button of zoom-out. IGfTV supports five tools and this is one. The zoom-out tool is used to decrease / zoom-out the display area.
      /// </summary>
      private RadioButton m_ctrlZoomOutRadioButton;

      /// <summary>
      /// This variable is the radio button of pan tool. IGfTV supports five tools and this is one. The pan tool is used to move the display area around.
      /// </summary>
      private RadioButton m_ctrlPanRadioButton;

      /// <summary>
      /// This variable is the radio button of select tool. IGfTV supports five tools and this is one. The select tool is used to select a X-Line.
      /// </summary>
      private RadioButton m_ctrlSelectRadioButton;

      /// <summary>
      /// This variable is a button which is used to zoom to the original display size / 1 : 1.
      /// </summary>
      private Button m_ctrlZoom11Button;

      /// <summary>
      /// This variable is a button which is used to lock / unlock the dependence of individual Y-Axis.
      /// </summary>
      private Button m_ctrlLockButton;

      /// <summary>
      /// This variable is a button which is used to zoom all the display values to complete visable.
      /// </summary>
      private Button m_ctrlFitToSizeButton;

      /// <summary>
      /// This variable is a Panel which is contains function buttons; 
      /// </summary>
      protected Panel m_ctrlButtonPanel;
      private Button m_ctrlGraphButton;
      private Button m_ctrlExportButton;
      private CLayoutManager m_LayoutManager;
      private Cursor m_ctrlZoomInCursor,
                           m_ctrlZoomInXCursor,
                           m_ctrlZoomInYCursor,
                           m_ctrlZoomOutCursor,
                           m_ctrlZoomOutXCursor,
                           m_ctrlZoomOutYCursor,
                           m_ctrlHandCursor,
                           m_ctrlHandXCursor,
                           m_ctrlHandYCursor;
      private Image m_ctrlLockedImage, m_ctrlUnlockedImage;
      private bool m_bLocked;
      /// <summary>
      /// This variable stores all the lines directly as double in an ArrayList. The positions of the x-lines are stored in this list.
      /// </summary>
      private ArrayList m_XLinePosArray;
      private ToolTip m_ctrlToolTip;
      private int m_nSelectedLine;
      private CMyGridControl m_ctrlGridControl = null;
      private bool m_bValueTableMode = false,
                        m_bPreview = false,
                        m_bLineRepaint = false;
      private System.Drawing.Bitmap m_lastPaintBitmap;
      private bool m_bInScrolling = false;

      /// <summary>
      /// This variable saves the last mouse positon
      /// </summary>
      private Point m_lastMousePos = new Point();
      private Rectangle m_zoomInRect = new Rectangle(),
                               m_LastzoomInRect = new Rectangle();
      private Point m_MouseDownPos = new Point();
      private bool m_bEscape = false;
      private bool m_bValueTableAvailable;
      private bool m_bUnlockYAvailable;
      private bool m_bEnableXLines;
      private bool m_bToolTips;

      /// <summary>
      /// This variable holds the module name used to find the resource path.
      /// </summary>
      private string m_strModule;

      /// <summary>
      /// This sets the displayed buttons accordingly the user selection.
      /// </summary>
      private void initFunctionControls()
      {
         int nrOfVisButtons = 7;
         m_ctrlLockButton.Visible = m_bUnlockYAvailable;
         if(m_ctrlLockButton.Visible)
            nrOfVisButtons++;
         m_LayoutManager.functionControl = m_ctrlButtonPanel;
         m_ctrlLockButton.Dock = DockStyle.Left;
         m_ctrlSelectRadioButton.Dock = DockStyle.Left;
         m_ctrlZoomInRadioButton.Dock = DockStyle.Left;
         m_ctrlZoomOutRadioButton.Dock = DockStyle.Left;
         m_ctrlZoom11Button.Dock = DockStyle.Left;
         m_ctrlFitToSizeButton.Dock = DockStyle.Left;
         m_ctrlPanRadioButton.Dock = DockStyle.Left;
         m_ctrlValuesButton.Dock = DockStyle.Right;
         m_ctrlButtonPanel.Height = m_ctrlLockButton.Height;
         m_ctrlButtonPanel.Width = m_ctrlLockButton.Width * nrOfVisButtons;
      }

      /// <summary>
      /// This function loads a cursor from a file.
      /// </summary>
      /// <param name="a_strCursorName">The name of the cursor without .cur</param>
      /// <returns>The loaded cursor or Cursor.Default if sometinhg went wrong.</returns>
      private Cursor loadCursor(string a_strCursorName)
      {
         string strPath = CCommon.getResourcePath(m_strModule);
         Cursor tempCursor;
         try
         {
            tempCursor = new Cursor(strPath + a_strCursorName + ".cur");
            tempCursor.Dispose();
            if (Environment.OSVersion.Platform == PlatformID.Win32NT && (Environment.OSVersion.Version.Major > 5 || (Environment.OSVersion.Version.Major == 5 && Environment.OSVersion.Version.Minor > 0))) // is WinXP
            {
               a_strCursorName = a_strCursorName + "XP";
            }

            IntPtr cursorHandle = CIGfTVControl.LoadCursorFromFile(strPath + a_strCursorName + ".cur");
            tempCursor.GetType().InvokeMember(
                                                      "handle",
                                                      System.Reflection.BindingFlags.SetField 
                                                         | System.Reflection.BindingFlags.Instance 
                                                         | System.Reflection.BindingFlags.Public 
                                                         | System.Reflection.BindingFlags.NonPublic, 
                                                      null, 
                                                      tempCursor, 
                                                      new object[] { cursorHandle });
            return tempCursor;
         }
         catch(Exception)
         {
            return Cursors.Default;
         }
      }

      /// <summary>
      /// This function indicated whether an object is getting disposed
      /// </summary>
      /// <param name="disposing">Boolean value to indicate whether the object is getting disposed or not</param>
      protected override void Dispose( bool disposing )
      {
         if(disposing)
         {
            this.m_LayoutManager.smallFont.Dispose();
            this.m_LayoutManager.largeFont.Dispose();
            if (components != null) 
            {
               components.Dispose();
            }
         }
         base.Dispose( disposing );
      }

      /// <summary>
      /// This function initializes the several components which are used by the user like color, return value etc.
      /// </summary>
      private void InitializeComponent() 
      {
         this.components = new System.ComponentModel.Container();
         System.ComponentModel.ComponentResourceManager resources =
             new System.ComponentModel.ComponentResourceManager(typeof(CIGfTVControl));
         System.Resources.ResourceManager imageResources = new System.Resources.ResourceManager("IXRIRIO.IGfTV.Resources", typeof(CIGfTVControl).Assembly);
         this.m_ctrlXScrollBar = new System.Windows.Forms.HScrollBar();
         this.m_ctrlValuesButton = new System.Windows.Forms.Button();
         this.m_ctrlGraphButton = new System.Windows.Forms.Button();
         this.m_ctrlExportButton = new System.Windows.Forms.Button();
         this.m_ctrlZoomInRadioButton = new System.Windows.Forms.RadioButton();
         this.m_ctrlZoomOutRadioButton = new System.Windows.Forms.RadioButton();
         this.m_ctrlPanRadioButton = new System.Windows.Forms.RadioButton();
         this.m_ctrlSelectRadioButton = new System.Windows.Forms.RadioButton();
         this.m_ctrlZoom11Button = new System.Windows.Forms.Button();
         this.m_ctrlLockButton = new System.Windows.Forms.Button();
         this.m_ctrlFitToSizeButton = new System.Windows.Forms.Button();
         this.m_ctrlToolTip = new System.Windows.Forms.ToolTip(this.components);
         this.m_ctrlGridControl = new IXRIRIO.MyGridControl.CMyGridControl();
         this.m_ctrlButtonPanel = new System.Windows.Forms.Panel();
         this.m_ctrlButtonPanel.SuspendLayout();
         this.SuspendLayout();
         // 
         // m_ctrlXScrollBar
         // 
         this.m_ctrlXScrollBar.Cursor = System.Windows.Forms.Cursors.Arrow;
         this.m_ctrlXScrollBar.Enabled = false;
         this.m_ctrlXScrollBar.Location = new System.Drawing.Point(32, 224);
         this.m_ctrlXScrollBar.Name = "m_ctrlXScrollBar";
         this.m_ctrlXScrollBar.Size = new System.Drawing.Size(208, 17);
         this.m_ctrlXScrollBar.TabIndex = 0;
         this.m_ctrlXScrollBar.Scroll += new System.Windows.Forms.ScrollEventHandler(this.m_ctrlXScrollBar_Scroll);
         // 
         // m_ctrlValuesButton
         // 
         this.m_ctrlValuesButton.Cursor = System.Windows.Forms.Cursors.Arrow;
         this.m_ctrlValuesButton.Image = ((System.Drawing.Image)(resources.GetObject("m_ctrlValuesButton.Image")));
         this.m_ctrlValuesButton.Location = new System.Drawing.Point(224, 248);
         this.m_ctrlValuesButton.Name = "m_ctrlValuesButton";
         this.m_ctrlValuesButton.Size = new System.Drawing.Size(30, 30);
         this.m_ctrlValuesButton.TabIndex = 6;
         this.m_ctrlValuesButton.TextAlign = System.Drawing.ContentAlignment.TopLeft;
         this.m_ctrlToolTip.SetToolTip(this.m_ctrlValuesButton, "Values");
         this.m_ctrlValuesButton.Click += new System.EventHandler(this.m_ctrlValuesButton_Click);
         this.m_ctrlValuesButton.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.Control_KeyPress);
         // 
         // m_ctrlGraphButton
         // 
         this.m_ctrlGraphButton.Cursor = System.Windows.Forms.Cursors.Arrow;
         this.m_ctrlGraphButton.Image = ((System.Drawing.Image)(imageResources.GetObject("line-chart")));
         this.m_ctrlGraphButton.Location = new System.Drawing.Point(224, 248);
         this.m_ctrlGraphButton.Name = "m_ctrlGraphButton";
         this.m_ctrlGraphButton.Size = new System.Drawing.Size(30, 30);
         this.m_ctrlGraphButton.TabIndex = 7;
         this.m_ctrlGraphButton.TextAlign = System.Drawing.ContentAlignment.TopLeft;
         this.m_ctrlToolTip.SetToolTip(this.m_ctrlGraphButton, "Graph");
         this.m_ctrlGraphButton.Visible = false;
         this.m_ctrlGraphButton.Click += new System.EventHandler(this.m_ctrlGraphButton_Click);
         this.m_ctrlGraphButton.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.Control_KeyPress);
         // 
         // m_ctrlExportButton
         // 
         this.m_ctrlExportButton.Cursor = System.Windows.Forms.Cursors.Arrow;
         this.m_ctrlExportButton.Image = ((System.Drawing.Image)(imageResources.GetObject("export1")));
         this.m_ctrlExportButton.Location = new System.Drawing.Point(260, 248);
         this.m_ctrlExportButton.Name = "m_ctrlExportButton";
         this.m_ctrlExportButton.Size = new System.Drawing.Size(30, 30);
         this.m_ctrlExportButton.TabIndex = 8;
         this.m_ctrlExportButton.TextAlign = System.Drawing.ContentAlignment.TopLeft;
         this.m_ctrlToolTip.SetToolTip(this.m_ctrlExportButton, "Export");
         this.m_ctrlExportButton.Visible = false;
         this.m_ctrlExportButton.Click += new System.EventHandler(this.m_ctrlExportButton_Click);
         this.m_ctrlExportButton.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.Control_KeyPress);
         // 
         // m_ctrlZoomInRadioButton
         // 
         this.m_ctrlZoomInRadioButton.Appearance = System.Windows.Forms.Appearance.Button;
         this.m_ctrlZoomInRadioButton.Cursor = System.Windows.Forms.Cursors.Arrow;
         this.m_ctrlZoomInRadioButton.Image = ((System.Drawing.Image)(resources.GetObject("m_ctrlZoomInRadioButton.Image")));
         this.m_ctrlZoomInRadioButton.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
         this.m_ctrlZoomInRadioButton.Location = new System.Drawing.Point(72, 248);
         this.m_ctrlZoomInRadioButton.Name = "m_ctrlZoomInRadioButton";
         this.m_ctrlZoomInRadioButton.Size = new System.Drawing.Size(30, 30);
         this.m_ctrlZoomInRadioButton.TabIndex = 2;
         this.m_ctrlZoomInRadioButton.TabStop = true;
         this.m_ctrlToolTip.SetToolTip(this.m_ctrlZoomInRadioButton, "ZoomIn");
         this.m_ctrlZoomInRadioButton.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.Control_KeyPress);
         // 
         // m_ctrlZoomOutRadioButton
         // 
         this.m_ctrlZoomOutRadioButton.Appearance = System.Windows.Forms.Appearance.Button;
         this.m_ctrlZoomOutRadioButton.Cursor = System.Windows.Forms.Cursors.Arrow;
         this.m_ctrlZoomOutRadioButton.Image = ((System.Drawing.Image)(resources.GetObject("m_ctrlZoomOutRadioButton.Image")));
         this.m_ctrlZoomOutRadioButton.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
         this.m_ctrlZoomOutRadioButton.Location = new System.Drawing.Point(104, 248);
         this.m_ctrlZoomOutRadioButton.Name = "m_ctrlZoomOutRadioButton";
         this.m_ctrlZoomOutRadioButton.Size = new System.Drawing.Size(30, 30);
         this.m_ctrlZoomOutRadioButton.TabIndex = 3;
         this.m_ctrlZoomOutRadioButton.TabStop = true;
         this.m_ctrlToolTip.SetToolTip(this.m_ctrlZoomOutRadioButton, "ZoomOut");
         this.m_ctrlZoomOutRadioButton.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.Control_KeyPress);
         // 
         // m_ctrlPanRadioButton
         // 
         this.m_ctrlPanRadioButton.Appearance = System.Windows.Forms.Appearance.Button;
         this.m_ctrlPanRadioButton.Checked = true;
         this.m_ctrlPanRadioButton.Cursor = System.Windows.Forms.Cursors.Arrow;
         this.m_ctrlPanRadioButton.Image = ((System.Drawing.Image)(resources.GetObject("m_ctrlPanRadioButton.Image")));
         this.m_ctrlPanRadioButton.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
         this.m_ctrlPanRadioButton.Location = new System.Drawing.Point(192, 248);
         this.m_ctrlPanRadioButton.Name = "m_ctrlPanRadioButton";
         this.m_ctrlPanRadioButton.Size = new System.Drawing.Size(30, 30);
         this.m_ctrlPanRadioButton.TabIndex = 5;
         this.m_ctrlPanRadioButton.TabStop = true;
         this.m_ctrlToolTip.SetToolTip(this.m_ctrlPanRadioButton, "Move");
         this.m_ctrlPanRadioButton.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.Control_KeyPress);
         // 
         // m_ctrlSelectRadioButton
         // 
         this.m_ctrlSelectRadioButton.Appearance = System.Windows.Forms.Appearance.Button;
         this.m_ctrlSelectRadioButton.Cursor = System.Windows.Forms.Cursors.Arrow;
         this.m_ctrlSelectRadioButton.Image = ((System.Drawing.Image)(resources.GetObject("m_ctrlSelectRadioButton.Image")));
         this.m_ctrlSelectRadioButton.Location = new System.Drawing.Point(40, 248);
         this.m_ctrlSelectRadioButton.Name = "m_ctrlSelectRadioButton";
         this.m_ctrlSelectRadioButton.Size = new System.Drawing.Size(30, 30);
         this.m_ctrlSelectRadioButton.TabIndex = 1;
         this.m_ctrlSelectRadioButton.TabStop = true;
         this.m_ctrlToolTip.SetToolTip(this.m_ctrlSelectRadioButton, "Select");
         this.m_ctrlSelectRadioButton.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.Control_KeyPress);
         // 
         // m_ctrlZoom11Button
         // 
         this.m_ctrlZoom11Button.Cursor = System.Windows.Forms.Cursors.Arrow;
         this.m_ctrlZoom11Button.Image = ((System.Drawing.Image)(resources.GetObject("m_ctrlZoom11Button.Image")));
         this.m_ctrlZoom11Button.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
         this.m_ctrlZoom11Button.Location = new System.Drawing.Point(136, 248);
         this.m_ctrlZoom11Button.Name = "m_ctrlZoom11Button";
         this.m_ctrlZoom11Button.Size = new System.Drawing.Size(30, 30);
         this.m_ctrlZoom11Button.TabIndex = 4;
         this.m_ctrlZoom11Button.TextAlign = System.Drawing.ContentAlignment.TopLeft;
         this.m_ctrlToolTip.SetToolTip(this.m_ctrlZoom11Button, "ResetZoomToDefaults");
         this.m_ctrlZoom11Button.Click += new System.EventHandler(this.m_ctrlZoom11Button_Click);
         this.m_ctrlZoom11Button.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.Control_KeyPress);
         // 
         // m_ctrlLockButton
         // 
         this.m_ctrlLockButton.Location = new System.Drawing.Point(8, 248);
         this.m_ctrlLockButton.Name = "m_ctrlLockButton";
         this.m_ctrlLockButton.Size = new System.Drawing.Size(30, 30);
         this.m_ctrlLockButton.TabIndex = 7;
         this.m_ctrlToolTip.SetToolTip(this.m_ctrlLockButton, "Lock/Unlock Y Axes");
         this.m_ctrlLockButton.Click += new System.EventHandler(this.m_ctrlLockButton_Click);
         this.m_ctrlLockButton.MouseDown += new System.Windows.Forms.MouseEventHandler(this.m_ctrlLockButton_MouseDown);
         this.m_ctrlLockButton.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.Control_KeyPress);
         this.m_ctrlLockButton.MouseUp += new System.Windows.Forms.MouseEventHandler(this.m_ctrlLockButton_MouseUp);
         // 
         // m_ctrlFitToSizeButton
         // 
         this.m_ctrlFitToSizeButton.Cursor = System.Windows.Forms.Cursors.Arrow;
         this.m_ctrlFitToSizeButton.Image = ((System.Drawing.Image)(resources.GetObject("m_ctrlFitToSizeButton.Image")));
         this.m_ctrlFitToSizeButton.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
         this.m_ctrlFitToSizeButton.Location = new System.Drawing.Point(168, 248);
         this.m_ctrlFitToSizeButton.Name = "m_ctrlFitToSizeButton";
         this.m_ctrlFitToSizeButton.Size = new System.Drawing.Size(30, 30);
         this.m_ctrlFitToSizeButton.TabIndex = 8;
         this.m_ctrlFitToSizeButton.TextAlign = System.Drawing.ContentAlignment.TopLeft;
         this.m_ctrlToolTip.SetToolTip(this.m_ctrlFitToSizeButton, "FitAll");
         this.m_ctrlFitToSizeButton.Click += new System.EventHandler(this.m_ctrlFitToSizeButton_Click);
         this.m_ctrlFitToSizeButton.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.Control_KeyPress);
         // 
         // m_ctrlToolTip
         // 
         this.m_ctrlToolTip.AutomaticDelay = 1000;
         // 
         // m_ctrlGridControl
         // 
         this.m_ctrlGridControl.AllowAddRow = false;
         this.m_ctrlGridControl.AllowDeleteRow = false;
         this.m_ctrlGridControl.AllowDragAndDrop = false;
         this.m_ctrlGridControl.AllowSorting = true;
         this.m_ctrlGridControl.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                     | System.Windows.Forms.AnchorStyles.Left)
                     | System.Windows.Forms.AnchorStyles.Right)));
         this.m_ctrlGridControl.BackColor1 = System.Drawing.SystemColors.Window;
         this.m_ctrlGridControl.BackColor2 = System.Drawing.SystemColors.Window;
         this.m_ctrlGridControl.columnWidths = new int[0];
         this.m_ctrlGridControl.copyLine = IXRIRIO.MyGridControl.CMyGridControl.TNewLineCopyMode.none;
         this.m_ctrlGridControl.dataTable = null;
         this.m_ctrlGridControl.DefaultColumnWidth = 60;
         this.m_ctrlGridControl.keepSelection = false;
         this.m_ctrlGridControl.LeftSelectColumnWidth = 60;
         this.m_ctrlGridControl.Location = new System.Drawing.Point(8, 8);
         this.m_ctrlGridControl.MultiSelect = true;
         this.m_ctrlGridControl.Name = "m_ctrlGridControl";
         this.m_ctrlGridControl.ReadOnlyColumns = 0;
         this.m_ctrlGridControl.RowHeight = 20;
         this.m_ctrlGridControl.SelectedRow = -1;
         this.m_ctrlGridControl.SelectedRowColor = System.Drawing.SystemColors.Highlight;
         this.m_ctrlGridControl.SelectedTextColor = System.Drawing.SystemColors.HighlightText;
         this.m_ctrlGridControl.showLongerText = false;
         this.m_ctrlGridControl.ShowRowNumber = true;
         this.m_ctrlGridControl.Size = new System.Drawing.Size(272, 231);
         this.m_ctrlGridControl.TabIndex = 9;
         this.m_ctrlGridControl.textAlignment = new System.Windows.Forms.HorizontalAlignment[0];
         this.m_ctrlGridControl.textScrollbar = false;
         this.m_ctrlGridControl.Visible = false;
         this.m_ctrlGridControl.wordWrap = false;
         // 
         // m_ctrlButtonPanel
         // 
         this.m_ctrlButtonPanel.Controls.Add(this.m_ctrlValuesButton);
         this.m_ctrlButtonPanel.Controls.Add(this.m_ctrlZoom11Button);
         this.m_ctrlButtonPanel.Controls.Add(this.m_ctrlFitToSizeButton);
         this.m_ctrlButtonPanel.Controls.Add(this.m_ctrlZoomOutRadioButton);
         this.m_ctrlButtonPanel.Controls.Add(this.m_ctrlZoomInRadioButton);
         this.m_ctrlButtonPanel.Controls.Add(this.m_ctrlPanRadioButton);
         this.m_ctrlButtonPanel.Controls.Add(this.m_ctrlSelectRadioButton);
         this.m_ctrlButtonPanel.Controls.Add(this.m_ctrlLockButton);
         this.m_ctrlButtonPanel.Location = new System.Drawing.Point(0, 0);
         this.m_ctrlButtonPanel.Name = "m_ctrlButtonPanel";
         this.m_ctrlButtonPanel.Size = new System.Drawing.Size(300, 30);
         this.m_ctrlButtonPanel.TabIndex = 10;
         // 
         // CIGfTVControl
         // 
         this.Controls.Add(this.m_ctrlGridControl);
         this.Controls.Add(this.m_ctrlGraphButton);
         this.Controls.Add(this.m_ctrlExportButton);
         this.Controls.Add(this.m_ctrlXScrollBar);
         this.Controls.Add(this.m_ctrlButtonPanel);
         this.Cursor = System.Windows.Forms.Cursors.Default;
         this.Size = new System.Drawing.Size(288, 280);
         this.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.Control_KeyPress);
         this.m_ctrlButtonPanel.ResumeLayout(false);
         this.ResumeLayout(false);
      }

      /// <summary>
      /// This function overrides the method OnPaint() of control. This method is called if the control must be repaint.
      /// </summary>
      /// <param name="e">PaintEventArgs</param>
      protected override void OnPaint(PaintEventArgs e)
      {
         if(this.Width <= 0)
            return;
         if(this.Height <= 0)
            return;

         if(m_bValueTableMode)
         {
            e.Graphics.Clear(SystemColors.Control);
            base.OnPaint(e);
            return;
         }

         // calculate a new bitmap if not preview mode and linerepaint mode
         if(!m_bLineRepaint)
         {
            System.Drawing.Bitmap newBitmap = new System.Drawing.Bitmap(Width, Height, e.Graphics);
            Graphics graphics2 = Graphics.FromImage(newBitmap);
            graphics2.Clear(SystemColors.Control);
            m_LayoutManager.paint(graphics2, m_bPreview);
            graphics2.Dispose();
            if(m_lastPaintBitmap != null)
               m_lastPaintBitmap.Dispose();
            m_lastPaintBitmap = newBitmap;
         }

         System.Drawing.Bitmap bitmapX = new System.Drawing.Bitmap(Width, Height, e.Graphics);
         Graphics graphicsX = Graphics.FromImage(bitmapX);
         graphicsX.DrawImageUnscaled(m_lastPaintBitmap, 0, 0);
         paintXLines(graphicsX, m_bPreview);
         graphicsX.Dispose();
         if(m_bLineRepaint)
         {
            e.Graphics.DrawImageUnscaled(bitmapX, new Point(0, 0));
         }
         else
         {
            Region clipRegion = new Region(new Rectangle(0, 0, Width, Height));
            clipRegion.Exclude(m_ctrlButtonPanel.Bounds);
            clipRegion.Exclude(m_ctrlXScrollBar.Bounds);
            e.Graphics.Clip = clipRegion; 
            e.Graphics.DrawImageUnscaled(bitmapX, 0, 0);
            e.Graphics.ResetClip();
         }
         bitmapX.Dispose();
         this.m_LastzoomInRect.Width = -1;
         drawZoomRect();
         
         base.OnPaint(e);
         m_bLineRepaint = false;
      }

      /// <summary>
      /// This function calculates the interpolated curve for a line according specific conditions. The X-value and Y-Values are calculated within itself. 
      /// </summary>
      /// <param name="a_points">The points of the graph.</param>
      /// <param name="a_nIndex">Index of the first point of the curve piece.</param>
      /// <param name="a_fTension">Tension of the curve.</param>
      /// <param name="a_fX">The calculated x-values of the curve piece.</param>
      /// <param name="a_fY">The calculated y-values of the curve piece.</param>
      private void getCurve(ArrayList a_points, int a_nIndex, double a_fTension, out double[] a_fX, out double[] a_fY)
      {
         int precision = 100;
         CGraphPoint p0 = (CGraphPoint)a_points[a_nIndex];
         CGraphPoint p1 = (CGraphPoint)a_points[a_nIndex + 1];
         double m0x;
         double m0y;

         if(a_nIndex == 0)
         {
            m0x = a_fTension*(((CGraphPoint)a_points[a_nIndex + 1]).X - ((CGraphPoint)a_points[a_nIndex]).X);
            m0y = a_fTension*(((CGraphPoint)a_points[a_nIndex + 1]).Y - ((CGraphPoint)a_points[a_nIndex]).Y);
         }
         else
         {
            m0x = a_fTension*(((CGraphPoint)a_points[a_nIndex + 1]).X - ((CGraphPoint)a_points[a_nIndex - 1]).X);
            m0y = a_fTension*(((CGraphPoint)a_points[a_nIndex + 1]).Y - ((CGraphPoint)a_points[a_nIndex - 1]).Y);
         }

         double m1x;
         double m1y;
         if(a_nIndex == a_points.Count - 2)
         {
            m1x = a_fTension*(((CGraphPoint)a_points[a_nIndex + 1]).X - ((CGraphPoint)a_points[a_nIndex]).X);
            m1y = a_fTension*(((CGraphPoint)a_points[a_nIndex + 1]).Y - ((CGraphPoint)a_points[a_nIndex]).Y);
         }
         else
         {
            m1x = a_fTension*(((CGraphPoint)a_points[a_nIndex + 2]).X - ((CGraphPoint)a_points[a_nIndex]).X);
            m1y = a_fTension*(((CGraphPoint)a_points[a_nIndex + 2]).Y - ((CGraphPoint)a_points[a_nIndex]).Y);
         }
         a_fX = new double[precision];
         a_fY = new double[precision];
         for(int loop = 0; loop < precision; loop++)
         {
            double u = (double)loop / (double)precision;
            // basis-function HermiteY1(t)=2t^3-3t^2+1
            double HermiteX1 = 2*Math.Pow(u, 3) - 3*Math.Pow(u, 2) + 1;
            // basis-function HermiteY2(t)=-2t^3+3t^2
            double HermiteX2 = -2*Math.Pow(u, 3) + 3*Math.Pow(u, 2);
            // basis-function HermiteT1(t)=t^3-2t^2+t
            double HermiteT1 = Math.Pow(u, 3) - 2*Math.Pow(u, 2) + u;
            // basis-function HermiteT2(t)=t^3-t^2
            double HermiteT2 = Math.Pow(u, 3) - Math.Pow(u, 2);
            double a = HermiteX1*p0.X + HermiteX2*p1.X + HermiteT1*m0x + HermiteT2*m1x;
            double b = HermiteX1*p0.Y + HermiteX2*p1.Y + HermiteT1*m0y + HermiteT2*m1y;
            a_fX[loop] = a;
            a_fY[loop] = b;
         }
      }

      /// <summary>
      /// This function draws all x-lines within lines and their marks. It calculates the gradient of the current line piece and the gradient of the added x-lines. The result is the intersection point of those two lines.
      /// </summary>
      /// <param name="a_graphics">The object graphics which is used to draw within it.</param>
      /// <param name="a_bPreview">True if the repaint is for direct repaint items like markers. So it is to make sure those items are drawn smoothly.</param>
      private void paintXLines(Graphics a_graphics, bool a_bPreview)
      {
         Pen pen = new Pen(SystemColors.ControlText);
         pen.DashStyle = DashStyle.Dash;

         ArrayList XMarks = new ArrayList();
         ArrayList YMarks = new ArrayList();
         foreach(double x in m_XLinePosArray)
         {
            if(x >= m_LayoutManager.XAxe.currentMin && x <= m_LayoutManager.XAxe.currentMax)
            {
               XMarks.Add(x);
               int drawX = (int)(m_LayoutManager.XAxe.convertValueXToScreenX(x) + 0.5f);
               a_graphics.DrawLine(pen, drawX, m_LayoutManager.graphRect.Top, drawX, m_LayoutManager.graphRect.Bottom);
            }
               
            foreach(CGraph graph in m_LayoutManager.graphs)
            {
               if(graph.visible && graph is CLineGraph)
               {
                  for(int loop = 0; loop < graph.points.Count - 1; loop++)
                  {
                     CLineGraph lineGraph = (CLineGraph)graph;
                     CGraphPoint point1 = (CGraphPoint)graph.points[loop];
                     if(!point1.bVisible)
                        continue;
                     CGraphPoint point2 = (CGraphPoint)graph.points[loop + 1];
                     if(!point2.bVisible)
                        continue;
                     if(point1.X > point2.X)
                     {
                        CGraphPoint temp = point1;
                        point1 = point2;
                        point2 = temp;
                     }

                     // check if x is in points range
                     if(x < point1.X || x > point2.X)
                        continue;

                     // check if tension is 0.0
                     if(lineGraph.tension == 0.0f)
                     {
                        double deltaY = point2.Y - point1.Y;
                        double deltaX = point2.X - point1.X;
                        if(deltaX == 0)
                           continue;

                        // if tension is 0.0 calculate a straight line
                        double a = point1.Y + deltaY*((x - point1.X)/deltaX);
                        // calculate y-value
                        if(a < graph.YAxe.currentMin || a > graph.YAxe.currentMax)
                           continue;
                        int drawY = (int)(graph.YAxe.convertValueYToScreenY(a) + 0.5f);
                        a_graphics.DrawLine(pen, m_LayoutManager.graphRect.Left, drawY, m_LayoutManager.graphRect.Right, drawY);
                        YMarks.Add(new CYMarkInfo(a, lineGraph));
                     }
                     else
                     {
                        // check if tension is not 0.0 calculate interpolated curve and 
                        double[] fX; 
                        double[] fY;
                        getCurve(graph.points, loop, lineGraph.tension, out fX, out fY);

                        for(int loop2 = 0; loop2 < fX.Length - 1; loop2++)
                        {
                           double x1 = fX[loop2];
                           double x2 = fX[loop2 + 1];
                           double y1 = fY[loop2];
                           double y2 = fY[loop2 + 1];
                           if(x1 > x2)
                           {
                              double temp = x1;
                              x1 = x2;
                              x2 = temp;
                              temp = y1;
                              y1 = y2;
                              y2 = temp;
                           }

                           // check if x is in fX range
                           if(x < x1 || x > x2)
                              continue;
                           double deltaY = y2 - y1;
                           double deltaX = x2 - x1;
                           if(deltaX == 0)
                              continue;

                           // calculate straight line between the points which was find before
                           double a = y1 + deltaY*((x - x1)/deltaX);
                           // calculate the y-value
                           if(a < graph.YAxe.currentMin || a > graph.YAxe.currentMax)
                              continue;

                           int drawY = (int)(graph.YAxe.convertValueYToScreenY(a) + 0.5f);
                           a_graphics.DrawLine(pen, m_LayoutManager.graphRect.Left, drawY, m_LayoutManager.graphRect.Right, drawY);
                           YMarks.Add(new CYMarkInfo(a, lineGraph));
                        }
                     }
                  }
               }
            }
         }

         // draw all marks
         XMarks.Sort();
         YMarks.Sort();
         drawMarks(a_graphics, a_bPreview, (double[])XMarks.ToArray(typeof(double)), (CYMarkInfo[])YMarks.ToArray(typeof(CYMarkInfo)));
         pen.Dispose();
      }

      /// <summary>
      /// This function draws the labels of the marked x- and y-values.
      /// </summary>
      /// <param name="a_graphics">The object graphics which is used to draw within it.</param>
      /// <param name="a_bPreview">True if the repaint is for direct repaint items like markers. So it is to make sure those items are drawn smoothly.</param>
      /// <param name="a_fXMarks">The X-Values in a double array which had been marked.</param>
      /// <param name="a_YMarks">The marked Y-Values with their graphs.</param>
      private void drawMarks(Graphics a_graphics, bool a_bPreview, double[] a_fXMarks, CYMarkInfo[] a_YMarks)
      {
         if(!m_bPreview)
            a_graphics.SmoothingMode = SmoothingMode.HighQuality;
         CStringExGDI stringExGDI = new CStringExGDI(a_graphics);
         Brush backgroundBrush;
         if(a_bPreview)
            backgroundBrush = new SolidBrush(SystemColors.Info);
         else
            backgroundBrush = new SolidBrush(Color.FromArgb(192, SystemColors.Info.R, SystemColors.Info.G, SystemColors.Info.B));
         StringFormat rightBottomStringFormat = new StringFormat();
         rightBottomStringFormat.Alignment = StringAlignment.Center;
         float rightBottom = m_LayoutManager.XAxe.rect.Left;
         foreach(double fX in a_fXMarks)
         {
            double txt = fX;
            float screenX = m_LayoutManager.XAxe.convertValueXToScreenX(txt);
            float nNumberWidth = stringExGDI.getStringWidth(m_LayoutManager.XAxe.getNumberString(txt, 3), m_LayoutManager.normalFont);
            float nNumberHeight = stringExGDI.getStringHeight(m_LayoutManager.XAxe.getNumberString(txt, 3), m_LayoutManager.normalFont, 999999999);
            Rectangle rect;
            if(screenX - nNumberWidth > rightBottom)
            {
               rightBottom = screenX;
               rect = new Rectangle((int)(rightBottom - nNumberWidth + 0.5f), (int)(m_LayoutManager.graphRect.Bottom - nNumberHeight + 0.5f), (int)(nNumberWidth + 0.5f), (int)(nNumberHeight + 0.5f));
            }
            else
            {
               rightBottom = screenX;
               rect = new Rectangle((int)(rightBottom + 0.5f), (int)(m_LayoutManager.graphRect.Bottom - nNumberHeight + 0.5f), (int)(nNumberWidth + 0.5f), (int)(nNumberHeight + 0.5f));
               rightBottom += nNumberWidth;
            }
            a_graphics.FillRectangle(backgroundBrush, rect); 
            a_graphics.DrawRectangle(SystemPens.ControlText, rect);
            stringExGDI.drawString(m_LayoutManager.XAxe.getNumberString(txt, 3), m_LayoutManager.normalFont, SystemColors.ControlText, rect, rightBottomStringFormat);
         }

         rightBottomStringFormat.Alignment = StringAlignment.Far;
         float leftRight = m_LayoutManager.graphRect.Top;
         float leftRight2 = m_LayoutManager.graphRect.Top;
         foreach(CYMarkInfo fY in a_YMarks)
         {
            double txt = fY.Y;
            float nNumberWidth = stringExGDI.getStringWidth(fY.yaxe.getNumberString(txt, 3), m_LayoutManager.normalFont) + m_LayoutManager.dist1.X*7;
            float nNumberHeight = stringExGDI.getStringHeight(fY.yaxe.getNumberString(txt, 3), m_LayoutManager.normalFont, 999999999);
            bool bFirst = true;
            float leftRightX = leftRight;
            if(m_LayoutManager.YAxes.Length > 1 && m_LayoutManager.YAxes[1] == fY.yaxe)
            {
               bFirst = false;
               leftRightX = leftRight2;
            }
            Rectangle rect;
            if(fY.screenY - nNumberHeight > leftRightX)
            {
               leftRightX = fY.screenY;
               rect = new Rectangle((int)(m_LayoutManager.graphRect.Left + 0.5f), (int)(leftRightX - nNumberHeight + 0.5f), (int)(nNumberWidth + 0.5f), (int)(nNumberHeight + 0.5f));
            }
            else
            {
               leftRightX = fY.screenY;
               rect = new Rectangle((int)(m_LayoutManager.graphRect.Left + 0.5f), (int)(leftRightX + 0.5f), (int)(nNumberWidth + 0.5f), (int)(nNumberHeight + 0.5f));
               leftRightX += nNumberHeight;
            }
            if(!bFirst)
               rect.X = (int)(m_LayoutManager.graphRect.Right + 0.5f) - rect.Width;
            a_graphics.FillRectangle(backgroundBrush, rect); 
            a_graphics.DrawRectangle(SystemPens.ControlText, rect);
            Pen pen = fY.graph.createPen(a_bPreview, m_LayoutManager);
            a_graphics.DrawLine(pen, rect.Left + m_LayoutManager.dist1.X, rect.Top + nNumberHeight/2, rect.Left + m_LayoutManager.dist1.X*6, rect.Top + nNumberHeight/2);
            if(!a_bPreview)
               CDrawPoint.drawPoint(a_graphics, rect.Left + m_LayoutManager.dist1.X*3.5f, rect.Top + nNumberHeight/2, m_LayoutManager, fY.graph.color, fY.graph.drawPointStyle);
            pen.Dispose();
            stringExGDI.drawString(fY.yaxe.getNumberString(txt, 3), m_LayoutManager.normalFont, SystemColors.ControlText, rect, rightBottomStringFormat);
            if(bFirst)
               leftRight = leftRightX;
            else
               leftRight2 = leftRightX;
         }
         backgroundBrush.Dispose();
         if(!m_bPreview)
            a_graphics.SmoothingMode = SmoothingMode.None;
      }

      /// <summary>
      /// This functions draws the zoom rectangle.
      /// </summary>
      private void drawZoomRect()
      {
         if(m_LastzoomInRect.Width != -1)
         {
            Rectangle usedRect = m_LastzoomInRect;
            Point p = PointToScreen(new Point(usedRect.X, usedRect.Y));
            usedRect.X = p.X;
            usedRect.Y = p.Y;
            ControlPaint.DrawReversibleFrame(usedRect, Color.Black, FrameStyle.Dashed);
         }
         if(m_zoomInRect.Width != -1)
         {
            Rectangle usedRect = m_zoomInRect;
            Point p = PointToScreen(new Point(usedRect.X, usedRect.Y));
            usedRect.X = p.X;
            usedRect.Y = p.Y;
            ControlPaint.DrawReversibleFrame(usedRect, Color.Black, FrameStyle.Dashed);
         }
         m_LastzoomInRect = m_zoomInRect;
      }

      /// <summary>
      /// This function is automatically called when the valuesModeChanged event is raised.
      /// </summary>
      /// <param name="a_sender">The object which fires the event.</param>
      /// <param name="a_args">The transfer arguments defined in the event.</param>
      protected virtual void OnValuesModeChanged(object a_sender, System.EventArgs a_args) 
      {
         if (valuesModeChanged != null)
            valuesModeChanged(a_sender, a_args);
      } 

      /// <summary>
      /// This function is called automatically when the parent is changed. E.g. with the keyboard you'd like to navigate using tab, space function keys. 
      /// </summary>
      /// <param name="e">Transfer arguments.</param>
      protected override void OnParentChanged(EventArgs e)
      {
         if(Parent != null)
            Parent.KeyPress -= new KeyPressEventHandler(Control_KeyPress);
         base.OnParentChanged (e);
         if(Parent != null)
            Parent.KeyPress += new KeyPressEventHandler(Control_KeyPress);
      }

      /// <summary>
      /// This function determines the appearance of buttons if the value button is clicked into the value mode. All buttons with the function of interactions with the user are extrincted from the display.
      /// </summary>
      /// <param name="sender">The object which checks the function below, for instance Object X.</param>
      /// <param name="e">Transfer arguments which is raised by <see cref="m_ctrlValuesButton_Click"/>.</param>
      private void m_ctrlValuesButton_Click(object sender, EventArgs e)
      {
         m_ctrlButtonPanel.Visible = false;
         m_ctrlXScrollBar.Visible = false;
         m_ctrlGridControl.Visible = true;
         m_ctrlGraphButton.Visible = true;
         m_ctrlGraphButton.Location = new Point(m_ctrlGridControl.Left, m_ctrlGridControl.Bottom + 5); 
         m_ctrlGraphButton.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
         m_ctrlExportButton.Visible = true;
         m_ctrlExportButton.Location = new Point(m_ctrlGraphButton.Right + 6, m_ctrlGridControl.Bottom + 5);
         m_ctrlExportButton.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
         m_bValueTableMode = true;
         updateDataTable();
         invalidateNow();
         OnValuesModeChanged(this, EventArgs.Empty);
      }

      /// <summary>
      /// This function determines the appearance of buttons if the graph button is clicked to return to the diagram. All buttons with the function of interactions with the user are diplayed.
      /// </summary>
      /// <param name="sender">The object which checks the function below, for instance Object X.</param>
      /// <param name="e">Transfer arguments which is raised by <see cref="m_ctrlGraphButton_Click"/>.</param>
      private void m_ctrlGraphButton_Click(object sender, EventArgs e)
      {
         m_ctrlGridControl.Visible = false;
         m_ctrlXScrollBar.Visible = true;
         m_ctrlButtonPanel.Visible = true;
         m_ctrlGraphButton.Visible = false;
         m_ctrlExportButton.Visible = false;
         m_bValueTableMode = false;
         calculateLayout(false);
         invalidateNow();
         OnValuesModeChanged(this, EventArgs.Empty);
      }

      /// <summary>
      /// This function exports the displayed values into a certain file format which is selected by the user.
      /// </summary>
      /// <param name="sender">The object which checks the function below, for instance Object X.</param>
      /// <param name="e">Transfer arguments which is raised by <see cref="m_ctrlExportButton_Click"/>.</param>
      private void m_ctrlExportButton_Click(object sender, EventArgs e)
      {
                  // create new file dialog
         SaveFileDialog dlg = new SaveFileDialog();
         dlg.AddExtension = true;
         dlg.CheckPathExists = true;

         dlg.DefaultExt = "*.csv";
         dlg.Filter = "CSV(*.csv)|*.csv|XML(*.xml)|*.xml|Excel(*.xls)|*.xls";
         dlg.FilterIndex = 0;
         dlg.OverwritePrompt = true;
         dlg.RestoreDirectory = true;
                     dlg.Title = m_rm.getString("strExport");

                     DialogResult result = dlg.ShowDialog();
                     if(result == DialogResult.OK)
                     {
                        string strFileName = dlg.FileName;
                        if(strFileName.ToLower().EndsWith(".xml"))
                        {
                           exportToXml(strFileName);
                        }
                        else if(strFileName.ToLower().EndsWith(".xls"))
                        {
                           exportToCsv(strFileName, '\t');
                        }
                        else
                        {
                           exportToCsv(strFileName, ',');
                        }
                     }
      }

      /// <summary>
      /// This function exports the displayed values into a CSV-File.
      /// </summary>
      /// <param name="a_strFileName">The path and filename of the export file.</param>
      /// <param name="a_cSep">The separator char for CSV, for example TAB for Excel. The Comma for a own CSV element structure.</param>
      private void exportToCsv(string a_strFileName, char a_cSep)
      {
                  System.IO.StreamWriter writeFile = null;
         try 
         {
            writeFile = System.IO.File.CreateText(a_strFileName);
            string txt = "";

                        CTurboDataTable srcTable = m_ctrlGridControl.dataTable;

                        // write the comment line if any
                        if(m_LayoutManager.comment != null && m_LayoutManager.comment.comment.Length > 0)
                        {
                           string commentLine = m_LayoutManager.comment.comment.Replace(",", " ").Replace("\r", "").Replace("\n", "");
                           for(int loop = 1; loop < srcTable.getColumnCount(); loop++)
                              commentLine += a_cSep;
                           writeFile.WriteLine(commentLine);
                        }

            for(int loopcolumn = 0; loopcolumn < srcTable.getColumnCount(); loopcolumn++)
            {
               string columnName = srcTable.getColumnName(loopcolumn);
               if(txt != "")
                  txt += a_cSep;
               string temp = columnName;
               if(a_cSep == ',')
                  temp = temp.Replace(',', '.');
               txt += temp;
            }
            writeFile.WriteLine(txt);
            for(int loop1 = 0; loop1 < srcTable.getRowCount(); loop1++)
            {
               string[] columns = srcTable.getRowCopy(loop1);
               txt = "";
               foreach(string column in columns)
               {
                  if(txt != "")
                     txt += a_cSep;
                  string temp = column;
                  if(a_cSep == ',')
                     temp = temp.Replace(',', '.');
                  txt += temp;
               }
               writeFile.WriteLine(txt);
            }
         }
         catch(Exception exc)
         {
            MessageBox.Show(exc.Message, m_rm.getString("strError"), MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
         }
         finally
         {
            if(writeFile != null)
               writeFile.Close();
         }
      }

      /// <summary>
      /// Check if any string is null or empty
      /// </summary>
      /// <param name="a_strString">String to test</param>
      /// <returns>True if the string is null or empty.</returns>
      private bool isStringNullOrEmpty(string a_strString)
      {
         if(a_strString == null)
            return true;

         if(a_strString == "")
            return true;

         return false;
      }

      /// <summary>
      /// This function exports the displayed values into a Xml-File.
      /// </summary>
      /// <param name="a_strFileName">The path and filename of the export file.</param>
      private void exportToXml(string a_strFileName)
      {
         try 
         {
                  IXRIRIO.TurboDataSet.CTurboDataSet set = new TurboDataSet.CTurboDataSet(a_strFileName);
                  CTurboDataTable table = m_ctrlGridControl.dataTable;
                  int intern = 1;
                  ArrayList names = new ArrayList(m_LayoutManager.graphs.Length);
                  ArrayList ls = new ArrayList(m_LayoutManager.graphs.Length);
                  for(int loop = 0; loop < m_LayoutManager.graphs.Length; loop++)
                  {
                     string res = m_LayoutManager.graphs[loop].shortName;
                     if(res == "")
                     {
                        res = intern.ToString();
                        intern++;
                     }
                     while(names.Contains(res))
                     {
                        res += " "+intern;
                        intern++;
                     }
                     names.Add(res);
                     ls.Add(table.getColumnName(loop + 1));
                     table.setColumnName(loop + 1, Guid.NewGuid().ToString("D"));
                  }
                  for(int loop = 0; loop < m_LayoutManager.graphs.Length; loop++)
                  {
                     table.setColumnName(loop + 1, names[loop].ToString());
                  }
                  set.addTable(table);
            if(m_LayoutManager.comment != null && !isStringNullOrEmpty(m_LayoutManager.comment.comment))
            {
               set.changeTableName(m_ctrlGridControl.dataTable, m_LayoutManager.comment.comment);
            }
            else
            {
               set.changeTableName(m_ctrlGridControl.dataTable, "table");
            }       
                  set.saveXml(a_strFileName);
                  for(int loop = 0; loop < m_LayoutManager.graphs.Length; loop++)
                  {
                     table.setColumnName(loop + 1, Guid.NewGuid().ToString("D"));
                  }
                  for(int loop = 0; loop < m_LayoutManager.graphs.Length; loop++)
                  {
                     table.setColumnName(loop + 1, ls[loop].ToString());
                  }
         }
         catch(Exception exc)
         {
            MessageBox.Show(exc.Message, m_rm.getString("strError"), MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
         }
      }

      /// <summary>
      /// This function is automatically called when the visiblity of the control is changed.
      /// </summary>
      /// <param name="e">Transfer arguments.</param>
      protected override void OnVisibleChanged(System.EventArgs e) 
      {
         base.OnVisibleChanged (e);
         if(!Visible)
         {
            if(m_zoomInRect.Width != -1)
            {
               m_zoomInRect.Width = -1;
               m_bEscape = true;
               drawZoomRect();
            }
            m_LayoutManager.suspendLayout = true;
         }
         else
         {
            m_LayoutManager.suspendLayout = false;
            calculateLayout(false);
         }
      }

      /// <summary>
      /// This function is automatically called if the user use a scroll bar. The function computes the range between mini and maxi.
      /// </summary>
      /// <param name="sender">The object which checks the function below, for instance Object X.</param>
      /// <param name="e">Transfer arguments which is raised by <see cref="m_ctrlXScrollBar_Scroll"/>.</param>
      private void m_ctrlXScrollBar_Scroll(object sender, System.Windows.Forms.ScrollEventArgs e)
      {
         double smallChange = 2147483647.0 / m_LayoutManager.XAxe.absoluteRange;
         int structSize = (int)Math.Pow(10, Math.Floor(Math.Log10(smallChange)));
         m_LayoutManager.XAxe.currentMin = ((double)e.NewValue) / structSize + m_LayoutManager.XAxe.absoluteMin;
         if(e.NewValue != m_ctrlXScrollBar.Value)
         {
            m_bPreview = true;
            m_bInScrolling = true;
         }
         else
         {
            m_bPreview = false;
            m_bInScrolling = false;
         }
         calculateLayout(false);
         invalidateNow();
      }

      /// <summary>
      /// This function is automatically called if the mouse pointer leaves the client area.
      /// </summary>
      /// <param name="e">Transfer arguments.</param>
      protected override void OnMouseLeave(System.EventArgs e)
      {
         if(m_LayoutManager.enableLegendButtons)
         {
            foreach(CLegendItem item in m_LayoutManager.legendItems)
            {
               if(item.style == TLegendBorderStyle.HighLight)
               {
                  item.style = TLegendBorderStyle.Raised;
                  Graphics graphics = CreateGraphics();
                  m_LayoutManager.currentStringExGDI = new CStringExGDI(graphics);
                  item.paint(graphics, m_LayoutManager, false);
                  graphics.Dispose();
               }
            }
         }
         
         base.OnMouseLeave (e);
      }

      /// <summary>
      /// This function locks the units of the y-axes that they all have the same proportion. 
      /// </summary>
      /// <param name="sender">The object which checks the function below, for instance Object X.</param>
      /// <param name="e">Transfer arguments which is raised by <see cref="m_ctrlLockButton_Click"/>.</param>
      private void m_ctrlLockButton_Click(object sender, System.EventArgs e) 
      {
         m_bLocked = !m_bLocked;
         setLockImage();
      }

      private void setLockImage() 
      {
         if (m_bLocked)
            m_ctrlLockButton.Image = m_ctrlLockedImage;
         else
            m_ctrlLockButton.Image = m_ctrlUnlockedImage;
      }

      /// <summary>
      /// This function is called when the mouse button is pressed down above the m_ctrlLockButton. The y-axes are marked as red. 
      /// </summary>
      /// <param name="sender">The object which checks the function below, for instance Object X.</param>
      /// <param name="e">Transfer arguments which is raised by <see cref="m_ctrlLockButton_MouseDown"/>.</param>
      private void m_ctrlLockButton_MouseDown(object sender, System.Windows.Forms.MouseEventArgs e) 
      {
         highlightYAxes(true);
      }

      /// <summary>
      /// This function is called when the mouse button is released above the m_ctrlLockButton. All marked y-axes are displayed in the control text color. 
      /// </summary>
      /// <param name="sender">The object which checks the function below, for instance Object X.</param>
      /// <param name="e">Transfer arguments which is raised by <see cref="m_ctrlLockButton_MouseUp"/>.</param>
      private void m_ctrlLockButton_MouseUp(object sender, System.Windows.Forms.MouseEventArgs e) 
      {
         highlightYAxes(false);
      }

      /// <summary>
      /// This function computes the arrangement of, the description of the axes and graphs, the legend region and the graph region. 
      /// </summary>
      /// <param name="a_bUpdateDataTable">True to update the data table if the value table is displayed.</param>
      public void calculateLayout(bool a_bUpdateDataTable)
      {
         if(m_bValueTableMode == true)
         {
            if(a_bUpdateDataTable == true)
               updateDataTable();
         }
         Graphics graphics = CreateGraphics();
         m_LayoutManager.calculateLayout(graphics, new Rectangle(this.ClientRectangle.Left, this.ClientRectangle.Top, this.ClientRectangle.Width - 1, this.ClientRectangle.Height - 1));
         updateXScrollbar();
         graphics.Dispose();
      }

      /// <summary>
      /// This function is called when the control is resized. It's automatically computed and redisplayed marked items.
      /// </summary>
      /// <param name="e">Transfer arguments.</param>
      protected override void OnResize(System.EventArgs e)
      {
         if(layoutManager != null)
         {
            base.SuspendLayout();
            base.OnResize(e);
            calculateLayout(false);
            base.ResumeLayout();
            invalidateNow();
         }
      }

      /// <summary>
      /// This function handles the release of the left mouse button. It opens the properties of a pressed legend item and zooms the display area in or out.
      /// </summary>
      /// <param name="e">Transfer arguments.</param>
      protected override void OnMouseUp(MouseEventArgs e)
      {
         base.OnMouseUp (e);
         if(m_bValueTableMode != false)
            return;

                  if(e.Button != MouseButtons.Left)
                     return;
                  m_nSelectedLine = -1;
         if(m_bPreview == true)
         {
            m_bPreview = false;
            invalidateNow();
         }
         if(m_LayoutManager.pressedLegendNr >= 0)
         {
            CLegendItem item = m_LayoutManager.legendItems[m_LayoutManager.pressedLegendNr];
            CGraph graph = item.graph;
            m_LayoutManager.pressedLegendNr = -1;
            item.style = TLegendBorderStyle.Raised;
            Graphics graphics = CreateGraphics();
            m_LayoutManager.currentStringExGDI = new CStringExGDI(graphics);
            item.paint(graphics, m_LayoutManager, false);
            graphics.Dispose();
            if(graph is CLineGraph)
            {
               CLineGraph lineGraph = (CLineGraph)graph;
               CGraphPropertiesDlg dlg = new CGraphPropertiesDlg(m_rm, graph.name.Replace('\x00b6', ' '), graph.color, graph.visible, lineGraph.dashStyle, lineGraph.drawPointStyle, lineGraph.tension);
               if(dlg.ShowDialog() == DialogResult.OK)
               {
                  graph.color = dlg.color;
                  graph.visible = dlg.graphVisible;
                  lineGraph.dashStyle = dlg.dashStyle;
                  lineGraph.drawPointStyle = dlg.drawPointStyle;
                  lineGraph.tension = dlg.tension;
               }
            }
            invalidateNow();
         }
         if(Math.Abs(e.X - m_MouseDownPos.X) < 3 && Math.Abs(e.Y - m_MouseDownPos.Y) < 3)
         {
            if(m_LayoutManager.graphRect.Contains(m_MouseDownPos.X, m_MouseDownPos.Y))
            {
               if(m_ctrlZoomInRadioButton.Checked)
               {
                  double fZoomFactor = 2.0;
                  checkZoomInFactorX(ref fZoomFactor);
                  checkZoomInFactorY(null, ref fZoomFactor);
                  if(fZoomFactor > 1)
                  {
                     zoomInX(fZoomFactor, m_MouseDownPos.X);
                     zoomInY(null, fZoomFactor, m_MouseDownPos.Y);
                     calculateLayout(false);
                     invalidateNow();
                  }
               }
               if(m_ctrlZoomOutRadioButton.Checked)
               {
                  double fZoomOutFactor = 2.0;
                  checkZoomOutFactorX(ref fZoomOutFactor);
                  checkZoomOutFactorY(null, ref fZoomOutFactor);
                  if(fZoomOutFactor > 1)
                  {
                     zoomOutX(fZoomOutFactor);
                     zoomOutY(null, fZoomOutFactor);
                     calculateLayout(false);
                     invalidateNow();
                  }
               }
            }
            RectangleF rect = m_LayoutManager.XAxe.rect;
            rect.Width -= rect.Right - m_LayoutManager.XAxe.innerTop;
            if(rect.Contains(e.X, e.Y) && e.Y > m_LayoutManager.XAxe.middle - 5 && e.Y < m_LayoutManager.XAxe.middle + 5)
            {
               if(m_ctrlZoomInRadioButton.Checked)
               {
                  double fZoomFactor = 2.0;
                  checkZoomInFactorX(ref fZoomFactor);
                  zoomInX(fZoomFactor, float.NaN);
                  int nMoveX = (int)(m_LayoutManager.graphRect.Left + m_LayoutManager.graphRect.Width/2) - e.X;
                  scrollX(nMoveX);
                  calculateLayout(false);
                  invalidateNow();
               }
               if(m_ctrlZoomOutRadioButton.Checked)
               {
                  double fZoomOutFactor = 2.0;
                  checkZoomOutFactorX(ref fZoomOutFactor);
                  zoomOutX(fZoomOutFactor);
                  calculateLayout(false);
                  invalidateNow();
               }
            }

            foreach(CYAxe axe in m_LayoutManager.YAxes)
            {
               RectangleF rect2 = axe.rect;
               rect2.Height -= axe.innerTop;
               rect2.Y += axe.innerTop;
               if(rect2.Contains(e.X, e.Y) && e.X > axe.middle - 5 && e.X < axe.middle + 5)
               {
                  if(m_ctrlZoomInRadioButton.Checked)
                  {
                     double fZoomFactor = 2.0;
                     checkZoomInFactorY(axe, ref fZoomFactor);
                     zoomInY(axe, fZoomFactor, e.Y);
                     int nMoveY = (int)(m_LayoutManager.graphRect.Top + m_LayoutManager.graphRect.Height/2) - e.Y;
                     scrollY(axe, nMoveY);
                     calculateLayout(false);
                     invalidateNow();
                     int sizeX = -1;
                     if(m_LayoutManager.YAxes.Length > 1 && m_LayoutManager.YAxes[1] == axe)
                        sizeX = 1;
                     Point pos = PointToScreen(new Point((int)(axe.middle + 0.5f) + sizeX, e.Y));
                     Cursor.Position = pos;
                  }
                  if(m_ctrlZoomOutRadioButton.Checked)
                  {
                     double fZoomOutFactor = 2.0;
                     checkZoomOutFactorY(axe, ref fZoomOutFactor);
                     zoomOutY(axe, fZoomOutFactor);
                     calculateLayout(false);
                     invalidateNow();
                     int sizeX = -1;
                     if(m_LayoutManager.YAxes.Length > 1 && m_LayoutManager.YAxes[1] == axe)
                        sizeX = 1;
                     Point pos = PointToScreen(new Point((int)(axe.middle + 0.5f) + sizeX, e.Y));
                     Cursor.Position = pos;
                  }
               }
            }
         }
         else if(m_LayoutManager.graphRect.Contains(m_MouseDownPos.X, m_MouseDownPos.Y) && m_ctrlZoomInRadioButton.Checked && m_bEscape == false)
         {
            zoomInZoomRect();
         }
         m_bEscape = false;
      }

      /// <summary>
      /// This function is called if the zoom to the original display size / 1 : 1 is changed.
      /// </summary>
      /// <param name="sender">The object which checks the function below, for instance Object X.</param>
      /// <param name="e">Transfer arguments which is raised by <see cref="m_ctrlZoom11Button_Click"/>.</param>
      private void m_ctrlZoom11Button_Click(object sender, System.EventArgs e) 
      {
         m_LayoutManager.XAxe.currentMin = m_LayoutManager.XAxe.defaultMin;
         m_LayoutManager.XAxe.currentRange = m_LayoutManager.XAxe.defaultRange;
         foreach(CYAxe axe in m_LayoutManager.YAxes)
         {
            axe.currentMin = axe.defaultMin;
            axe.currentRange = axe.defaultRange;
         }
         invalidateNow();
         calculateLayout(false);
      }

      /// <summary>
      /// This function fits all displayed graph values respectively to the size of the complete display area. 
      /// </summary>
      /// <param name="sender">The object which checks the function below, for instance Object X.</param>
      /// <param name="e">Transfer arguments which is raised by <see cref="m_ctrlFitToSizeButton_Click"/>.</param>
      private void m_ctrlFitToSizeButton_Click(object sender, System.EventArgs e) 
      {
         double minX = double.MaxValue; 
         double maxX = double.MinValue;
         foreach(CGraph graph in m_LayoutManager.graphs)
         {
            bool bBarGraph = graph is CBarGraph;
            foreach(CGraphPoint point in graph.points)
            {
               if(!bBarGraph && !point.bVisible)
                  continue;
               if(point.X > maxX)
                  maxX = point.X;
               if(point.X < minX)
                  minX = point.X;
            }
         }
         if(minX != double.MaxValue && maxX != double.MinValue)
         {
            if(minX < m_LayoutManager.XAxe.absoluteMin)
               minX = m_LayoutManager.XAxe.absoluteMin;
            if(minX > m_LayoutManager.XAxe.absoluteMax - m_LayoutManager.XAxe.minimumRange)
               minX = m_LayoutManager.XAxe.absoluteMax - m_LayoutManager.XAxe.minimumRange;
            if(maxX > m_LayoutManager.XAxe.absoluteMax)
               maxX = m_LayoutManager.XAxe.absoluteMax;
            double currentRange = maxX - minX;
            if(currentRange < m_LayoutManager.XAxe.minimumRange)
            {
               double invMin =  m_LayoutManager.XAxe.minimumRange - currentRange;
               currentRange = m_LayoutManager.XAxe.minimumRange;
               minX -= invMin/2;
            }
            m_LayoutManager.XAxe.currentMin = minX;
            m_LayoutManager.XAxe.currentRange = currentRange;
         }
         zoomYFitUnlocked();
         invalidateNow();
         calculateLayout(false);
      }

      /// <summary>
      /// This function fits every y-axis separately to the visible values of its graphs.
      /// </summary>
      private void zoomYFitUnlocked()
      {
                  foreach(CYAxe axe in m_LayoutManager.YAxes)
                  {
                     double minY = double.MaxValue; 
                     double maxY = double.MinValue;
            foreach(CGraph graph in m_LayoutManager.graphs)
            {
               if(graph.YAxe != axe)
                  continue;
               if(!graph.visible)
                  continue;
               foreach(CGraphPoint point in graph.points)
               {
                  if(!point.bVisible)
                     continue;
                        if(point.Y > maxY)
                           maxY = point.Y;
                        if(point.Y < minY)
                           minY = point.Y;
                     }
                  }
                  if(minY != double.MaxValue && maxY != double.MinValue)
                  {
                     double deltaY = maxY - minY;
                     maxY += deltaY*0.05;
                     minY -= deltaY*0.05;
                     if(minY < axe.absoluteMin)
                        minY = axe.absoluteMin;
                     if(maxY > axe.absoluteMax)
                        maxY = axe.absoluteMax;
                     double currentRange = maxY - minY;
                     if(currentRange < axe.minimumRange)
                     {
                        double invMin = axe.minimumRange - currentRange;
                        currentRange = axe.minimumRange;
                        minY -= invMin/2;
                     }
                     axe.currentMin = minY;
                     axe.currentRange = currentRange;
                  }
               }
            }

      /// <summary>
      /// This function checks the escape function of a keyboard input.
      /// </summary>
      /// <param name="sender">The object which checks the function below, for instance Object X.</param>
      /// <param name="e">Transfer arguments which is raised by <see cref="Control_KeyPress"/>.</param>
      private void Control_KeyPress(object sender, KeyPressEventArgs e)
      {
         m_bEscape = true;
         if(e.KeyChar == 27 && m_zoomInRect.Width != -1)
         {
            m_zoomInRect.Width = -1;
            drawZoomRect();
         }
      }

      private string getMousePosAsCooridnates(MouseEventArgs e)
      {
         double fX = m_LayoutManager.XAxe.convertScreenXToValueX(e.X);
         string res = m_LayoutManager.XAxe.name + ":" + m_LayoutManager.XAxe.getPrintNumberString(fX);
         if(m_LayoutManager.XAxe.unit != "")
            res += " " + m_LayoutManager.XAxe.unit;
         foreach(CYAxe axe in m_LayoutManager.YAxes)
         {
            double fY = axe.convertScreenYToValueY(e.Y);
            res += "\r\n" + axe.name + ":" + axe.getPrintNumberString(fY);
            if(axe.unit != "")
               res += " " + axe.unit;
         }
         return res;
      }

      /// <summary>
      /// This function inititates the selected tool as mouse cursor and changes it during runtime. Moreover an Tooltip is displayed when ever, the mouse cursor is moved.
      /// </summary>
      /// <param name="e">Transfer arguments which is raised by <see cref="selectCurrentMouseCursorAndTooltip"/>.</param>
      private void selectCurrentMouseCursorAndTooltip(MouseEventArgs e)
      {
         string tooltip = "";
         Cursor cursor = Cursors.Arrow;
         if(m_LayoutManager.graphRect.Contains(e.X, e.Y))
         {
            tooltip = getMousePosAsCooridnates(e);
            if(m_ctrlZoomInRadioButton.Checked)
               cursor = m_ctrlZoomInCursor;
            if(m_ctrlZoomOutRadioButton.Checked)
               cursor = m_ctrlZoomOutCursor;
            if(m_ctrlPanRadioButton.Checked)
               cursor = m_ctrlHandCursor;
            if(m_ctrlSelectRadioButton.Checked)
            {
               cursor = Cursors.Cross;
               if(getXLineNr(e.X, e.Y) >= 0)
                  cursor = Cursors.VSplit;
            }
         }
         else
         {
            RectangleF rect = m_LayoutManager.XAxe.rect;
            rect.Width -= rect.Right - m_LayoutManager.XAxe.innerTop;
            if(rect.Contains(e.X, e.Y) && e.Y > m_LayoutManager.XAxe.middle - 5 && e.Y < m_LayoutManager.XAxe.middle + 5)
            {
               if(m_ctrlZoomInRadioButton.Checked)
               {
                  cursor = m_ctrlZoomInXCursor;
                  tooltip = "ZoomIn X";
               }
               if(m_ctrlZoomOutRadioButton.Checked)
               {
                  cursor = m_ctrlZoomOutXCursor;
                  tooltip = "ZoomOut X";
               }
               if(m_ctrlPanRadioButton.Checked || m_ctrlSelectRadioButton.Checked)
               {
                  cursor = m_ctrlHandXCursor;
                  tooltip = "Scroll X";
               }
            }
            foreach(CYAxe axe in m_LayoutManager.YAxes)
            {
               RectangleF rect2 = axe.rect;
               rect2.Height -= axe.innerTop;
               rect2.Y += axe.innerTop;
               if(rect2.Contains(e.X, e.Y) && e.X > axe.middle - 5 && e.X < axe.middle + 5)
               {
                  if(m_ctrlZoomInRadioButton.Checked)
                  {
                     cursor = m_ctrlZoomInYCursor;
                     tooltip = "ZoomIn Y";
                  }
                  if(m_ctrlZoomOutRadioButton.Checked)
                  {
                     cursor = m_ctrlZoomOutYCursor;
                     tooltip = "ZoomOut Y";
                  }
                  if(m_ctrlPanRadioButton.Checked || m_ctrlSelectRadioButton.Checked)
                  {
                     cursor = m_ctrlHandYCursor;
                     tooltip = "Scroll Y";
                  }
               }
            }
         }
         Cursor = cursor;
         if(m_bToolTips)
            m_ctrlToolTip.SetToolTip(this, tooltip);
      }

      /// <summary>
      /// This function updates the scroll bar in x-direction.
      /// </summary>
      private void updateXScrollbar()
      {
         m_ctrlXScrollBar.Enabled = m_LayoutManager.XAxe.absoluteRange > m_LayoutManager.XAxe.currentRange + 0.000000001;
         double smallChange = 2147483647.0 / m_LayoutManager.XAxe.absoluteRange;
         int structSize = (int)Math.Pow(10, Math.Floor(Math.Log10(smallChange)));
         m_ctrlXScrollBar.Minimum = 0;
         m_ctrlXScrollBar.Maximum = (int)(m_LayoutManager.XAxe.absoluteRange*structSize) - 1;
         m_ctrlXScrollBar.LargeChange = (int)(m_LayoutManager.XAxe.currentRange*structSize);
         m_ctrlXScrollBar.SmallChange = (int)(m_LayoutManager.XAxe.currentRange*structSize)/4;
         m_ctrlXScrollBar.Value = (int)((m_LayoutManager.XAxe.currentMin - m_LayoutManager.XAxe.absoluteMin)*structSize);
      }

      /// <summary>
      /// This function makes a negative width or height positive and moves the origin accordingly.
      /// </summary>
      /// <param name="a_rect">The rectangular which contains the display area.</param>
      private void normalizeRect(ref Rectangle a_rect)
      {
         if(a_rect.Width < 0)
         {
            a_rect.Width *= -1;
            a_rect.X -= a_rect.Width;
         }
         if(a_rect.Height < 0)
         {
            a_rect.Height *= -1;
            a_rect.Y -= a_rect.Height;
         }
      }

      /// <summary>
      /// This function scrolls the display area with all graphic items either to the right or the left. 
      /// </summary>
      /// <param name="a_nOffset">Specifies the the pixel move alongside the x-axis"</param>
      private void scrollX(int a_nOffset)
      {
         double newVal = m_LayoutManager.XAxe.currentMin - a_nOffset*(m_LayoutManager.XAxe.currentRange / m_LayoutManager.graphRect.Width);
         newVal = Math.Min(newVal, m_LayoutManager.XAxe.absoluteMax - m_LayoutManager.XAxe.currentRange);
         newVal = Math.Max(newVal, m_LayoutManager.XAxe.absoluteMin);
         m_LayoutManager.XAxe.currentMin = newVal;
      }

      /// <summary>
      /// This function scrolls the display area with all graphic items either up or down. 
      /// </summary>
      /// <param name="a_yaxe">Specifies the the y-axe to adjust</param>
      /// <param name="a_nOffset">Specifies the the pixel move alongside the y-axis"</param>
      private void scrollY(CYAxe a_yaxe, int a_nOffset)
      {
         if(m_bLocked == true || a_yaxe == null)
         {
            double fPixelPos = (double)a_nOffset;
            foreach(CYAxe yaxe in m_LayoutManager.YAxes)
            {
               double fFactor = yaxe.currentRange / m_LayoutManager.graphRect.Height;
               double fOffset = fPixelPos * fFactor;
               double newVal = yaxe.currentMin + fOffset;
               newVal = Math.Min(newVal, yaxe.absoluteMax - yaxe.currentRange);
               newVal = Math.Max(newVal, yaxe.absoluteMin);
               fOffset = newVal - yaxe.currentMin;
               fPixelPos = fOffset / fFactor;
            }
            foreach(CYAxe yaxe in m_LayoutManager.YAxes)
            {
               double newVal = yaxe.currentMin + fPixelPos * (yaxe.currentRange / m_LayoutManager.graphRect.Height);
               newVal = Math.Min(newVal, yaxe.absoluteMax - yaxe.currentRange);
               newVal = Math.Max(newVal, yaxe.absoluteMin);
               yaxe.currentMin = newVal;
            }
         }
         else
         {
            double fFactor = a_yaxe.currentRange / m_LayoutManager.graphRect.Height;
            double fOffset = a_nOffset * fFactor;
            double newVal = a_yaxe.currentMin + fOffset;
            newVal = Math.Min(newVal, a_yaxe.absoluteMax - a_yaxe.currentRange);
            newVal = Math.Max(newVal, a_yaxe.absoluteMin);
            a_yaxe.currentMin = newVal;
         }
      }

      /// <summary>
      /// This function marks the y-axes either as red or in the control text color. 
      /// </summary>
      /// <param name="a_bHighlight">True if the axes are highlighted.</param>
      private void highlightYAxes(bool a_bHighlight)
      {
         foreach(CYAxe axe in m_LayoutManager.YAxes)
         {
            if(a_bHighlight)
               axe.color = Color.Red;
            else
               axe.color = SystemColors.ControlText;
         }
         invalidateNow();
      }

      /// <summary>
      /// This function determines the x-line at the given position.
      /// </summary>
      /// <param name="a_nX">The x screen position.</param>
      /// <param name="a_nY">The y screen position.</param>
      /// <returns>The index of the x-line at the position or -1 if there is none.</returns>
      private int getXLineNr(int a_nX, int a_nY)
      {
         if(!m_LayoutManager.graphRect.Contains(new PointF(a_nX, a_nY)))
            return -1;
         int nr = -1;
         foreach(double d in m_XLinePosArray)
         {
            nr++;
            if(d < m_LayoutManager.XAxe.currentMin || d > m_LayoutManager.XAxe.currentMax)
               continue;
            int screenX = (int)(m_LayoutManager.XAxe.convertValueXToScreenX(d) + 0.5f);
            if(screenX > a_nX - 2 && screenX < a_nX + 2)
               return nr;
         }
         return -1;
      }

      /// <summary>
      /// This property returns the CLayoutManager instance which stores all informtion about the diagram: X-/Y-Axe and graphs.
      /// </summary>
      public CLayoutManager layoutManager
      {
         get
         {
            return m_LayoutManager;
         }
      }

      /// <summary>
      /// This property returns or sets whether x-lines are enabled. Disabling removes all x-lines.
      /// </summary>
      public bool enableXLines
      {
         get
         {
            return m_bEnableXLines;
         }
         set
         {
            m_bEnableXLines = value;
            if(value == false)
               XLines.Clear();
            invalidateNow();
         }
      }

      /// <summary>
      /// This property determines if the poperty unlock button either clickable or not.
      /// </summary>
      public bool unlockYAvailable
      {
         get
         {
            return m_bUnlockYAvailable;
         }
         set
         {
            m_bUnlockYAvailable = value;
            initFunctionControls();
            invalidateNow();
         }
      }

      /// <summary>
      /// This property determines if the value button displayed or not.
      /// </summary>
      public bool valueTableAvailable
      {
         get
         {
            return m_bValueTableAvailable;
         }
         set
         {
            m_bValueTableAvailable = value;
            m_ctrlValuesButton.Visible = value;
         }
      }

      /// <summary>
      /// This property determines if the y-axes are locked or not. 
      /// </summary>
      public bool YLocked
      {
         get
         {
            return m_bLocked;
         }
         set
         {
            m_bLocked = value;
            setLockImage();
         }
      }

      /// <summary>
      /// This function prints the diagram into the given rectangle.
      /// </summary>
      /// <param name="a_graphics">The object graphics which is used to draw within it.</param>
      /// <param name="a_Rect">The layout rectangular.</param>
      public void print(Graphics a_graphics, RectangleF a_Rect)
      {
         bool bEnableLegendButtons = m_LayoutManager.enableLegendButtons;
         PointF oldDist1 = m_LayoutManager.dist1;
         PointF oldArrowSize = m_LayoutManager.arrowSize;
         PointF oldDrawPointSize = m_LayoutManager.drawPointSize;
         bool[] arBZoomArea = new bool[m_LayoutManager.YAxes.Length];
         for(int loop = 0; loop < arBZoomArea.Length; loop++)
            arBZoomArea[loop] = m_LayoutManager.YAxes[loop].showZoomArea;
         bool bSuspendLayout = m_LayoutManager.suspendLayout;

         m_LayoutManager.enableLegendButtons = false;
         m_LayoutManager.dist1 = new PointF(4.0f*a_graphics.DpiX/72.0f, 4.0f*a_graphics.DpiX/72.0f);
         m_LayoutManager.arrowSize = new PointF(12.0f*a_graphics.DpiX/72.0f, 12.0f*a_graphics.DpiX/72.0f);
         m_LayoutManager.drawPointSize = new PointF(6.0f*a_graphics.DpiX/72.0f, 6.0f*a_graphics.DpiX/72.0f);
         for(int loop = 0; loop < m_LayoutManager.YAxes.Length; loop++)
            m_LayoutManager.YAxes[loop].showZoomArea = false;

         m_LayoutManager.scrollBarX = null;
         m_LayoutManager.functionControl = null;
         m_LayoutManager.suspendLayout = false;
         a_graphics.FillRectangle(SystemBrushes.Control, a_Rect);
         m_LayoutManager.calculateLayout(a_graphics, a_Rect);
         m_LayoutManager.paint(a_graphics, false);

         m_LayoutManager.suspendLayout = bSuspendLayout;
         m_LayoutManager.functionControl = m_ctrlButtonPanel;
         m_LayoutManager.scrollBarX = m_ctrlXScrollBar;
         for(int loop = 0; loop < arBZoomArea.Length; loop++)
            m_LayoutManager.YAxes[loop].showZoomArea = arBZoomArea[loop];
         m_LayoutManager.drawPointSize = oldDrawPointSize;
         m_LayoutManager.arrowSize = oldArrowSize;
         m_LayoutManager.dist1 = oldDist1;
         m_LayoutManager.enableLegendButtons = bEnableLegendButtons;
         calculateLayout(false);
         invalidateNow();
      }

      /// <summary>
      /// This function returns the data table shown in the value table mode.
      /// </summary>
      /// <returns>A reference to the data table or null if the value table is not displayed.</returns>
      public CTurboDataTable getDataTable()
      {
               if(m_bValueTableMode == false)
                  return null;
         return m_ctrlGridControl.dataTable;
      }

      /// <summary>
      /// This function updates the data table when the values are changed by the user.
      /// </summary>
      public void updatedDataTable()
      {
               if(m_bValueTableMode == false)
                  return;
               m_ctrlGridControl.updatedDataTable(true);
         m_ctrlGridControl.calcacuteAllFittingColumnWidths(60, 600);
      }

      /// <summary>
      /// This function forces the repaint immediately.
      /// </summary>
      public void invalidateNow()
      {
         this.Invalidate(true);
      }

      /// <summary>
      /// This function ensure that the x values of diagram were fully displayed.
      /// </summary>
      /// <param name="a_fX">X value of the diagram.</param>
      /// <param name="a_bForce">Not evaluated.</param>
      public void ensureVisibleX(double a_fX, bool a_bForce)
      {
         if(m_LayoutManager.XAxe.currentMax >= a_fX)
            return;
         if(m_bInScrolling)
            return;
         if((int)m_LayoutManager.XAxe.rect.Width == 0)
            return;
         bool bOnMaximum = false;
         int maxPasses = (m_ctrlXScrollBar.Maximum - m_ctrlXScrollBar.Minimum)/(int)m_LayoutManager.XAxe.rect.Width; // maximum pixel pass to move in a redraw
         maxPasses *= m_ctrlXScrollBar.Height;
         maxPasses++;
         if(m_ctrlXScrollBar.Value + m_ctrlXScrollBar.LargeChange >= m_ctrlXScrollBar.Maximum - maxPasses) // scrollbar on most right position
            bOnMaximum = true;
         if(m_LayoutManager.XAxe.absoluteMax < a_fX)
            m_LayoutManager.XAxe.absoluteRange = a_fX - m_LayoutManager.XAxe.absoluteMin;
         if(bOnMaximum)
            m_LayoutManager.XAxe.currentMin = m_LayoutManager.XAxe.absoluteMax - m_LayoutManager.XAxe.currentRange;
         calculateLayout(false);
      }

      /// <summary>
      /// This function sets the language for the language dependet resources.
      /// </summary>
      /// <param name="a_strLanguage">Language string to set</param>
      public void setLanguage(string a_strLanguage)
      {
         m_rm.setLanguage(a_strLanguage);
         m_ctrlToolTip.SetToolTip(this.m_ctrlValuesButton, m_rm.getString("m_ctrlValuesButton_tooltip"));
         m_ctrlToolTip.SetToolTip(this.m_ctrlGraphButton, m_rm.getString("m_ctrlGraphButton_tooltip"));
         m_ctrlToolTip.SetToolTip(this.m_ctrlExportButton, m_rm.getString("m_ctrlExportButton_tooltip"));
         m_ctrlToolTip.SetToolTip(this.m_ctrlZoomInRadioButton, m_rm.getString("m_ctrlZoomInRadioButton_tooltip"));
         m_ctrlToolTip.SetToolTip(this.m_ctrlZoomOutRadioButton, m_rm.getString("m_ctrlZoomOutRadioButton_tooltip"));
         m_ctrlToolTip.SetToolTip(this.m_ctrlPanRadioButton, m_rm.getString("m_ctrlPanRadioButton_tooltip"));
         m_ctrlToolTip.SetToolTip(this.m_ctrlSelectRadioButton, m_rm.getString("m_ctrlSelectRadioButton_tooltip"));
         m_ctrlToolTip.SetToolTip(this.m_ctrlZoom11Button, m_rm.getString("m_ctrlZoom11Button_tooltip"));
         m_ctrlToolTip.SetToolTip(this.m_ctrlLockButton, m_rm.getString("m_ctrlLockButton_tooltip"));
         m_ctrlToolTip.SetToolTip(this.m_ctrlFitToSizeButton, m_rm.getString("m_ctrlFitToSizeButton_tooltip"));
      }

      /// <summary>
      /// This property returns or sets whether the coordinate tooltips are shown.
      /// </summary>
      public bool toolTips
      {
         get
         {
            return m_bToolTips;
         }
         set
         {
            m_bToolTips = value;
         }
      }

      /// <summary>
      /// This property returns or sets the ArrayList of all defined values of x-lines in the diagram.
      /// </summary>
      public ArrayList XLines
      {
         get
         {
            return m_XLinePosArray;
         }
         set
         {
            m_XLinePosArray = value;
         }
      }

      /// <summary>
      /// This function limits the zoom out factor so the x-axis doesn't exceed its absolute range.
      /// </summary>
      /// <param name="a_fZoomOutFactor">The out factor.</param>
      private void checkZoomOutFactorX(ref double a_fZoomOutFactor)
      {
         double currentRange = m_LayoutManager.XAxe.currentRange*a_fZoomOutFactor;
         if(currentRange > m_LayoutManager.XAxe.absoluteRange)
         {
            a_fZoomOutFactor = m_LayoutManager.XAxe.absoluteRange/m_LayoutManager.XAxe.currentRange;
         }
      }

      /// <summary>
      /// Limits the zoom out factor so the y-axes don't exceed their absolute range.
      /// </summary>
      /// <param name="a_yaxe">Reference to the axe.</param>
      /// <param name="a_fZoomOutFactor">The out factor.</param>
      private void checkZoomOutFactorY(CYAxe a_yaxe, ref double a_fZoomOutFactor)
      {
         if(a_yaxe == null || m_bLocked == true)
         {
            foreach(CYAxe yaxe in m_LayoutManager.YAxes)
            {
               double currentRange = yaxe.currentRange*a_fZoomOutFactor;
               if(currentRange > yaxe.absoluteRange)
               {
                  a_fZoomOutFactor = yaxe.absoluteRange/yaxe.currentRange;
               }
            }
         }
         else
         {
            double currentRange = a_yaxe.currentRange*a_fZoomOutFactor;
            if(currentRange > a_yaxe.absoluteRange)
            {
               a_fZoomOutFactor = a_yaxe.absoluteRange/a_yaxe.currentRange;
            }
         }
      }

      /// <summary>
      /// Zoom out for x-Axe.
      /// </summary>
      /// <param name="a_fZoomOutFactor">The out factor.</param>
      private void zoomOutX(double a_fZoomOutFactor)
      {
         if(a_fZoomOutFactor > 1)
         {
            double currentRange = m_LayoutManager.XAxe.currentRange*a_fZoomOutFactor;
            double currentMin = m_LayoutManager.XAxe.currentMin - m_LayoutManager.XAxe.currentRange/2;
            if(currentMin < m_LayoutManager.XAxe.absoluteMin)
               currentMin = m_LayoutManager.XAxe.absoluteMin;
            if(currentMin + currentRange > m_LayoutManager.XAxe.absoluteMax)
               currentMin = m_LayoutManager.XAxe.absoluteMax - currentRange;
            m_LayoutManager.XAxe.currentMin = currentMin;
            m_LayoutManager.XAxe.currentRange = currentRange;
         }
      }

      /// <summary>
      /// Zoom out for y-Axe.
      /// </summary>
      /// <param name="a_yaxe">Y-Axe to adjust</param>
      /// <param name="a_fZoomOutFactor">The out factor.</param>
      private void zoomOutY(CYAxe a_yaxe, double a_fZoomOutFactor)
      {
         if(a_fZoomOutFactor > 1)
         {
            if(a_yaxe == null || m_bLocked == true)
            {
               foreach(CYAxe yaxe in m_LayoutManager.YAxes)
               {
                  double currentRange = yaxe.currentRange*a_fZoomOutFactor;
                  double currentMin = yaxe.currentMin - yaxe.currentRange/2;
                  if(currentMin < yaxe.absoluteMin)
                     currentMin = yaxe.absoluteMin;
                  if(currentMin + currentRange > yaxe.absoluteMax)
                     currentMin = yaxe.absoluteMax - currentRange;
                  yaxe.currentMin = currentMin;
                  yaxe.currentRange = currentRange;
               }
            }
            else
            {
               double currentRange = a_yaxe.currentRange*a_fZoomOutFactor;
               double currentMin = a_yaxe.currentMin - a_yaxe.currentRange/2;
               if(currentMin < a_yaxe.absoluteMin)
                  currentMin = a_yaxe.absoluteMin;
               if(currentMin + currentRange > a_yaxe.absoluteMax)
                  currentMin = a_yaxe.absoluteMax - currentRange;
               a_yaxe.currentMin = currentMin;
               a_yaxe.currentRange = currentRange;
            }
         }
      }

      /// <summary>
      /// Zoom in for x-Axe.
      /// </summary>
      /// <param name="a_fZoomFactor">The factor to zoom in.</param>
      /// <param name="a_fCenterXPos">The screen x-position to zoom around or NaN.</param>
      private void zoomInX(double a_fZoomFactor, float a_fCenterXPos)
      {
         if(a_fZoomFactor > 1)
         {
            double currentRange = m_LayoutManager.XAxe.currentRange/a_fZoomFactor;
            if(currentRange < m_LayoutManager.XAxe.minimumRange)
               currentRange = m_LayoutManager.XAxe.minimumRange;
            if(float.IsNaN(a_fCenterXPos))
            {
               m_LayoutManager.XAxe.currentMin = m_LayoutManager.XAxe.currentMin + currentRange/2;
            }
            else
            {
               double cooridinate = m_LayoutManager.XAxe.convertScreenXToValueX(a_fCenterXPos) - currentRange/2.0;
               cooridinate = Math.Max(cooridinate, m_LayoutManager.XAxe.absoluteMin);
               cooridinate = Math.Min(cooridinate, m_LayoutManager.XAxe.absoluteMax - currentRange);
               m_LayoutManager.XAxe.currentMin = cooridinate;
            }
            m_LayoutManager.XAxe.currentRange = currentRange;
         }
      }

      /// <summary>
      /// Zoom in for y-Axe.
      /// </summary>
      /// <param name="a_yaxe">Y-Axe to adjust</param>
      /// <param name="a_fZoomFactor">The factor to zoom in.</param>
      /// <param name="a_fCenterYPos">The screen y-position to zoom around.</param>
      private void zoomInY(CYAxe a_yaxe, double a_fZoomFactor, float a_fCenterYPos)
      {
         if(a_fZoomFactor > 1)
         {
            if(m_bLocked == true || a_yaxe == null)
            {
               foreach(CYAxe yaxe in m_LayoutManager.YAxes)
               {
                  double currentRange = yaxe.currentRange/a_fZoomFactor;
                  if(currentRange < yaxe.minimumRange)
                     currentRange = yaxe.minimumRange;
                  if(a_yaxe != null)
                  {
                     yaxe.currentMin = yaxe.currentMin + currentRange/2;
                  }
                  else
                  {
                     double coordinate = yaxe.convertScreenYToValueY(a_fCenterYPos) - currentRange/2.0;
                     coordinate = Math.Max(coordinate, yaxe.absoluteMin);
                     coordinate = Math.Min(coordinate, yaxe.absoluteMax - currentRange);
                     yaxe.currentMin = coordinate;
                  }
                  yaxe.currentRange = currentRange;
               }
            }
            else
            {
               double currentRange = a_yaxe.currentRange/a_fZoomFactor;
               if(currentRange < a_yaxe.minimumRange)
                  currentRange = a_yaxe.minimumRange;
               a_yaxe.currentMin = a_yaxe.currentMin + currentRange/2;
               a_yaxe.currentRange = currentRange;
            }
         }
      }

      /// <summary>
      /// Limits the zoom in factor so the x-axe doesn't go below its minimum range.
      /// </summary>
      /// <param name="a_fZoomFactor">The factor to zoom in.</param>
      private void checkZoomInFactorX(ref double a_fZoomFactor)
      {
         double currentRange = m_LayoutManager.XAxe.currentRange/a_fZoomFactor;
         if(currentRange < m_LayoutManager.XAxe.minimumRange)
         {
            a_fZoomFactor = m_LayoutManager.XAxe.currentRange/m_LayoutManager.XAxe.minimumRange;
         }
      }

      /// <summary>
      /// Limits the zoom in factor so the y-axes don't go below their minimum range.
      /// </summary>
      /// <param name="a_yaxe">Reference to the axe.</param>
      /// <param name="a_fZoomFactor">The factor to zoom in.</param>
      private void checkZoomInFactorY(CYAxe a_yaxe, ref double a_fZoomFactor)
      {
         if(a_yaxe == null || m_bLocked == true)
         {
            foreach(CYAxe yaxe in m_LayoutManager.YAxes)
            {
               double currentRange = yaxe.currentRange/a_fZoomFactor;
               if(currentRange < yaxe.minimumRange)
               {
                  a_fZoomFactor = yaxe.currentRange/yaxe.minimumRange;
               }
            }
         }
         else
         {
            double currentRange = a_yaxe.currentRange/a_fZoomFactor;
            if(currentRange < a_yaxe.minimumRange)
            {
               a_fZoomFactor = a_yaxe.currentRange/a_yaxe.minimumRange;
            }
         }
      }

      /// <summary>
      /// This function zooms the x- and y-axes into the zoom rectangle.
      /// </summary>
      private void zoomInZoomRect()
      {
         double fZoomFactorY = (double)m_LayoutManager.graphRect.Height/(double)m_zoomInRect.Height;
         double fZoomFactorX = (double)m_LayoutManager.graphRect.Width/(double)m_zoomInRect.Width;
         checkZoomInFactorX(ref fZoomFactorX);
         checkZoomInFactorY(null, ref fZoomFactorY);
         if(fZoomFactorX > 1)
         {
            m_LayoutManager.XAxe.currentMin = m_LayoutManager.XAxe.convertScreenXToValueX(m_zoomInRect.Left);
            m_LayoutManager.XAxe.currentRange = m_LayoutManager.XAxe.currentRange/fZoomFactorX;
            if(m_LayoutManager.XAxe.currentMax > m_LayoutManager.XAxe.absoluteMax)
               m_LayoutManager.XAxe.currentMin -= m_LayoutManager.XAxe.currentMax - m_LayoutManager.XAxe.absoluteMax;
         }
         if(fZoomFactorY > 1)
         {
            foreach(CYAxe axe in m_LayoutManager.YAxes)
            {
               axe.currentMin = axe.convertScreenYToValueY(m_zoomInRect.Bottom);
               axe.currentRange = axe.currentRange/fZoomFactorY;
               if(axe.currentMax > axe.absoluteMax)
                  axe.currentMin -= axe.currentMax - axe.absoluteMax;
            }
         }
         m_zoomInRect.Width = -1;
         calculateLayout(false);
         invalidateNow();
      }
   }
}
