/*
 * Tests for the language resource manager. Each test writes a small XML language table into the
 * Languages folder under the application base directory and loads it by file name. The tests check
 * lookups by ID and language, language selection with its fallbacks, translation of control texts
 * by control name, and the list of available languages as cultures.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using IXRIRIO.ResourceManager;
using Xunit;

namespace IXRIRIO.Tests.ResourceManager
{
    public class CLanguageResourceManagerTests
    {
        // A language file as the parts ship it: table Strings, column ID and one column per language,
        // in the Languages folder beside the calling assembly.
        private static CLanguageResourceManager Load()
        {
            string dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Languages");
            // CreateDirectory does nothing when the folder already exists, so every test can
            // rewrite the same file.
            Directory.CreateDirectory(dir);
            File.WriteAllText(Path.Combine(dir, "RMTest.xml"),
                "<?xml version=\"1.0\" encoding=\"UTF-8\"?>\r\n<Language>\r\n"
                + "<Strings><ID>strHello</ID><deu>Hallo</deu><eng>Hello</eng><fra>Bonjour</fra></Strings>\r\n"
                + "<Strings><ID>btnOk</ID><deu>Übernehmen</deu><eng>Apply</eng><fra>Appliquer</fra></Strings>\r\n"
                + "</Language>");
            return new CLanguageResourceManager("RMTest.xml");
        }

        [Fact]
        public void LoadsFileFromCallersLanguagesFolderAndTranslatesIds()
        {
            CLanguageResourceManager rm = Load();
            rm.setLanguage("deu");
            Assert.Equal("Hallo", rm.getString("strHello"));
            Assert.Equal("Bonjour", rm.getString("strHello", "fra"));
            // An unknown ID and an unknown language each give a marker string rather than null or
            // an exception.
            Assert.Equal("<ID:strMissing>", rm.getString("strMissing"));
            Assert.Equal("<NOT FOUND Language:ita>", rm.getString("strHello", "ita"));
        }

        [Fact]
        public void SetLanguageFallsBackToEnglishAndSetLanguagesTakesFirstAvailable()
        {
            CLanguageResourceManager rm = Load();
            // Asking for a language that has no column returns false and leaves English selected.
            Assert.False(rm.setLanguage("ita"));
            Assert.Equal("eng", rm.getLanguage());

            // With an empty second argument, the first listed language that has a column wins: ita
            // is skipped and fra is chosen.
            rm.setLanguages(new[] { "ita", "fra", "deu" }, "");
            Assert.Equal("Bonjour", rm.getString("strHello"));
            // An available second argument is chosen even though fra is also available. When
            // neither the list nor the second argument is available, as with ita and spa below,
            // English is used.
            rm.setLanguages(new[] { "fra" }, "deu");
            Assert.Equal("deu", rm.getLanguage());
            rm.setLanguages(new[] { "ita" }, "spa");
            Assert.Equal("eng", rm.getLanguage());
        }

        [Fact]
        public void InitFormTranslatesNestedControlsByName()
        {
            CLanguageResourceManager rm = Load();
            rm.setLanguage("eng");
            Panel panel = new Panel();
            Button ok = new Button { Name = "btnOk", Text = "x" };
            Label other = new Label { Name = "lblOther", Text = "unchanged" };
            panel.Controls.Add(ok);
            panel.Controls.Add(other);

            // The button inside the panel is translated, so initForm reaches child controls. The
            // label keeps its text because its name has no row.
            rm.initForm(panel);

            Assert.Equal("Apply", ok.Text);
            Assert.Equal("unchanged", other.Text);
        }

        [Fact]
        public void ListsAvailableLanguagesAsCultures()
        {
            CultureInfo[] langs = Load().getAvailableLanguages();
            Assert.Equal(new[] { "de", "en", "fr" }, langs.Select(c => c.TwoLetterISOLanguageName).OrderBy(s => s));
            Assert.Equal("deu", CISOSupport.getFromEnglishName("German").ThreeLetterISOLanguageName);
            Assert.Equal("German", CISOSupport.getFromShortEnglishName("German").EnglishName);
        }
    }
}
