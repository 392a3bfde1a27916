using System;
using IXRIRIO.DTMCommonTools;
using System.Drawing;

namespace IXRIRIO.IGfTV
{
	public abstract class CAxe
	{
		#region Fields
		protected string m_strName = "";
		protected string m_strUnit = "";
		protected double m_fAbsoluteMin = 0;
		protected double m_fAbsoluteRange = 100;
		protected double m_fCurrentMin = 0;
		protected double m_fCurrentRange = 100;
		protected double m_fDefaultMin = 0;
		protected double m_fDefaultRange = 100;
		protected double m_fMinimumRange = 1;
		protected Color m_color = Color.Black;
		protected string m_strPrintFormatString = "0";

		protected float m_fMiddle;				// Mittellinienwert
		protected float m_fInnerTop;
		protected RectangleF m_rect;
		protected string m_strFormat;
		protected double[] m_fScales;
		protected int m_nMaxScales = 0;
		#endregion


		#region Constructors
		public CAxe()
		{
		}
		
		
		public CAxe(double a_fAbsoluteMin,double a_fAbsoluteRange,double a_fCurrentMin,double a_fCurrentRange,double a_fMinRange,string a_strPrintFormatString)
		{
			m_fAbsoluteMin = a_fAbsoluteMin;
			m_fAbsoluteRange = a_fAbsoluteRange;
			m_fCurrentMin = a_fCurrentMin;
			m_fCurrentRange = a_fCurrentRange;
			m_fMinimumRange = a_fMinRange;
			m_fDefaultMin = a_fCurrentMin;
			m_fDefaultRange = a_fCurrentRange;	
			m_strPrintFormatString = a_strPrintFormatString;
			checkValidAxeState();
		}
		#endregion


		#region Properties
		
		public Color color
		{
			get{return m_color;}
			set{m_color = value;}
		}

		public double defaultMin 
		{
			get{ return m_fDefaultMin;}
			set{m_fDefaultMin = value;}
		}

		public double defaultRange
		{
			get{ return m_fDefaultRange;}
			set{m_fDefaultRange = value;}
		}

		public double defaultMax
		{
			get{ return m_fDefaultRange+m_fDefaultMin;}
		}

		public double minimumRange
		{
			get{ return m_fMinimumRange;}
			set{m_fMinimumRange = value;}
		}

		public double currentMin
		{
			get { return m_fCurrentMin; }
			set 
			{ 
				m_fCurrentMin=value;   
				if (m_fCurrentMin < m_fAbsoluteMin)
				{
					m_fCurrentMin = m_fAbsoluteMin;
				}
			}
		}
		public string formatString
		{
			get{return m_strFormat;}
		}
		public double[] scales
		{
			get{return m_fScales;}
		}

		public double currentMax
		{
			get { return m_fCurrentMin+m_fCurrentRange; }
		}

		public double absoluteMin
		{
			get { return m_fAbsoluteMin; }
			set {m_fAbsoluteMin=value; }
		}

		public double absoluteMax
		{
			get { return m_fAbsoluteMin+m_fAbsoluteRange; }
		}

		public double absoluteRange
		{
			get { return m_fAbsoluteRange; }
			set {m_fAbsoluteRange = value;}
		}

		public double currentRange
		{
			get { return m_fCurrentRange; }
			set 
			{ 
				m_fCurrentRange=value;
				if (m_fCurrentRange > m_fAbsoluteRange)
				{
					m_fCurrentRange = m_fAbsoluteRange;
				}
				if (m_fCurrentRange < m_fMinimumRange)
				{
					m_fCurrentRange = m_fMinimumRange;
				}
			}
		}

		public string name
		{
			get {return m_strName;}
			set {m_strName = value;}
		}

		public float innerTop
		{
			get{return m_fInnerTop;}
		}

		public RectangleF rect
		{
			get{return m_rect;}
		}
		#endregion


		#region Methods
		public abstract void scale(CLayoutManager a_layoutManager);

		public abstract float middle
		{
			get;
		}

		public virtual string getNumberString(double a_fValue)
		{
			return a_fValue.ToString(m_strFormat);
		}

		public virtual string getPrintNumberString(double a_fValue)
		{
			return a_fValue.ToString(m_strPrintFormatString);			
		}

		public virtual string getNumberString(double a_fValue,int a_nAdd)
		{
			string strFormat = m_strFormat;
			if (strFormat.IndexOf(".")>0)
			{
				strFormat += new String('0',a_nAdd);
			}
			else
			{
				int nDig = (int)Math.Floor(Math.Log10(currentRange+1e-9))-1;
				if (nDig < a_nAdd)
				{
					strFormat = strFormat + "." + new String('0',a_nAdd-nDig);
				}
			}
			return a_fValue.ToString(strFormat);
		}

	


