/*
 * Edits one unsigned time value as day, hour, minute and seconds spin boxes on a panel that the
 * host drives through IExternGUIControl. The constructor reads the unit from an optional sixth
 * argument, localizes the labels, and loads the value, limits and enabled fields from arguments
 * that are divided by the modifier in argument 1. The time property converts between that single
 * value and the four boxes. After construction, every value change, key release or focus loss runs
 * processChangedValue, which checks the limits, shows a status message, may clamp, and raises
 * updateDataEvent.
 */
using System;
using MIDETRA.DTM.PrivateFunctions;
using System.Windows.Forms;
using System.Drawing;

namespace IXRIRIO.DTMCommonTools {
	/// <summary>
	/// Editier-Control Zeitspanne.
	/// </summary>
	internal class CEditTimeSpanControl : Panel, IExternGUIControl {
		
		/// <summary>
		/// NumericUpDown für Tage (D).
		/// </summary>
		private NumericUpDown m_ctrlDaysNumericUpDown;
		/// <summary>
		/// NumericUpDown für Stunden (H).
		/// </summary>
		private NumericUpDown m_ctrlHoursNumericUpDown;
		/// <summary>
		/// NumericUpDown für Minuten (M).
		/// </summary>
		private NumericUpDown m_ctrlMinuteNumericUpDown;
		/// <summary>
		/// NumericUpDown für Sekunden (S).
		/// </summary>
		private NumericUpDown m_ctrlSecondsNumericUpDown;
		/// <summary>
		/// Label für Tage (D).
		/// </summary>
		private Label m_ctrlDaysLabel;
		/// <summary>
		/// Label für Minuten (M).
		/// </summary>
		private Label m_ctrlMinutesLabel;
		/// <summary>
		/// Label für Sekunden (S).
		/// </summary>
		private Label m_ctrlSecondsLabel;
		/// <summary>
		/// Label für Stunden (H).
		/// </summary>
		private Label m_ctrlHoursLabel;
		
		/// <summary>
		/// Das Statuslabel.
		/// </summary>
		private Label m_ctrlStatusLabel;
		
		/// <summary>
		/// Ist PrivateDialog aktiv oder nicht.
		/// </summary>
		private bool m_bIsPrivateDialogEnabled = true;
		
		/// <summary>
		/// Ist die Ausfuehrung.
		/// </summary>
		private bool m_bIsProcessingActive = false;
		
		/// <summary>
		/// Maximaler Zeitwert.
		/// </summary>
		private uint m_nMaxTime = int.MaxValue;
		/// <summary>
		/// Minimaler Zeitwert.
		/// </summary>
		private uint m_nMinTime = 0;
		
		/// <summary>
		/// Das Modul (für die Ressourcen).
		/// </summary>
		private string m_strModule;

		/// <summary>
		/// Das Zeitformat D,H,M,S.
		/// </summary>
		private string m_strTimeFormat = string.Empty;
		
		/// <summary>
		/// Flagstring.
		/// </summary>
		public string flagString {
			set {
				// Only the uppercase letters match, so "HM" enables the hour and minute boxes and
				// disables the other two; a null value throws.
				m_ctrlDaysNumericUpDown.Enabled = value.IndexOf("D") >= 0;
				m_ctrlHoursNumericUpDown.Enabled = value.IndexOf("H") >= 0;
				m_ctrlMinuteNumericUpDown.Enabled = value.IndexOf("M") >= 0;
				m_ctrlSecondsNumericUpDown.Enabled = value.IndexOf("S") >= 0;
			}
		}
		
