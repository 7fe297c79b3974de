/*
 * Tests for BuchfahrplanLayoutEngine, fed with the styled text that
 * ToFullContentDE2006String(true) writes for BuchfahrplanTests.Beispiel. They cover measuring
 * column widths, drawing into a bitmap, a Graphics or a metafile, cutting the text into pages with
 * repeated header lines, and the batch entry Buchfahrplan.Main. Instead of comparing images, the
 * drawing checks count dark pixels to see that text was drawn.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using Xunit;

namespace ZusiCLIProject.FileLibrary.Zusi3.Tests
{
    /// <summary>
    /// Drawing a working timetable, and the batch renderer Buchfahrplan.Main.
    /// </summary>
    public class LayoutTests
    {
        static string Inhalt()
        {
            return ZusiTests.Lies(BuchfahrplanTests.Beispiel()).Buchfahrplaene[0].ToFullContentDE2006String(true);
        }

        /// <summary>
        /// A pixel counts as dark when its brightness is below 0.5. The test asks for more than 500
        /// such pixels on a white background.
        /// </summary>
        static int DunklePunkte(Bitmap bild)
        {
            int n = 0;
            for (int x = 0; x < bild.Width; x++)
                for (int y = 0; y < bild.Height; y++)
                    if (bild.GetPixel(x, y).GetBrightness() < 0.5f) n++;
            return n;
        }

        [Fact]
        public void LayoutEngine_MisstUndZeichnetDieTabelle()
        {
            string inhalt = Inhalt();
            BuchfahrplanLayoutEngine engine = new BuchfahrplanLayoutEngine(false, 96);
            int[] spalten;
            Size groesse = engine.CalcSize(inhalt, false, out spalten);
            // There are six columns, matching "1 2 3a 3b 4 5". The height must exceed 8 font
            // heights, because 4 header lines, the column header and 4 stops make 9 lines.
            Assert.Equal(6, spalten.Length);
            Assert.True(groesse.Width >= spalten.Sum() && groesse.Height > 8 * engine.FontData.Height, groesse.ToString());

            Bitmap bild = engine.CreateBitmap(inhalt, false);
            Assert.Equal(groesse, bild.Size);
            Assert.True(DunklePunkte(bild) > 500);

            using (Bitmap leinwand = new Bitmap(groesse.Width, groesse.Height))
            {
                using (Graphics g = Graphics.FromImage(leinwand))
                {
                    g.Clear(Color.White);
                    // Draws with the widths from CalcSize, so the result fills the same size as
                    // CreateBitmap.
                    engine.Draw(inhalt, false, spalten, groesse.Width, g);
                }
                Assert.True(DunklePunkte(leinwand) > 500);
            }

            // libgdiplus records nothing into a Metafile, so only the call and the save are checked here.
            BuchfahrplanLayoutEngine.MetafileToSave meta = engine.CreateMetafile(inhalt, false);
            Assert.NotNull(meta.Meta);
            string datei = Path.Combine(DateiTests.NeuerOrdner(), "a.emf");
            meta.Save(datei);
            Assert.Equal(meta.WmfData.Length, new FileInfo(datei).Length);
        }

        [Fact]
        public void LayoutEngine_ErsteZeileMitMehrStilzellenAlsDieTabelle()
        {
            string NL = Environment.NewLine;
            BuchfahrplanLayoutEngine engine = new BuchfahrplanLayoutEngine(false, 96);
            int[] spalten;
            // The first line has more style cells than the second has columns. Only the two text
            // cells count as columns, and CalcSize and CreateBitmap must still agree on the size.
            Size groesse = engine.CalcSize("1\t2\tc|r|r|saege=1" + NL + "3\t4\tc|r", false, out spalten);
            Assert.Equal(2, spalten.Length);
            Assert.Equal(groesse, engine.CreateBitmap("1\t2\tc|r|r|saege=1" + NL + "3\t4\tc|r", false).Size);
        }

        [Fact]
        public void CrateMultipage_WiederholtKopfzeilenAufFolgeseiten()
        {
            string[] seiten = BuchfahrplanLayoutEngine.CrateMultipage(Inhalt(), false, 3);
            Assert.Equal(6, seiten.Length);
            string[] letzte = seiten[5].Split(new[] { Environment.NewLine }, StringSplitOptions.None);
            Assert.StartsWith("RB 2001 forts.\theader,", letzte[0]);
            Assert.StartsWith("1\t2\t3a\t3b\t4\t5\t", letzte[2]);
            Assert.StartsWith("\t80\tDdorf\t", letzte[4]);
        }

        [Fact]
        public void CrateMultipage_OhneStilOderMitLeerzeilen_BrichtJedeSeiteUm()
        {
            string NL = Environment.NewLine;
            // With styles off, every page simply takes 2 lines, so 5 lines give 3 pages.
            Assert.Equal(new[] { "a" + NL + "b", "c" + NL + "d", "e" }, BuchfahrplanLayoutEngine.CrateMultipage("a" + NL + "b" + NL + "c" + NL + "d" + NL + "e", true, 2));
            // A page counts as full once it holds more than 2 lines. The line marked
            // multipage-repeat starts every page again.
            Assert.Equal(new[] { "a\tmultipage-repeat" + NL + "b\tinvisible", "a\tmultipage-repeat" + NL + "c\tx" },
                BuchfahrplanLayoutEngine.CrateMultipage("a\tmultipage-repeat" + NL + "b\tinvisible" + NL + "c\tx", false, seite => seite.Count > 2, true));
            // A text that holds only a footnote definition yields no page at all.
            Assert.Empty(BuchfahrplanLayoutEngine.CrateMultipage("a\tfootnote-defines-1", false, 1));
        }

        [Fact]
        public void StreamlineContent_ErsetztMarkierungenDurchGeschuetzteLeerzeichen()
        {
            // The "@[@" and "@]@" markers become no-break spaces. In the "@(@ ... @)@" pair the
            // ")-Ende" part is dropped as well, and a lone trailing "@" stays.
            Assert.Equal("a \u00A0Zs 3\u00A0 b \u00A0x\u00A0 c ", BuchfahrplanLayoutEngine.StreamlineContent("a @[@Zs 3@]@ b @(@x)-Ende@)@ c @"));
        }

        [Fact]
        public void Main_RendertDieGelistetenFahrplaene()
        {
            string ordner = DateiTests.NeuerOrdner();
            Directory.CreateDirectory(Path.Combine(ordner, "Input"));
            // Every input file gets the same Beispiel timetable, so every CSV result must equal
            // Inhalt().
            string[] namen = { "IC981", "IC781", "EC21", "ICE501", "KT50375", "ME82807", "ME82811", "N5000", "N5006", "RE57236", "S66063_6064", "TfzfD83026",
                "Ueg69900", "RE3913", "RE10114", "S30636", "RB88094", "GM60130", "GM60131", "EK54080", "RE3910", "CS53106", "S11004_1013", "ICE12" };
            foreach (string name in namen)
                File.WriteAllText(Path.Combine(ordner, "Input", name + ".timetable.xml"), BuchfahrplanTests.Beispiel());
            string vorher = Environment.CurrentDirectory;
            try
            {
                // Main works relative to the current directory, so the finally block must restore
                // it for the later tests.
                Environment.CurrentDirectory = ordner;
                Buchfahrplan.Main();
            }
            finally
            {
                Environment.CurrentDirectory = vorher;
            }
            foreach (string name in namen)
                Assert.Equal(Inhalt(), File.ReadAllText(Path.Combine(ordner, "BuchfplTempResults", "Input", name + ".timetable.xml.2006.csv")));
            // Bitmap.Save does not follow MONO_IOMAP, so the pictures keep the backslashes in their names.
            Assert.Equal(namen.Length, Directory.GetFiles(ordner, "*.2006.png", SearchOption.AllDirectories).Length);
            // Main also saves the captured German defaults into Translation_German.txt in the
            // working folder.
            Assert.Contains("Buchfahrplan.Header.Strecke = Strecke", File.ReadAllLines(Path.Combine(ordner, "Translation_German.txt")));
        }
    }
}
