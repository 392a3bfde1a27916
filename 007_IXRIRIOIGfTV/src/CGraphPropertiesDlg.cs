/*
 * A modal dialog that loads one graph's settings into its controls and returns the edits through
 * read-only properties that read those controls directly. The caller builds it with the current
 * values, shows it, and reads the properties after OK. Both combo boxes are filled in
 * Enum.GetNames order, and the casts here and in the getters treat a list position as the enum's
 * integer value.
 */
namespace IXRIRIO.IGfTV
{
   using System;
   using System.Drawing;
   using System.Windows.Forms;
   using IXRIRIO.ResourceManager;

   /// <summary>
   /// Dialog to change the properties of a line graph: color, visibility, line style, point style and tension.
   /// It is opened by a click on the legend entry of the graph.
   /// </summary>
   public class CGraphPropertiesDlg : Form
   {
      private Label m_ctrlNameLabel;
      private CheckBox m_ctrlVisibleCheckBox;
      private Label m_ctrlColorLabel;
      private Button m_ctrlColorButton;
      private Label m_ctrlDashStyleLabel;
      private ComboBox m_ctrlDashStyleComboBox;
      private Label m_ctrlDrawPointStyleLabel;
      private ComboBox m_ctrlDrawPointStyleComboBox;
      private Label m_ctrlTensionLabel;
      private NumericUpDown m_ctrlTensionNumericUpDown;
      private Button m_ctrlOKButton;
      private Button m_ctrlCancelButton;

      /// <summary>
      /// Creates the dialog with the current properties of the graph.
      /// </summary>
      public CGraphPropertiesDlg(CLanguageResourceManager a_rm, string a_strName, Color a_color, bool a_bVisible, TDashStyle a_dashStyle, TDrawPointStyles a_drawPointStyle, float a_fTension)
      {
         // The controls are created here, so this has to run before initForm and before any
         // control is filled.
         InitializeComponent();
         a_rm.initForm(this);
         // Item texts come from the key "str" plus the enum member name, so a member named Dot
         // would use strDot.
         foreach(string strStyle in Enum.GetNames(typeof(TDashStyle)))
            m_ctrlDashStyleComboBox.Items.Add(a_rm.getString("str" + strStyle));
         foreach(string strStyle in Enum.GetNames(typeof(TDrawPointStyles)))
            m_ctrlDrawPointStyleComboBox.Items.Add(a_rm.getString("str" + strStyle));
         m_ctrlNameLabel.Text = a_strName;
         m_ctrlColorButton.BackColor = a_color;
         m_ctrlVisibleCheckBox.Checked = a_bVisible;
         m_ctrlDashStyleComboBox.SelectedIndex = (int)a_dashStyle;
         m_ctrlDrawPointStyleComboBox.SelectedIndex = (int)a_drawPointStyle;
         // Value throws ArgumentOutOfRangeException outside Minimum to Maximum, which
         // InitializeComponent leaves at 0 and 1, so the tension passed in must lie in that range.
         m_ctrlTensionNumericUpDown.Value = (decimal)a_fTension;
      }

      public Color color
      {
         get { return m_ctrlColorButton.BackColor; }
      }

      public bool graphVisible
      {
         get { return m_ctrlVisibleCheckBox.Checked; }
      }

      public TDashStyle dashStyle
      {
         get { return (TDashStyle)m_ctrlDashStyleComboBox.SelectedIndex; }
      }

      public TDrawPointStyles drawPointStyle
      {
         get { return (TDrawPointStyles)m_ctrlDrawPointStyleComboBox.SelectedIndex; }
      }

      public float tension
      {
         get { return (float)m_ctrlTensionNumericUpDown.Value; }
      }

      /// <summary>
      /// The button takes the picked color only when the color dialog ends with OK; Cancel leaves
      /// it unchanged.
      /// </summary>
      private void m_ctrlColorButton_Click(object sender, EventArgs e)
      {
         ColorDialog dlg = new ColorDialog();
         dlg.Color = m_ctrlColorButton.BackColor;
         if(dlg.ShowDialog(this) == DialogResult.OK)
            m_ctrlColorButton.BackColor = dlg.Color;
         dlg.Dispose();
      }