		/// <summary>
		/// Maximaler Zeitwert.
		/// </summary>
		public uint maxTime {
			get {
				return m_nMaxTime;
			}
			set {
				m_nMaxTime = value;
			}
		}
		/// <summary>
		/// Minimaler Zeitwert.
		/// </summary>
		public uint minTime {
			get {
				return m_nMinTime;
			}
			set {
				m_nMinTime = value;
			}
		}
		/// <summary>
		/// Der Zeitwert.
		/// </summary>
		public uint time {
			set {
				// The value is read in the unit chosen by m_strTimeFormat, so with format "m" the
				// value 1500 becomes 1 day, 1 hour, 0 minutes and 0 seconds.
				TimeSpan time = convertToTimeSpan(value);
				// NumericUpDown.Value throws ArgumentOutOfRangeException above the box's Maximum,
				// so a day count above the days box Maximum fails at this assignment.
				m_ctrlDaysNumericUpDown.Value = time.Days;
				m_ctrlHoursNumericUpDown.Value = time.Hours;
				m_ctrlMinuteNumericUpDown.Value = time.Minutes;
				m_ctrlSecondsNumericUpDown.Value = time.Seconds;
			}
			get {
				// Fields finer than the unit are ignored, so with format "h" 2 days 3 hours 40
				// minutes reads as 51. Any format other than d, h or m, including the empty
				// default, yields seconds: 1 day 2 h 3 min 4 s gives 93784.
				switch (m_strTimeFormat.ToLower()) {
					case "d":
						return (uint) m_ctrlDaysNumericUpDown.Value;
					case "h":
						return (uint) (m_ctrlDaysNumericUpDown.Value * 24 + m_ctrlHoursNumericUpDown.Value);
					case "m":
						return (uint) ((m_ctrlDaysNumericUpDown.Value * 24 + m_ctrlHoursNumericUpDown.Value) * 60 + m_ctrlMinuteNumericUpDown.Value);
					default:
						return (uint) (((m_ctrlDaysNumericUpDown.Value * 24 + m_ctrlHoursNumericUpDown.Value) * 60 + m_ctrlMinuteNumericUpDown.Value) * 60 + m_ctrlSecondsNumericUpDown.Value);
				}
			}
		}

		/// <summary>
		/// Konstruktor.
		/// </summary>
		public CEditTimeSpanControl(IFunctionArgument[] a_args, IAppEnvironment a_appEnv) {
			//Falls ein Zeitformat angegeben wurde.
			if (a_args.Length == 6) {
				// With any other argument count the format stays empty and the value is handled in
				// seconds.
				m_strTimeFormat = a_args[5].Value;
			}
			
			m_bIsPrivateDialogEnabled = a_appEnv.PrivateDialogEnabled;
			
			// Must be set before SetLanguage and processChangedValue, which look up the resource
			// manager by this module name.
			m_strModule = a_appEnv.VersionInformationName;
			
			// Creates the boxes, so it has to run before SetLanguage and
			// UpdateDataToExternalControl touch them.
			InitializeComponent();
			
			SetLanguage(a_appEnv.Language);
			
			// Runs before the handlers below are attached, so loading the initial value neither
			// clamps nor raises updateDataEvent.
			UpdateDataToExternalControl(a_args , a_appEnv);
			
			//Aktualisierungsmechanismen
			m_ctrlDaysNumericUpDown.ValueChanged += NumericUpDown_ValueChanged;
			m_ctrlHoursNumericUpDown.ValueChanged += NumericUpDown_ValueChanged;
			m_ctrlMinuteNumericUpDown.ValueChanged += NumericUpDown_ValueChanged;
			m_ctrlSecondsNumericUpDown.ValueChanged += NumericUpDown_ValueChanged;
			
			m_ctrlDaysNumericUpDown.KeyUp += NumericUpDown_KeyUp;
			m_ctrlHoursNumericUpDown.KeyUp += NumericUpDown_KeyUp;
			m_ctrlMinuteNumericUpDown.KeyUp += NumericUpDown_KeyUp;
			m_ctrlSecondsNumericUpDown.KeyUp += NumericUpDown_KeyUp;
			
			m_ctrlDaysNumericUpDown.LostFocus += NumericUpDown_LostFocus;
			m_ctrlHoursNumericUpDown.LostFocus += NumericUpDown_LostFocus;
			m_ctrlMinuteNumericUpDown.LostFocus += NumericUpDown_LostFocus;
			m_ctrlSecondsNumericUpDown.LostFocus += NumericUpDown_LostFocus;
		}

		/// <summary>
		/// Wur im NumericUpDown eine Taste losgelassen?
		/// </summary>
		/// <param name="a_sender">Der NumericUpDown.</param>
		/// <param name="a_keyEventArgs">Die Ereignisargumente.</param>
		private void NumericUpDown_KeyUp(object a_sender, KeyEventArgs a_keyEventArgs) {
			// Passes false so a partly typed value only updates the status text and is not clamped
			// while the user is still typing.
			processChangedValue(false);
		}

		/// <summary>
		/// Wurde im NumericUpDown der Focus verlohren.
		/// </summary>
		/// <param name="a_sender">Der NumericUpDown.</param>
		/// <param name="a_eventArgs">Die Ereignisargumente.</param>
		private void NumericUpDown_LostFocus(object a_sender, EventArgs a_eventArgs) {
			// Focus loss clamps, so an out-of-range entry is corrected once the user leaves the
			// box.
			processChangedValue(true);
		}

