using System;

namespace IXRIRIO.DTMCommonTools {
    /// <summary>
    /// Struktur für Graphpoints, die in GraphPanels angezeigt werden
    /// </summary>
    public struct CGraphPoint {
        /// <summary>
        /// X-Koord.
        /// </summary>
        public double X;
        /// <summary>
        /// Y-Koord.
        /// </summary>
        public double Y;
        /// <summary>
        /// Point ist aktiv.
        /// </summary>
        public bool bActive;

        /// <summary>
        /// Standardkonstruktor.
        /// </summary>
        /// <param name="a_X">X-Wert.</param>
        /// <param name="a_Y">Y-Wert.</param>
        public CGraphPoint(double a_X, double a_Y) {
            X = a_X;
            Y = a_Y;
            // This constructor always creates an active point.
            bActive = true;
        }

        /// <summary>
        /// Konstruktor.
        /// </summary>
        /// <param name="a_X">X-Wert.</param>
        /// <param name="a_Y">Y-Wert.</param>
        /// <param name="a_bActive">Ist der Point aktiv?</param>
        public CGraphPoint(double a_X, double a_Y, bool a_bActive) {
            X = a_X;
            Y = a_Y;
            bActive = a_bActive;
        }
        /// <summary>
        /// Gibt einen Point als String zurück
        /// </summary>
        /// <returns>X/Y.</returns>
        public override string ToString() {
            // Uses the current culture, so the decimal separator depends on the system settings.
            return X.ToString() + "/" + Y.ToString();
        }
    }
}
