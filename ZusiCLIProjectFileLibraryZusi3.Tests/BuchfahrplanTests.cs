/*
 * Tests for Buchfahrplan, the working timetable. Each test builds it from XML text through
 * ZusiTests.Lies, then checks either the text that the format-specific writers produce or the rows
 * after one of the editing methods has run. The helpers Zeile, Kopf and Beispiel put the XML
 * together from strings, so a test can vary a single attribute with string Replace. One test loads
 * a translation file into static state and clears it again at the end, so later tests still see
 * the German defaults.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Xunit;

namespace ZusiCLIProject.FileLibrary.Zusi3.Tests
{
    /// <summary>
    /// Writing a working timetable as text, and editing it.
    /// </summary>
    public class BuchfahrplanTests
    {
        /// <summary>
        /// Builds one FplZeile element. A null arrival or departure leaves out that whole child
        /// element, so rows without a stop time can be written. Times are given as "HH:mm" and get
        /// ":00" appended, and extra is placed before FplName. For example, Zeile(1000, "Bdorf",
        /// "08:05", "08:06") gives a row at Laufweg 1000 with both FplAnk and FplAbf.
        /// </summary>
        internal static string Zeile(int laufweg, string name, string ank, string abf, string extra = "")
        {
            return string.Format("<FplZeile FplLaufweg=\"{0}\">{4}<FplName FplNameText=\"{1}\"/>{2}{3}</FplZeile>", laufweg, name,
                ank == null ? "" : "<FplAnk Ank=\"2020-01-01 " + ank + ":00\"/>", abf == null ? "" : "<FplAbf Abf=\"2020-01-01 " + abf + ":00\"/>", extra);
        }

        /// <summary>
        /// Several tests change this tag with Replace on exact substrings, such as BR="146" or the
        /// single "&gt;" at its end. If an attribute here is edited, those Replace calls can
        /// silently match nothing.
        /// </summary>
        internal const string Kopf = "<Buchfahrplan Gattung=\"RB\" Nummer=\"2001\" Zuglauf=\"Adorf - Bdorf - Cdorf - Ddorf\" BR=\"146\" Masse=\"366000\" spMax=\"44.4444\" " +
            "Bremsh=\"1.6366\" Laenge=\"153.37\" kmStart=\"1.5\" BremsstellungZug=\"2\" Verkehrstage=\"Mo-Fr\">";

        /// <summary>
        /// Four stops at Laufweg 0, 1000, 2000 and 3000, with km 1.5 to 4.5. Speed limits are set
        /// at Adorf (27.7778 m/s, which is 100 km/h) and at Cdorf (22.2222 m/s, which is 80 km/h).
        /// The expected pictures and CSV text in LayoutTests are also derived from this timetable.
        /// </summary>
        internal static string Beispiel()
        {
            return "<Zusi>" + Kopf +
                Zeile(0, "Adorf", null, "08:00", "<FplvMax vMax=\"27.7778\"/><Fplkm km=\"1.5\"/>") +
                Zeile(1000, "Bdorf", "08:05", "08:06", "<Fplkm km=\"2.5\"/>") +
                Zeile(2000, "Cdorf", "08:10", "08:11", "<FplvMax vMax=\"22.2222\"/><Fplkm km=\"3.5\"/>") +
                Zeile(3000, "Ddorf", "08:15", null, "<Fplkm km=\"4.5\"/>") +
                "</Buchfahrplan></Zusi>";
        }

        /// <summary>
        /// Parses the given XML, or Beispiel when xml is null, and returns the first timetable in
        /// it.
        /// </summary>
        static Buchfahrplan Lies(string xml = null)
        {
            return ZusiTests.Lies(xml ?? Beispiel()).Buchfahrplaene[0];
        }

        /// <summary>
        /// The writers under test end their lines with Environment.NewLine, so expected texts are
        /// joined the same way.
        /// </summary>
        static string NL(params string[] zeilen)
        {
            return string.Join(Environment.NewLine, zeilen);
        }

        /// <summary>
        /// The header numbers trace back to Kopf as follows. Masse 366000 becomes "366 t", Bremsh
        /// 1.6366 becomes "Mbr 164", spMax 44.4444 m/s times 3.6 becomes "160 km/h", and Laenge
        /// 153.37 becomes "153 m". A trailing "B" on the format code turns "P" into "R/P". The
        /// parameterless ToString matches "de-2006", and an unknown country prefix throws.
        /// </summary>
        [Fact]
        public void ToString_SchreibtKopfUndTabelleJeFormat()
        {
            Buchfahrplan b = Lies();
            Assert.Equal(NL("RB 2001 Adorf - Bdorf - Cdorf - Ddorf", "Tfz 146\t366 t\tMbr 164 P", "160 km/h"), b.ToString("de-1979", null));
            Assert.Equal(NL("RB 2001 Adorf - Bdorf - Cdorf - Ddorf", "Tfz 146\t366 t\tMbr 164 R/P", "160 km/h"), b.ToString("de-1979B", null));
            Assert.Equal(NL("Strecke Adorf - Bdorf - Cdorf - Ddorf", "RB 2001", "Mo-Fr\tTfz 146\t366 t\t153 m\tMbr 164 P", "160 km/h"), b.ToString("de-2006", null));
            Assert.Equal(b.ToString("de-2006", null), b.ToString());
            Assert.StartsWith("\tRB 2001 Mo-Fr \t" + Environment.NewLine + "Adorf - Bdorf - Cdorf - Ddorf", b.ToString("de-1965", null));
            Assert.StartsWith("RB 2001 P\t\t", b.ToString("at-", null));
            Assert.Throws<ArgumentOutOfRangeException>(() => b.ToString("fr-2006", null));

            // With false, only the text columns are written. The km of a speed change is repeated
            // in column 1 (Adorf and Cdorf). The new limit (100, then 80) appears in column 2 of
            // the following row, and times use "." between hour and minute.
            Assert.Equal(NL("Strecke Adorf - Bdorf - Cdorf - Ddorf", "RB 2001", "Mo-Fr\tTfz 146\t366 t\t153 m\tMbr 164 R/P", "160 km/h",
                "1\t2\t3a\t3b\t4\t5",
                "1.5\t\tAdorf\t1.5\t\t08.00\t",
                "\t100\tBdorf\t2.5\t08.05\t08.06\t",
                "3.5\t\tCdorf\t3.5\t08.10\t08.11\t",
                "\t80\tDdorf\t4.5\t08.15\t\t"), b.ToFullContentDE2006String(false));
            // In the 1965 layout the km moves to column 1. From Bdorf's departure on, the expected
            // times are cut to ":mm".
            Assert.EndsWith(NL("1\t2\t3\t4\t5", "1.5\t\tAdorf\t\t08:00\t", "2.5\t100\tBdorf\t08:05\t:06\t", "3.5\t\tCdorf\t:10\t:11\t", "4.5\t80\tDdorf\t:15\t\t"),
                b.ToFullContentDE1965String(false));
            // The 1979 configuration writes times with ":" instead of the "." that de-2006 uses.
            Assert.EndsWith(NL("\t100\tBdorf\t2.5\t08:05\t08:06\t", "3.5\t\tCdorf\t3.5\t08:10\t08:11\t", "\t80\tDdorf\t4.5\t08:15\t\t"),
                b.EntrysToString(Buchfahrplan.CreateDefaultDE1979Config(false)));
            // Static form, with the timetable passed as the second argument. In the expected rows
            // the speed sits in column 4, the km in 5 and the name in 6, and an empty column
            // separates arrival from departure.
            Assert.EndsWith(NL("\t\t\t100\t2.5\tBdorf\t08.05\t\t08.06\t", "\t\t\t\t3.5\tCdorf\t08.10\t\t08.11\t", "\t\t\t80\t4.5\tDdorf\t08.15\t\t\t"),
                Buchfahrplan.ToFullContentATString(null, b, null, false));
        }

        [Fact]
        public void EntrysToString_GntSpalteUndGegengleisOhneKm()
        {
            // Only the GNT limit changes, with an inverse type: the normal speed column stays plain.
            Buchfahrplan b = Lies("<Zusi>" + Kopf.Replace(">", " GNTSpalte=\"1\">") +
                Zeile(0, "Adorf", null, "08:00", "<FplvMax vMax=\"27.7778\"/><FplvMaxGNT vMax=\"27.7778\"/><Fplkm km=\"1.5\"/>") +
                Zeile(1000, "Bdorf", "08:05", "08:06", "<FplvMaxGNT vMax=\"33.3333\" vMaxTyp=\"1\"/><Fplkm km=\"2.5\"/>") +
                Zeile(3000, "Ddorf", "08:15", null, "<Fplkm km=\"4.5\"/>") + "</Buchfahrplan></Zusi>");
            // With true, each row is followed by its style cells separated by "|". The GNT limit
            // of 33.3333 m/s shows as 120 on Ddorf's row, and "invers" comes from vMaxTyp="1".
            Assert.EndsWith("\t120\tDdorf\t4.5\t08.15\t\tlaufweg-3000|r|r|i,r|rcA,invers,i,r! |r!r|r|", b.ToFullContentDE2006String(true));

            // A regular/wrong-track pair without km and without names.
            b = Lies("<Zusi>" + Kopf + Zeile(0, "Adorf", null, "08:00", "<Fplkm km=\"1.5\"/>") +
                "<FplZeile FplLaufweg=\"1500\" FplRglGgl=\"2\"/><FplZeile FplLaufweg=\"1500\" FplRglGgl=\"3\"/>" +
                Zeile(3000, "Ddorf", "08:15", null, "<Fplkm km=\"4.5\"/>") + "</Buchfahrplan></Zusi>");
            // The two rows with FplRglGgl 2 and 3 have no name, km or time and produce no output
            // lines. Because this Adorf has no speed limit, its column 1 stays empty.
            Assert.EndsWith(NL("\t\tAdorf\t1.5\t\t08.00\t", "\t\tDdorf\t4.5\t08.15\t\t"), b.ToFullContentDE2006String(false));
        }

        /// <summary>
        /// The translation file is read as "key = value" lines, with "#" lines skipped. Capture
        /// records the German defaults that are used while rendering, and saves them under a
        /// generated header line.
        /// </summary>
        [Fact]
        public void Uebersetzung_UndZuggattungsnummern_AusDateien()
        {
            string ordner = DateiTests.NeuerOrdner();
            string uebersetzung = Path.Combine(ordner, "Translation_English.txt"), mitschnitt = Path.Combine(ordner, "Translation_German.txt"), nummern = Path.Combine(ordner, "Zuggattungsnummern.csv");
            File.WriteAllText(uebersetzung, NL("# Kopf", "Buchfahrplan.Header.Strecke = Route", "Buchfahrplan.Header.forts = cont."));
            // The number list accepts ";" as well as tab as separators. The loader joins
            // everything after the train type with ",".
            File.WriteAllText(nummern, NL("RB;12;34", "IC\t5\t6"));
            Buchfahrplan b = Lies();
            try
            {
                Buchfahrplan.TranslationLoadFile(uebersetzung);
                Buchfahrplan.TranslationStartCapture();
                Assert.StartsWith("Route Adorf", b.ToString("de-2006", null));
                // "de-2006S" writes a continuation header, so the translated "forts." key is used
                // as well.
                Assert.Contains("RB 2001 cont.", b.ToString("de-2006S", null));
                Buchfahrplan.TranslationSaveCapture(mitschnitt);
                string[] zeilen = File.ReadAllLines(mitschnitt);
                Assert.StartsWith("# Generated from Buchfahrplan Version ", zeilen[0]);
                Assert.Contains("Buchfahrplan.Header.Strecke = Strecke", zeilen);
                Assert.Contains("Buchfahrplan.Header.forts = forts.", zeilen);
            }
            finally
            {
                // Loading an empty translation file resets the static table, so later tests (for
                // example the "forts." check in LayoutTests) see German text again.
                File.WriteAllText(uebersetzung, "");
                Buchfahrplan.TranslationLoadFile(uebersetzung);
            }

            var liste = Buchfahrplan.LoadZuggattungsnummern(nummern);
            Assert.Equal(new[] { new KeyValuePair<string, string>("RB", "12,34"), new KeyValuePair<string, string>("IC", "5,6") }, liste);
            // The numbers of the matching type RB are added in parentheses after the traffic days.
            Assert.StartsWith("\tRB 2001 Mo-Fr  (12,34)\t", b.ToDE1965String(false, liste));
        }

        /// <summary>
        /// Times come from the Zug entries, matched by station name. Xdorf has no timetable row, so
        /// it is skipped with a warning. Bdorf appears twice, and the later entry, which has both
        /// times and FplEintrag, wins.
        /// </summary>
        [Fact]
        public void ResetTimes_NimmtBeiDoppeltemHaltDenVollstaendigerenEintrag()
        {
            Buchfahrplan b = Lies();
            Zug zug = ZusiTests.Lies("<Zusi><Zug>" +
                "<FahrplanEintrag Betrst=\"Adorf\" Abf=\"2020-01-01 09:00:00\"/><FahrplanEintrag Betrst=\"Xdorf\" Abf=\"2020-01-01 09:02:00\"/>" +
                "<FahrplanEintrag Betrst=\"Bdorf\" Ank=\"2020-01-01 09:04:00\"/><FahrplanEintrag Betrst=\"Bdorf\" Ank=\"2020-01-01 09:05:00\" Abf=\"2020-01-01 09:07:00\" FplEintrag=\"2\"/>" +
                "<FahrplanEintrag Betrst=\"Cdorf\" Ank=\"2020-01-01 09:10:00\" Abf=\"2020-01-01 09:11:00\" FzgVerbandAktion=\"2\"/><FahrplanEintrag Betrst=\"Ddorf\" Ank=\"2020-01-01 09:15:00\"/>" +
                "</Zug></Zusi>").Zuege[0];
            var meldungen = new List<string>();
            b.ResetTimes(zug, meldungen);

            // Adorf keeps no arrival and Ddorf no departure, because the train entries give none.
            Assert.Equal(new[] { "-/09:00", "09:05/09:07", "09:10/09:11", "09:15/-" }, b.Zeilen.Select(z =>
                (z.FplAnk == null ? "-" : z.FplAnk.Ank.ToString("HH:mm")) + "/" + (z.FplAbf == null ? "-" : z.FplAbf.Abf.ToString("HH:mm"))));
            Assert.Equal(FplZeile.EntryAnk.EnumFplEintrag.Bedarfshalt, b.Zeilen[1].FplAnk.FplEintrag);
            // The train entry for Cdorf carries FzgVerbandAktion="2", and this test expects that
            // to set FplRichtungswechsel on the Cdorf row.
            Assert.True(b.Zeilen[2].FplRichtungswechsel);
            Assert.Equal(new[] { "ResetTimes: Warning: Btrst not found: Jumped over Xdorf" }, meldungen);
        }

        [Fact]
        public void Bereinigungen_RaeumenZeilenUndZugdatenAuf()
        {
            // The BR text lists four vehicles joined by "+", which gives ResetTrainGuessings
            // something to derive from.
            Buchfahrplan b = Lies("<Zusi>" + Kopf.Replace("BR=\"146\"", "BR=\"403+E 10+ET 420+218\"") +
                Zeile(0, "Adorf", "07:59", "08:00", "<FplvMax vMax=\"0\"/><FplvMaxGNT vMax=\"-1\"/><FplIcon FplIconNr=\"3\"/><FplIcon FplIconNr=\"1\"/>") +
                Zeile(1000, "Bdorf", null, null, "<FplvMax vMax=\"-1\"/>") +
                Zeile(3000, "Ddorf", "08:15", "08:16", "<FplIcon FplIconNr=\"4\"/>") +
                "</Buchfahrplan></Zusi>");
            b.GNTSpalte = true;

            // The test expects Wirbelstrombremse to be set and LaengeLoks to be 2 × 19.58, both
            // derived from that BR text.
            b.ResetTrainGuessings(true, true);
            Assert.True(b.Wirbelstrombremse);
            Assert.Equal(2 * 19.58f, b.LaengeLoks);
            // The second flag drops the zero limit on Adorf. The -1 limits, both the GNT one on
            // Adorf and the normal one on Bdorf, survive this call.
            b.RemoveInvalidVmax(false, true);
            Assert.Null(b.Zeilen[0].FplvMax);
            Assert.NotNull(b.Zeilen[0].FplvMaxGNT);
            Assert.NotNull(b.Zeilen[1].FplvMax);
            // The first flag then removes the -1 limit on Bdorf.
            b.RemoveInvalidVmax(true, false);
            Assert.Null(b.Zeilen[1].FplvMax);
            // The first row loses its arrival and the last row its departure, while the first
            // departure stays.
            b.RemoveEdgeTimes(false, false, true, true);
            Assert.Null(b.Zeilen[0].FplAnk);
            Assert.NotNull(b.Zeilen[0].FplAbf);
            Assert.Null(b.Zeilen[2].FplAbf);
            b.RemoveEdgeTimes(true, false, false, false);
            Assert.Null(b.Zeilen[0].FplAnk);
            // Icons 3 and 4 are removed and icon 1 is kept, and GNTSpalte is cleared as well.
            b.RemoveGNT(true, true);
            Assert.Equal(new[] { 1 }, b.Zeilen[0].FplIcon.Select(i => i.FplIconNr));
            Assert.Empty(b.Zeilen[2].FplIcon);
            Assert.False(b.GNTSpalte);
        }

        [Fact]
        public void Outsource_TeiltAmHaltUndNimmtGeschwindigkeitUndKmMit()
        {
            Buchfahrplan b = Lies();
            // The split happens at row index 1. Bdorf ends up in both parts as separate objects.
            // The new part inherits the 100 km/h limit that was in force since Adorf, and Bdorf's
            // km 2.5 becomes its kmStart.
            Buchfahrplan rest = b.Outsource(1);
            Assert.Equal(new[] { "Adorf", "Bdorf" }, b.Zeilen.Select(z => z.FplName.FplNameText));
            Assert.Equal(new[] { "Bdorf", "Cdorf", "Ddorf" }, rest.Zeilen.Select(z => z.FplName.FplNameText));
            Assert.NotSame(b.Zeilen[1], rest.Zeilen[0]);
            Assert.Equal(27.7778f, rest.Zeilen[0].FplvMax.vMax);
            Assert.Equal(2.5f, rest.Zeilen[0].Fplkm.km);
            Assert.Equal(2.5f, rest.kmStart);
            Assert.Equal("2001", rest.Nummer);
        }

        [Fact]
        public void SplitBuchfpl_SchneidetJeZugnummerAmPassendenHalt()
        {
            // Three numbers joined by "_" and two types joined by "/". The Replace on Gattung also
            // adds the extra header attributes, which must be copied into every part.
            Zusi z = ZusiTests.Lies(Beispiel().Replace("Nummer=\"2001\"", "Nummer=\"2001_2002_2003\"").Replace("Gattung=\"RB\"", "Gattung=\"RB/RE\" Grenzlast=\"1\" MindestAchsenGebremst=\"1\" Wirbelstrombremse=\"1\" LaengeLoks=\"40\""));
            Buchfahrplan.SplitBuchfpl(z);
            // Each part runs from one stop to the next and gets a Zuglauf built from its first and
            // last names. The third part takes the type RE.
            Assert.Equal(new[] { "RB 2001 Adorf - Bdorf: Adorf,Bdorf", "RB 2002 Bdorf - Cdorf: Bdorf,Cdorf", "RE 2003 Cdorf - Ddorf: Cdorf,Ddorf" },
                z.Buchfahrplaene.Select(b => b.Gattung + " " + b.Nummer + " " + b.Zuglauf + ": " + string.Join(",", b.Zeilen.Select(r => r.FplName.FplNameText))));
            Assert.All(z.Buchfahrplaene, b => Assert.Equal("Mo-Fr 1 1 1 40", b.Verkehrstage + " " + b.GrenzlastIntern + " " + b.MindestAchsenGebremstIntern + " " + b.WirbelstrombremseIntern + " " + b.LaengeLoks));
        }

        [Fact]
        public void ResetGglAufgleisfahrstrassen_MachtDieZweiteZeileZumGegengleis()
        {
            // At Laufweg 100 there are two rows with FplRglGgl 2, and only the second carries a
            // signal type. At 200, C and D form a similar pair but without a signal type.
            Buchfahrplan b = Lies("<Zusi>" + Kopf +
                Zeile(100, "A", null, null, "").Replace("<FplZeile", "<FplZeile FplRglGgl=\"2\"") +
                Zeile(100, "A Gl 2", null, null, "<FplSignaltyp FplSignaltypNr=\"10\"/>").Replace("<FplZeile", "<FplZeile FplRglGgl=\"2\"") +
                Zeile(200, "B", null, null, "") +
                Zeile(200, "C", null, null, "").Replace("<FplZeile", "<FplZeile FplRglGgl=\"2\"") +
                Zeile(200, "D", null, null, "").Replace("<FplZeile", "<FplZeile FplRglGgl=\"2\"") +
                "</Buchfahrplan></Zusi>");
            b.ResetGglAufgleisfahrstrassen();
            // The second A row becomes 3 and loses its name and signal type, while C and D keep 2.
            Assert.Equal(new int?[] { 2, 3, null, 2, 2 }, b.Zeilen.Select(z => z.FplRglGgl));
            Assert.Null(b.Zeilen[1].FplName);
            Assert.Null(b.Zeilen[1].FplSignaltyp);
        }

        [Fact]
        public void CorrectLauflaengen_HebtRueckspruengeUeberDerToleranz()
        {
            Buchfahrplan b = Lies("<Zusi>" + Kopf + Zeile(100, "A", null, null) + Zeile(80, "B", null, null) + Zeile(90, "C", null, null) + Zeile(87, "D", null, null) + "</Buchfahrplan></Zusi>");
            // B lies 20 behind A, which is more than the tolerance of 5, so 20 is added from B on:
            // 80 becomes 100 and 90 becomes 110. D at 87 + 20 = 107 is only 3 behind 110, so it
            // gets no further lift.
            b.CorrectLauflaengen(5);
            Assert.Equal(new[] { 100f, 100f, 110f, 107f }, b.Zeilen.Select(z => z.FplLaufweg));
        }

#pragma warning disable 618
        [Fact]
        public void Verkehrstage_AusListeOhneWidersprueche()
        {
            // Quotes are stripped, and ";" or "," separate the fields. "tgl." maps to an empty
            // string. Number 2003 is dropped because it has conflicting days, and the line "x"
            // without a separator is ignored.
            var tage = Buchfahrplan.LoadVerkehrstageTransformFromString(NL("\"2001\";\"Sa\"", "2002;tgl.", "2003,Mo", "2003,So", "2003,Mo", "x"));
            Assert.Equal(new Dictionary<string, string> { { "2001", "Sa" }, { "2002", "" } }, tage);
            Buchfahrplan b = Lies();
            b.ResetVerkehrstage(tage);
            Assert.Equal("Sa", b.Verkehrstage);
            b.Nummer = "2003";
            // 2003 has no entry, so the "Sa" set by the previous call stays.
            b.ResetVerkehrstage(tage);
            Assert.Equal("Sa", b.Verkehrstage);
        }
#pragma warning restore 618
    }
}
