/*
 * Holds one train's printed timetable, header data plus FplZeile rows, as XML, and renders it as
 * tab-separated tables: the de layouts of 1965, 1979 and 2006, a two-train AT layout and a debug
 * layout. Headers are filled through FormatedZuglauf placeholders. EntrysToString pairs regular
 * and wrong-track rows, builds speed and saw-line tables, erases empty lines, inserts blank ones,
 * then formats the rows and footnotes. Static state holds the translation tables and the default
 * train-class numbers. Editing helpers copy times from a train, clean speeds, guess train data and
 * cut multi-number timetables, and Main runs them as a batch.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace ZusiCLIProject.FileLibrary.Zusi3
{
    /// <summary>
    /// IFormattable lets string.Format pick a layout, e.g. "{0:de-1965}" in Main calls
    /// ToString(format, provider) with format "de-1965"; the provider argument is ignored.
    /// </summary>
    public class Buchfahrplan : IFormattable
    {
        /// <summary>
        /// Each serialized value is a public property over a private field. XmlSerializer goes
        /// through the property, so a setter with logic, as for Bremsstellung or the Intern flags,
        /// runs on load.
        /// </summary>
        private string attrGattung;
        [XmlAttribute()]
        public string Gattung
        {
            get { return this.attrGattung; }
            set { this.attrGattung = value; }
        }
        private string attrNummer;
        [XmlAttribute()]
        public string Nummer
        {
            get { return this.attrNummer; }
            set { this.attrNummer = value; }
        }
        private string attrZuglauf;
        [XmlAttribute()]
        public string Zuglauf
        {
            get { return this.attrZuglauf; }
            set { this.attrZuglauf = value; }
        }
        private string attrBR;
        [XmlAttribute()]
        public string BR
        {
            get { return this.attrBR; }
            set { this.attrBR = value; }
        }
        /// <summary>
        /// FormatedZuglauf prints Masse as MasseT, divided by 1000, so 554600 with format 0 prints
        /// as 555 t.
        /// </summary>
        private float attrMasse;
        [XmlAttribute()]
        public float Masse
        {
            get { return this.attrMasse; }
            set { this.attrMasse = value; }
        }

        
        /// <summary>
        /// spMax is a speed in m/s: headers print it times 3.6. EntrysToString caps every shown row
        /// speed at it unless ShowTrainexeedingSpeed is set.
        /// </summary>
        private float attrSpMax;
        [XmlAttribute()]
        public float spMax
        {
            get { return this.attrSpMax; }
            set { this.attrSpMax = value; }
        }
        /// <summary>
        /// Bremsh is printed only as the fallback inside MBrAuto, when MBrh is zero or negative.
        /// </summary>
        private float attrBremsh;
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public float Bremsh
        {
            get { return this.attrBremsh; }
            set { this.attrBremsh = value; }
        }

        /// <summary>
        /// MBrh stays 0 when the attribute is missing, which makes MBrAuto use Bremsh.
        /// </summary>
        private float attrMBrh;
        [XmlAttribute()]
        public float MBrh
        {
            get { return this.attrMBrh; }
            set { this.attrMBrh = value; }
        }
        
        /// <summary>
        /// Computed on each read and kept out of XML by XmlIgnore. FormatedZuglauf prints it times
        /// 100, so 0.9737 appears as 97 with format 0.
        /// </summary>
        [XmlIgnore()]
        public float MBrAuto { get {
                // A zero or negative MBrh falls back to Bremsh.
                return this.MBrh <= 0 ? this.Bremsh : this.MBrh;
            } }

        private float attrLaenge;
        [XmlAttribute()]
        public float Laenge
        {
            get { return this.attrLaenge; }
            set { this.attrLaenge = value; }
        }
        /// <summary>
        /// kmStart is shown only by the debug header, at one decimal. Outsource sets it for a
        /// cut-off part from the first km of that part.
        /// </summary>
        private float attrKmStart;
        [XmlAttribute()]
        public float kmStart
        {
            get { return this.attrKmStart; }
            set { this.attrKmStart = value; }
        }


        /// <summary>
        /// BremsstellungZug is the number that BremsstellungToString turns into letters; both the
        /// int attribute and the older string attribute end up here.
        /// </summary>
        private int attBremsstellungZug;
        [XmlAttribute()]
        public int BremsstellungZug
        {
            get { return this.attBremsstellungZug; }
            set { this.attBremsstellungZug = value; }
        }
        /// <summary>
        /// EditorBrowsable Never hides this member from code completion; it exists for the
        /// serializer only.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [XmlAttribute()]
        public string Bremsstellung
        {
            // Write-only so that older files with a string Bremsstellung load into
            // BremsstellungZug, while saving writes only BremsstellungZug; a non-integer text
            // throws on load.
            get { return null; }
            set { this.BremsstellungZug = int.Parse(value); }
        }

        /// <summary>
        /// The bool is marked XmlIgnore and is written through GNTSpalteIntern as 0 or 1. When it
        /// is true, ApplyAuto forces the 1a/2a/1b/2b speed columns; RemoveGNT clears it.
        /// </summary>
        private bool attrGNTSpalte;
        [XmlIgnore()]
        public bool GNTSpalte
        {
            get { return this.attrGNTSpalte; }
            set { this.attrGNTSpalte = value; }
        }
        [EditorBrowsable(EditorBrowsableState.Never)]
        [XmlAttribute("GNTSpalte")]
        public int GNTSpalteIntern
        {
            // Flags are kept as 0/1 in XML; any nonzero value reads as true.
            get { return this.GNTSpalte ? 1 : 0; }
            set { this.GNTSpalte = value == 0 ? false : true; }
        }

        /// <summary>
        /// Wirbelstrombremse changes the brake text printed in every header, see
        /// BremsstellungToString; Main guesses it from BR through ResetTrainGuessings.
        /// </summary>
        private bool attrWirbelstrombremse;
        [XmlIgnore()]
        public bool Wirbelstrombremse
        {
            get { return this.attrWirbelstrombremse; }
            set { this.attrWirbelstrombremse = value; }
        }
        [XmlAttribute("Wirbelstrombremse")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public int WirbelstrombremseIntern
        {
            get { return this.Wirbelstrombremse ? 1 : 0; }
            set { this.Wirbelstrombremse = value == 0 ? false : true; }
        }


        /// <summary>
        /// LaengeLoks is subtracted from Laenge only when a header is built with deleteLok;
        /// ResetTrainGuessings sets it from BR.
        /// </summary>
        private float attrLaengeLoks;
        [XmlAttribute()]
        public float LaengeLoks
        {
            get { return this.attrLaengeLoks; }
            set { this.attrLaengeLoks = value; }
        }

        /// <summary>
        /// An empty or null Verkehrstage prints as the translated word tgl or tgl. in the headers.
        /// </summary>
        private string attrVerkehrstage;
        [XmlAttribute()]
        public string Verkehrstage
        {
            get { return this.attrVerkehrstage; }
            set { this.attrVerkehrstage = value; }
        }
        /// <summary>
        /// When set, every header layout adds a fixed German line on at least 90 % braked axles
        /// after its speed or mass line.
        /// </summary>
        private bool attrMindestAchsenGebremst;
        [XmlIgnore()]
        public bool MindestAchsenGebremst
        {
            get { return this.attrMindestAchsenGebremst; }
            set { this.attrMindestAchsenGebremst = value; }
        }
        [XmlAttribute("MindestAchsenGebremst")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public int MindestAchsenGebremstIntern
        {
            get { return this.MindestAchsenGebremst ? 1 : 0; }
            set { this.MindestAchsenGebremst = value == 0 ? false : true; }
        }

        /// <summary>
        /// Grenzlast adds the translated word GL after the mass in the headers that use {0:.GL}.
        /// </summary>
        private bool attrGrenzlast;
        [XmlIgnore()]
        public bool Grenzlast
        {
            get { return this.attrGrenzlast; }
            set { this.attrGrenzlast = value; }
        }
        [XmlAttribute("Grenzlast")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public int GrenzlastIntern
        {
            get { return this.Grenzlast ? 1 : 0; }
            set { this.Grenzlast = value == 0 ? false : true; }
        }

        /// <summary>
        /// DateiFpn and DateiTrn are only carried along; Outsource gives the cut-off part the same
        /// objects.
        /// </summary>
        private Datei datFpn;
        [XmlElement("Datei_fpn")]
        public Datei DateiFpn
        {
            get { return this.datFpn; }
            set { this.datFpn = value; }
        }

        private Datei datTrn;
        [XmlElement("Datei_trn")]
        public Datei DateiTrn
        {
            get { return this.datTrn; }
            set { this.datTrn = value; }
        }

        /// <summary>
        /// XmlElement without a wrapper makes each row a repeated FplZeile child element.
        /// CleanupRglGgl and ApplyAuto accept a null array, while the other row loops here need a
        /// non-null one.
        /// </summary>
        private FplZeile[] items;
        [System.Xml.Serialization.XmlElementAttribute("FplZeile")]
        public FplZeile[] Zeilen {
            get { return this.items; }
            set { this.items = value; }
        }

        /// <summary>
        /// Index is BremsstellungZug: 1 G, 2 P, 3 P with Mg, 4 R, 5 R with Mg; values outside 1..5
        /// print as the number. deleteRP merges P and R into R/P; deleteMg shows Mg in place of the
        /// base letter; an eddy-current brake prints WB once either delete flag is set.
        /// </summary>
        public static string BremsstellungToString(int bremsstellung, bool deleteRP, bool deleteMg, bool wirbelstrombremse) {
            // Index 0 of each table is never used, since 0 and negative values print as the
            // number. With an eddy-current brake the Mg suffix is replaced by WB, so 3 prints P+WB
            // and 5 prints R+WB.
            if (!deleteRP && !deleteMg && wirbelstrombremse) {
                return (bremsstellung <= 0) || (bremsstellung > 5) ? bremsstellung.ToString() : new string[] { "?", "G+WB", "P+WB", "P+WB", "R+WB", "R+WB" }[bremsstellung];
            }
            // Plain letters, e.g. 4 prints R and 5 prints R+Mg.
            if (!deleteRP && !deleteMg) {
                return (bremsstellung <= 0) || (bremsstellung > 5) ? bremsstellung.ToString() : new string[] { "?", "G", "P", "P+Mg", "R", "R+Mg" }[bremsstellung];
            }
            if (!deleteRP && deleteMg && wirbelstrombremse) {
                return "WB";
            }
            // With deleteMg only, positions with magnetic brake print just Mg, e.g. 3 gives Mg
            // while 2 stays P.
            if (!deleteRP && deleteMg) {
                return (bremsstellung <= 0) || (bremsstellung > 5) ? bremsstellung.ToString() : new string[] { "?", "G", "P", "Mg", "R", "Mg" }[bremsstellung];
            }
            if (deleteRP && wirbelstrombremse) {
                return "WB";
            }
            // With deleteRP only, every position from 2 to 5 prints R/P, so the magnetic brake is
            // not shown; 1 stays G.
            if (deleteRP && !deleteMg) {
                return (bremsstellung <= 0) || (bremsstellung > 5) ? bremsstellung.ToString() : new string[] { "?", "G", "R/P", "R/P", "R/P", "R/P" }[bremsstellung];
            }
            // Both flags set: 2 and 4 give R/P, 3 and 5 give Mg, and 1 gives G.
            return (bremsstellung <= 0) || (bremsstellung > 5) ? bremsstellung.ToString() : new string[] { "?", "G", "R/P", "Mg", "R/P", "Mg" }[bremsstellung];
        }



        /// <summary>
        /// Captured keys, each mapped to the German word it was built from. It stays null until
        /// TranslationStartCapture, and then every TranslatorConditionalReplace call adds to it.
        /// </summary>
        private static Dictionary<string,string> neutralToGerman = null;
        /// <summary>
        /// Current translation table; null means translation is off. TranslationLoadFile or
        /// TranslationStartCapture create it.
        /// </summary>
        private static Dictionary<string,string> neutralToCurrent = null;
        /// <summary>
        /// Words that trH may translate in header texts. Each becomes a key such as
        /// Buchfahrplan.Header.forts for "forts.", since dots and spaces are dropped from the key.
        /// </summary>
        private static string[] trHData = new string[]{"Strecke","forts.","Zlok","Last","Mindestbr","tgl" };

        /// <summary>
        /// Replaces each word with its translation under key prefix + word, with dots and spaces
        /// removed; without a loaded table the German text is returned unchanged. While capturing,
        /// each key is recorded with its German text for TranslationSaveCapture.
        /// </summary>
        public static string TranslatorConditionalReplace(string german, string prefix, string[] words) {
            if (Buchfahrplan.neutralToCurrent == null) return german;
            foreach (string key in words) {
                // Example: prefix Buchfahrplan.Header and word "forts." give the key
                // Buchfahrplan.Header.forts.
                string keyname = prefix + "." + key.Replace(".", "").Replace(" ", "");
                string replace;
                // Replace works on substrings, so trH("tgl.") finds "tgl" inside it and keeps the
                // trailing dot; a word missing from the text leaves the text unchanged.
                if (Buchfahrplan.neutralToCurrent.TryGetValue(keyname, out replace)) german = german.Replace(key, replace);
                // Every word in the list is captured whether or not it occurs in the text, and the
                // first German form seen for a key is kept.
                if (Buchfahrplan.neutralToGerman != null && !Buchfahrplan.neutralToGerman.ContainsKey(keyname)) Buchfahrplan.neutralToGerman.Add(keyname, key);
            }
            return german;
        }



        /// <summary>
        /// Reads "key = value" lines; other lines are skipped. A duplicate key throws from
        /// Dictionary.Add.
        /// </summary>
        public static void TranslationLoadFile(string file) {
            Buchfahrplan.neutralToCurrent = new Dictionary<string, string>();
            // The text is split on Environment.NewLine only, so line endings in the file must
            // match the platform's; empty lines are dropped.
            string[] lines = System.IO.File.ReadAllText(file, Encoding.UTF8).Split(new string[] { Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries);
            foreach (string line in lines) {
                // Splitting on " = " skips a line that has the separator twice or not at all, such
                // as the # header written by TranslationSaveCapture; keys and values are trimmed.
                string[] parts = line.Split(new string[] { " = " }, StringSplitOptions.RemoveEmptyEntries);
                if (parts.Length == 2) Buchfahrplan.neutralToCurrent.Add(parts[0].Trim(), parts[1].Trim());
            }
        }
        /// <summary>
        /// Keeps an already loaded table, so capture can run together with translation.
        /// </summary>
        public static void TranslationStartCapture() {
            if (Buchfahrplan.neutralToCurrent == null) Buchfahrplan.neutralToCurrent = new Dictionary<string,string>();
            // Each call starts an empty capture, so keys seen before it are not saved.
            Buchfahrplan.neutralToGerman = new Dictionary<string, string>();
        }
        public static void TranslationSaveCapture(string file) {
            List<string> lines = new List<string>();
            // The header line starts with # and has no " = ", so TranslationLoadFile skips it when
            // the file is read back. The loop below reads neutralToGerman, so
            // TranslationStartCapture has to run first.
            lines.Add("# Generated from Buchfahrplan Version " + Assembly.GetExecutingAssembly().GetName().Version.ToString());
            foreach (KeyValuePair<string, string> kvp in Buchfahrplan.neutralToGerman) {
                lines.Add(kvp.Key + " = " + kvp.Value);
            }
            // The empty last entry makes the written file end with a line break.
            lines.Add("");
            System.IO.File.WriteAllText(file, string.Join(Environment.NewLine, lines.ToArray()), Encoding.UTF8);
        }


        /// <summary>
        /// All header translation goes through this one prefix and word list.
        /// </summary>
        private static string trH(string german) {
            return TranslatorConditionalReplace(german, "Buchfahrplan.Header", Buchfahrplan.trHData);
        }






        /// <summary>
        /// Builds three header lines plus the speed line; FormatedZuglauf fills each {0:Field}
        /// placeholder from this train and the delete flags. With showStyle every line gets a tab
        /// and style keywords, and an invisible "forts." line is added as the continuation header.
        /// Example with the KT sample train and deleteRP: 555 t, 324 m, Mbr 97 R/P and 100 km/h.
        /// </summary>
        public string ToDE2006String(bool showStyle, bool deleteRP, bool deleteMg, bool deleteLok) {
            string showStyleString = showStyle ? "\tno-width-calculation,header,multipage-repeat-clear" : "";
            string fortString1 = showStyle ? Environment.NewLine + trH("{0:Gattung} {0:Nummer} forts.") + "\tinvisible,no-width-calculation,header,multipage-repeat-clear,multipage-repeat,multipage-visible,multipage-do-width-calculation" : "";
            // The style string comes before the line break, so it ends the speed line; the extra
            // line then takes the style appended after it.
            string mindestAchsen1 = this.MindestAchsenGebremst ? showStyleString + Environment.NewLine + "Mindestens 90 % der Achsen des Wagenzuges müssen gebremst sein" : "";
            // Only the route line and the forts. line go through trH here. Tfz, Mbr and km/h stay
            // as written, while tgl and GL are translated inside FormatedZuglauf.
            return string.Format(trH("Strecke {0:Zuglauf}") + showStyleString + Environment.NewLine
                                                            + "{0:Gattung} {0:Nummer}" + showStyleString + Environment.NewLine
                                                            + "{0:Verkehrstage.}\tTfz {0:BR}\t{0:MasseT,0} t{0:.GL}\t{0:Laenge,0} m\tMbr {0:MBrH,0} {0:Bremsstellung}" + showStyleString + Environment.NewLine
                                                            + "{0:VmaxKmh,0} km/h" + mindestAchsen1 + showStyleString + fortString1, new FormatedZuglauf(this,deleteRP,deleteMg,deleteLok));
        }

        /// <summary>
        /// Debug header: train, days and route on one line, then all train data including the start
        /// km with one decimal, e.g. 91.621 prints as 91.6.
        /// </summary>
        public string ToDebugString(bool showStyle, bool deleteRP, bool deleteMg, bool deleteLok) {
            string showStyleString = showStyle ? "\tno-width-calculation,header,multipage-repeat-clear" : "";
            string fortString1 = showStyle ? Environment.NewLine + trH("{0:Gattung} {0:Nummer} forts.") + "\tinvisible,no-width-calculation,header,multipage-repeat-clear,multipage-repeat,multipage-visible,multipage-do-width-calculation" : "";
            string mindestAchsen1 = this.MindestAchsenGebremst ? showStyleString + Environment.NewLine + "Mindestens 90 % der Achsen des Wagenzuges müssen gebremst sein" : "";
            return string.Format("{0:Gattung} {0:Nummer} {0:Verkehrstage.}\t{0:Zuglauf}\tDebug" + showStyleString + Environment.NewLine
                                                            + "Tfz {0:BR}\t{0:MasseT,0} t{0:.GL}\t{0:Laenge,0} m\tMbr {0:MBrH,0} {0:Bremsstellung}\t{0:VmaxKmh,0} km/h\tStart: km {0:kmStart,0.0}" + mindestAchsen1 + showStyleString + fortString1, new FormatedZuglauf(this, deleteRP, deleteMg, deleteLok));
        }

        /// <summary>
        /// The 1979 header has no length and no running days, so deleteLok is passed as false.
        /// </summary>
        public string ToDE1979String(bool showStyle, bool deleteRP, bool deleteMg)
        {
            string showStyleString = showStyle ? "\tno-width-calculation,header,multipage-repeat-clear" : "";
            string fortString1 = showStyle ? Environment.NewLine + trH("{0:Gattung} {0:Nummer} forts.") + "\tinvisible,no-width-calculation,header,multipage-repeat-clear,multipage-repeat,multipage-visible,multipage-do-width-calculation" : "";
            string mindestAchsen1 = this.MindestAchsenGebremst ? showStyleString + Environment.NewLine + "Mindestens 90 % der Achsen des Wagenzuges müssen gebremst sein" : "";
            return string.Format("{0:Gattung} {0:Nummer} {0:Zuglauf}" + showStyleString + Environment.NewLine
                                                            + "Tfz {0:BR}\t{0:MasseT,0} t{0:.GL}\tMbr {0:MBrH,0} {0:Bremsstellung}" + showStyleString + Environment.NewLine
                                                            + "{0:VmaxKmh,0} km/h" + mindestAchsen1 + showStyleString + fortString1, new FormatedZuglauf(this, deleteRP, deleteMg, false));
        }
        
        public string ToDE1965String(bool showStyle)
        {
            // ZuggattungsnummernDefault is null unless loaded, and then no number is shown in
            // brackets.
            return this.ToDE1965String(showStyle, Buchfahrplan.ZuggattungsnummernDefault);
        }
        /// <summary>
        /// stl pairs a train class with a number text. The entries whose key equals Gattung are the
        /// candidates, and one of them is printed in brackets after the running days.
        /// </summary>
        public string ToDE1965String(bool showStyle, KeyValuePair<string, string>[] stl)
        {
            string idNummerStr = "";
            if (stl != null)
            {
                List<string> idNummerList = new List<string>();
                foreach (KeyValuePair<string, string> kvp in stl) {
                    if (kvp.Key == this.Gattung) idNummerList.Add(kvp.Value);
                }
                // The pick uses the string hash of Nummer, so the chosen number is the same for
                // equal numbers within one process but is not fixed across runtimes.
                if (idNummerList.Count > 0) idNummerStr = " (" + idNummerList[Math.Abs(this.Nummer.GetHashCode()) % idNummerList.Count] + ")";
            }

            string showStyleString = showStyle ? "\tno-width-calculation,header,multipage-repeat-clear" : "";
            // The marker pair wraps the load in tons only when style info is on, so plain output
            // has no markers.
            string highlightStart = showStyle ? "@[@" : "";
            string highlightEnd = showStyle ? "@]@" : "";
            string mindestAchsen1 = this.MindestAchsenGebremst ? showStyleString + Environment.NewLine + "Mindestens 90 % der Achsen des Wagenzuges müssen gebremst sein" : "";
            string fortString1 = showStyle ? Environment.NewLine + trH("{0:Gattung} {0:Nummer} forts.") + "\tinvisible,no-width-calculation,header,multipage-repeat-clear,multipage-repeat,multipage-visible,multipage-do-width-calculation" : "";
            // The third line goes through trH as a whole, so Zlok, Last and Mindestbr can be
            // translated. {0:Verkehrstage} without a dot gives tgl, and all delete flags are off.
            return string.Format("\t{0:Gattung} {0:Nummer} {0:Verkehrstage} {1}\t" + showStyleString + Environment.NewLine
                                                            + "{0:Zuglauf}" + showStyleString + Environment.NewLine
                                                            + trH("Zlok {0:BR}\tLast " + highlightStart + "{0:MasseT,0} t" + highlightEnd + "{0:.GL}\t{0:MBrH,0} Mindestbr") + mindestAchsen1 + showStyleString +  fortString1, new FormatedZuglauf(this, false, false, false),idNummerStr);
        }

        /// <summary>
        /// Settings come from the first non-null of left, right and centre, in that order, and only
        /// decide whether the GNT columns are used.
        /// </summary>
        public static string ToATString(bool showStyle, bool deleteRP, bool deleteMg, Buchfahrplan left, Buchfahrplan right, Buchfahrplan centerOrNull, LineStringConversionSettings gntSettings) {
            LineStringConversionSettings set;
            if (left != null) set = left.ApplyAuto(gntSettings);
            else if (right != null) set = right.ApplyAuto(gntSettings);
            else set = centerOrNull.ApplyAuto(gntSettings);
            return ToATString(showStyle, deleteRP, deleteMg, left, right, centerOrNull, set.Use1ab2abAlways);
        }

        /// <summary>
        /// With left set, left renders with right as its partner. With only right, right renders on
        /// the right side with no partner. With only the centre, the centre is its own partner, so
        /// BR and speed print once and both sides show the same train.
        /// </summary>
        public static string ToATString(bool showStyle, bool deleteRP, bool deleteMg, Buchfahrplan left, Buchfahrplan right, Buchfahrplan centerOrNull, bool gnt) {
            string sString;
            if (left != null) sString = left.ToATString(showStyle, deleteRP, deleteMg, true, right, gnt);
            else if (right != null) sString = right.ToATString(showStyle, deleteRP, deleteMg, false, left, gnt);
            else sString = centerOrNull.ToATString(showStyle, deleteRP, deleteMg, false, centerOrNull, gnt);
            return sString;
        }

        /// <summary>
        /// The GNT decision comes from this train's own ApplyAuto, which turns it on when GNTSpalte
        /// is set.
        /// </summary>
        public string ToATString(bool showStyle, bool deleteRP, bool deleteMg, bool isFirst, Buchfahrplan otherOrNull, LineStringConversionSettings gntSettings) {
            return this.ToATString(showStyle, deleteRP, deleteMg, isFirst, otherOrNull, this.ApplyAuto(gntSettings).Use1ab2abAlways);
        }
        /// <summary>
        /// Places this train left when isFirst, otherwise right; BR and speed show "a / b" in
        /// left/right order only when the two differ.
        /// </summary>
        public string ToATString(bool showStyle, bool deleteRP, bool deleteMg, bool isFirst, Buchfahrplan otherOrNull, bool gnt) {
            // Each header line gets its own style string; gnt adds two extra coloured cells so
            // that the header spans the 1a/2a/1b/2b columns.
            string showStyleString1 = showStyle ? "\tno-width-calculation,header,b,multipage-repeat-clear,multipage-repeat" : "";
            string showStyleString3 = showStyle ? "\tno-width-calculation.l,font-height-lines-2-5,b,advanced-width-calculation-1-3. . !colored.colored,b" + (gnt ? ".colored.colored" : "") + ".colored! . .r,font-height-lines-2-5,b,advanced-width-calculation-3-1." : "";
            string showStyleString4 = showStyle ? "\tno-width-calculation.l. . !colored.colored,b" + (gnt ? ",advanced-width-calculation-1-4.colored.colored" : ",advanced-width-calculation-1-2") + ".colored! . .r." : "";
            string showStyleString5 = showStyle ? "\tno-width-calculation.l. . !colored.colored,b,ul" + (gnt ? ".colored.colored" : "") + ".colored! . .r." : "";
            // tab2 adds two empty cells per line for the extra GNT columns.
            string tab2 = gnt ? "\t\t" : "";

            // {0} is the left train and {1} the right one; a null side gets an empty
            // FormatedZuglauf, which prints "" for all fields. {2} and {3} hold BR and speed, e.g.
            // 27.7778 m/s on the left and 33.3333 m/s on the right print 100 / 120. {4} is the
            // text from FindFirstZugfunk.
            return string.Format("{0:Gattung} {0:Nummer} {0:Bremsstellung}\t\t{1:Gattung} {1:Nummer} {1:Bremsstellung}" + showStyleString1 + Environment.NewLine
                                                          + "{0:NummerShort}\t\t\t\tTfz {2}" + tab2 + "\t\t\t\t{1:NummerShort}" + showStyleString3 + Environment.NewLine
                                                          + "\t\t\t\tVmax = {3} km/h" + tab2 + "\t\t\t\t" + showStyleString4 + Environment.NewLine
                                                          + "\t\t\t\t{4}" + tab2 + "\t\t\t\t" + showStyleString5,
                                new FormatedZuglauf(isFirst ? this : otherOrNull, deleteRP, deleteMg, false),
                                new FormatedZuglauf(!isFirst ? this : otherOrNull, deleteRP, deleteMg, false),
                                otherOrNull == null || this.BR == otherOrNull.BR ? this.BR : isFirst ? (this.BR + " / " + otherOrNull.BR) : (otherOrNull.BR + " / " + this.BR),
                                otherOrNull == null || this.spMax == otherOrNull.spMax ? (this.spMax * 3.6).ToString("0") : isFirst ? ((this.spMax * 3.6).ToString("0") + " / " + (otherOrNull.spMax * 3.6).ToString("0")) : ((otherOrNull.spMax * 3.6).ToString("0") + " / " + (this.spMax * 3.6).ToString("0")),
                                this.FindFirstZugfunk()
                );
        }

        /// <summary>
        /// Returns the name of the first row carrying icon 1 with a non-empty name; a fixed text
        /// otherwise. Zeilen must not be null.
        /// </summary>
        public string FindFirstZugfunk() {
            // Rows are searched in order, so the earliest row that qualifies wins.
            foreach (FplZeile z1 in this.Zeilen) {
                if (!z1.ContainsIcon(1)) continue;
                if (z1.FplName == null || z1.FplName.FplNameText == null || z1.FplName.FplNameText == "") continue;
                return z1.FplName.FplNameText;
            }
            return "- ZF A - 62 -";
        }
        

        /// <summary>
        /// Format is "lang-rest", e.g. "de-1979SB"; a lone token is the rest with language de. For
        /// de, a year under 1972 gives the 1965 layout and under 1999 the 1979 layout; anything
        /// else, including non-numbers, gives 2006. Letters S style, B no R/P, M Mg, L no loco
        /// length, r right side, G GNT; other languages throw.
        /// </summary>
        public string ToString(string format, IFormatProvider formatProvider) {
            string formatLang = "de";
            // Only the first dash separates the language: "de-1979-S" gives language de and rest
            // "1979-S". A null format is read as empty, which later yields the 2006 layout.
            List<string> formatParts = new List<string>((format ?? "").Split(new char[] { '-' }));
            if (formatParts.Count >= 2) {
                formatLang = formatParts[0];
                formatParts.RemoveAt(0);
                format = string.Join("-", formatParts.ToArray());
            }

            // The language is matched case-insensitively, while the layout letters S, B, M, L, r
            // and G are case-sensitive.
            if (formatLang.ToLower() == "de") {
                int timeCalcFormat;
                // The year is the leading digits, so "1979S" gives the 1979 layout with style.
                if (int.TryParse(new string((format ?? "").TakeWhile(char.IsDigit).ToArray()), out timeCalcFormat)) {
                    // Examples: "de-1965S" gives the 1965 layout with style, "de-1980BM" gives the
                    // 1979 layout with both delete flags, and "de-2010" gives the 2006 layout.
                    if (timeCalcFormat < 1972) {
                        return this.ToDE1965String((format ?? "").Contains("S"));
                    }else if (timeCalcFormat < 1999) {
                        return this.ToDE1979String((format ?? "").Contains("S"), (format ?? "").Contains("B"), (format ?? "").Contains("M"));
                    } else {
                        return this.ToDE2006String((format ?? "").Contains("S"), (format ?? "").Contains("B"), (format ?? "").Contains("M"), (format ?? "").Contains("L"));
                    }
                } else {
                    return this.ToDE2006String((format ?? "").Contains("S"), (format ?? "").Contains("B"), (format ?? "").Contains("M"), (format ?? "").Contains("L"));
                }
            } else if (formatLang.ToLower() == "at") {
                // The AT layout prints one train only, on the left unless the format contains r.
                return this.ToATString((format ?? "").Contains("S"), (format ?? "").Contains("B"), (format ?? "").Contains("M"), !(format ?? "").Contains("r"), (Buchfahrplan)null, (format ?? "").Contains("G"));
            } else {
                throw new ArgumentOutOfRangeException("format");
            }
        }
        /// <summary>
        /// The plain form has no style and no delete flags, so the brake shows full letters such as
        /// P+Mg.
        /// </summary>
        public override string ToString() {
            return ToDE2006String(false,false,false,false);
        }



        /// <summary>
        /// Process-wide default for the bracketed number in the 1965 header; Main fills it from
        /// Zuggattungsnummern.csv when that file exists.
        /// </summary>
        private static KeyValuePair<string, string>[] zuggattungsnummernDefault = null;
        public static KeyValuePair<string, string>[] ZuggattungsnummernDefault
        {
            get { return Buchfahrplan.zuggattungsnummernDefault; }
            set { Buchfahrplan.zuggattungsnummernDefault = value; }
        }

        /// <summary>
        /// Example: the line "N;1;2" gives the pair N and "1,2". Keys may repeat, and
        /// ToDE1965String picks among all pairs with the same key.
        /// </summary>
        public static KeyValuePair<string,string>[] LoadZuggattungsnummern(string filename){
            string content = System.IO.File.ReadAllText(filename, Encoding.UTF8);
            List<KeyValuePair<string, string>> csl = new List<KeyValuePair<string, string>>();
            foreach (string zeile in content.Split(new string[]{Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries))
            {
                string[] splits = zeile.Split(new string[] { ";", "\t", "," }, StringSplitOptions.RemoveEmptyEntries);
                // Each line needs at least three fields split by ; tab or comma; the value keeps
                // fields 2 and 3 joined by a comma, and a shorter line throws.
                csl.Add(new KeyValuePair<string, string>(splits[0], splits[1] + "," + splits[2]));
            }
            return csl.ToArray();
        }





        /// <summary>
        /// Batch driver working relative to the current directory. It loads the optional number
        /// list and English table and starts capturing, then renders each input timetable's 2006
        /// form to csv and png under BuchfplTempResults. Last, it writes the captured German keys.
        /// </summary>
        public static void Main() {
            if (System.IO.File.Exists("Zuggattungsnummern.csv")) Buchfahrplan.ZuggattungsnummernDefault = Buchfahrplan.LoadZuggattungsnummern("Zuggattungsnummern.csv");
            // Capture starts first and loading then replaces the translation table, so the English
            // texts are applied while every key is still recorded with its German word.
            TranslationStartCapture();
            if (System.IO.File.Exists("Translation_English.txt")) TranslationLoadFile("Translation_English.txt");
            // One layout engine is created once and reused for every bitmap.
            BuchfahrplanLayoutEngine layoutEngine = new BuchfahrplanLayoutEngine(true, 96);

            string[] contentPayloadA = new string[] {
                @"<Buchfahrplan Gattung=""KT"" Nummer=""50375"" Zuglauf=""Maschen Rbf Mswf - Kassel Waldau Industriegleis"" BR=""185"" Masse=""554600"" spMax=""27.7778"" Bremsh=""0.9737"" Laenge=""324.08"" kmStart=""91.621"" BremsstellungZug=""2""/>",
                @"<Buchfahrplan Gattung=""IC"" Nummer=""981"" Zuglauf=""&quot;Lucas Cranach&quot; Nürnberg Hbf - München Hbf"" BR=""103"" Masse=""527500"" spMax=""38.8889"" Bremsh=""1.4882"" Laenge=""258.202"" kmStart=""13.5291"" Bremsstellung=""4""/>",
                @"<Buchfahrplan Gattung=""ME"" Nummer=""82807"" Zuglauf=""Uelzen - Göttingen"" BR=""146"" Masse=""366000"" spMax=""44.4444"" Bremsh=""1.6366"" Laenge=""153.37"" kmStart=""91.621"" BremsstellungZug=""5""/>",
                @"<Buchfahrplan Gattung=""N"" Nummer=""5000"" Zuglauf=""Augsburg Hbf - Donauwörth"" BR=""141"" Masse=""165000"" spMax=""33.3333"" Bremsh=""1.0788"" Laenge=""94.86"" kmStart=""4.3246"" Bremsstellung=""1""/>"
            };

            string[] srcPaths = new string[]{
                @"Input\ERB90097_90096.defekt.timetable.xml",@"Input\S34712_34715.defekt.timetable.xml",@"Input\RB28917_28966.defekt.timetable.xml",@"Input\Dg54382.defekt.timetable.xml",@"Input\ICE545.timetable.xml",@"Input\T1.timetable.xml"};
            // srcPaths and outPaths pair by index; an empty out path skips copying the times.
            string[] outPaths = new string[]{
                @"Timetables\Deutschland\Paderborn_Kassel\Fahrplan2016_07-18Uhr_Fiktives_Bahnhofsfest_Altenbeken\ERB90097_90096.trn",@"Timetables\Deutschland\Lehrte_Harburg\Lehrte-Bardowick_2017_04Uhr-14Uhr\S34712_34715.trn",@"Timetables\Deutschland\Hagen_Salzkotten_Kassel_Goettingen\HSKG_2007_03-12Uhr_Fiktiver-D-Takt\RB28917_28966.trn",@"..\..\..\ProgramData\Zusi\3BestandInoffiziell\Timetables\Deutschland\Augsburg_Donauwoerth\A-DON_1994_4-12Uhr_Gersthofen-Herbertshofen\Dg54382.trn",@"Timetables\Deutschland\Lehrte_Harburg\Lehrte-Bardowick_2017_04Uhr-14Uhr\ICE545.trn",""
            };
            // The list is emptied, so the repair run below does nothing.
            srcPaths = new string[0];
            // For each source file and its partner file, both of which must exist, the loop saves
            // a before copy and picture. It copies times from the .trn when one is given, cleans
            // speeds and start rows, splits multi-number timetables, guesses brake and loco
            // length, trims edge times, and writes the after XML, csv and picture.
            for (int i = 0; i < srcPaths.Length; i++) {
                string src = srcPaths[i];
                string outt = outPaths[i];
                if (System.IO.File.Exists(src) && System.IO.File.Exists(outt)) {
                    System.Console.WriteLine("Analyse Mod");
                    using (var source = System.IO.File.OpenRead(src)) {
                        // The fixed install prefix is stripped so that the result paths mirror the
                        // file's relative location.
                        string rememberTempPath = src.Replace(@"R:\Program Files (x86)\Zusi\3BestandOffiziell\", "");
                        Zusi z1 = Zusi.Deserialize(source);
                        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName("BuchfplTempResults\\TTMod" + rememberTempPath));
                        // A before copy is made only once, so a rerun keeps the first original.
                        if (!System.IO.File.Exists("BuchfplTempResults\\TTMod" + rememberTempPath + ".before.xml")) System.IO.File.Copy(src, "BuchfplTempResults\\TTMod" + rememberTempPath + ".before.xml");
                        System.Drawing.Bitmap bmp = layoutEngine.CreateBitmap(z1.Buchfahrplaene[0].ToFullContentDebugString(true), false);
                        bmp.Save("BuchfplTempResults\\TTMod" + rememberTempPath + ".before.png");
                        if (!string.IsNullOrEmpty(outt))
                        {
                            using (var sourceTimetable = System.IO.File.OpenRead("C:\\Program Files (x86)\\Zusi\\3BestandOffiziell\\" + outt))
                            {
                                if (!System.IO.File.Exists("BuchfplTempResults\\TTMod" + rememberTempPath + ".trn")) System.IO.File.Copy("C:\\Program Files (x86)\\Zusi\\3BestandOffiziell\\" + outt, "BuchfplTempResults\\TTMod" + rememberTempPath + ".trn");
                                Zusi z2 = Zusi.Deserialize(sourceTimetable);
                                List<string> errorMessages = new List<string>();
                                foreach (Buchfahrplan buchi in z1.Buchfahrplaene)
                                {
                                    // Every timetable takes its times from the first train of that
                                    // file.
                                    buchi.ResetTimes(z2.Zuege[0],errorMessages);
                                }
                            }
                        }
                        foreach (Buchfahrplan buchi in z1.Buchfahrplaene)
                        {
                            // Zero and negative speeds are removed before SplitBuchfpl, because
                            // Outsource carries the last vMax before a cut into the new part. Edge
                            // times are trimmed after the split, so each part is checked against
                            // its own shorter route.
                            buchi.RemoveInvalidVmax(true, true);
                            buchi.ResetGglAufgleisfahrstrassen();
                        }
                        SplitBuchfpl(z1);
                        foreach (Buchfahrplan buchi in z1.Buchfahrplaene)
                        {
                            buchi.ResetTrainGuessings(true, true);
                            buchi.RemoveEdgeTimes(false, false, true, true);
                        }
                        // Formatting Indented with Indentation 0 puts each element on its own line
                        // without leading spaces.
                        var desiredTestEncodingAfter = new XmlTextWriter("BuchfplTempResults\\TTMod" + rememberTempPath + ".after.xml", Encoding.UTF8);
                        desiredTestEncodingAfter.Formatting = Formatting.Indented;
                        desiredTestEncodingAfter.Indentation = 0;
                        z1.Serialize(desiredTestEncodingAfter);
                        List<string> outs = new List<string>();
                        // The csv holds the full debug text of every resulting part, one after
                        // another.
                        foreach (Buchfahrplan b in z1.Buchfahrplaene) { outs.Add(b.ToFullContentDebugString(true)); }
                        System.IO.File.WriteAllText("BuchfplTempResults\\TTMod" + rememberTempPath + ".after.csv", string.Join(Environment.NewLine, outs.ToArray()), Encoding.UTF8);
                        System.Drawing.Bitmap bmp2 = layoutEngine.CreateBitmap(string.Join(Environment.NewLine, outs.ToArray()), false);
                        bmp2.Save("BuchfplTempResults\\TTMod" + rememberTempPath + ".after.png");
                    }
                    System.Console.WriteLine("Analyse End");
                }
            }
            contentPayloadA = new string[]{
                @"Input\IC981.timetable.xml",@"Input\IC781.timetable.xml",@"Input\EC21.timetable.xml",@"Input\ICE501.timetable.xml",@"Input\KT50375.timetable.xml",@"Input\ME82807.timetable.xml",@"Input\ME82811.timetable.xml",@"Input\N5000.timetable.xml",@"Input\N5006.timetable.xml",@"Input\RE57236.timetable.xml",@"Input\S66063_6064.timetable.xml",@"Input\TfzfD83026.timetable.xml",@"Input\Ueg69900.timetable.xml",@"Input\RE3913.timetable.xml",@"Input\RE10114.timetable.xml",@"Input\S30636.timetable.xml",@"Input\RB88094.timetable.xml",@"Input\GM60130.timetable.xml",@"Input\GM60131.timetable.xml",@"Input\EK54080.timetable.xml",@"Input\RE3910.timetable.xml",@"Input\CS53106.timetable.xml",@"Input\S11004_1013.timetable.xml",@"Input\ICE12.timetable.xml"
            };
            // writePng false makes measureDedupList null, so the dedup branch is skipped and every
            // timetable is rendered.
            bool writePng = false;
            if (writePng) {
                // content.txt lists one input path per line.
                string file = System.IO.File.ReadAllText("content.txt");
                contentPayloadA = file.Split(new string[] { Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries);
            }
            // These remember the trains numbered 82807 and 5000, so that 82811 and 5006 get them
            // as other.
            Buchfahrplan IC82807 = null;
            Buchfahrplan IC5000 = null;

            // In dedup mode the key joins the unstyled row text of all four layouts. A timetable
            // whose rows print the same as an earlier one is reported with NO.. and skipped, and
            // only first occurrences are copied and listed.
            Dictionary<string, string> measureDedupDevices = new Dictionary<string, string>();
            List<string> measureDedupList = new List<string>();
            if (!writePng) measureDedupList = null;
            // Once content_unique.txt exists it replaces the input list and dedup is turned off.
            if (writePng && System.IO.File.Exists("content_unique.txt")) {
                string file = System.IO.File.ReadAllText("content_unique.txt");
                contentPayloadA = file.Split(new string[] { Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries);
                measureDedupList = null;
            }

            foreach (string src in contentPayloadA) {
                using (var source = System.IO.File.OpenRead(src)) {
                    string rememberTempPath = src.Replace(@"R:\Program Files (x86)\Zusi\3BestandOffiziell\", "").Replace(@"C:\Program Files (x86)\Zusi\3BestandOffiziell\", "");
                    Zusi z2 = Zusi.Deserialize(source);
                    foreach (Buchfahrplan b in z2.Buchfahrplaene) {
                        Buchfahrplan other = null;
                        if (b.Nummer == "82807") IC82807 = b;
                        if (b.Nummer == "82811") other = IC82807;
                        if (b.Nummer == "5000") IC5000 = b;
                        if (b.Nummer == "5006") other = IC5000;
                        if (measureDedupList != null) {
                            string key = EntrysToString(CreateDefaultDE1965Config(false), null, null, b, true) + EntrysToString(CreateDefaultDE1979Config(false), null, null, b, true) + EntrysToString(CreateDefaultDE2006Config(false), null, null, b, true) + EntrysToString(CreateDefaultATConfig(false), null, null, b, true);
                            if (measureDedupDevices.ContainsKey(key)) {
                                System.Console.WriteLine("NO.. {1} {0}", b.Nummer, b.Gattung);
                                continue;
                            }
                            System.Console.WriteLine("YES. {1} {0}", b.Nummer, b.Gattung);
                            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName("BuchfplTempResults\\" + rememberTempPath));
                            if (!System.IO.File.Exists("BuchfplTempResults\\" + rememberTempPath)) System.IO.File.Copy(src, "BuchfplTempResults\\" + rememberTempPath);
                            measureDedupDevices.Add(key, src);
                            measureDedupList.Add(src);
                        } else System.Console.WriteLine("{0:de-1965}",b);

                        
                        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName("BuchfplTempResults\\" + rememberTempPath));
                        string st2006 = b.ToFullContentDE2006String(true);
                        System.IO.File.WriteAllText("BuchfplTempResults\\" + rememberTempPath + ".2006.csv", st2006, Encoding.UTF8);
                        int[] sizeOut;
                        // The size from CalcSize and the values it returned through sizeOut are
                        // both passed to CreateBitmap.
                        Size sizeOut2 = layoutEngine.CalcSize(st2006, false, out sizeOut);
                        System.Drawing.Bitmap bmp2 = layoutEngine.CreateBitmap(st2006, false, sizeOut2, sizeOut);
                        bmp2.Save("BuchfplTempResults\\" + rememberTempPath + ".2006.png");
                        // Each bitmap is disposed after saving, so a long input list does not keep
                        // them all.
                        bmp2.Dispose();
                    }
                }
            }
            
            // The list of unique inputs is written only in dedup mode.
            if (measureDedupList != null) System.IO.File.WriteAllText("content_unique.txt", string.Join(Environment.NewLine, measureDedupList.ToArray()));

            // The captured keys with their German words are written last, after every header has
            // been rendered.
            TranslationSaveCapture("Translation_German.txt");
        }

        /// <summary>
        /// Settings for the 1965 layout: hours only on the first time, column 3 in dot style
        /// instead of 3a/3b, Vsig1 shown, no tunnels and no wrong-track data; the Gwb and GNT
        /// options are off.
        /// </summary>
        public static LineStringConversionSettings CreateDefaultDE1965Config(bool showStyleInformation) {
            LineStringConversionSettings set = new LineStringConversionSettings() {
                ShowHours = false,
                ShowFirstHours = true,
                ShowSeconds = false,
                ShowStyleInformation = showStyleInformation,

                ShowSFSSpeed = false,
                ShowTrainexeedingSpeed = false,
                Show123Highleiting = false,
                ShowSaegezaehne = true,
                ShowSaegezahnEnde = false,
                ShowLinePadding = true,
                ShowLineErasure = true,
                ShowNameRechts = true,
                ShowTunnel = false,
                ShowVsig1 = true,
                ShowTimeFraction = false,
                ShowSecondAuto = true,
                ShowStopTimeHeighleit = false,
                ShowBfHeighleit = false,
                ShowSpeedHeighleit = false,
                Use3b = false,
                Use2ForSpeed = true,
                UseDotStyleFor3 = true,
                Use6 = false,
                UseGgl = false,
                UseGglGwb = false,
                UseGglMultiline = false,
                UseDebugGgl = false,
                UseBremsartRP = false,
                UseBremsartMg = false,
                UseLaengeOfZugOnly = true,
                Use1ab2abAlways = false,
                RelocateRechts = true,
                RelocateMultiliners = true,
                ResolveSignalPos = false,
                ResolveEndAWB = false,
                ResolveLZB = true,
                ResolveETCS = true,
                ResolveZS = false,
                ResolvePfeilsymbole = false,
                ResolveRichtungswechsel = true,
                ResolveNe24 = false,
                ResolveEl1v3 = false,
                ResolveEl14 = false,
                ResolveEl25 = false,
                ResolveLZBEnde = true,
                ResolveGNTLong = false,
                ResolveGNTAlways = false,
                ResolveOberstrom = false,
			};
			return set;
        }

		/// <summary>
		/// Header and rows use the same showStyleInformation, so both parts carry style keywords or
		/// neither does.
		/// </summary>
		public string ToFullContentDE1965String(bool showStyleInformation) {
			return ToDE1965String(showStyleInformation) + Environment.NewLine + this.EntrysToString(CreateDefaultDE1965Config(showStyleInformation));
		}

		/// <summary>
		/// Differs from the 1965 settings in six values: hours on every time, tunnels shown, Vsig1
		/// hidden, column 3 split into 3a/3b instead of dot style, and wrong-track rows shown where
		/// they are Gwb-marked.
		/// </summary>
		public static LineStringConversionSettings CreateDefaultDE1979Config(bool showStyleInformation) {
			LineStringConversionSettings set = new LineStringConversionSettings() {
				ShowHours = true,
				ShowFirstHours = true,
				ShowSeconds = false,
				ShowStyleInformation = showStyleInformation,

				ShowSFSSpeed = false,
				ShowTrainexeedingSpeed = false,
				Show123Highleiting = false,
				ShowSaegezaehne = true,
				ShowSaegezahnEnde = false,
				ShowLinePadding = true,
				ShowLineErasure = true,
				ShowNameRechts = true,
				ShowTunnel = true,
				ShowVsig1 = false,
				ShowTimeFraction = false,
				ShowSecondAuto = true,
				ShowStopTimeHeighleit = false,
				ShowBfHeighleit = false,
				ShowSpeedHeighleit = false,
				Use3b = true,
				Use2ForSpeed = true,
				UseDotStyleFor3 = false,
				Use6 = false,
				UseGgl = false,
				UseGglGwb = true,
				UseGglMultiline = false,
				UseDebugGgl = false,
				UseBremsartRP = false,
				UseBremsartMg = false,
				UseLaengeOfZugOnly = true,
				Use1ab2abAlways = false,
				RelocateRechts = true,
				RelocateMultiliners = true,
				ResolveSignalPos = false,
				ResolveEndAWB = false,
				ResolveLZB = true,
				ResolveETCS = true,
				ResolveZS = false,
				ResolvePfeilsymbole = false,
				ResolveRichtungswechsel = true,
				ResolveNe24 = false,
				ResolveEl1v3 = false,
				ResolveEl14 = false,
				ResolveEl25 = false,
				ResolveLZBEnde = true,
				ResolveGNTLong = false,
				ResolveGNTAlways = false,
				ResolveOberstrom = false,
			};
			return set;
		}

		/// <summary>
		/// The header keeps full brake letters, as both delete flags are false.
		/// </summary>
		public string ToFullContentDE1979String(bool showStyleInformation) {
			return ToDE1979String(showStyleInformation, false, false) + Environment.NewLine + this.EntrysToString(CreateDefaultDE1979Config(showStyleInformation));
		}

        /// <summary>
        /// Compared with 1979, the 2006 settings add saw-tooth ends, time fractions, Vsig1, all
        /// wrong-track data with multi-line rows, R/P brake style and the full train length. They
        /// also turn off right-name relocation and resolve most symbols except El1v3, El25 and LZB
        /// end.
        /// </summary>
        public static LineStringConversionSettings CreateDefaultDE2006Config(bool showStyleInformation) {
            LineStringConversionSettings set = new LineStringConversionSettings() {
                ShowHours = true,
                ShowFirstHours = true,
                ShowSeconds = false,
                ShowStyleInformation = showStyleInformation,

                ShowSFSSpeed = false,
                ShowTrainexeedingSpeed = false,
                Show123Highleiting = false,
                ShowSaegezaehne = true,
                ShowSaegezahnEnde = true,
                ShowLinePadding = true,
                ShowLineErasure = true,
                ShowNameRechts = true,
                ShowTunnel = true,
                ShowVsig1 = true,
                ShowTimeFraction = true,
                ShowSecondAuto = true,
                ShowStopTimeHeighleit = false,
                ShowBfHeighleit = false,
                ShowSpeedHeighleit = false,
                Use3b = true,
                Use2ForSpeed = true,
                UseDotStyleFor3 = false,
                Use6 = false,
                UseGgl = true,
                UseGglGwb = true,
                UseGglMultiline = true,
                UseDebugGgl = false,
                UseBremsartRP = true,
                UseBremsartMg = false,
                UseLaengeOfZugOnly = false,
                Use1ab2abAlways = false,
                RelocateRechts = false,
                RelocateMultiliners = true,
                ResolveSignalPos = true,
                ResolveEndAWB = true,
                ResolveLZB = true,
                ResolveETCS = true,
                ResolveZS = true,
                ResolvePfeilsymbole = true,
                ResolveRichtungswechsel = true,
                ResolveNe24 = true,
                ResolveEl1v3 = false,
                ResolveEl14 = true,
                ResolveEl25 = false,
                ResolveLZBEnde = false,
                ResolveGNTLong = true,
                ResolveGNTAlways = true,
                ResolveOberstrom = true,
            };
            return set;
        }

		/// <summary>
		/// Main uses this for the before and after pictures and the csv of the repair run.
		/// </summary>
		public string ToFullContentDebugString(bool showStyleInformation) {
            return ToDebugString(showStyleInformation, false, false, false) + Environment.NewLine + this.EntrysToString(CreateDefaultDebugConfig(showStyleInformation));
        }

        /// <summary>
        /// The header is built with deleteRP, so brake positions 2 to 5 print as R/P.
        /// </summary>
        public string ToFullContentDE2006String(bool showStyleInformation) {
            return ToDE2006String(showStyleInformation, true, false, false) + Environment.NewLine + this.EntrysToString(CreateDefaultDE2006Config(showStyleInformation));
        }
    
        /// <summary>
        /// AT settings: columns 1 to 3 highlighted, stop times, stations and speeds highlighted, an
        /// extra column 6, no saw teeth, no 3a/3b and no wrong-track data. Only the LZB, ETCS, Zs,
        /// El 14 and LZB end symbols are resolved.
        /// </summary>
        public static LineStringConversionSettings CreateDefaultATConfig(bool showStyleInformation) {
            LineStringConversionSettings set = new LineStringConversionSettings() {
                ShowHours = true,
                ShowFirstHours = true,
                ShowSeconds = false,
                ShowStyleInformation = showStyleInformation,

                ShowSFSSpeed = false,
                ShowTrainexeedingSpeed = false,
                Show123Highleiting = true,
                ShowSaegezaehne = false,
                ShowSaegezahnEnde = false,
                ShowLinePadding = true,
                ShowLineErasure = true,
                ShowNameRechts = true,
                ShowTunnel = true,
                ShowVsig1 = true,
                ShowTimeFraction = true,
                ShowSecondAuto = true,
                ShowStopTimeHeighleit = true,
                ShowBfHeighleit = true,
                ShowSpeedHeighleit = true,
                Use3b = false,
                Use2ForSpeed = false,
                UseDotStyleFor3 = false,
                Use6 = true,
                UseGgl = false,
                UseGglGwb = false,
                UseGglMultiline = false,
                UseDebugGgl = false,
                UseBremsartRP = false,
                UseBremsartMg = false,
                UseLaengeOfZugOnly = false,
                Use1ab2abAlways = false,
                RelocateRechts = false,
                RelocateMultiliners = true,
                ResolveSignalPos = false,
                ResolveEndAWB = false,
                ResolveLZB = true,
                ResolveETCS = true,
                ResolveZS = true,
                ResolvePfeilsymbole = false,
                ResolveRichtungswechsel = false,
                ResolveNe24 = false,
                ResolveEl1v3 = false,
                ResolveEl14 = true,
                ResolveEl25 = false,
                ResolveLZBEnde = true,
                ResolveGNTLong = false,
                ResolveGNTAlways = false,
                ResolveOberstrom = false,
            };
            return set;
        }

        /// <summary>
        /// A struct, so each assignment copies it. setSpecial and set in the callers, the settings
        /// parameter in CanErase and NeedSpaceline, and ApplyAuto's result are independent copies,
        /// and a change to one never reaches the caller's value.
        /// </summary>
        public struct LineStringConversionSettings {
            public bool ShowHours { get; set; }
            public bool ShowFirstHours { get; set; }
            public bool ShowSeconds { get; set; }
            public bool ShowStyleInformation { get; set; }

            public bool ShowSFSSpeed { get; set; }
            public bool ShowTrainexeedingSpeed { get; set; }
            public bool Show123Highleiting { get; set; }
            public bool ShowSaegezaehne { get; set; }
            public bool ShowSaegezahnEnde { get; set; }
            public bool ShowLinePadding { get; set; }
            public bool ShowLineErasure { get; set; }
            public bool ShowNameRechts { get; set; }
            public bool ShowTunnel { get; set; }
            public bool ShowVsig1 { get; set; }
            public bool ShowTimeFraction { get; set; }
            public bool ShowSecondAuto { get; set; }
            public bool ShowStopTimeHeighleit { get; set; }
            public bool ShowBfHeighleit { get; set; }
            public bool ShowSpeedHeighleit { get; set; }
            public bool Use3b { get; set; }
            public bool Use2ForSpeed { get; set; }
            public bool UseDotStyleFor3 { get; set; }
            public bool Use6 { get; set; }
            public bool UseGgl { get; set; }
            public bool UseGglGwb { get; set; }
            public bool UseGglMultiline { get; set; }
            public bool UseDebugGgl { get; set; }
            public bool UseBremsartRP { get; set; }
            public bool UseBremsartMg { get; set; }
            public bool UseLaengeOfZugOnly { get; set; }
            public bool Use1ab2abAlways { get; set; }
            public bool RelocateRechts { get; set; }
            public bool RelocateMultiliners { get; set; }
            public bool ResolveSignalPos { get; set; }
            public bool ResolveEndAWB { get; set; }
            public bool ResolveLZB { get; set; }
            public bool ResolveETCS { get; set; }
            public bool ResolveZS { get; set; }
            public bool ResolvePfeilsymbole { get; set; }
            public bool ResolveRichtungswechsel { get; set; }
            public bool ResolveNe24 { get; set; }
            public bool ResolveEl1v3 { get; set; }
            public bool ResolveEl14 { get; set; }
            public bool ResolveEl25 { get; set; }
            public bool ResolveLZBEnde { get; set; }
            public bool ResolveGNTLong { get; set; }
            public bool ResolveGNTAlways { get; set; }
            public bool ResolveOberstrom { get; set; }
        }

        /// <summary>
        /// Debug settings: the 44.444 m/s cap is skipped, and line erasure and padding are off, so
        /// every row is printed as it is. Ggl debug output is on, and every Resolve option is on.
        /// </summary>
        public static LineStringConversionSettings CreateDefaultDebugConfig(bool showStyleInformation) {
            LineStringConversionSettings set = new LineStringConversionSettings() {
                ShowHours = true,
                ShowFirstHours = true,
                ShowSeconds = false,
                ShowStyleInformation = showStyleInformation,
                ShowSFSSpeed = true,
                ShowTrainexeedingSpeed = false,
                Show123Highleiting = false,
                ShowSaegezaehne = true,
                ShowSaegezahnEnde = false,
                ShowLinePadding = false,
                ShowLineErasure = false,
                ShowNameRechts = true,
                ShowTunnel = true,
                ShowVsig1 = true,
                ShowTimeFraction = false,
                ShowSecondAuto = true,
                ShowStopTimeHeighleit = false,
                ShowBfHeighleit = false,
                ShowSpeedHeighleit = false,
                Use3b = true,
                Use2ForSpeed = true,
                UseDotStyleFor3 = false,
                Use6 = false,
                UseGgl = true,
                UseGglGwb = true,
                UseGglMultiline = false,
                UseDebugGgl = true,
                UseBremsartRP = false,
                UseBremsartMg = false,
                UseLaengeOfZugOnly = false,
                Use1ab2abAlways = false,
                RelocateRechts = false,
                RelocateMultiliners = true,
                ResolveSignalPos = true,
                ResolveEndAWB = true,
                ResolveLZB = true,
                ResolveETCS = true,
                ResolveZS = true,
                ResolvePfeilsymbole = true,
                ResolveRichtungswechsel = true,
                ResolveNe24 = true,
                ResolveEl1v3 = true,
                ResolveEl14 = true,
                ResolveEl25 = true,
                ResolveLZBEnde = true,
                ResolveGNTLong = true,
                ResolveGNTAlways = true,
                ResolveOberstrom = true,
			};
			return set;
        }

		/// <summary>
		/// Settings come from the centre first, then left, then right. ApplyAuto runs here for the
		/// header and again inside EntrysToString, which gives the same result because it only
		/// turns options on.
		/// </summary>
		public static string ToFullContentATString(Buchfahrplan left, Buchfahrplan right, Buchfahrplan centerOrNull, bool showStyleInformation) {
			LineStringConversionSettings set = CreateDefaultATConfig(showStyleInformation);
			Buchfahrplan someBfpl = centerOrNull;
			if (someBfpl == null) someBfpl = left;
			if (someBfpl == null) someBfpl = right;
			set = someBfpl.ApplyAuto(set);
			string s1 = ToATString(showStyleInformation, false, false, left, right, centerOrNull, set.Use1ab2abAlways);
			// useTwoBfpl is always true here, so time columns for both sides are printed even when
			// only one train is given.
			return s1 + Environment.NewLine + EntrysToString(set, left, right, centerOrNull, true);
		}

		/// <summary>
		/// This train is passed as right with useTwoBfpl off, so it supplies the settings and rows,
		/// and the side time columns are not printed.
		/// </summary>
		public string EntrysToString(LineStringConversionSettings settings) {
			return EntrysToString(settings, null, this, null, false);
		}

		/// <summary>
		/// Adds a hidden sizing row with sample widths, then the column-number row (1 2 3 4 5, with
		/// 3a/3b, 1a..2b, 6, and 4 5 before it for two timetables); style strings are built only
		/// when style info is shown.
		/// </summary>
		private static void CreateTableHeaders(List<string> sb, LineStringConversionSettings settings, bool useTwoBfpl, bool gnt) {
			// Dot style widens column 3 with a sample text in the sizing row; 3a/3b adds one more
			// cell.
			string timeKmSpace = !settings.UseDotStyleFor3 ? "\t" : "abcdefghijklmnop\t";
			string arrOpSpace = !settings.Use3b ? "" : "\t";
			string trackGroup = !settings.Use6 ? "00:00\t00:00\t" : "00:00\tabc\t00:00\t";
			string timetables = !useTwoBfpl ? "" : trackGroup;
			// Sizing row: side time cells for two timetables, then the sample speed cells 150,0
			// and (160), twice with GNT, then the column 3 space and the track and time cells,
			// ended by its style keywords.
			if (settings.ShowStyleInformation) sb.Add(timetables + (gnt ? "150,0\t(160)\t150,0\t(160)\t" : "150,0\t(160)\t") + timeKmSpace + arrOpSpace + trackGroup + "invisible,width-calculaion-helper-line,multipage-repeat");
			string sizerAdder = "";
			if (settings.ShowStyleInformation) {
				List<string> styleSpacer = new List<string>();
				if (useTwoBfpl) {
					styleSpacer.Add(" ");
					styleSpacer.Add(" ");
					if (settings.Use6) styleSpacer.Add(" ");
				}
				// Cell styles run from left to right: side cells, columns 1 and 2 with their GNT
				// pair, column 3 and 3b, then columns 4, 5 and 6. Only columns 1, 2, 3 and 3b can
				// be coloured.
				styleSpacer.Add(settings.Show123Highleiting ? "colored" : " ");
				styleSpacer.Add(settings.Show123Highleiting ? "colored" : " ");
				if (gnt) {
					styleSpacer.Add(settings.Show123Highleiting ? "colored" : " ");
					styleSpacer.Add(settings.Show123Highleiting ? "colored" : " ");
				}
				styleSpacer.Add(settings.Show123Highleiting ? "colored" : " ");
				if (settings.Use3b) styleSpacer.Add(settings.Show123Highleiting ? "colored" : " ");
				styleSpacer.Add(" ");
				styleSpacer.Add(" ");
				if (settings.Use6) styleSpacer.Add(" ");

				// Borders are inserted at the front, so they are listed from right to left. There
				// is one border more than there are cells, e.g. with no options five blank cells
				// give "| | | | | |".
				List<string> styleSpacer2 = new List<string>();
				if (settings.Use6) styleSpacer2.Insert(0, "|");
				styleSpacer2.Insert(0, "|");
				styleSpacer2.Insert(0, "|");
				styleSpacer2.Insert(0, (settings.Use3b || settings.Show123Highleiting) ? "!" : "|");
				if (settings.Use3b) styleSpacer2.Insert(0, "|");
				styleSpacer2.Insert(0, settings.Use3b ? "!" : "|");
				styleSpacer2.Insert(0, "|");
				if (gnt) {
					styleSpacer2.Insert(0, "|");
					styleSpacer2.Insert(0, "|");
				}
				styleSpacer2.Insert(0, settings.Show123Highleiting ? "!" : "|");
				if (useTwoBfpl) {
					if (settings.Use6) styleSpacer2.Insert(0, "|");
					styleSpacer2.Insert(0, "|");
					styleSpacer2.Insert(0, "|");
				}
				// Interleaves borders and cell styles: border i goes before cell i, giving
				// "|c|c!c..." with "!" for a heavier line.
				for (int i = 0; i < styleSpacer2.Count; i++) {
					styleSpacer.Insert(i * 2, styleSpacer2[i]);
				}

				string anotherCell = string.Join("", styleSpacer.ToArray());
				if (sizerAdder.Length == 0) sizerAdder = anotherCell;
				else if (sizerAdder[sizerAdder.Length - 1] == '.') sizerAdder = sizerAdder.Remove(sizerAdder.Length - 1) + anotherCell;
				else if (anotherCell[0] == '.') sizerAdder = sizerAdder + anotherCell.Remove(0, 1);
				else if (sizerAdder[sizerAdder.Length - 1] == '|') sizerAdder = sizerAdder.Remove(sizerAdder.Length - 1) + anotherCell;
				else sizerAdder = sizerAdder + anotherCell.Remove(0, 1);
			}
			// Column-number row, tab-separated: with no options "1 2 3 4 5", with GNT and 3a/3b
			// "1a 2a 1b 2b 3a 3b 4 5", and with two timetables and column 6 led by "4 5 6".
			string sizeSplitter1 = settings.Use3b ? "3a\t3b\t" : "3\t";
			string sizeSplitter2 = settings.Use6 ? "\t6" : "";
			string sizeSplitter1A = useTwoBfpl ? "4\t5" + sizeSplitter2 + "\t" : "";
			// The leading style follows the column 3 layout: big above and below with 3a/3b,
			// otherwise small above and, with highlighting, big below, else small below. Without
			// style info the row has no style part.
			if (!settings.ShowStyleInformation) {
			}
			else if (!settings.Use3b && settings.Show123Highleiting) sizerAdder = "\tsmall-above,big-below,c,multipage-repeat" + sizerAdder;
			else if (!settings.Use3b) sizerAdder = "\tsmall-above,small-below,c,multipage-repeat" + sizerAdder;
			else sizerAdder = "\tbig-above,big-below,c,multipage-repeat" + sizerAdder;
			sb.Add(sizeSplitter1A + (gnt ? "1a\t2a\t1b\t2b\t" : "1\t2\t") + sizeSplitter1 + "4\t5" + sizeSplitter2 + sizerAdder);
		}



		/// <summary>
		/// The first non-null of centre, left, right supplies settings, speed limit and the main
		/// rows; left and right supply only the time columns of the two-timetable layout, matched
		/// to main rows by position.
		/// </summary>
		public static string EntrysToString(LineStringConversionSettings settings, Buchfahrplan left, Buchfahrplan right, Buchfahrplan centerOrNull, bool useTwoBfpl) {
			// someBfpl is dereferenced at once, so at least one of the three trains must be given.
			Buchfahrplan someBfpl = centerOrNull;
			if (someBfpl == null) someBfpl = left;
			if (someBfpl == null) someBfpl = right;
			settings = someBfpl.ApplyAuto(settings);
			List<string> lineStrings = new List<string>();
			FplZeile prev = null;
			FplZeile prev2 = null;
			float speedLimit = float.MaxValue;
			// Without SFS speeds, shown speeds are capped at 44.444447 m/s, i.e. 160 km/h; without
			// train-exceeding speeds they are capped at the train's spMax.
			if (!settings.ShowSFSSpeed) speedLimit = Math.Min(speedLimit, 44.444447f);
			if (!settings.ShowTrainexeedingSpeed) speedLimit = Math.Min(speedLimit, someBfpl.spMax);
			// The GNT columns in the header follow Use1ab2abAlways after ApplyAuto, so a train
			// with GNTSpalte always gets them.
			Buchfahrplan.CreateTableHeaders(lineStrings, settings, useTwoBfpl, settings.Use1ab2abAlways);
			Dictionary<FplZeile, object> gwbEintreaege = null;
			// The first Gwb pass runs on the unmerged rows. gwbEintreaege stays null when Gwb
			// marking is off, and useGglData then looks only at UseGgl.
			if (settings.UseGglGwb) gwbEintreaege = SearchGwbZeilen(someBfpl.Zeilen, null, null);
			// True for every row, even null, when UseGgl is set; otherwise true only for non-null
			// rows in a Gwb block.
			Func<FplZeile,bool> useGglData = (z1)=>settings.UseGgl || settings.UseGglGwb && z1 != null && gwbEintreaege.ContainsKey(z1);
			Dictionary<FplZeile, FplZeile> zugehoerigesGgl;
			List<FplZeile> allEntrysRGMerged;
			// Each timetable pairs its own regular and wrong-track rows; a missing side gets empty
			// results.
			someBfpl.CleanupRglGgl(out zugehoerigesGgl, out allEntrysRGMerged);
			Dictionary<FplZeile, FplZeile> zugehoerigesGgl2;
			List<FplZeile> allEntrysRGMerged2;
			if (left == null) {
				zugehoerigesGgl2 = new Dictionary<FplZeile, FplZeile>();
				allEntrysRGMerged2 = new List<FplZeile>();
			}else {
				left.CleanupRglGgl(out zugehoerigesGgl2, out allEntrysRGMerged2);
			}
			Dictionary<FplZeile, FplZeile> zugehoerigesGgl3;
			List<FplZeile> allEntrysRGMerged3;
			if (right == null) {
				zugehoerigesGgl3 = new Dictionary<FplZeile, FplZeile>();
				allEntrysRGMerged3 = new List<FplZeile>();
			}else {
				right.CleanupRglGgl(out zugehoerigesGgl3, out allEntrysRGMerged3);
			}
			List<FplZeile> filteredList = new List<FplZeile>();
			foreach (FplZeile z1 in allEntrysRGMerged) {
				// Wrong-track rows still in the merged list had no regular partner; they are
				// dropped unless Ggl data is shown for them.
				if ((!useGglData(z1) && z1.FplRglGgl != null && z1.FplRglGgl.Value == 3))
					continue;
				filteredList.Add(z1);
			}
			List<FplZeile> filteredList2 = new List<FplZeile>();
			foreach (FplZeile z1 in allEntrysRGMerged2) {
				if ((!useGglData(z1) && z1.FplRglGgl != null && z1.FplRglGgl.Value == 3))
					continue;
				filteredList2.Add(z1);
			}
			List<FplZeile> filteredList3 = new List<FplZeile>();
			foreach (FplZeile z1 in allEntrysRGMerged3) {
				if ((!useGglData(z1) && z1.FplRglGgl != null && z1.FplRglGgl.Value == 3))
					continue;
				filteredList3.Add(z1);
			}
			bool removed = false;
			bool removed2 = false;
			// The relocation table is built only for the main timetable, from its merged list
			// before filtering; the side timetables use it too.
			var rechtsRelocate = Buchfahrplan.CreateRechtsRelocationTable(allEntrysRGMerged,settings);
			// removed comes only from the main timetable, so only its first line can be
			// suppressed.
			List<FplZeile> shownGleiswechsel = someBfpl.CleanupSpacing(zugehoerigesGgl, filteredList, rechtsRelocate, settings, speedLimit, useGglData, out removed);
			List<FplZeile> shownGleiswechsel2 = left == null ? new List<FplZeile>() : left.CleanupSpacing(zugehoerigesGgl2, filteredList2, rechtsRelocate, settings, speedLimit, useGglData, out removed2);
			List<FplZeile> shownGleiswechsel3 = right == null ? new List<FplZeile>() : right.CleanupSpacing(zugehoerigesGgl3, filteredList3, rechtsRelocate, settings, speedLimit, useGglData, out removed2);
			// These counters carry km display state from row to row by ref. In the two-timetable
			// path the left side uses the Prv pair and the right side the Start pair, while the
			// single path uses the Start pair.
			int showKmArrivePrv = -1;
			int showKmArriveStart = -1;
			int showKmDepartPrv = -1;
			int showKmDepartStart = -1;
			// The tables are built from the shown rows, blank rows included, so their index
			// offsets match the loop below.
			int[] saegeTable = Buchfahrplan.CreateSaegeTable(shownGleiswechsel);
			List<float> speedingTableR;
			List<float> speedingTableG;
			List<float> speedingTableR2;
			List<float> speedingTableG2;
			// The second pair of tables is built with gnt true, for the GNT speeds.
			Buchfahrplan.CreateSpeedingTables(zugehoerigesGgl, shownGleiswechsel, out speedingTableR, out speedingTableG, speedLimit, useGglData, settings.UseDebugGgl, false);
			Buchfahrplan.CreateSpeedingTables(zugehoerigesGgl, shownGleiswechsel, out speedingTableR2, out speedingTableG2, speedLimit, useGglData, settings.UseDebugGgl, true);
			// The Gwb marks are searched again on the shown rows, so the removed partner rows and
			// inserted blank rows are marked too.
			if (settings.UseGglGwb) gwbEintreaege = SearchGwbZeilen(shownGleiswechsel, zugehoerigesGgl, gwbEintreaege);
			float[] speedingTableRarr = speedingTableR.ToArray();
			float[] speedingTableGarr = speedingTableG.ToArray();
			float[] speedingTableRarr2 = speedingTableR2.ToArray();
			float[] speedingTableGarr2 = speedingTableG2.ToArray();
 			List<string> footers = new List<string>();
			// Rows that are the target of a relocation print with ShowNameRechts off, since their
			// right name already appears on the earlier row's line.
			LineStringConversionSettings setSpecial = settings;
			setSpecial.ShowNameRechts = false;
			int i = -1;
			foreach (FplZeile z1 in shownGleiswechsel) {
				i++;
				if ((!useGglData(z1) && z1.FplRglGgl != null && z1.FplRglGgl.Value == 3))
					continue;
				FplZeile zugehoerigesStartGGL;
				// Partners are looked up only where Ggl data is shown: for the current row and for
				// the two rows before it.
				if (!useGglData(z1))
					zugehoerigesStartGGL = (FplZeile)null;
				else if (zugehoerigesGgl.ContainsKey(z1))
					zugehoerigesStartGGL = zugehoerigesGgl[z1];
				else
					zugehoerigesStartGGL = (FplZeile)null;
				FplZeile zugehoerigesGGL;
				if (!useGglData(prev))
					zugehoerigesGGL = (FplZeile)null;
				else if (prev == null)
					zugehoerigesGGL = (FplZeile)null;
				else if (zugehoerigesGgl.ContainsKey(prev))
					zugehoerigesGGL = zugehoerigesGgl[prev];
				else
					zugehoerigesGGL = (FplZeile)null;
				FplZeile zugehoerigesGGL2;
				if (!useGglData(prev2))
					zugehoerigesGGL2 = (FplZeile)null;
				else if (prev2 == null)
					zugehoerigesGGL2 = (FplZeile)null;
				else if (zugehoerigesGgl.ContainsKey(prev2))
					zugehoerigesGGL2 = zugehoerigesGgl[prev2];
				else
					zugehoerigesGGL2 = (FplZeile)null;
				// A side with fewer rows gets an empty row, which fills the line with blank time
				// cells.
				FplZeile optionalZF1 = shownGleiswechsel2.Count <= i ? new FplZeile() : shownGleiswechsel2[i];
				FplZeile optionalZF2 = shownGleiswechsel3.Count <= i ? new FplZeile() : shownGleiswechsel3[i];
				// z2 is the row whose right name is printed on this line, or null.
				FplZeile z2 = rechtsRelocate.ContainsKey(z1) ? rechtsRelocate[z1] : null;
				LineStringConversionSettings set = rechtsRelocate.ContainsValue(z1) ? setSpecial : settings;
				// A Gwb-marked row turns UseGgl on for its own line only, since set is a copy.
				if (useGglData(z1))
					set.UseGgl = true;
				// Two-timetable line: left time cells, then the main row's non-time cells, then
				// right time cells; part1 collects the text and part2 the style.
				if (useTwoBfpl) {
					string part1 = "";
					string part2 = "";
					optionalZF1.TimePartToString(ref part1, ref part2, set, prev, zugehoerigesStartGGL, ref showKmArrivePrv, ref showKmDepartPrv, footers);
					// Index i + 3 is the slot of the row before row i in the speed and saw tables.
					z1.NoTimePartToString(ref part1, ref part2, set, prev, zugehoerigesGGL, prev2, zugehoerigesGGL2, zugehoerigesStartGGL, saegeTable, speedingTableRarr, speedingTableGarr, speedingTableRarr2, speedingTableGarr2, i + 3, out removed2, z2, footers);
					optionalZF2.TimePartToString(ref part1, ref part2, set, prev, zugehoerigesStartGGL, ref showKmArriveStart, ref showKmDepartStart, footers);
					// Drops only the first output line when CleanupSpacing found it invisible; the
					// flag is reset after one use.
					if (removed) {
						removed = false;
					}
					else if (!settings.ShowStyleInformation) lineStrings.Add(part1);
					else lineStrings.Add(part1 + part2);
				}else {
					// The single path renders the whole row, times included, in one call.
					if (removed) {
						removed = false;
					}
					else lineStrings.Add(z1.ToString(set, prev, zugehoerigesGGL, prev2, zugehoerigesGGL2, zugehoerigesStartGGL, saegeTable, speedingTableRarr, speedingTableGarr, speedingTableRarr2, speedingTableGarr2, i + 3, ref showKmArriveStart, ref showKmDepartStart, z2, footers));
				}
				// prev and prev2 advance even for a suppressed first line, so it still counts as
				// the row before the next one.
				prev2 = prev;
				prev = z1;
			}
			// A blank line separates the table from the footnotes.
			if (footers.Count > 0) lineStrings.Add("");
			int footNote = 0;
			foreach (string footer in footers) {
				footNote++;
				// Footnote numbers are written in superscript digits, e.g. 12 becomes ¹²).
				string f1 = footNote.ToString().Replace("0", "⁰").Replace("1", "¹").Replace("2", "²").Replace("3", "³").Replace("4", "⁴").Replace("5", "⁵").Replace("6", "⁶").Replace("7", "⁷").Replace("8", "⁸").Replace("9", "⁹") + ") " + footer;
				// With style info, the footnote-defines keyword is added with the footnote's
				// number.
				if (settings.ShowStyleInformation) f1 = f1 + "\tfootnote-defines-" + footNote.ToString();
				lineStrings.Add(f1);
			}
			return string.Join(Environment.NewLine, lineStrings.ToArray());
		}
		/// <summary>
		/// Pairs each regular-track row (FplRglGgl 2) with its wrong-track row (3) at the same km
		/// rounded to 0.1, and removes the 3 rows from the merged list; the pairs go into
		/// zugehoerigesGgl keyed by the 2 row.
		/// </summary>
		private void CleanupRglGgl(out Dictionary<FplZeile, FplZeile> zugehoerigesGgl, out List<FplZeile> allEntrysRGMerged) {
			zugehoerigesGgl = new Dictionary<FplZeile, FplZeile>();
			allEntrysRGMerged = new List<FplZeile>();
			// Queues of waiting regular (R) and wrong-track (G) rows with their rounded km; X is
			// the current row's kind and Y the other kind.
			List<FplZeile> currentRs = new List<FplZeile>();
			List<float> currentRkms = new List<float>();
			List<FplZeile> currentGs = new List<FplZeile>();
			List<float> currentGkms = new List<float>();
			if (this.Zeilen == null) return;
			foreach (FplZeile z1 in this.Zeilen) {
				allEntrysRGMerged.Add(z1);
				if (z1.FplRglGgl != null && (z1.FplRglGgl.Value == 2 || z1.FplRglGgl.Value == 3)) {
					bool isG = z1.FplRglGgl.Value == 3;
					List<FplZeile> currentXs = isG ? currentGs : currentRs;
					List<float> currentXkms = isG ? currentGkms : currentRkms;
					List<FplZeile> currentYs = isG ? currentRs : currentGs;
					List<float> currentYkms = isG ? currentRkms : currentGkms;
					if (z1.Fplkm == null) {
						// A row without km pairs with the oldest waiting row of the other kind
						// that also had no km (NaN marks such a row); if there is none, it waits
						// itself.
						if (currentYkms.Count > 0 && float.IsNaN(currentYkms[0])) {
							if (isG) allEntrysRGMerged.Remove(z1);
							else allEntrysRGMerged.Remove(currentYs[0]);
							if (isG) zugehoerigesGgl.Add(currentYs[0], z1);
							else zugehoerigesGgl.Add(z1, currentYs[0]);
							currentYs.RemoveAt(0);
							currentYkms.RemoveAt(0);
						}
						else {
							currentXs.Add(z1);
							currentXkms.Add(float.NaN);
						}
					}else {
						// Rounding to 0.1 lets rows a little apart pair, e.g. 12.34 and 12.26 both
						// become 12.3. Worked case: an R row at 10.0 waits, then a G row at 10.0
						// finds it; the pair R to G is stored and G leaves the merged list.
						float currentKm = (float) Math.Round(z1.Fplkm.km, 1);
						int currentIndex = currentYkms.IndexOf(currentKm);
						if (currentIndex < 0) {
							currentXs.Add(z1);
							currentXkms.Add(currentKm);
							// An unmatched row with a km drops the other side's queue, so a pair
							// can only form between runs that are next to each other.
							currentYs.Clear();
							currentYkms.Clear();
						}else {
							int currentIndex2 = currentIndex;
							// Skips candidates that lack a vMax or a km jump that this row has, so
							// these rows are kept with a better partner; if none fits, the first
							// match by km is used.
							while (currentIndex2 >= 0 && ((currentYs[currentIndex2].FplvMax == null && z1.FplvMax != null) || ((currentYs[currentIndex2].Fplkm == null || currentYs[currentIndex2].Fplkm.FplSprung == 0) && z1.Fplkm != null && z1.Fplkm.FplSprung != 0))) {
								currentIndex2 = currentYkms.IndexOf(currentKm, currentIndex2 + 1);
							}
							if (currentIndex2 >= 0) currentIndex = currentIndex2;
							// The G row is always the one removed from the merged list, and the
							// pair is always keyed by the R row, whichever came first.
							if (isG) allEntrysRGMerged.Remove(z1);
							else allEntrysRGMerged.Remove(currentYs[currentIndex]);
							if (isG) zugehoerigesGgl.Add(currentYs[currentIndex], z1);
							else zugehoerigesGgl.Add(z1, currentYs[currentIndex]);
							// Entries up to the match are dropped, because they can no longer pair
							// once a later one has paired.
							for (int i = 0; i <= currentIndex; i++) {
								currentYs.RemoveAt(0);
								currentYkms.RemoveAt(0);
							}
							currentXs.Clear();
							currentXkms.Clear();
						}
					}
				}else {
					// Any row that is neither 2 nor 3 ends both queues, so pairs never cross an
					// ordinary row.
					currentRs.Clear();
					currentRkms.Clear();
					currentGs.Clear();
					currentGkms.Clear();
				}
			}
		}
		/// <summary>
		/// Marks whole blocks of consecutive 2/3 rows as displayed when a wrong-track row in the
		/// block has signal type 7, or any row was marked in the previous pass; a row with
		/// FplRglGgl null or 0 ends a block.
		/// </summary>
		private static Dictionary<FplZeile,object> SearchGwbZeilen(IEnumerable<FplZeile> allEntrys, Dictionary<FplZeile, FplZeile> optionalGgl, Dictionary<FplZeile,object> optinalPrevious) {
			// yellow gathers the rows of marked blocks; buffer holds the rows of the block being
			// read until that block ends.
			List<FplZeile> yellow = new List<FplZeile>();
			List<FplZeile> buffer = new List<FplZeile>();
			bool isYellow = false;
			foreach (FplZeile z1 in allEntrys) {
				FplZeile z2 = z1;
				// A row without a track type, or with type 0, closes the block; the block's rows
				// are kept only if it was marked.
				if (z2.FplRglGgl == null || z2.FplRglGgl.Value == 0) {
					if (isYellow) yellow.AddRange(buffer);
					buffer.Clear();
					isYellow = false;
				}
				else {
					buffer.Add(z2);
					if (!isYellow && ((z2.FplSignaltyp != null &&
						z2.FplRglGgl != null && z2.FplRglGgl.Value == 3 &&
						z2.FplSignaltyp.FplSignaltypNr == 7)
						|| (optinalPrevious != null && optinalPrevious.ContainsKey(z2)))) isYellow = true;
					// The second pass runs on the reduced list, so the removed partner rows are
					// taken from optionalGgl to keep them in the same block.
					if (optionalGgl != null && optionalGgl.ContainsKey(z2)) {
						FplZeile z3 = optionalGgl[z2];
						buffer.Add(z3);
						if (!isYellow && ((z3.FplSignaltyp != null &&
							z3.FplRglGgl != null && z3.FplRglGgl.Value == 3 &&
							z3.FplSignaltyp.FplSignaltypNr == 7)
							|| (optinalPrevious != null && optinalPrevious.ContainsKey(z3)))) isYellow = true;
					}
				}
			}
			// The last block has no closing row, so it is decided here.
			if (isYellow) yellow.AddRange(buffer);

			// The result is used as a set; every value is null.
			Dictionary<FplZeile, object> optReturn = new Dictionary<FplZeile, object>();
			foreach (FplZeile z1 in yellow) {
				FplZeile z2 = z1;
				optReturn.Add(z2, null);
			}
			return optReturn;
		}
		/// <summary>
		/// Three leading zeros shift the table so that index i + 3 belongs to shown row i, the same
		/// offset the callers pass.
		/// </summary>
		private static int[] CreateSaegeTable(List<FplZeile> allEntrysRGMerged) {
			List<int> saegeWerte = new List<int>();
			saegeWerte.Add(0);
			saegeWerte.Add(0);
			saegeWerte.Add(0);
			foreach (FplZeile z3 in allEntrysRGMerged) {
				// A row without saw-line data counts as 0 lines.
				saegeWerte.Add(z3.FplSaegelinien == null ? 0 : z3.FplSaegelinien.FplAnzahl);
			}
			return saegeWerte.ToArray();
		}
		/// <summary>
		/// Four leading -1 entries plus three trailing copies let the callers read up to two rows
		/// back and three rows ahead of any row without a bounds check; row i's value is at index i
		/// + 4.
		/// </summary>
		private static void CreateSpeedingTables(Dictionary<FplZeile, FplZeile> zugehoerigesGgl, List<FplZeile> allEntrysRGMerged, out List<float> speedingTableR, out List<float> speedingTableG, float speedLimit, Func<FplZeile,bool> useGglData, bool debug, bool gnt) {
			speedingTableR = new List<float>();
			speedingTableG = new List<float>();
			// prevVmax is the running regular speed and prev2Vmax the running wrong-track speed;
			// -1 means none seen yet.
			float prevVmax = -1f;
			float prev2Vmax = -1f;
			speedingTableR.Add(prevVmax);
			speedingTableG.Add(prev2Vmax);
			speedingTableR.Add(prevVmax);
			speedingTableG.Add(prev2Vmax);
			speedingTableR.Add(prevVmax);
			speedingTableG.Add(prev2Vmax);
			speedingTableR.Add(prevVmax);
			speedingTableG.Add(prev2Vmax);
			FplZeile prev = null;
			FplZeile prev2 = null;
			// For 2 rows the tables have 4 + 2 + 3 = 9 entries, with row 0 at index 4 and row 1 at
			// index 5.
			foreach (FplZeile z3 in allEntrysRGMerged) {
				FplZeile zugehoerigesStartGGL;
				if (!useGglData(z3))
					zugehoerigesStartGGL = (FplZeile)null;
				else if (zugehoerigesGgl.ContainsKey(z3))
					zugehoerigesStartGGL = zugehoerigesGgl[z3];
				else
					zugehoerigesStartGGL = (FplZeile)null;
				FplZeile zugehoerigesGGL;
				if (!useGglData(prev))
					zugehoerigesGGL = (FplZeile)null;
				else if (prev == null)
					zugehoerigesGGL = (FplZeile)null;
				else if (zugehoerigesGgl.ContainsKey(prev))
					zugehoerigesGGL = zugehoerigesGgl[prev];
				else
					zugehoerigesGGL = (FplZeile)null;
				FplZeile zugehoerigesGGL2;
				if (!useGglData(prev2))
					zugehoerigesGGL2 = (FplZeile)null;
				else if (prev2 == null)
					zugehoerigesGGL2 = (FplZeile)null;
				else if (zugehoerigesGgl.ContainsKey(prev2))
					zugehoerigesGGL2 = zugehoerigesGgl[prev2];
				else
					zugehoerigesGGL2 = (FplZeile)null;
				// ApplySpeedLimit updates both running speeds by ref from this row, its partner
				// and the cap; debug and gnt are passed through.
				z3.ApplySpeedLimit(speedLimit, zugehoerigesStartGGL, ref prevVmax, ref prev2Vmax,debug,gnt);
				// Outside any wrong-track context the Ggl speed follows the regular speed, so both
				// tables stay equal there.
				if (!useGglData(z3) && !useGglData(prev) && !useGglData(prev2)) prev2Vmax = prevVmax;
				// -1 means no speed seen yet; each table takes the other's value first, so only
				// the leading pad entries stay -1 unless both are unset.
				if (prev2Vmax == -1f) prev2Vmax = prevVmax;
				if (prevVmax == -1f) prevVmax = prev2Vmax;
				prev2 = prev;
				prev = z3;
				speedingTableR.Add(prevVmax);
				speedingTableG.Add(prev2Vmax);
			}
			speedingTableR.Add(prevVmax);
			speedingTableG.Add(prev2Vmax);
			speedingTableR.Add(prevVmax);
			speedingTableG.Add(prev2Vmax);
			speedingTableR.Add(prevVmax);
			speedingTableG.Add(prev2Vmax);
		}
		/// <summary>
		/// Maps a row with a left name to the later row with a right name, so the right name can be
		/// printed in the same line; a pair is reset by signal 7 before and signal 9 after a row,
		/// by icon 17, and by the same row on both sides.
		/// </summary>
		private static Dictionary<FplZeile,FplZeile> CreateRechtsRelocationTable(List<FplZeile> allEntrysRGMerged, LineStringConversionSettings settings) {
			Dictionary<FplZeile,FplZeile> rechtsRelocate = new Dictionary<FplZeile,FplZeile>();
			// Without RelocateRechts the table is empty, and every right name stays on its own
			// row.
			if (!settings.RelocateRechts) return rechtsRelocate;
			FplZeile zFirst = null;
			FplZeile zLast = null;
			LineStringConversionSettings set = settings;
			set.ShowNameRechts = false;
			// Example: a row with only a left name, then rows without names, then a row with only
			// a right name form one pair; the next left name after the pair starts a new one.
			foreach (FplZeile z1 in allEntrysRGMerged) {
				// Wrong-track rows neither start nor end a pair, and cannot reset one.
				bool gObsolete = z1.FplRglGgl != null && (z1.FplRglGgl.Value == 3);
				if (gObsolete) continue;
				int signal = z1.FplSignaltyp == null ? 0 : z1.FplSignaltyp.FplSignaltypNr;
				if (signal == 7) { zFirst = null; zLast = null; }
				if (z1.FplNameRechts != null) {
					zLast = z1;
				}
				if (z1.FplName != null) {
					zFirst = z1;
				}
				if (z1.ContainsIcon(17)) { zFirst = null; zLast = null; }
				// A row with both names needs no relocation, so it clears the pair.
				if (zFirst == zLast) { zFirst = null; zLast = null; }
				if (zFirst != null && zLast != null) {
					rechtsRelocate.Add(zFirst, zLast);
					zFirst = null;
					zLast = null;
				}
				if (signal == 9) { zFirst = null; zLast = null; }
			}
			return rechtsRelocate;
		}
		/// <summary>
		/// Returns the shown rows: first drops rows that would print empty, then inserts blank rows
		/// where the layout needs one; the speed tables are rebuilt after each step and compared to
		/// the edited tables, and any difference over 1 throws.
		/// </summary>
		private List<FplZeile> CleanupSpacing(Dictionary<FplZeile, FplZeile> zugehoerigesGgl, List<FplZeile> allEntrysRGMerged, Dictionary<FplZeile, FplZeile> relocateRechts, LineStringConversionSettings settings, float speedLimit, Func<FplZeile, bool> useGglData, out bool firstLineInvisible) {
			// Works on a copy, so the caller's list is left as it is.
			List<FplZeile> returnValues = new List<FplZeile>(allEntrysRGMerged);
			List<float> speedingTableR;
			List<float> speedingTableG;
			List<float> speedingTableR2;
			List<float> speedingTableG2;
			LineStringConversionSettings setSpecial = settings;
			setSpecial.ShowNameRechts = false;
			// These tables start in step with returnValues and are edited together with it below.
			Buchfahrplan.CreateSpeedingTables(zugehoerigesGgl, allEntrysRGMerged, out speedingTableR, out speedingTableG, speedLimit, useGglData, settings.UseDebugGgl, false);
			Buchfahrplan.CreateSpeedingTables(zugehoerigesGgl, allEntrysRGMerged, out speedingTableR2, out speedingTableG2, speedLimit, useGglData, settings.UseDebugGgl, true);
			firstLineInvisible = false;
			if (settings.ShowLineErasure)
			{
				int i = 0;
				// After an erasure, i-- rechecks the row that moved into index i, now with a new
				// previous row.
				for (; i < returnValues.Count; i++)
				{
					FplZeile idxPrev = i - 1 < 0 ? null : returnValues[i - 1];
					// For the second row idxlPrev is the first row; for the first row both idxPrev
					// and idxlPrev are null.
					FplZeile idxlPrev = i - 2 < 0 ? idxPrev : returnValues[i - 2];
					FplZeile idxCur = returnValues[i];
					FplZeile idxPost = i + 1 >= returnValues.Count ? null : returnValues[i + 1];
					FplZeile z1 = relocateRechts.ContainsKey(idxCur) ? relocateRechts[idxCur] : null;
					LineStringConversionSettings set = relocateRechts.ContainsValue(idxCur) ? setSpecial : settings;
					// Index i + 3 is the table slot of the row before i, matching the four pad
					// entries.
					if (CanErase(set, idxPrev, idxlPrev, idxCur, idxPost,zugehoerigesGgl,speedingTableR.ToArray(),speedingTableG.ToArray(),speedingTableR2.ToArray(),speedingTableG2.ToArray(),i+3,useGglData))
					{
						// Removing at i + 4 drops the erased row's slot, so the table lines up
						// with returnValues again before the next index.
						speedingTableR.RemoveAt(i + 4);
						speedingTableG.RemoveAt(i + 4);
						speedingTableR2.RemoveAt(i + 4);
						speedingTableG2.RemoveAt(i + 4);
						returnValues.RemoveAt(i);
						i--;
					}
				}
				if (returnValues.Count > 0)
				{
					// The first row's vMax is hidden while testing, so a line with only the
					// starting speed counts as empty; it is put back after the test.
					FplZeile.EntryvMax eTemp = returnValues[0].FplvMax;
					returnValues[0].FplvMax = null;
					// Seven-entry table for the first row alone: three copies of its own speed as
					// the rows before it, then the next row's speed, or its own again when it is
					// the only row.
					float[] sT1R = new float[] { speedingTableR[4], speedingTableR[4], speedingTableR[4], 1 >= returnValues.Count ? speedingTableR[4] : speedingTableR[5], 1 >= returnValues.Count ? speedingTableR[4] : speedingTableR[5], 1 >= returnValues.Count ? speedingTableR[4] : speedingTableR[5], 1 >= returnValues.Count ? speedingTableR[4] : speedingTableR[5] };
					float[] sT1G = new float[] { speedingTableG[4], speedingTableG[4], speedingTableG[4], 1 >= returnValues.Count ? speedingTableG[4] : speedingTableG[5], 1 >= returnValues.Count ? speedingTableG[4] : speedingTableG[5], 1 >= returnValues.Count ? speedingTableG[4] : speedingTableG[5], 1 >= returnValues.Count ? speedingTableG[4] : speedingTableG[5] };
					float[] sT1R2 = new float[] { speedingTableR2[4], speedingTableR2[4], speedingTableR2[4], 1 >= returnValues.Count ? speedingTableR2[4] : speedingTableR2[5], 1 >= returnValues.Count ? speedingTableR2[4] : speedingTableR2[5], 1 >= returnValues.Count ? speedingTableR2[4] : speedingTableR2[5], 1 >= returnValues.Count ? speedingTableR2[4] : speedingTableR2[5] };
					float[] sT1G2 = new float[] { speedingTableG2[4], speedingTableG2[4], speedingTableG2[4], 1 >= returnValues.Count ? speedingTableG2[4] : speedingTableG2[5], 1 >= returnValues.Count ? speedingTableG2[4] : speedingTableG2[5], 1 >= returnValues.Count ? speedingTableG2[4] : speedingTableG2[5], 1 >= returnValues.Count ? speedingTableG2[4] : speedingTableG2[5] };
					LineStringConversionSettings set = relocateRechts.ContainsValue(returnValues[0]) ? setSpecial : settings;
					// The first row stays in the list; firstLineInvisible only tells
					// EntrysToString to skip printing its line.
					if (CanErase(set, null, null, returnValues[0], returnValues.Count > 1 ? returnValues[1] : null, zugehoerigesGgl, sT1R, sT1G, sT1R2, sT1G2, 3, useGglData)) firstLineInvisible = true;
					returnValues[0].FplvMax = eTemp;
				}
			}
			List<float> speedingTableR3 = new List<float>();
			List<float> speedingTableG3 = new List<float>();
			List<float> speedingTableR4 = new List<float>();
			List<float> speedingTableG4 = new List<float>();
			Buchfahrplan.CreateSpeedingTables(zugehoerigesGgl, returnValues, out speedingTableR3, out speedingTableG3, speedLimit, useGglData, settings.UseDebugGgl, false);
			Buchfahrplan.CreateSpeedingTables(zugehoerigesGgl, returnValues, out speedingTableR4, out speedingTableG4, speedLimit, useGglData, settings.UseDebugGgl, true);
			// Erasure must not change any speed: each rebuilt table has to match the table edited
			// during erasure.
			if (speedingTableR3.Count != speedingTableR.Count) throw new Exception("c");
			for (int i = 0; i < speedingTableR3.Count; i++)
			{
				// With a hidden first line, the leading -1 pad entries may differ and are not
				// compared.
				if (firstLineInvisible && speedingTableR[i] < 0) continue;
				if (Math.Abs(speedingTableR[i] - speedingTableR3[i]) > 1) {
					string source1 = "";
					string source2 = "";
					for (int j = 0; j < speedingTableR3.Count; j++)
					{
						source1 += " " + speedingTableR[j].ToString("0");
						source2 += " " + speedingTableR3[j].ToString("0");
					}
					List<float> speedingTableRX = new List<float>();
					List<float> speedingTableGX = new List<float>();
					Buchfahrplan.CreateSpeedingTables(zugehoerigesGgl, allEntrysRGMerged, out speedingTableRX, out speedingTableGX, speedLimit, useGglData, settings.UseDebugGgl, false);
					string sourceRaw1 = "";
					for (int j = 0; j < speedingTableR3.Count; j++)
					{
						sourceRaw1 += " " + speedingTableRX[j].ToString("0");
					}
					// The message lists the neighbouring values, both tables, and a table built
					// from the unedited input, to show where a speed moved.
					throw new Exception(string.Format("Interne Vmax-Inkonstenz a{0}{10} =>{1}>{2}>{5} != {3}>{4}>{6} || {7} || {8} || {9}", i, speedingTableR[i-1], speedingTableR[i], speedingTableR3[i-1], speedingTableR3[i], speedingTableR[i+1], speedingTableR3[i+1], source1, source2, sourceRaw1,firstLineInvisible));
				}
				if (Math.Abs(speedingTableG[i] - speedingTableG3[i]) > 1)
				{
					string source1 = "";
					string source2 = "";
					for (int j = 0; j < speedingTableG3.Count; j++)
					{
						source1 += " " + speedingTableG[j].ToString("0");
						source2 += " " + speedingTableG3[j].ToString("0");
					}
					List<float> speedingTableRX = new List<float>();
					List<float> speedingTableGX = new List<float>();
					Buchfahrplan.CreateSpeedingTables(zugehoerigesGgl, allEntrysRGMerged, out speedingTableRX, out speedingTableGX, speedLimit, useGglData, settings.UseDebugGgl, false);
					string sourceRaw1 = "";
					for (int j = 0; j < speedingTableG3.Count; j++)
					{
						sourceRaw1 += " " + speedingTableGX[j].ToString("0");
					}
					throw new Exception(string.Format("Interne Vmax-Inkonstenz Ggl a{0}{10} =>{1}>{2}>{5} != {3}>{4}>{6} || {7} || {8} || {9}", i, speedingTableG[i-1], speedingTableG[i], speedingTableG3[i-1], speedingTableG3[i], speedingTableG[i+1], speedingTableG3[i+1], source1, source2, sourceRaw1,firstLineInvisible));
				}
			}
			if (settings.ShowLinePadding) {
				int recursiveProtector = 0;
				// Starts at -1 so a blank row can also be needed before the first row; an inserted
				// row copies the current row's saw lines and km (the new km after a jump).
				for (int i = -1; i < returnValues.Count; i++) {
					FplZeile idxCur = i < 0 ? null : returnValues[i];
					FplZeile idxPrev = i - 1 < 0 ? idxCur : returnValues[i - 1];
					FplZeile idxPost = i + 1 >= returnValues.Count ? null : returnValues[i + 1];
					// NeedSpaceline judges the gap after idxCur, with idxPrev as the row before
					// it; i + 4 is idxCur's slot.
					if (NeedSpaceline(settings, idxCur, idxPrev, idxPost, zugehoerigesGgl, speedingTableR.ToArray(), speedingTableG.ToArray(), speedingTableR2.ToArray(), speedingTableG2.ToArray(), i + 4, useGglData)) {
						FplZeile insert1 = new FplZeile();
						if (idxCur != null && idxCur.FplSaegelinien != null) {
							insert1.FplSaegelinien = idxCur.FplSaegelinien;
						}
						if (idxCur != null && idxCur.Fplkm != null) {
							insert1.Fplkm = new FplZeile.Entrykm();
							if (idxCur.Fplkm.HasKmSprung) insert1.Fplkm.km = idxCur.Fplkm.FplkmNeu;
							else insert1.Fplkm.km = idxCur.Fplkm.km;
						}
						// The blank row goes after idxCur, and i++ steps over it, so the next
						// check is for the gap after idxPost.
						returnValues.Insert(i + 1, insert1);
						// The inserted blank row repeats its neighbour's speed, so the tables do
						// not show a speed change there.
						speedingTableR.Insert(i + 4, speedingTableR[i + 4]);
						speedingTableG.Insert(i + 4, speedingTableG[i + 4]);
						speedingTableR2.Insert(i + 4, speedingTableR2[i + 4]);
						speedingTableG2.Insert(i + 4, speedingTableG2[i + 4]);
						recursiveProtector++;
						// More than seven blank rows in a row throws instead of looping on.
						if (recursiveProtector > 7) throw new Exception("Interner Overflow");
						i++;
					} else recursiveProtector = 0;
				}
			}
			List<float> speedingTableR5 = new List<float>();
			List<float> speedingTableG5 = new List<float>();
			// After padding, the rebuilt regular table must also match within 1; only the regular
			// table is checked here.
			Buchfahrplan.CreateSpeedingTables(zugehoerigesGgl, returnValues, out speedingTableR5, out speedingTableG5, speedLimit, useGglData, settings.UseDebugGgl, false);
			for (int i = 0; i < speedingTableR5.Count; i++) {
				if (Math.Abs(speedingTableR[i] - speedingTableR5[i]) > 1) throw new Exception("b");
			}
			return returnValues;
		}
		/// <summary>
		/// A row may be erased only if the speed does not change at it, removing it would not
		/// create a blank-line need, no saw-line edge is lost, and its text, with tabs removed, is
		/// empty.
		/// </summary>
		private bool CanErase(LineStringConversionSettings settings, FplZeile prev, FplZeile prev2, FplZeile cur, FplZeile next, Dictionary<FplZeile,FplZeile> zugehoerigesGgl, float[] speedLimits, float[] speedLimitsG, float[] speedLimitsGNT, float[] speedLimitsGGNT, int speedLimitIndexBefore, Func<FplZeile,bool> useGglData) {
			// settings is a copy, so turning style off affects only the probe text below.
			settings.ShowStyleInformation = false;
			// A speed change at this row, between the previous row's slot and its own, keeps the
			// row.
			if (Math.Abs(speedLimits[speedLimitIndexBefore + 1] - speedLimits[speedLimitIndexBefore]) > 1) return false;
			// The five-entry window skips the row itself (index + 1), so NeedSpaceline judges the
			// row pair that would be adjacent after erasure; index 2 in it is the row before.
			if (NeedSpaceline(settings, prev, prev2, next, zugehoerigesGgl, new float[]{speedLimits[speedLimitIndexBefore-2],speedLimits[speedLimitIndexBefore-1] ,speedLimits[speedLimitIndexBefore],speedLimits[speedLimitIndexBefore+2],speedLimits[speedLimitIndexBefore+3] }, new float[]{speedLimitsG[speedLimitIndexBefore-2],speedLimitsG[speedLimitIndexBefore-1] ,speedLimitsG[speedLimitIndexBefore],speedLimitsG[speedLimitIndexBefore+2],speedLimitsG[speedLimitIndexBefore+3] }, new float[]{speedLimitsGNT[speedLimitIndexBefore-2],speedLimitsGNT[speedLimitIndexBefore-1] ,speedLimitsGNT[speedLimitIndexBefore],speedLimitsGNT[speedLimitIndexBefore+2],speedLimitsGNT[speedLimitIndexBefore+3] }, new float[]{speedLimitsGGNT[speedLimitIndexBefore-2],speedLimitsGGNT[speedLimitIndexBefore-1] ,speedLimitsGGNT[speedLimitIndexBefore],speedLimitsGGNT[speedLimitIndexBefore+2],speedLimitsGGNT[speedLimitIndexBefore+3] }, 2, useGglData)) return false;
			// Ggl data is turned on for the probe if any of the four rows uses it.
			bool setUseGgl = useGglData(next) || useGglData(cur) || useGglData(prev) || useGglData(prev2);
			int saegeEnde = -1;
			int saegeEnde2 = -1;
			FplZeile zugehoerigesStartGGL;
			if ((!useGglData(cur)) || !zugehoerigesGgl.ContainsKey(cur) ? true : zugehoerigesGgl[cur] == null)
				zugehoerigesStartGGL = (FplZeile)null;
			else
				zugehoerigesStartGGL = zugehoerigesGgl[cur];
			FplZeile zugehoerigesGGL;
			if (!useGglData(prev))
				zugehoerigesGGL = (FplZeile)null;
			else if (prev != null && zugehoerigesGgl.ContainsKey(prev))
				zugehoerigesGGL = zugehoerigesGgl[prev];
			else
				zugehoerigesGGL = (FplZeile)null;
			FplZeile zugehoerigesGGL2;
			if (!useGglData(prev2))
				zugehoerigesGGL2 = (FplZeile)null;
			else if (prev2 != null && zugehoerigesGgl.ContainsKey(prev2))
				zugehoerigesGGL2 = zugehoerigesGgl[prev2];
			else
				zugehoerigesGGL2 = (FplZeile)null;
			int sC;
			if (cur == null || cur.FplSaegelinien == null)
				sC = 0;
			else
				sC = cur.FplSaegelinien.FplAnzahl;
			// At the first or last row the missing neighbour takes the current count, so no edge
			// is seen there.
			int sT;
			if (prev == null)
				sT = sC;
			else if (prev.FplSaegelinien == null)
				sT = 0;
			else
				sT = prev.FplSaegelinien.FplAnzahl;
			int sN;
			if (next == null)
				sN = sC;
			else if (next.FplSaegelinien == null)
				sN = 0;
			else
				sN = next.FplSaegelinien.FplAnzahl;
			// With saw-tooth ends shown, a row where the saw-line count changes must stay.
			if (settings.ShowSaegezahnEnde && (sT > sC && sN > sC || sT < sC || sN < sC)) return false;
			LineStringConversionSettings set = settings;
			if (setUseGgl)
			set.UseGgl = true;
			// The row is rendered without saw table, footnote list or relocated row, and with
			// throwaway km state, since only whether the text is empty matters.
			string result = cur.ToString(set, prev, zugehoerigesGGL, prev2, zugehoerigesGGL2, zugehoerigesStartGGL, null, speedLimits, speedLimitsG, speedLimitsGNT, speedLimitsGGNT, speedLimitIndexBefore, ref saegeEnde, ref saegeEnde2, null, null);
			result = result.Replace("\t", "").Trim();

			if (string.IsNullOrEmpty(result)) return true;
			return false;
		}
		/// <summary>
		/// Reads four slots around speedLimitIndexBetween: two before, the middle and one after.
		/// With useGglData false, the regular table stands in for the Ggl one.
		/// </summary>
		private bool NeedSpacelineSpeed(LineStringConversionSettings settings, float[] speedLimits1, float[] speedLimitsG1, int speedLimitIndexBetween, bool useGglData) {
			float[] speedLimits2 = speedLimits1;
			float[] speedLimitsG2 = speedLimitsG1;
			float sL11 = speedLimits2[speedLimitIndexBetween - 2];
			float sL12 = speedLimits2[speedLimitIndexBetween - 1];
			float sLs = speedLimits2[speedLimitIndexBetween];
			float sL21 = speedLimits2[speedLimitIndexBetween + 1];
			if (!useGglData) speedLimitsG2 = speedLimits2;
			float sL11G = speedLimitsG2[speedLimitIndexBetween - 2];
			float sL12G = speedLimitsG2[speedLimitIndexBetween - 1];
			float sLsG = speedLimitsG2[speedLimitIndexBetween];
			// For the first rule below: regular and Ggl speeds equal at 20, 30 and 40 for before,
			// middle and after give 10 + 10 on each side, so a blank line is needed.
			float sL21G = speedLimitsG2[speedLimitIndexBetween + 1];
			// A blank line is needed when the speed changes both before and after the middle slot;
			// regular and Ggl changes are added, so a change over 1 km/h in either counts.
			if (Math.Abs(sL12 - sLs) + Math.Abs(sL12G - sLsG) > 1 && Math.Abs(sLs - sL21) + Math.Abs(sLsG - sL21G) > 1) return true;
			// Also needed when the speed changes before and after and the regular and Ggl speeds
			// differ by more than 1.
			if ((Math.Abs(sL12 - sL11) + Math.Abs(sL12G - sL11G) > 1) && (Math.Abs(sLs - sL21) + Math.Abs(sLsG - sL21G) > 1) && (Math.Abs(sL12 - sL12G) > 1)) return true;
			return false;
		}
		/// <summary>
		/// Decides whether a blank line goes between prev and next. Reasons are a km jump at the
		/// end or on both rows, a speed change in the regular tables or, with GNT columns, in the
		/// GNT tables, or a need reported while next is rendered.
		/// </summary>
		private bool NeedSpaceline(LineStringConversionSettings settings, FplZeile prev, FplZeile prev2, FplZeile next, Dictionary<FplZeile, FplZeile> zugehoerigesGgl, float[] speedLimits, float[] speedLimitsG, float[] speedLimitsGNT, float[] speedLimitsGGNT, int speedLimitIndexBetween, Func<FplZeile,bool> useGglData) {
			settings.ShowStyleInformation = false;
            // With nothing before the gap, no blank line is needed.
            if (prev == null) return false;
            if (next == null) {
				if (prev.Fplkm == null) return false;
				// After the last row, a blank line is needed only if that row has a km jump.
				if (prev.Fplkm.HasKmSprung) return true;
				return false;
            }
			if (NeedSpacelineSpeed(settings, speedLimits, speedLimitsG, speedLimitIndexBetween, true)) return true;
			// The GNT tables are checked only when the GNT columns are shown.
			if (settings.Use1ab2abAlways && NeedSpacelineSpeed(settings, speedLimitsGNT,speedLimitsGGNT,speedLimitIndexBetween,true)) return true;
			// Two rows in a row that both have km jumps get a blank line between them.
			if (prev.Fplkm != null && next.Fplkm != null && prev.Fplkm.HasKmSprung && next.Fplkm.HasKmSprung) return true;
			string s3 = "";
			string s4 = "";
			FplZeile zugehoerigesStartGGL;
			if ((!useGglData(next)) || !zugehoerigesGgl.ContainsKey(next) ? true : zugehoerigesGgl[next] == null)
				zugehoerigesStartGGL = (FplZeile)null;
			else
				zugehoerigesStartGGL = zugehoerigesGgl[next];
			FplZeile zugehoerigesGGL;
			if (!useGglData(prev))
				zugehoerigesGGL = (FplZeile)null;
			else if (prev == null)
				zugehoerigesGGL = (FplZeile)null;
			else if (zugehoerigesGgl.ContainsKey(prev))
				zugehoerigesGGL = zugehoerigesGgl[prev];
			else
				zugehoerigesGGL = (FplZeile)null;
			FplZeile zugehoerigesGGL2;
			if (!useGglData(prev2))
				zugehoerigesGGL2 = (FplZeile)null;
			else if (prev2 == null)
				zugehoerigesGGL2 = (FplZeile)null;
			else if (zugehoerigesGgl.ContainsKey(prev2))
				zugehoerigesGGL2 = zugehoerigesGgl[prev2];
			else
				zugehoerigesGGL2 = (FplZeile)null;
			LineStringConversionSettings set = settings;
			// Ggl data is always on for this probe.
			if (true)
				set.UseGgl = true;
			bool needNewSpaceline;
			// next is rendered after prev, and NoTimePartToString reports through needNewSpaceline
			// whether its text needs a blank line first.
			next.NoTimePartToString(ref s3, ref s4, set, prev, zugehoerigesGGL, prev2,zugehoerigesGGL2, zugehoerigesStartGGL, null, speedLimits, speedLimitsG, speedLimitsGNT, speedLimitsGGNT, speedLimitIndexBetween,out needNewSpaceline, null, null);
			if (needNewSpaceline) return true;
			return false;
		}
		/// <summary>
		/// Turns settings on from data: a GNT column forces the 1a/2a/1b/2b columns, and seconds
		/// are shown once any row that is not a help entry has nonzero seconds.
		/// </summary>
		private LineStringConversionSettings ApplyAuto(LineStringConversionSettings old) {
			if (GNTSpalte) {
				old.Use1ab2abAlways = true;
				old.ResolveGNTAlways = true;
			}
			if (old.ShowSecondAuto)
			{
				if (Zeilen != null)
				{
					foreach (FplZeile z1 in Zeilen)
					{
						if (z1.FplAnk != null && z1.FplAnk.FplEintrag == FplZeile.EntryAnk.EnumFplEintrag.Hilfseintrag) continue;
						// A row counts only if its arrival or departure has nonzero seconds; a
						// help-entry arrival skips the whole row, departure included.
						if ((z1.FplAnk == null || z1.FplAnk.Ank.Second == 0) && (z1.FplAbf == null || z1.FplAbf.Abf.Second == 0)) continue;
						old.ShowSeconds = true;
						break;
					}
				}
			}
			// Returns a changed copy; old is a copy itself, so the caller must use the result.
			return old;
		}
        /// <summary>
        /// Copies arrival, departure and direction change from the train's stop list into the named
        /// rows, matching by station name in order; pos1 walks rows, pos2 walks the stop list.
        /// </summary>
        public void ResetTimes(Zug zg, List<string> errorMessages)
        {
			FplZeile z1 = null;
			Zug.FahrplanEintrag zc = null;
			Zug.FahrplanEintrag zn = null;
			int pos1 = 0;
			int pos2 = 0;
			Zug.FahrplanEintrag zPrev = null;
			List<string> zeilenNamen = new List<string>();
			// Names of all named rows, used to skip stops that have no row.
			foreach (FplZeile z2 in Zeilen) {
				if (z2.FplName == null) continue;
				zeilenNamen.Add(z2.FplName.FplNameText);
			}
			while (true) {
				if (pos1 >= Zeilen.Length) return;
				z1 = Zeilen[pos1];
				// Indices are clamped to the last stop, so at the end zc and zn can be the same
				// stop and the loop ends only when rows run out.
				zc = zg.Eintraege[Math.Min(pos2,zg.Eintraege.Length - 1)];
				zn = zg.Eintraege[Math.Min(pos2+1, zg.Eintraege.Length - 1)];

				// Each visited row loses its old times and direction change first, so a row
				// without a matching stop ends up with none.
				z1.FplAnk = null;
				z1.FplAbf = null;
				z1.FplRichtungswechsel = false;
				if (z1.FplName == null) {
					pos1++;
					continue;
				}
				// Stop entries of type 1 are skipped and get no times.
				if (zc.FplEintrag == 1 && pos2 < zg.Eintraege.Length) {
					pos2++;
					continue;
				}
				// For a station listed several times in a row, the entry with more real times
				// (year after 1900) is chosen; an equal weight keeps the earlier one.
				if (zc.Betrst == zn.Betrst && pos2 < zg.Eintraege.Length) {
					int weightC = 0;
					// A time whose year is 1900 or earlier counts as unset. Worked case: A without
					// times followed by A with arrival and departure gives weights 0 and 2, so the
					// second A is used.
					if (zc.Ank.Year > 1900) weightC++;
					if (zc.Abf.Year > 1900) weightC++;
					for (int i = pos2; i < zg.Eintraege.Length; i++) {
						Zug.FahrplanEintrag zi = zg.Eintraege[Math.Min(i,zg.Eintraege.Length - 1)];
						int weightI = 0;
						if (zi.Ank.Year > 1900) weightI++;
						if (zi.Abf.Year > 1900) weightI++;
						if (zc.Betrst != zi.Betrst) break;
						if (zi.FplEintrag == 1) continue;
						if (weightI <= weightC) continue;
						pos2 = i;
					}
					zc = zg.Eintraege[pos2];
					zn = zg.Eintraege[Math.Min(pos2 + 1, zg.Eintraege.Length - 1)];
				}
				// A stop whose name is in no row is skipped with a warning, so one unknown station
				// does not block the rest.
				if (!zeilenNamen.Contains(zc.Betrst) && pos2 < zg.Eintraege.Length) {
					if (errorMessages != null) errorMessages.Add(string.Format("ResetTimes: Warning: Btrst not found: Jumped over {0}", zc.Betrst));
					pos2++;
					continue;
				}
				// Wrong-track rows take times from the current stop or, failing that, the one just
				// used, but never advance pos2, so the matching regular row still gets the same
				// stop.
				if (z1.FplRglGgl != null && z1.FplRglGgl.Value == 3)
				{
					// The stop compared is the current one first, then the one last used by a
					// regular row.
					if (zc.Betrst == z1.FplName.FplNameText)
					{
						if (zc.Ank.Year > 1900)
						{
							z1.FplAnk = new FplZeile.EntryAnk();
							z1.FplAnk.Ank = zc.Ank;
							z1.FplAnk.FplEintrag = (FplZeile.EntryAnk.EnumFplEintrag)zc.FplEintrag;
						}
						if (zc.Abf.Year > 1900)
						{
							z1.FplAbf = new FplZeile.EntryAbf();
							z1.FplAbf.Abf = zc.Abf;
						}
						z1.FplRichtungswechsel = zc.FzgVerbandAktion > 0;
					} else if (zPrev != null && zPrev.Betrst == z1.FplName.FplNameText) {
						if (zPrev.Ank.Year > 1900)
						{
							z1.FplAnk = new FplZeile.EntryAnk();
							z1.FplAnk.Ank = zPrev.Ank;
							z1.FplAnk.FplEintrag = (FplZeile.EntryAnk.EnumFplEintrag)zPrev.FplEintrag;
						}
						if (zPrev.Abf.Year > 1900)
						{
							z1.FplAbf = new FplZeile.EntryAbf();
							z1.FplAbf.Abf = zPrev.Abf;
						}
						z1.FplRichtungswechsel = zPrev.FzgVerbandAktion > 0;
					}
					pos1++;
					continue;
				}
				// A name match copies the times and advances both positions. A row whose name
				// differs is passed over with pos1++ while the stop stays, so the stop can match a
				// later row.
				if (zc.Betrst == z1.FplName.FplNameText == true)
				{
					if (zc.Ank.Year > 1900)
					{
						z1.FplAnk = new FplZeile.EntryAnk();
						z1.FplAnk.Ank = zc.Ank;
						z1.FplAnk.FplEintrag = (FplZeile.EntryAnk.EnumFplEintrag)zc.FplEintrag;
					}
					if (zc.Abf.Year > 1900)
					{
						z1.FplAbf = new FplZeile.EntryAbf();
						z1.FplAbf.Abf = zc.Abf;
					}
					z1.FplRichtungswechsel = zc.FzgVerbandAktion > 0;
					zPrev = zc;
					pos1++;
					pos2++;
					// Skips the duplicate of the same station after it is used.
					if (zc.Betrst == zn.Betrst) pos2++;
				}
				else
				{
					pos1++;
				}
			}
        }
        /// <summary>
        /// Guesses eddy-current brake from the BR prefix and locomotive length as 19.58 m per
        /// engine whose part of BR (split at "+") starts with 1, 2, or E/V without T as second
        /// letter; the sum never exceeds the train length.
        /// </summary>
        public void ResetTrainGuessings(bool wirbelstrom, bool laengeLoks)
        {
            // A null BR gives no eddy-current brake.
            if (wirbelstrom) this.Wirbelstrombremse = this.BR==null? false: (this.BR.StartsWith("403") || this.BR.StartsWith("406") || this.BR.StartsWith("407") || this.BR.StartsWith("ICE3")|| this.BR.StartsWith("ICE 3"));
            // Example: BR "218+ET 425" counts 218 but not ET 425, giving 19.58 m. A part like "E"
            // alone is too short to count.
            if ( laengeLoks )
            {
                string[] loks = (this.BR ?? "").Split(new string[] { "+" }, StringSplitOptions.RemoveEmptyEntries);
                this.LaengeLoks = 0f;
                foreach (string lok in loks)
                {
                    if (lok.Trim().StartsWith("1") || lok.Trim().StartsWith("2")) this.LaengeLoks += 19.58f;
                    if ((lok.Trim().StartsWith("E") || lok.Trim().StartsWith("V")) && lok.Trim().Length > 2 && lok.Trim()[1]!='T') this.LaengeLoks += 19.58f;
                }
                // Capped at the train length, so after this Laenge minus LaengeLoks is never below
                // 0; with Laenge 0 the result is 0.
                this.LaengeLoks = Math.Min(this.LaengeLoks, this.Laenge);
            }
        }
        /// <summary>
        /// Drops zero or negative speed entries, as the flags select, for both the regular and the
        /// GNT speed. Main runs it before splitting, so the speed carried into a cut part is not
        /// one of these.
        /// </summary>
        public void RemoveInvalidVmax(bool lessZero, bool valZero)
        {
            foreach (FplZeile z1 in this.Zeilen)
            {
                if (z1.FplvMax != null)
                {
                    if ((z1.FplvMax.vMax == 0 && valZero) || (z1.FplvMax.vMax < 0 && lessZero))
                    {
                        z1.FplvMax = null;
                    }
                }
                if (z1.FplvMaxGNT != null)
                {
                    if ((z1.FplvMaxGNT.vMax == 0 && valZero) || (z1.FplvMaxGNT.vMax < 0 && lessZero))
                    {
                        z1.FplvMaxGNT = null;
                    }
                }
            }
        }
        /// <summary>
        /// Clears the arrival of the first timed row and the departure of the last when forced, or
        /// when its name appears in Zuglauf (or contains the first/last route stop) and auto is
        /// set.
        /// </summary>
        public void RemoveEdgeTimes(bool forceFirst, bool forceLast, bool autoFirst, bool autoLast)
        {
            FplZeile fFirst = null;
            FplZeile fLast = null;
            // Only rows with an arrival or a departure are considered; untimed rows before or
            // after them are ignored.
            foreach (FplZeile z1 in this.Zeilen)
            {
                if (z1.FplAnk == null && z1.FplAbf == null) continue;
                if (fFirst == null) fFirst = z1;
                fLast = z1;
            }

            bool isStart = false;
            // Example: Zuglauf "Uelzen - Göttingen" and a first row named Uelzen match directly,
            // and a row named "Augsburg Hbf Gl 1" would match through a first route stop Augsburg
            // Hbf. Matching is by substring, so a short name found anywhere in Zuglauf also
            // counts.
            if (autoFirst && fFirst != null && fFirst.FplName != null && fFirst.FplName.FplNameText != null && this.Zuglauf != null)
            {
                if (this.Zuglauf.Contains(fFirst.FplName.FplNameText)) isStart = true;
                else
                {
                    string[] zuglaufParts = (this.Zuglauf ?? "").Split(new string[] { " - " }, StringSplitOptions.RemoveEmptyEntries);
                    if (zuglaufParts.Length > 0 && fFirst.FplName.FplNameText.Contains(zuglaufParts[0])) isStart = true;
                }
            }
            bool isEnd = false;
            if (autoLast && fLast != null && fLast.FplName != null && fLast.FplName.FplNameText != null && this.Zuglauf != null)
            {
                if (this.Zuglauf.Contains(fLast.FplName.FplNameText)) isEnd = true;
                else
                {
                    string[] zuglaufParts = (this.Zuglauf ?? "").Split(new string[] { " - " }, StringSplitOptions.RemoveEmptyEntries);
                    if (zuglaufParts.Length > 0 && fLast.FplName.FplNameText.Contains(zuglaufParts[zuglaufParts.Length - 1])) isEnd = true;
                }
            }
            if (fFirst != null && (forceFirst || isStart)) fFirst.FplAnk = null;
            if (fLast != null && (forceLast || isEnd)) fLast.FplAbf = null;
        }
        /// <summary>
        /// Also clears GNTSpalte, so ApplyAuto no longer forces the GNT columns.
        /// </summary>
        public void RemoveGNT(bool includeVmax, bool includeIcon)
        {
            foreach (FplZeile z1 in this.Zeilen)
            {
                if (includeVmax) z1.FplvMaxGNT = null;
                // Icons 3 and 4 are removed, and all other icons are kept in order.
                if (includeIcon && z1.FplIcon != null && (z1.ContainsIcon(3) || z1.ContainsIcon(4))) {
                    List<FplZeile.EntryIcon> save = new List<FplZeile.EntryIcon>();
                    foreach (FplZeile.EntryIcon ei in z1.FplIcon)
                    {
                        if (ei.FplIconNr == 3 || ei.FplIconNr == 4) continue;
                        save.Add(ei);
                    }
                    z1.FplIcon = save.ToArray();
                }
            }
            this.GNTSpalte = false;
        }
        /// <summary>
        /// Cuts this timetable at startIndex, which must be a valid row index. This keeps rows 0 to
        /// startIndex, the last one as a copy, and the returned part gets rows startIndex to the
        /// end; 10 rows and startIndex 4 give 5 rows here and 6 in the new part. Header values are
        /// copied, while the other rows are shared, not cloned.
        /// </summary>
        public Buchfahrplan Outsource(int startIndex) {
            Buchfahrplan outs = new Buchfahrplan();

            outs.BR = BR;
            outs.Bremsh = Bremsh;
            outs.BremsstellungZug = BremsstellungZug;
            outs.DateiFpn = DateiFpn;
            outs.DateiTrn = DateiTrn;
            outs.Gattung = Gattung;
            outs.GNTSpalte = GNTSpalte;
            outs.kmStart = kmStart;
            outs.Laenge = Laenge;
            outs.Masse = Masse;
            outs.MBrh = MBrh;
            outs.Nummer = Nummer;
            outs.spMax = spMax;
            outs.Zuglauf = Zuglauf;
            outs.Verkehrstage = Verkehrstage;
            outs.Grenzlast = Grenzlast;
            outs.MindestAchsenGebremst = MindestAchsenGebremst;
            outs.Wirbelstrombremse = Wirbelstrombremse;
            outs.LaengeLoks = LaengeLoks;

            outs.Zeilen = this.Zeilen;
            // The cut row sits in both halves: it ends the first part as a copy and starts the
            // second part as the original row.
            FplZeile[] cut1Old = new FplZeile[this.Zeilen.Length - startIndex];
            Array.Copy(this.Zeilen,startIndex,cut1Old,0,cut1Old.Length);
            FplZeile[] cut0Old = new FplZeile[startIndex + 1];
            Array.Copy(this.Zeilen, 0, cut0Old, 0, cut0Old.Length);

            // kmStart comes from the second part's first row with a km, and is also used as the
            // fallback km for its cut row.
            foreach (FplZeile z2 in cut1Old) {
                if (z2.Fplkm == null) continue;
                if (z2.Fplkm.HasKmSprung) outs.kmStart = z2.Fplkm.FplkmNeu;
                else outs.kmStart = z2.Fplkm.km;
                break;
            }

            FplZeile cut1Added = new FplZeile();
            // The copy takes the cut row's entries by reference; only its km is replaced below.
            cut1Added.FahrstrStrecke = cut1Old[0].FahrstrStrecke;
            cut1Added.FplAbf = cut1Old[0].FplAbf;
            cut1Added.FplAnk = cut1Old[0].FplAnk;
            cut1Added.FplIcon = cut1Old[0].FplIcon;
            cut1Added.Fplkm = cut1Old[0].Fplkm;
            cut1Added.FplLaufweg = cut1Old[0].FplLaufweg;
            cut1Added.FplName = cut1Old[0].FplName;
            cut1Added.FplNameRechts = cut1Old[0].FplNameRechts;
            cut1Added.FplRglGgl = cut1Old[0].FplRglGgl;
            // Neither half keeps the direction change at the cut: the copy gets false here and the
            // original gets false below.
            cut1Added.FplRichtungswechsel = false;
            cut1Added.FplSaegelinien = cut1Old[0].FplSaegelinien;
            cut1Added.FplSignaltyp = cut1Old[0].FplSignaltyp;
            cut1Added.FplTunnel = cut1Old[0].FplTunnel;
            cut1Added.FplvMax = cut1Old[0].FplvMax;
            cut1Added.FplvMaxGNT = cut1Old[0].FplvMaxGNT;
            // The first part ends on a copy so that the changes made to the second part's start
            // row below do not change the first part's last row.
            cut0Old[cut0Old.Length - 1] = cut1Added;
            cut1Old[0].FplRichtungswechsel = false;
            FplZeile.EntryvMax max = null;
            FplZeile.EntryvMax max2 = null;
            // The last vMax set before the cut is carried into the new start row, so the second
            // part opens with the speed that was in force at the cut.
            foreach (FplZeile z1 in cut0Old) {
                if (z1.FplvMax != null) max = z1.FplvMax;
                if (z1.FplvMaxGNT != null) max2 = z1.FplvMaxGNT;
            }
            if (cut1Old[0].FplvMax == null) cut1Old[0].FplvMax = max;
            if (cut1Old[0].FplvMaxGNT == null) cut1Old[0].FplvMaxGNT = max2;
            // A start row without km gets kmStart; an existing km jump is reduced to its new
            // value, because the second part starts after the jump.
            if (cut1Old[0].Fplkm == null) {
                cut1Old[0].Fplkm = new FplZeile.Entrykm();
                cut1Old[0].Fplkm.km = outs.kmStart;
            }else{
                FplZeile.Entrykm km1 = new FplZeile.Entrykm();
                if (cut1Old[0].Fplkm.HasKmSprung) km1.km = cut1Old[0].Fplkm.FplkmNeu;
                else km1.km = cut1Old[0].Fplkm.km;
                cut1Old[0].Fplkm = km1;
            }
            // The first part's copy keeps the old km without the jump, so it ends at the km before
            // any jump.
            if (cut1Added.Fplkm != null) {
                FplZeile.Entrykm km2 = new FplZeile.Entrykm();
                km2.km = cut1Added.Fplkm.km;
                cut1Added.Fplkm = km2;
            }
            outs.Zeilen = cut1Old;
            this.Zeilen = cut0Old;
            return outs;
        }
        /// <summary>
        /// A Buchfahrplan whose Nummer holds several numbers (split by _ / \ or space) and whose
        /// Zuglauf has several stops is cut into one part per number at the stops with both times;
        /// the parts are inserted after the original in Buchfahrplaene.
        /// </summary>
        public static void SplitBuchfpl(Zusi z1) {
            // Example: Nummer 34712_34715 with Zuglauf "A - B - C" is cut at a timed stop whose
            // name contains B. This gives 34712 with "A - B" and 34715 with "B - C", and a single
            // Gattung is used for both.
            List<Buchfahrplan> buchout = new List<Buchfahrplan>();
            foreach (Buchfahrplan buchi in z1.Buchfahrplaene)
            {
                Buchfahrplan buchB = buchi;
                buchout.Add(buchB);
                string[] nummerParts = (buchB.Nummer ?? "").Split(new string[]{"_","/","\\"," "},StringSplitOptions.RemoveEmptyEntries);
                string[] gattungParts = (buchB.Gattung ?? "").Split(new string[] { "_","/","\\"," " }, StringSplitOptions.RemoveEmptyEntries);
                string[] zuglaufParts = (buchB.Zuglauf ?? "").Split(new string[]{" - "}, StringSplitOptions.RemoveEmptyEntries);
                // A route with one stop or none is left whole, and a single number leaves the loop
                // below empty.
                if (zuglaufParts.Length <= 1) continue;
                List<string> zuglaufPunkte = new List<string>();
                List<int> zuglaufIndex = new List<int>();
                int zuglaufBase = -1;
                foreach (FplZeile z2 in buchB.Zeilen) {
                    zuglaufBase++;
                    // Only rows with arrival, departure and name can be cut points; zuglaufIndex
                    // keeps their row index.
                    if (z2.FplAnk == null || z2.FplAbf == null || z2.FplName == null) continue;
                    zuglaufPunkte.Add(z2.FplName.FplNameText);
                    zuglaufIndex.Add(zuglaufBase);
                }
                int prevBase = 0;
                int lastCutIndex = 0;
                for (int basePos = 0; basePos < nummerParts.Length-1; basePos++)
                {
                    // Cut positions spread evenly over the route stops: with 4 route stops and 2
                    // numbers, basePos 0 gives 1 + 0*3/2 = 1, so the first split is at the second
                    // stop name.
                    int newCutPos = (1 + basePos * (zuglaufParts.Length - 1) / nummerParts.Length);
                    // With 3 numbers and 4 route stops, basePos 1 gives 1 + 3/3 = 2, the third
                    // stop name.
                    string newZuglauf = zuglaufParts[newCutPos];
                    zuglaufBase = 0;
                    while (zuglaufBase < zuglaufPunkte.Count) {
                        // Probes stops outward from the middle: for 7 stops, zuglaufBase 0,1,2,3,4
                        // gives indices 3,2,4,1,5, so the match nearest the centre of the run
                        // wins.
                        int buchfaktor = (zuglaufPunkte.Count - 1) / 2 + (zuglaufBase+1) / 2 * ((zuglaufBase % 2) * 2 - 1);
                        string zuglaufTest = zuglaufPunkte[buchfaktor];
                        // If no candidate contains the stop name, the while ends without a cut for
                        // this basePos.
                        if (!zuglaufTest.Contains(newZuglauf)) {
                            zuglaufBase++;
                            continue;
                        }
                        Buchfahrplan buchEdit = buchB;
                        // The index is made relative to the last cut because Outsource leaves the
                        // remainder with its own row numbering starting at the cut row.
                        buchB = buchB.Outsource(zuglaufIndex[buchfaktor] - lastCutIndex);
                        lastCutIndex = zuglaufIndex[buchfaktor];
                        buchout.Add(buchB);

                        // The cut stop is in both route texts; prevBase moves to it, so the next
                        // part starts there.
                        string[] zuglaufC1 = new string[newCutPos + 1 - prevBase];
                        Array.Copy(zuglaufParts, prevBase, zuglaufC1, 0, zuglaufC1.Length);
                        string[] zuglaufC2 = new string[zuglaufParts.Length - newCutPos];
                        Array.Copy(zuglaufParts, newCutPos, zuglaufC2, 0, zuglaufC2.Length);

                        prevBase = newCutPos;

                        buchEdit.Zuglauf = string.Join(" - ", zuglaufC1);
                        buchB.Zuglauf = string.Join(" - ", zuglaufC2);
                        buchEdit.Nummer = nummerParts[basePos];
                        buchB.Nummer = nummerParts[basePos + 1];
                        // Gattung parts are spread over the numbers the same way: 3 numbers and 2
                        // gattungen give index 0*1/2 = 0 for the first and 2*1/2 = 1 for the
                        // third.
                        buchEdit.Gattung = gattungParts[(basePos) * (gattungParts.Length - 1) / (nummerParts.Length - 1)];
                        buchB.Gattung = gattungParts[(basePos+1) * (gattungParts.Length - 1) / (nummerParts.Length - 1)];
                        break;
                    }
                }
            }
            z1.Buchfahrplaene = buchout.ToArray();
        }

		[Obsolete]
        public static Dictionary<string, string> LoadVerkehrstageTransformFromFile(string path) {
			return Buchfahrplan.LoadVerkehrstageTransformFromString(System.IO.File.ReadAllText(path, Encoding.UTF8));
        }
		/// <summary>
		/// Example: "123;tgl" and "123;tgl." both become empty and agree, so 123 maps to an empty
		/// text; keys match case-insensitively, while values must be equal exactly.
		/// </summary>
		[Obsolete]
		public static Dictionary<string,string> LoadVerkehrstageTransformFromString(string content) {
			// Quotes are removed and the lines read as "number;days"; "tgl"/"tgl." means daily and
			// becomes empty. A number mapped to two different values is dropped for good.
			string[] lines = content.Replace("\"", "").Split(new string[] { Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries);
			Dictionary<string, string> contentContainer = new Dictionary<string, string>(StringComparer.InvariantCultureIgnoreCase);
			Dictionary<string, object> contentsFailed = new Dictionary<string, object>(StringComparer.InvariantCultureIgnoreCase);
			foreach (string line in lines) {
				string[] parts = line.Split(new string[] { ";", ",", "\t" }, StringSplitOptions.RemoveEmptyEntries);
				if (parts.Length < 2) continue;
				if (contentsFailed.ContainsKey(parts[0])) continue;
				if (StringComparer.InvariantCultureIgnoreCase.Compare(parts[1], "tgl") == 0 || StringComparer.InvariantCultureIgnoreCase.Compare(parts[1], "tgl.") == 0) parts[1] = "";
				if (contentContainer.ContainsKey(parts[0])) {
					if (contentContainer[parts[0]] == parts[1]) continue;
					contentsFailed.Add(parts[0], null);
					contentContainer.Remove(parts[0]);
					continue;
				}
				contentContainer.Add(parts[0], parts[1]);
			}
			return contentContainer;
		}
		[Obsolete]
        public void ResetVerkehrstage(Dictionary<string,string> data) {
            // With a table from LoadVerkehrstageTransformFromString the lookup ignores case;
            // trains whose Nummer is not in the table keep their days.
            if (data.ContainsKey(this.Nummer)) this.Verkehrstage = data[this.Nummer];
        }
        /// <summary>
        /// In the leading block of regular-track (2) rows, each second row that reaches the same
        /// path position as the one before is turned into a wrong-track row; signal type 10 and the
        /// name are then removed. The method returns at the first other row after that block.
        /// </summary>
        public void ResetGglAufgleisfahrstrassen() {
            // Example: two regular rows both at path position 50 turn the second into a
            // wrong-track row, while 50, 60 leave both. knownZiel resets after each pair, so 50,
            // 50, 50 converts only the second; positions are compared exactly.
            float knownZiel = -1f;
            bool knownOmitted = false;
            foreach (FplZeile z1 in this.Zeilen)
            {
                if ((z1.FplRglGgl == null || z1.FplRglGgl.Value != 2) && knownOmitted) return;
                if (z1.FplRglGgl == null || z1.FplRglGgl.Value != 2) continue;
                knownOmitted = true;
                if (z1.FplLaufweg == knownZiel)
                {
                    z1.FplRglGgl = 3;
                    knownZiel = -1f;
                    if (z1.FplSignaltyp != null && z1.FplSignaltyp.FplSignaltypNr == 10)
                    {
                        z1.FplSignaltyp = null;
                        z1.FplName = null;
                    }
                }
                else
                {
                    knownZiel = z1.FplLaufweg;
                }
            }
        }

        /// <summary>
        /// Makes path positions non-decreasing: a drop larger than the tolerance adds the
        /// difference to this and all later rows; e.g. 100, 80, 90 with tolerance 5 becomes 100,
        /// 100, 110.
        /// </summary>
        public void CorrectLauflaengen(float unerheblichkeitsgrenze)
        {
            float correction = 0f;
            // Starting at MinValue means the first row is never raised.
            float lastWeg = float.MinValue;
            foreach (FplZeile z2 in this.Zeilen)
            {
                // The accumulated correction is added first, so one earlier drop shifts every
                // later row.
                z2.FplLaufweg += correction;
                if (z2.FplLaufweg + unerheblichkeitsgrenze < lastWeg) { correction += (lastWeg - z2.FplLaufweg); z2.FplLaufweg = lastWeg; }
                lastWeg = z2.FplLaufweg;
            }
        }

        /// <summary>
        /// Wraps one train, possibly null, with the header delete flags. It is passed to
        /// string.Format, which calls ToString(format, provider) for each {0:Field} placeholder.
        /// </summary>
        class FormatedZuglauf : IFormattable
        {
            public Buchfahrplan Parent { get; set; }
            public bool DeleteRP { get; set; }
            public bool DeleteMg { get; set; }
            public bool DeleteLok { get; set; }
            public FormatedZuglauf(Buchfahrplan parent, bool deleteRP, bool deleteMg, bool deleteLok) {
                this.Parent = parent;
                this.DeleteRP = deleteRP;
                this.DeleteMg = deleteMg;
                this.DeleteLok = deleteLok;
            }

            public override string ToString()
            {
                // Without a format it prints the Nummer.
                return this.ToString("Nummer", null);
            }


            /// <summary>
            /// Format "Field" or "Field,inner", e.g. "MasseT,0" formats Masse/1000 with {0:0}.
            /// "null,a,b" returns a without a train, b with one; a missing train gives "" for all
            /// other fields.
            /// </summary>
            public string ToString(string format, IFormatProvider provider) {
                if (string.IsNullOrEmpty(format)) format = "Nummer";
                string[] splits = format.Split(new string[] { "," }, StringSplitOptions.None);
                string myFormat = splits[0];
                string oldFormat = "{0}";
                if (splits.Length > 1) {
                    splits[0] = "";
                    // The rest after the first comma becomes the inner format, commas kept:
                    // "kmStart,0.0" gives "{0:0.0}".
                    oldFormat = "{0:" + string.Join(",",splits).Substring(1) + "}";
                }
                // The null field returns its options as raw text, without the inner format.
                if (myFormat == "null") return this.Parent == null ? splits[1] : splits[2];
                // For any other field a missing train prints as empty, so an absent side stays
                // blank.
                if (this.Parent == null) return "";

                if (myFormat == "Gattung") return string.Format(oldFormat, this.Parent.Gattung);
                if (myFormat == "Nummer") return string.Format(oldFormat, this.Parent.Nummer);
                if (myFormat == "Zuglauf") return string.Format(oldFormat, this.Parent.Zuglauf);
                if (myFormat == "BR") return string.Format(oldFormat, this.Parent.BR);
                if (myFormat == "MasseT") return string.Format(oldFormat, this.Parent.Masse / 1000.0);
                if (myFormat == "Masse") return string.Format(oldFormat, this.Parent.Masse);
				// With DeleteLok the printed length leaves out the locomotives, e.g. 324 m less
				// 19.58 m gives 304 with format 0.
				if (myFormat == "Laenge") return string.Format(oldFormat, this.Parent.Laenge - (this.DeleteLok ? this.Parent.LaengeLoks : 0));
                // MBrAuto is a fraction, so 0.9737 prints as 97 with format 0.
                if (myFormat == "MBrH") return string.Format(oldFormat, this.Parent.MBrAuto * 100.0);
                if (myFormat == "Bremsstellung") return string.Format(oldFormat, Buchfahrplan.BremsstellungToString(this.Parent.BremsstellungZug, this.DeleteRP, this.DeleteMg, this.Parent.Wirbelstrombremse));
                // spMax is m/s; 27.7778 m/s times 3.6 prints 100 km/h.
                if (myFormat == "VmaxKmh") return string.Format(oldFormat, this.Parent.spMax * 3.6);
                if (myFormat == "Vmax") return string.Format(oldFormat, this.Parent.spMax);
                if (myFormat == "kmStart") return string.Format(oldFormat, this.Parent.kmStart);
                // Verkehrstage with a dot prints tgl. and without one prints tgl, both through
                // trH.
                if (myFormat == "Verkehrstage.") return string.Format(oldFormat, string.IsNullOrEmpty(this.Parent.Verkehrstage) ? trH("tgl.") : this.Parent.Verkehrstage);
                if (myFormat == "Verkehrstage") return string.Format(oldFormat, string.IsNullOrEmpty(this.Parent.Verkehrstage) ? trH("tgl") : this.Parent.Verkehrstage);
                if (myFormat == "GL") return string.Format(oldFormat, this.Parent.Grenzlast ? trH("GL") : "");
                // .GL adds a space before GL, so it can follow the mass directly.
                if (myFormat == ".GL") return string.Format(oldFormat, this.Parent.Grenzlast ? " " + trH("GL") : "");
				if (myFormat == "NummerShort") { if (this.Parent.Nummer==null) return null;
                    // Only the part before the first underscore is shown, e.g. "34712_34715" gives
                    // 34712.
                    if (this.Parent.Nummer.Contains("_")) return this.Parent.Nummer.Split(new string[] { "_" }, StringSplitOptions.None)[0];
					return this.Parent.Nummer;
				}
                // An unknown field throws, and string.Format passes the exception on to the header
                // method.
                throw new FormatException("Format Child " + oldFormat + " not supported");
            }
        }
    }
}