		/// <summary>
		/// Hat sich im NumericUpDown der Wert geändert?
		/// </summary>
		/// <param name="a_sender">Der NumericUpDown.</param>
		/// <param name="a_eventArgs">Die Ereignisargumente.</param>
		private void NumericUpDown_ValueChanged(object a_sender, EventArgs a_eventArgs) {
			processChangedValue(true);
		}
		/// <summary>
		/// Close
		/// </summary>
		/// <returns>true.</returns>
		public bool Close() {
			Visible = false;
			
			Dispose();
			
			return true;
		}
		/// <summary>
		/// ExternControl.
		/// </summary>
		public Control ExternControl {
			get {
				return this;
			}
		}
		/// <summary>
		/// Locked.
		/// </summary>
		public bool Locked {
			get {
				// The control never reports itself locked and ignores attempts to lock it.
				return false;
			}
			set {
			}
		}
		/// <summary>
		/// Sprache setzen.
		/// </summary>
		/// <param name="a_strLanguage">Ein DTM-Sprachstring.</param>
		public void SetLanguage(string a_strLanguage) {
			CStaticLanguage.getRm(m_strModule).setLanguage(a_strLanguage);
			CStaticLanguage.getRm(m_strModule).initForm(this);
		}
		/// <summary>
		/// UpdateDataFromExternalControl
		/// </summary>
		/// <param name="a_data">a_data.</param>
		/// <param name="a_env">a_env.</param>
		public void UpdateDataFromExternalControl(IFunctionArgument[] a_data, IAppEnvironment a_env) {
			// Argument 1 is the modifier: with modifier 1000 and time 5, argument 0 becomes
			// "5000".
			long a_nValue = long.Parse(a_data[1].Value);
			
			//Modifier.
			a_data[0].Value = (time * a_nValue).ToString();
		}

		/// <summary>
		/// UpdateDataToExternalControl
		/// </summary>
		/// <param name="a_data">a_data.</param>
		/// <param name="a_env">a_env.</param>
		public void UpdateDataToExternalControl(IFunctionArgument[] a_data, IAppEnvironment a_env) {
			long a_nValue = long.Parse(a_data[0].Value);
			long a_nModifier = long.Parse(a_data[1].Value);
			
			// Integer division truncates, so 5500 with modifier 1000 gives 5; a modifier of 0
			// throws DivideByZeroException. The same modifier scales both limits below.
			a_nValue = a_nValue / a_nModifier;
			
			long minValue = long.Parse(a_data[2].Value);
			minValue = minValue / a_nModifier;
			
			long maxValue = long.Parse(a_data[3].Value);
			maxValue = maxValue / a_nModifier;
			
			// Casting to uint wraps negative values to large numbers instead of rejecting them.
			// The limits are stored first: setting time raises ValueChanged, which clamps to them.
			minTime = (uint) minValue;
			maxTime = (uint) maxValue;
			time = (uint) a_nValue;
			// Argument 4 holds the letters passed to flagString, for example "DHMS" enables all
			// four boxes.
			flagString = a_data[4].Value;
		}
		/// <summary>
		/// Updatemechanismus
		/// </summary>
		public event UpdateDataEventHandler updateDataEvent;


