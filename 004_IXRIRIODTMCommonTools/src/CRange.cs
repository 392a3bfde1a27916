using System;

namespace IXRIRIO.DTMCommonTools {
	/// <summary>
	/// Range operations.
	/// </summary>
	public class CRange {
		/// <summary>
		/// Erweitert einen Bereich um das a_addValue - fache der Breite in +- Richtung
		/// </summary>
		/// <param name="a_args">Untere Grenze, obere Grenze, Erweiterung in Prozent.</param>
		/// <param name="a_appEnv">Die Anwendung.</param>
		/// <returns>Das erweiterte Range.</returns>
		public static string RangeExtendInPercent(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_args, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv) {
			double v = a_args[0].DoubleValue;
			double d = a_args[1].DoubleValue;
			double f = a_args[2].DoubleValue;
			// With bounds 10..20 and 10 percent, the range is widened by 1 on each side, giving
			// 9..21. A negative percentage narrows it; the swap keeps a below b.
			double a = v - (d - v) * (f / 100.0);
			double b = d + (d - v) * (f / 100.0);
			if (a > b) {
				double h = b;
				b = a;
				a = h;
			}
			// "r" uses the current culture here, and replacing a comma with a dot only covers
			// comma-decimal cultures.
			return a.ToString("r").Replace(",", ".") + ".." + b.ToString("r").Replace(",", ".");
		}
		
		/// <summary>
		/// Range Multiple.
		/// </summary>
		/// <param name="a_data">Parameter.</param>
		/// <param name="a_appEnv">Umgebung.</param>
		/// <returns>Range.</returns>
		public static string RangeMultiple(MIDETRA.DTM.PrivateFunctions.IFunctionArgument[] a_data, MIDETRA.DTM.PrivateFunctions.IAppEnvironment a_appEnv) {
			// Layout: the value, the range count, then min/max pairs. The first range wins if it
			// contains the value; otherwise the first later range that contains it is used. If
			// none matches, the first range is returned.
			int index = 0;
			double value = a_data[index].DoubleValue;
			index++;
			int count = a_data[index].IntValue;
			index++;
			
			// Despite the message, one range is enough to pass this check.
			if (count >= 1) {
				double min = a_data[index].DoubleValue;
				index++;
				double max = a_data[index].DoubleValue;
				index++;
				if (value < min || value > max) {
					
					for (int i = 2;i <= count;i++) {
						
						double min2 = a_data[index].DoubleValue;
						index++;
						double max2 = a_data[index].DoubleValue;
						index++;
						if (value >= min2 && value <= max2) {
							min = min2;
							max = max2;
							break;
						}
					}
				}
				
				// Invariant culture, so there is always a dot decimal separator, in the form
				// "min..max".
				return min.ToString("r", System.Globalization.CultureInfo.InvariantCulture) + ".." + max.ToString("r", System.Globalization.CultureInfo.InvariantCulture);
			} else {
				throw new System.ArgumentException("Es müssen mind. 2 Ranges angegeben werden.");
			}
			
		}
	}
}
