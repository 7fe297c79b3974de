/*
 * Round trips through Zusi.Deserialize and Serialize. The helpers Lies and Schreibe are also used
 * by the other test classes. Parallel test runs are turned off for the whole assembly, because
 * tests change process-wide state: the translation table, the current directory, the current
 * culture and MONO_REGISTRY_PATH.
 */
using System.Globalization;
using System.IO;
using System.Text;
using System.Xml;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ZusiCLIProject.FileLibrary.Zusi3.Tests
{
    /// <summary>
    /// Reading and writing the simulator's XML files.
    /// </summary>
    public class ZusiTests
    {
        internal static Zusi Lies(string xml)
        {
            // The string is encoded as UTF-8 bytes and read from a stream, as if it came from a
            // file.
            return Zusi.Deserialize(new MemoryStream(Encoding.UTF8.GetBytes(xml)));
        }

        internal static string Schreibe(Zusi z)
        {
            StringBuilder sb = new StringBuilder();
            // The XML declaration is left out so the output can be compared with plain element
            // strings. XmlWriter writes empty elements as " />", and the expected strings use that
            // form.
            using (XmlWriter w = XmlWriter.Create(sb, new XmlWriterSettings { OmitXmlDeclaration = true }))
                z.Serialize(w);
            return sb.ToString();
        }

        [Fact]
        public void Strecke_LesenUndSchreiben_EinsNullUndOhneNullwerte()
        {
            // Several values are "0" on purpose, and pos="1" is read as a true
            // KilometrierungPositiv.
            Zusi z = Lies(
                "<Zusi><Info DateiTyp=\"Strecke\" Version=\"A.1\"/><Strecke>" +
                "<Datei Dateiname=\"Routes\\a.ls3\" NurInfo=\"1\"/>" +
                "<UTM UTM_WE=\"537\" UTM_NS=\"5690\" UTM_Zone=\"32\" UTM_Zone2=\"U\"/>" +
                "<StrElement Nr=\"7\" Anschluss=\"0\" Neu=\"x\"><g X=\"1.5\" Y=\"0\"/>" +
                "<InfoNormRichtung vMax=\"22.2\" km=\"0\" pos=\"1\" Reg=\"5001\">" +
                "<Signal Signalname=\"A\" Stellwerk=\"Af\" SignalTyp=\"0\"/></InfoNormRichtung></StrElement>" +
                "</Strecke></Zusi>");

            Strecke s = z.Strecken[0];
            // NurInfo="1" must be read as true.
            Assert.True(s.LandschaftsDatei.NurInfo);
            Assert.Equal(537, s.UTMPoint.WE);
            Assert.True(s.Streckenelemente[0].GreenDirectionInfo.KilometrierungPositiv);
            Assert.Equal("Af", s.Streckenelemente[0].GreenDirectionInfo.Signale[0].Stellwerk);

            s.Streckenelemente[0].GreenDirectionInfo.KilometrierungPositiv = false;
            s.Streckenelemente[0].GreenDirectionInfo.KoppelWeicheNorm = true;
            string xml = Schreibe(z);

            // In the expected output, zero values such as km, Anschluss, SignalTyp and Y are left
            // out. pos disappears once it is set to false, the UTM element moves to the end of
            // Strecke, and NurInfo is written before Dateiname.
            Assert.Equal(
                "<Zusi><Info DateiTyp=\"Strecke\" Version=\"A.1\" /><Strecke>" +
                "<Datei NurInfo=\"1\" Dateiname=\"Routes\\a.ls3\" />" +
                "<StrElement Nr=\"7\" Neu=\"x\"><g X=\"1.5\" />" +
                "<InfoNormRichtung KoppelWeicheNorm=\"1\" Reg=\"5001\" vMax=\"22.2\"><Signal Signalname=\"A\" Stellwerk=\"Af\" /></InfoNormRichtung></StrElement>" +
                "<UTM UTM_WE=\"537\" UTM_NS=\"5690\" UTM_Zone=\"32\" UTM_Zone2=\"U\" />" +
                "</Strecke></Zusi>", xml);
        }

        [Fact]
        public void AlleInhaltsarten_UeberlebenDenRundlauf()
        {
            // The text is read, written and read again, so both directions have to keep every
            // value checked below.
            Zusi z = Lies(Schreibe(Lies(
                "<Zusi>" +
                "<Landschaft><Animation AniID=\"3\" AniBeschreibung=\"Hp0\" AniLoopen=\"1\"><AniNrs AniNr=\"2\"/></Animation>" +
                "<Verknuepfte GruppenName=\"Kachel\"><Datei Dateiname=\"a.ls3\"/><p X=\"1\"/><phi Z=\"0.5\"/></Verknuepfte></Landschaft>" +
                "<Fahrplan><StrModul><Datei Dateiname=\"a.st3\"/><p X=\"2\"/></StrModul><Zug><Datei Dateiname=\"RB1.trn\"/></Zug></Fahrplan>" +
                "<Zug><FahrplanEintrag Betrst=\"Adorf\" Ank=\"2020-01-01 08:00:00\" FplEintrag=\"2\"/></Zug>" +
                "<Buchfahrplan Gattung=\"RB\" Nummer=\"1\" GNTSpalte=\"1\" Bremsstellung=\"4\"><FplZeile FplRglGgl=\"3\"><FplRichtungswechsel/></FplZeile></Buchfahrplan>" +
                "<Fuehrerstand><Grafik><Melder InstrName=\"LZB\" MaxBildNr=\"2\"/><Zeigerinstrument InstrName=\"v\" Faktor=\"3.6\"><ZeigerStuetzpunkt ZeigerWinkel=\"90\" ZeigerWert=\"40\"/></Zeigerinstrument></Grafik></Fuehrerstand>" +
                "</Zusi>")));

            Landschaft.Animation a = z.Landschaften[0].Animationen[0];
            Assert.True(a.AniLoopen);
            Assert.Equal(2, a.AniNummern[0].AniNr);
            // Rotaion is the property's name as it stands.
            Assert.Equal(0.5f, z.Landschaften[0].Verknuepfungen[0].Rotaion.Z);
            Assert.Equal("a.st3", z.Fahrplaene[0].Streckendateien[0].Datei.Dateiname);
            Assert.Equal("RB1.trn", z.Fahrplaene[0].Zugdateien[0].Datei.Dateiname);
            Assert.Equal(8, z.Zuege[0].Eintraege[0].Ank.Hour);
            Buchfahrplan b = z.Buchfahrplaene[0];
            Assert.True(b.GNTSpalte);
            // The attribute Bremsstellung="4" must arrive in BremsstellungZug.
            Assert.Equal(4, b.BremsstellungZug);
            Assert.Equal(3, b.Zeilen[0].FplRglGgl);
            Assert.True(b.Zeilen[0].FplRichtungswechsel);
            Fuehrerstand.Grafik g = z.Fuehrerstaende[0].Grafiken[0];
            Assert.Equal("LZB", g.Melders[0].InstrName);
            Assert.Equal(40f, g.Zeigerinstrumente[0].ZeigerStuetzpunkte[0].ZeigerWert);
        }

        [Fact]
        public void Zeiten_StehenInJederKulturImFestenFormat()
        {
            // The current culture is process-visible state, so it is restored in the finally block
            // for the later tests.
            CultureInfo vorher = CultureInfo.CurrentCulture;
            try
            {
                // fi-FI writes "." between hours and minutes, th-TH counts years in its own calendar.
                foreach (string kultur in new[] { "fi-FI", "th-TH" })
                {
                    CultureInfo.CurrentCulture = new CultureInfo(kultur);
                    string zeiten = "Ank=\"2020-01-01 08:05:00\" Abf=\"2020-01-01 08:06:00\"";
                    string xml = Schreibe(Lies("<Zusi><Zug><FahrplanEintrag Betrst=\"A\" " + zeiten + "/></Zug>" +
                        "<Buchfahrplan><FplZeile><FplAnk Ank=\"2020-01-01 08:05:00\"/><FplAbf Abf=\"2020-01-01 08:06:00\"/></FplZeile></Buchfahrplan></Zusi>"));
                    // Train times must keep the fixed year-month-day hour:minute:second pattern,
                    // whatever the culture.
                    Assert.Contains("<FahrplanEintrag " + zeiten, xml);
                    // Timetable rows must keep the same fixed pattern for their times.
                    Assert.Contains("<FplAnk Ank=\"2020-01-01 08:05:00\" /><FplAbf Abf=\"2020-01-01 08:06:00\" />", xml);
                }
            }
            finally
            {
                CultureInfo.CurrentCulture = vorher;
            }
        }
    }
}