		/// <summary>
		/// Initialisiert die benutzten Controls.
		/// </summary>
		private void InitializeComponent() {
		    this.m_ctrlDaysNumericUpDown = new System.Windows.Forms.NumericUpDown();
		    this.m_ctrlHoursNumericUpDown = new System.Windows.Forms.NumericUpDown();
		    this.m_ctrlMinuteNumericUpDown = new System.Windows.Forms.NumericUpDown();
		    this.m_ctrlSecondsNumericUpDown = new System.Windows.Forms.NumericUpDown();
		    this.m_ctrlDaysLabel = new System.Windows.Forms.Label();
		    this.m_ctrlHoursLabel = new System.Windows.Forms.Label();
		    this.m_ctrlMinutesLabel = new System.Windows.Forms.Label();
		    this.m_ctrlSecondsLabel = new System.Windows.Forms.Label();
		    this.m_ctrlStatusLabel = new System.Windows.Forms.Label();
		    ((System.ComponentModel.ISupportInitialize)(this.m_ctrlDaysNumericUpDown)).BeginInit();
		    ((System.ComponentModel.ISupportInitialize)(this.m_ctrlHoursNumericUpDown)).BeginInit();
		    ((System.ComponentModel.ISupportInitialize)(this.m_ctrlMinuteNumericUpDown)).BeginInit();
		    ((System.ComponentModel.ISupportInitialize)(this.m_ctrlSecondsNumericUpDown)).BeginInit();
		    this.SuspendLayout();
		    // 
		    // m_ctrlDaysNumericUpDown
		    // 
		    this.m_ctrlDaysNumericUpDown.Location = new System.Drawing.Point(16, 16);
		    this.m_ctrlDaysNumericUpDown.Maximum = new decimal(new int[] {
		    24850,
		    0,
		    0,
		    0});
		    this.m_ctrlDaysNumericUpDown.Name = "m_ctrlDaysNumericUpDown";
		    this.m_ctrlDaysNumericUpDown.Size = new System.Drawing.Size(64, 20);
		    this.m_ctrlDaysNumericUpDown.TabIndex = 4;
		    // 
		    // m_ctrlHoursNumericUpDown
		    // 
		    this.m_ctrlHoursNumericUpDown.Location = new System.Drawing.Point(88, 16);
		    this.m_ctrlHoursNumericUpDown.Maximum = new decimal(new int[] {
		    23,
		    0,
		    0,
		    0});
		    this.m_ctrlHoursNumericUpDown.Name = "m_ctrlHoursNumericUpDown";
		    this.m_ctrlHoursNumericUpDown.Size = new System.Drawing.Size(64, 20);
		    this.m_ctrlHoursNumericUpDown.TabIndex = 5;
		    // 
		    // m_ctrlMinuteNumericUpDown
		    // 
		    this.m_ctrlMinuteNumericUpDown.Location = new System.Drawing.Point(160, 16);
		    this.m_ctrlMinuteNumericUpDown.Maximum = new decimal(new int[] {
		    59,
		    0,
		    0,
		    0});
		    this.m_ctrlMinuteNumericUpDown.Name = "m_ctrlMinuteNumericUpDown";
		    this.m_ctrlMinuteNumericUpDown.Size = new System.Drawing.Size(64, 20);
		    this.m_ctrlMinuteNumericUpDown.TabIndex = 6;
		    // 
		    // m_ctrlSecondsNumericUpDown
		    // 
		    this.m_ctrlSecondsNumericUpDown.Location = new System.Drawing.Point(232, 16);
		    this.m_ctrlSecondsNumericUpDown.Maximum = new decimal(new int[] {
		    59,
		    0,
		    0,
		    0});
		    this.m_ctrlSecondsNumericUpDown.Name = "m_ctrlSecondsNumericUpDown";
		    this.m_ctrlSecondsNumericUpDown.Size = new System.Drawing.Size(64, 20);
		    this.m_ctrlSecondsNumericUpDown.TabIndex = 7;
		    // 
		    // m_ctrlDaysLabel
		    // 
		    this.m_ctrlDaysLabel.Location = new System.Drawing.Point(16, 0);
		    this.m_ctrlDaysLabel.Name = "m_ctrlDaysLabel";
		    this.m_ctrlDaysLabel.Size = new System.Drawing.Size(64, 16);
		    this.m_ctrlDaysLabel.TabIndex = 8;
		    this.m_ctrlDaysLabel.Text = "m_ctrlDaysLabel";
		    // 
		    // m_ctrlHoursLabel
		    // 
		    this.m_ctrlHoursLabel.Location = new System.Drawing.Point(88, 0);
		    this.m_ctrlHoursLabel.Name = "m_ctrlHoursLabel";
		    this.m_ctrlHoursLabel.Size = new System.Drawing.Size(64, 16);
		    this.m_ctrlHoursLabel.TabIndex = 9;
		    this.m_ctrlHoursLabel.Text = "m_ctrlHoursLabel";
		    // 
		    // m_ctrlMinutesLabel
		    // 
		    this.m_ctrlMinutesLabel.Location = new System.Drawing.Point(160, 0);
		    this.m_ctrlMinutesLabel.Name = "m_ctrlMinutesLabel";
		    this.m_ctrlMinutesLabel.Size = new System.Drawing.Size(64, 16);
		    this.m_ctrlMinutesLabel.TabIndex = 10;
		    this.m_ctrlMinutesLabel.Text = "m_ctrlMinutesLabel";
		    // 
		    // m_ctrlSecondsLabel
		    // 
		    this.m_ctrlSecondsLabel.Location = new System.Drawing.Point(232, 0);
		    this.m_ctrlSecondsLabel.Name = "m_ctrlSecondsLabel";
		    this.m_ctrlSecondsLabel.Size = new System.Drawing.Size(64, 16);
		    this.m_ctrlSecondsLabel.TabIndex = 11;
		    this.m_ctrlSecondsLabel.Text = "m_ctrlSecondsLabel";
		    // 
		    // m_ctrlStatusLabel
		    // 
		    this.m_ctrlStatusLabel.AutoSize = true;
		    this.m_ctrlStatusLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
		    this.m_ctrlStatusLabel.ForeColor = System.Drawing.Color.Red;
		    this.m_ctrlStatusLabel.Location = new System.Drawing.Point(0, 40);
		    this.m_ctrlStatusLabel.Name = "m_ctrlStatusLabel";
		    this.m_ctrlStatusLabel.Size = new System.Drawing.Size(0, 13);
		    this.m_ctrlStatusLabel.TabIndex = 12;
		    // 
		    // CEditTimeSpanControl
		    // 
		    this.Controls.Add(this.m_ctrlSecondsLabel);
		    this.Controls.Add(this.m_ctrlMinutesLabel);
		    this.Controls.Add(this.m_ctrlHoursLabel);
		    this.Controls.Add(this.m_ctrlDaysLabel);
		    this.Controls.Add(this.m_ctrlSecondsNumericUpDown);
		    this.Controls.Add(this.m_ctrlMinuteNumericUpDown);
		    this.Controls.Add(this.m_ctrlHoursNumericUpDown);
		    this.Controls.Add(this.m_ctrlDaysNumericUpDown);
		    this.Controls.Add(this.m_ctrlStatusLabel);
		    this.Size = new System.Drawing.Size(426, 58);
		    ((System.ComponentModel.ISupportInitialize)(this.m_ctrlDaysNumericUpDown)).EndInit();
		    ((System.ComponentModel.ISupportInitialize)(this.m_ctrlHoursNumericUpDown)).EndInit();
		    ((System.ComponentModel.ISupportInitialize)(this.m_ctrlMinuteNumericUpDown)).EndInit();
		    ((System.ComponentModel.ISupportInitialize)(this.m_ctrlSecondsNumericUpDown)).EndInit();
		    this.ResumeLayout(false);
		    this.PerformLayout();
		}

