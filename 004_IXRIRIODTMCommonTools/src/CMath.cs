namespace IXRIRIO.DTMCommonTools {
	/// <summary>
	/// Mathematgische Funktionen.
	/// </summary>
	public class CMath {
		/// <summary>
		/// Summe.
		/// </summary>
		/// <param name="a_data">Die Argumente.</param>
		/// <param name="a_appEnv">Die Umgebung.</param>
		/// <returns>Summe.</returns>
		public static string MathADD(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv) {
			CCommon.logCall(a_data);
			
			double a_nSum = 0;

			foreach (MIDETRA.DTM.PrivateFunctions.IFunctionArgument arg in a_data) {
				a_nSum += arg.DoubleValue;
			}
			
			// The "r" format with invariant info round-trips the double and always writes a dot as
			// the decimal separator. An empty argument list gives "0".
			return a_nSum.ToString("r", System.Globalization.NumberFormatInfo.InvariantInfo);
		}
		/// <summary>
		/// Und-Verknüpfung.
		/// </summary>
		/// <param name="a_data">Die Argumente.</param>
		/// <param name="a_appEnv">Die Umgebung.</param>
		/// <returns>Erfolg der Berechnung.</returns>
		public static bool MathAND(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv) {
			CCommon.logCall(a_data);
			
			if (a_data.Length != 2) {
				return false;
			}
			
			// The result is written back into the first argument. The bool return only reports
			// whether the argument count was right.
			a_data[0].IntValue &= a_data[1].IntValue;
			
			return true;
		}
		/// <summary>
		/// Gibt cntBits von offset beginnend im int zurueck.
		/// </summary>
		/// <param name="a_data">Die Argumente.</param>
		/// <param name="a_appEnv">Die Umgebung.</param>
		/// <returns>Erfolg der Berechnung.</returns>
		public static bool MathBits(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv) {
			CCommon.logCall(a_data);
			
			if (a_data.Length != 3) {
				return false;
			}
			
			//shiften
			a_data[0].IntValue >>= (int) a_data[1].IntValue;
			
			// Bit maskieren
			int a_nMask = 1 << (int) a_data[2].IntValue;
			// 1 << count minus one gives count low bits set. Because C# masks the shift count to 5
			// bits, a count of 32 gives a mask of 0, not all ones.
			a_nMask--;
			a_data[0].IntValue &= a_nMask;
			
			return true;
		}
		/// <summary>
		/// Gibt true für einen gesetzten Bit, und false für einen nicht gesetzen Bit zurück.
		/// </summary>
		/// <param name="a_data">Die Argumente.</param>
		/// <param name="a_appEnv">Die Umgebung.</param>
		/// <returns>Erfolg der Berechnung.</returns>
		public static bool MathBitsSet(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv) {
			CCommon.logCall(a_data);
			
			if (a_data.Length != 2) {
				return false;
			}
			
            //maskieren
            a_data[0].IntValue &= a_data[1].IntValue;

            //prüfen ob bit gesetzt oder nicht
            if (a_data[0].IntValue > 1)
            {
                a_data[0].IntValue = 1;
            }
			
			return true;
		}
		/// <summary>
		/// Division.
		/// </summary>
		/// <param name="a_data">Die Argumente.</param>
		/// <param name="a_appEnv">Die Umgebung.</param>
		/// <returns>Quotient.</returns>
		public static string MathDIV(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv) {
			CCommon.logCall(a_data);
			
			double a_nQuotient = a_data[0].DoubleValue;
			for (int i = 1; i < a_data.Length; i++) {
				// Division by 0 is not checked and gives Infinity or NaN. With a single argument,
				// that argument is returned unchanged.
				a_nQuotient /= a_data[i].DoubleValue;
			}
			
			return a_nQuotient.ToString("r", System.Globalization.NumberFormatInfo.InvariantInfo);
		}
		/// <summary>
		/// Multiplikation.
		/// </summary>
		/// <param name="a_data">Die Argumente.</param>
		/// <param name="a_appEnv">Die Umgebung.</param>
		/// <returns>Ergebnis.</returns>
		public static string MathMUL(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv) {
			CCommon.logCall(a_data);
			double a_nProduct = 1;
			
			// An empty argument list gives "1".
			foreach (MIDETRA.DTM.PrivateFunctions.IFunctionArgument timeStep in a_data) {
				a_nProduct *= timeStep.DoubleValue;
			}
			
			return a_nProduct.ToString("r", System.Globalization.NumberFormatInfo.InvariantInfo);
		}
		/// <summary>
		/// Setze viele Ziele auf einen Wert
		/// </summary>
		/// <param name="a_data">Erste Parameter=Anzahl weiterer Gruppen.
		/// Danach pro Gruppe: Anzahl Ziele, Gruppenwert.</param>
		/// <param name="a_appEnv"></param>
		/// <returns></returns>
		public static bool MathSETEx(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv) {
			CCommon.logCall(a_data);

			// Layout: group count, then for each group the number of targets, the value, and the
			// targets themselves. For example, [1, 2, 5, x, y] sets x and y to 5. The indexes are
			// not bounds-checked.
			int n = a_data[0].IntValue;
			int index = 1;
			for (int i = 0; i < n; i++) {
				int count = a_data[index].IntValue;
				index++;
				double value = a_data[index].DoubleValue;
				index++;
				for (int j = 0; j < count; j++) {
					a_data[index].DoubleValue = value;
					index++;
				}
			}
			return true;
		}

		/// <summary>
		/// Differenz.
		/// </summary>
		/// <param name="a_data">Die Argumente.</param>
		/// <param name="a_appEnv">Die Umgebung.</param>
		/// <returns>Ergebnis.</returns>
		public static string MathSUB(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv) {
			CCommon.logCall(a_data);
			// P[0]-P[1]-P[2]-...
			double a_nDifference = a_data[0].DoubleValue;
			for (int i = 1; i < a_data.Length; i++) {
				a_nDifference -= a_data[i].DoubleValue;
			}
			
			return a_nDifference.ToString("r", System.Globalization.NumberFormatInfo.InvariantInfo);
		}
		
		/// <summary>
		/// Stellt sicher das alle X Parameter im ersten Block im Intervall liegen.
		/// </summary>
		/// <param name="a_data">Erste zwei Werte sind untere und obere Grenze, danach die X mal n Werte, die truncated werden.</param>
		/// <param name="a_appEnv"></param>
		/// <returns></returns>
		public static bool MathTruncateSetEx(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv) {
			CCommon.logCall(a_data);

			int index = 0;
			double min = a_data[index].DoubleValue;
			index++;
			double max = a_data[index].DoubleValue;
			index++;
			// The third argument is the number of values to clamp that follow it. If min > max,
			// every value ends up at max, because that check runs second.
			int n = a_data[index].IntValue;
			index++;
			for (int i = 0; i < n; i++) {
				if (a_data[index].DoubleValue < min) {
					a_data[index].DoubleValue = min;
				}
				if (a_data[index].DoubleValue > max) {
					a_data[index].DoubleValue = max;
				}
				index++;
			}
			return true;
		}
	}
}