      /// <summary>
      /// Tension steps by 0.1 between 0 and 1, and Enter and Escape act as OK and Cancel.
      /// </summary>
      private void InitializeComponent()
      {
         this.m_ctrlNameLabel = new System.Windows.Forms.Label();
         this.m_ctrlVisibleCheckBox = new System.Windows.Forms.CheckBox();
         this.m_ctrlColorLabel = new System.Windows.Forms.Label();
         this.m_ctrlColorButton = new System.Windows.Forms.Button();
         this.m_ctrlDashStyleLabel = new System.Windows.Forms.Label();
         this.m_ctrlDashStyleComboBox = new System.Windows.Forms.ComboBox();
         this.m_ctrlDrawPointStyleLabel = new System.Windows.Forms.Label();
         this.m_ctrlDrawPointStyleComboBox = new System.Windows.Forms.ComboBox();
         this.m_ctrlTensionLabel = new System.Windows.Forms.Label();
         this.m_ctrlTensionNumericUpDown = new System.Windows.Forms.NumericUpDown();
         this.m_ctrlOKButton = new System.Windows.Forms.Button();
         this.m_ctrlCancelButton = new System.Windows.Forms.Button();
         ((System.ComponentModel.ISupportInitialize)(this.m_ctrlTensionNumericUpDown)).BeginInit();
         this.SuspendLayout();
         // 
         // m_ctrlNameLabel
         // 
         this.m_ctrlNameLabel.Location = new System.Drawing.Point(8, 8);
         this.m_ctrlNameLabel.Name = "m_ctrlNameLabel";
         this.m_ctrlNameLabel.Size = new System.Drawing.Size(264, 20);
         // 
         // m_ctrlVisibleCheckBox
         // 
         this.m_ctrlVisibleCheckBox.Location = new System.Drawing.Point(8, 32);
         this.m_ctrlVisibleCheckBox.Name = "m_ctrlVisibleCheckBox";
         this.m_ctrlVisibleCheckBox.Size = new System.Drawing.Size(264, 20);
         this.m_ctrlVisibleCheckBox.TabIndex = 0;
         this.m_ctrlVisibleCheckBox.Text = "Visible";
         // 
         // m_ctrlColorLabel
         // 
         this.m_ctrlColorLabel.Location = new System.Drawing.Point(8, 60);
         this.m_ctrlColorLabel.Name = "m_ctrlColorLabel";
         this.m_ctrlColorLabel.Size = new System.Drawing.Size(120, 20);
         this.m_ctrlColorLabel.Text = "Color";
         // 
         // m_ctrlColorButton
         // 
         this.m_ctrlColorButton.Location = new System.Drawing.Point(136, 58);
         this.m_ctrlColorButton.Name = "m_ctrlColorButton";
         this.m_ctrlColorButton.Size = new System.Drawing.Size(136, 22);
         this.m_ctrlColorButton.TabIndex = 1;
         this.m_ctrlColorButton.Click += new System.EventHandler(this.m_ctrlColorButton_Click);
         // 
         // m_ctrlDashStyleLabel
         // 
         this.m_ctrlDashStyleLabel.Location = new System.Drawing.Point(8, 88);
         this.m_ctrlDashStyleLabel.Name = "m_ctrlDashStyleLabel";
         this.m_ctrlDashStyleLabel.Size = new System.Drawing.Size(120, 20);
         this.m_ctrlDashStyleLabel.Text = "Line style";
         // 
         // m_ctrlDashStyleComboBox
         // 
         this.m_ctrlDashStyleComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
         this.m_ctrlDashStyleComboBox.Location = new System.Drawing.Point(136, 86);
         this.m_ctrlDashStyleComboBox.Name = "m_ctrlDashStyleComboBox";
         this.m_ctrlDashStyleComboBox.Size = new System.Drawing.Size(136, 21);
         this.m_ctrlDashStyleComboBox.TabIndex = 2;
         // 
         // m_ctrlDrawPointStyleLabel
         // 
         this.m_ctrlDrawPointStyleLabel.Location = new System.Drawing.Point(8, 116);
         this.m_ctrlDrawPointStyleLabel.Name = "m_ctrlDrawPointStyleLabel";
         this.m_ctrlDrawPointStyleLabel.Size = new System.Drawing.Size(120, 20);
         this.m_ctrlDrawPointStyleLabel.Text = "Point style";
         // 
         // m_ctrlDrawPointStyleComboBox
         // 
         this.m_ctrlDrawPointStyleComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
         this.m_ctrlDrawPointStyleComboBox.Location = new System.Drawing.Point(136, 114);
         this.m_ctrlDrawPointStyleComboBox.Name = "m_ctrlDrawPointStyleComboBox";
         this.m_ctrlDrawPointStyleComboBox.Size = new System.Drawing.Size(136, 21);
         this.m_ctrlDrawPointStyleComboBox.TabIndex = 3;
         // 
         // m_ctrlTensionLabel
         // 
         this.m_ctrlTensionLabel.Location = new System.Drawing.Point(8, 144);
         this.m_ctrlTensionLabel.Name = "m_ctrlTensionLabel";
         this.m_ctrlTensionLabel.Size = new System.Drawing.Size(120, 20);
         this.m_ctrlTensionLabel.Text = "Tension";
         // 
         // m_ctrlTensionNumericUpDown
         // 
         this.m_ctrlTensionNumericUpDown.DecimalPlaces = 1;
         this.m_ctrlTensionNumericUpDown.Increment = new decimal(new int[] {1, 0, 0, 65536});
         this.m_ctrlTensionNumericUpDown.Location = new System.Drawing.Point(136, 142);
         this.m_ctrlTensionNumericUpDown.Maximum = new decimal(new int[] {1, 0, 0, 0});
         this.m_ctrlTensionNumericUpDown.Name = "m_ctrlTensionNumericUpDown";
         this.m_ctrlTensionNumericUpDown.Size = new System.Drawing.Size(136, 20);
         this.m_ctrlTensionNumericUpDown.TabIndex = 4;
         // 
         // m_ctrlOKButton
         // 
         this.m_ctrlOKButton.DialogResult = System.Windows.Forms.DialogResult.OK;
         this.m_ctrlOKButton.Location = new System.Drawing.Point(116, 176);
         this.m_ctrlOKButton.Name = "m_ctrlOKButton";
         this.m_ctrlOKButton.Size = new System.Drawing.Size(75, 23);
         this.m_ctrlOKButton.TabIndex = 5;
         this.m_ctrlOKButton.Text = "OK";
         // 
         // m_ctrlCancelButton
         // 
         this.m_ctrlCancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
         this.m_ctrlCancelButton.Location = new System.Drawing.Point(197, 176);
         this.m_ctrlCancelButton.Name = "m_ctrlCancelButton";
         this.m_ctrlCancelButton.Size = new System.Drawing.Size(75, 23);
         this.m_ctrlCancelButton.TabIndex = 6;
         this.m_ctrlCancelButton.Text = "Cancel";
         // 
         // CGraphPropertiesDlg
         // 
         this.AcceptButton = this.m_ctrlOKButton;
         this.CancelButton = this.m_ctrlCancelButton;
         this.ClientSize = new System.Drawing.Size(280, 208);
         this.Controls.Add(this.m_ctrlNameLabel);
         this.Controls.Add(this.m_ctrlVisibleCheckBox);
         this.Controls.Add(this.m_ctrlColorLabel);
         this.Controls.Add(this.m_ctrlColorButton);
         this.Controls.Add(this.m_ctrlDashStyleLabel);
         this.Controls.Add(this.m_ctrlDashStyleComboBox);
         this.Controls.Add(this.m_ctrlDrawPointStyleLabel);
         this.Controls.Add(this.m_ctrlDrawPointStyleComboBox);
         this.Controls.Add(this.m_ctrlTensionLabel);
         this.Controls.Add(this.m_ctrlTensionNumericUpDown);
         this.Controls.Add(this.m_ctrlOKButton);
         this.Controls.Add(this.m_ctrlCancelButton);
         this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
         this.MaximizeBox = false;
         this.MinimizeBox = false;
         this.Name = "CGraphPropertiesDlg";
         this.ShowInTaskbar = false;
         this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
         this.Text = "Graph properties";
         ((System.ComponentModel.ISupportInitialize)(this.m_ctrlTensionNumericUpDown)).EndInit();
         this.ResumeLayout(false);
      }
   }
}