		/*
		 * 
		Wird von den Achsenklassen gerufen bevor die Skalen berechnet werden. Gibt die 
		maximal zu erwartende Zahl von Skalenmarkierungen pro Achse an.
		2/3
		x-----x-----x-----x-----x-----x maximal
		*/
		protected void calculateScale(int a_nMaxValues,double[] a_fScales)
		{
			checkValidAxeState();
			
			const double EPSILON=0.000000001;
			
			double a_fValue = Math.Log10(currentRange-EPSILON);			// Einstellig machen, durch 10er Shift und Quantisierung. Wirkt als Prioritaet.
			int    nInt = (int)Math.Floor(a_fValue);
			double d = Math.Pow(10.0,nInt);
			double m_fStepDist = 0;										// Der Skalenabstand den es zu ermitteln gilt.
			double fSkalenFaktor = currentRange/(d*(a_nMaxValues-1));		// Unskalierter Abstand, wobei d*(a_nMaxValues-1) die voellige Ausdehnung des Intervalls darstellt

			int nCandidate = 0;
			double dTmp = Math.Pow(10.0,Math.Floor(Math.Log10(fSkalenFaktor)));			// kleine Folge 0.1, 1, 10, ...
			double candidate = 0;
			int   teilerAnzahl = Int32.MaxValue;
	
			while (teilerAnzahl > a_nMaxValues)
			{
				candidate = a_fScales[nCandidate]*dTmp;
				nCandidate++;
		
				if (nCandidate == a_fScales.Length)
				{
					nCandidate = 0;
					dTmp *= 10.0;						// zum naechsten Zehner ueberwechseln
				}
				m_fStepDist = candidate*d;	// Skalenabstand erzeugen

				// Anzahl Teilbereiche bestimmen
				teilerAnzahl = (int)Math.Ceiling(currentRange/m_fStepDist-EPSILON);	

				// Falls optimal, dann muss 1 hinzuaddiert werden
				if (Math.Abs(currentRange/m_fStepDist - (int)(currentRange/m_fStepDist))<EPSILON)
					teilerAnzahl++;
			}

			m_nMaxScales = teilerAnzahl;
			
			if (m_nMaxScales==2)
			{
				m_fScales = new double[2];				// bei wenig Skalenteilern/N ist es nun einmal unguenstig
				m_fScales[0] = currentMin;
				m_fScales[1] = currentMax;				// einzelne Linien nur zu positionieren, wenn diese im sichtbaren Bereich liegen.
			}
			else
			{
				// dies auch, wenn es denn beschissen aussieht.
				double start   = Math.Ceiling(currentMin/m_fStepDist-EPSILON);			// Skalierter linker Rand plus/minus Quantisierungsfehler
				double ende    = Math.Floor(currentMax/m_fStepDist+EPSILON);				// Skalierter rechter Rand plus/minus Quantisierungsfehler
				// Anzahl der Skalenmarkierungen
				m_fScales     = new double[(int)(ende-start)+1];						// Bereich, der alle Skalenmarkierungen umfaßt
				
				for (double i = start;i <= ende;i=i+1.0)
					m_fScales[(int)(i-start)] = m_fStepDist*i;							// Nummer der Skalenlinien speichern
			}
			// Anzahl der Stellen nach dem Komma bestimmen
			int nAnzPlaces = 0;															// Anzahl der Skalenabstellen
			string strVal = (Math.Abs((int)m_fStepDist-m_fStepDist)).ToString("0.#################");// generate String with up to 17 decimal places
			if (strVal.Length > 2)
			{
				nAnzPlaces = strVal.Length - 2; //ignore 0 and . 
			}
			m_strFormat = "0";
			if (nAnzPlaces > 0) 
			{
				m_strFormat = m_strFormat + "."+ new String('0',nAnzPlaces); //0-Strings fuer die Anzahl geforderter nachkommastellen generieren
			}
		}

		/// <summary>
		///  Convenience method to check the axe's state.
		/// </summary>
		protected void checkValidAxeState()
		{
			if (currentMin<absoluteMin-Math.Abs(absoluteMin*1e-6)) throw new InvalidOperationException("currentMin<absoluteMin");
			if (currentMax>absoluteMax+Math.Abs(absoluteMax*1e-6)) throw new InvalidOperationException("currentMax>absoluteMax");
			if (currentRange<minimumRange-Math.Abs(minimumRange*1e-6)) throw new InvalidOperationException("currentRange<minimumRange");

			if (currentMin<absoluteMin) currentMin=absoluteMin;
			if (currentRange<minimumRange) currentRange=minimumRange;
			// current range is still below the abslute max
			if (currentMin>absoluteMax-minimumRange) currentMin=absoluteMax-minimumRange;
			if (currentRange>absoluteRange) currentRange=absoluteRange;	
		}

		public string getNameString()
		{
			if (m_strUnit == "")
			{
				return m_strName;
			}
			else
			{
				return m_strName + "["+m_strUnit+"]";
			}
		}

		public string unit 
		{
			get{return m_strUnit;}
			set{m_strUnit = value;}
		}
		#endregion
	}
}