		/// <summary>
		/// Wandelt den Wert in ein TimeSpan um.
		/// </summary>
		/// <param name="a_nValue">Der Wert.</param>
		/// <returns>Das TimeSpan.</returns>
		private TimeSpan convertToTimeSpan(long a_nValue) {
			try {
				switch (m_strTimeFormat.ToLower()) {
					case "d":
						return TimeSpan.FromDays(a_nValue);
					case "h":
						return TimeSpan.FromHours(a_nValue);
					case "m":
						return TimeSpan.FromMinutes(a_nValue);
					default:
						return TimeSpan.FromSeconds(a_nValue);
				}
				
			} catch {
			}
			
			// TimeSpan.FromDays and the other factories throw OverflowException beyond TimeSpan's
			// range, for example a large value in days; the catch turns that into a zero span.
			return default(TimeSpan);
		}
		
		/// <summary>
		/// Aktualisiert den Status und dreht die Werte ggf.
		/// </summary>
		/// <param name="a_bIsRangeCorrectionEnabled">Ist die Bereichskorrektion aktiv?</param>
		private void processChangedValue(bool a_bIsRangeCorrectionEnabled) {
			// Clamping below writes time, whose box assignments raise ValueChanged and call back
			// here; this flag makes those nested calls return at once.
			if (m_bIsProcessingActive) {
				return;
			}
			
			try {
				m_bIsProcessingActive = true;
				
				if (time < minTime) {
					// The placeholder is replaced by the limit as a TimeSpan string, so minTime 90
					// in seconds format shows "00:01:30".
					m_ctrlStatusLabel.Text = CStaticLanguage.getRm(m_strModule).getString("strTimeSpanTooLow").Replace("$MIN_TIME$", convertToTimeSpan(minTime).ToString());
					
					// Only ValueChanged and LostFocus clamp; KeyUp leaves the out-of-range value
					// in place with the message shown.
					if (a_bIsRangeCorrectionEnabled) {
						time = minTime;
					}
				} else if (time > maxTime) {
					m_ctrlStatusLabel.Text = CStaticLanguage.getRm(m_strModule).getString("strTimeSpanTooHigh").Replace("$MAX_TIME$", convertToTimeSpan(maxTime).ToString());
					
					if (a_bIsRangeCorrectionEnabled) {
						time = maxTime;
					}
				} else {
					// Clears any earlier message once the value lies within minTime..maxTime
					// inclusive.
					m_ctrlStatusLabel.Text = string.Empty;
				}
			} catch {
			}
			finally {
				// Raised in finally, so the host is notified after every processed change, in
				// range or not, and even when an exception was swallowed by the catch.
				if (updateDataEvent != null) {
					updateDataEvent(this, EventArgs.Empty);
				}
				
				m_bIsProcessingActive = false;
			}
		}
	}
}
