/*
 * Reads and writes one timetable row through XmlSerializer and renders it as one tab-separated
 * output line, optionally followed by a style string. Typed values such as FplRglGgl, FplSprung,
 * Ank, FplEintrag and FplRichtungswechsel are marked XmlIgnore and reach the XML through hidden
 * shadow properties that hold the attribute form. ToString(settings, ...) runs NoTimePartToString
 * and then TimePartToString, and both append to the same line and style by ref, so the speed, km
 * and name columns come before the time columns. The name column is built by ToThirdColData for
 * this row and its Ggl partner, merged by ToThirdColString and finished by ToThirdColRechtsString.
 * Speed limits arrive as arrays indexed around speedLimitIndexBefore, ApplySpeedLimit folds a
 * row's limits into running values passed by ref, and the hour counters passed by ref carry state
 * from one row to the next.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using System.ComponentModel;

namespace ZusiCLIProject.FileLibrary.Zusi3
{
    /// <summary>
    /// Each nested Entry class maps one child element. Rendering reads this row together with
    /// neighbouring rows and a Ggl partner row passed in as parameters. The IFormattable overload
    /// treats a numeric format as a year that picks the settings preset.
    /// </summary>
    public class FplZeile : IFormattable
    {
        /// <summary>
        /// Speed-limit element. vMax is shown as vMax * 3.6 with no decimals, which is the m/s to
        /// km/h factor, so 16.67 becomes "60". vMaxTyp 1 or 3 marks the value invers, and vMaxTyp 2
        /// or 3 selects the dashed underline pattern.
        /// </summary>
        public class EntryvMax
        {
            [XmlAttribute]
            public float vMax { get; set; }
            [XmlAttribute]
            public int vMaxTyp { get; set; }
        }
        /// <summary>
        /// Nullable row kind. Throughout the rendering code the value 3 sets hasGgl and 2 sets
        /// hasIne. A value of 0 or no value is one of the conditions for the "b" style on the name
        /// cell.
        /// </summary>
        [XmlIgnore]
        public int? FplRglGgl { get; set; }
        /// <summary>
        /// Hidden string twin of FplRglGgl that XmlSerializer reads and writes. Returning null when
        /// FplRglGgl has no value makes the serializer leave the attribute out.
        /// </summary>
        [XmlAttribute("FplRglGgl")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public string FplRglGglInternal
        {
            get
            {
                if (FplRglGgl.HasValue)
                    return FplRglGgl.Value.ToString();
                else
                    return null;
            }
            set
            {
                int x;
                // Any text that does not parse as Int32, including null or an empty attribute,
                // sets FplRglGgl to null instead of throwing, while "3" gives 3.
                if (Int32.TryParse(value, out x))
                    FplRglGgl = x;
                else
                    FplRglGgl = null;
            }
        }
        /// <summary>
        /// Only used to build the style class laufweg-…, where the invariant decimal point becomes
        /// a hyphen.
        /// </summary>
        [XmlAttribute]
        public float FplLaufweg { get; set; }
        [XmlAttribute]
        public string FahrstrStrecke { get; set; }
        /// <summary>
        /// Normal speed limit. FplvMaxGNT below is the alternative that the GNT paths prefer when
        /// it is present.
        /// </summary>
        [XmlElement]
        public EntryvMax FplvMax { get; set; }
        /// <summary>
        /// Read instead of FplvMax when ApplySpeedLimit gets gnt = true, and swapped into FplvMax
        /// for a short time while the GNT speed column is computed.
        /// </summary>
        [XmlElement]
        public EntryvMax FplvMaxGNT { get; set; }
        /// <summary>
        /// Kilometre element. km is printed for this row, and FplkmNeu is printed by a row whose
        /// previousEntry is this one and carries HasKmSprung.
        /// </summary>
        public class Entrykm
        {
            [XmlAttribute]
            public float km { get; set; }
            /// <summary>
            /// Integer form of HasKmSprung for the XML attribute. true writes 1 and false writes 0,
            /// and reading treats every nonzero value as true, so 2 also sets the flag.
            /// </summary>
            [EditorBrowsable(EditorBrowsableState.Never)]
            [XmlAttribute]
            public int FplSprung
            {
                get
                {
                    return this.HasKmSprung ? 1 : 0;
                }
                set
                {
                    this.HasKmSprung = value != 0;
                }
            }
            [XmlIgnore]
            public bool HasKmSprung { get; set; }
            /// <summary>
            /// Formatted "0.0" and put in front of the km cell of a row rendered with
            /// RelocateMultiliners whose previousEntry has HasKmSprung.
            /// </summary>
            [XmlAttribute]
            public float FplkmNeu { get; set; }
        }
        [XmlElement]
        public Entrykm Fplkm { get; set; }
        /// <summary>
        /// Icon element. FplIconNr indexes the iconString table in ToThirdColData, and icon numbers
        /// 1 and 7 also steer styling and km display directly.
        /// </summary>
        public class EntryIcon
        {
            [XmlAttribute]
            public int FplIconNr { get; set; }
        }
        /// <summary>
        /// Repeated element, so a row may carry several icons. It is null when the row has none,
        /// and each use in this class checks for that first.
        /// </summary>
        [XmlElement]
        public EntryIcon[] FplIcon { get; set; }
        /// <summary>
        /// Linear scan for an icon number. It returns false for a row without icons and true at the
        /// first matching entry, so duplicates make no difference.
        /// </summary>
        public bool ContainsIcon(int iconNr)
        {
            if (this.FplIcon == null)
                return false;
            foreach (var icon in this.FplIcon)
                if (icon.FplIconNr == iconNr)
                    return true;
            return false;
        }
        /// <summary>
        /// Shared shape for FplName, FplTunnel and FplNameRechts. Only FplNameText is rendered.
        /// When the entry is used as FplTunnel, a nonzero FplTunnelAnfang adds the "t[" style and
        /// zero adds "]t".
        /// </summary>
        public class EntryName
        {
            [XmlAttribute]
            public string FplNameText { get; set; }
            [XmlAttribute]
            public int FplTunnelAnfang { get; set; }
            [XmlAttribute]
            public int FplWichtigkeit { get; set; }
        }
        [XmlElement]
        public EntryName FplName { get; set; }
        /// <summary>
        /// Signal-type element. FplSignaltypNr indexes signalTypString when ResolveSignalPos is on,
        /// and the numbers 10 and 12 get special handling in several places.
        /// </summary>
        public class EntrySignaltyp
        {
            [XmlAttribute]
            public int FplSignaltypNr { get; set; }
        }
        [XmlElement]
        public EntrySignaltyp FplSignaltyp { get; set; }
        [XmlElement]
        public EntryName FplTunnel { get; set; }
        [XmlElement]
        public EntryName FplNameRechts { get; set; }
        /// <summary>
        /// The count is rendered as the style "saege=N" when ShowSaegezaehne is on and N is
        /// nonzero.
        /// </summary>
        public class EntrySaegelinien
        {
            [XmlAttribute]
            public int FplAnzahl { get; set; }
        }
        [XmlElement]
        public EntrySaegelinien FplSaegelinien { get; set; }
        /// <summary>
        /// Arrival element. Only the clock part of Ank is formatted, and its Hour drives the
        /// hour-change tracking in TimePartToString.
        /// </summary>
        public class EntryAnk
        {
            [XmlIgnore]
            public DateTime Ank { get; set; }
            [XmlAttribute("Ank")]
            [EditorBrowsable(EditorBrowsableState.Never)]
            public string AnkInternal
            {
                // Written and read back in a fixed form, whatever the current culture.
                get { return this.Ank.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture); }
                // DateTime.Parse throws on text it cannot read, so a malformed Ank attribute makes
                // deserialization fail instead of yielding a default time.
                set { this.Ank = DateTime.Parse(value, System.Globalization.CultureInfo.InvariantCulture); }
            }
            /// <summary>
            /// Kind of arrival entry, stored in the XML as its integer value through
            /// FplEintragInternal.
            /// </summary>
            [XmlIgnore]
            public EnumFplEintrag FplEintrag { get; set; }
            [XmlAttribute("FplEintrag")]
            [EditorBrowsable(EditorBrowsableState.Never)]
            public int FplEintragInternal
            {
                get { return (int)this.FplEintrag; }
                // The cast does not check the range, so an unknown integer is kept as it is and
                // renders like Standard, with no halt marker.
                set { this.FplEintrag = (EnumFplEintrag)value; }
            }
            /// <summary>
            /// In TimePartToString, Bedarfshalt prints "x" and Betriebshalt prints "+".
            /// Hilfseintrag blanks both time cells and leaves the hour counters unchanged.
            /// </summary>
            public enum EnumFplEintrag
            {
                Standard = 0,
                Hilfseintrag = 1,
                Bedarfshalt = 2,
                Betriebshalt = 3
            }
        }
        [XmlElement]
        public EntryAnk FplAnk { get; set; }
        /// <summary>
        /// Departure element, shaped like EntryAnk but without the entry kind.
        /// </summary>
        public class EntryAbf
        {
            [XmlAttribute("Abf")]
            [EditorBrowsable(EditorBrowsableState.Never)]
            public string AbfInternal
            {
                get { return this.Abf.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture); }
                // Parsed and written with the same invariant rules as Ank.
                set { this.Abf = DateTime.Parse(value, System.Globalization.CultureInfo.InvariantCulture); }
            }
            [XmlIgnore]
            public DateTime Abf { get; set; }
        }
        [XmlElement]
        public EntryAbf FplAbf { get; set; }
        /// <summary>
        /// Exposes the presence of an FplRichtungswechsel child element as a bool that is true
        /// exactly when the element object is non-null.
        /// </summary>
        [XmlIgnore]
        public bool FplRichtungswechsel
        {
            get
                {
                    return FplRichtungswechselIntern != null;
                }
            set
            {
                // Any fresh object works as the placeholder, because only its non-null state
                // matters to the getter and to serialization.
                this.FplRichtungswechselIntern = value ? new object() : null;
            }
        }
        /// <summary>
        /// Typed as object, so any element content is accepted. Within this class it is only ever
        /// tested for null.
        /// </summary>
        [XmlElement("FplRichtungswechsel")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        public object FplRichtungswechselIntern { get; set; }

        /// <summary>
        /// Lookup data handed to the translator together with the German source text.
        /// </summary>
        static string[] trBData = {
			"Kopf machen",
		};

        /// <summary>
        /// Passes the German text, the section name "Buchfahrplan.Body" and trBData to
        /// Buchfahrplan.TranslatorConditionalReplace and returns its result. It is used for the
        /// direction-change footnote text.
        /// </summary>
        static string trB(string german)
        {
            return Buchfahrplan.TranslatorConditionalReplace(german, "Buchfahrplan.Body", trBData);
        }

        /// <summary>
        /// Name-column parts for one row, kept separate so ToThirdColString can merge a row and its
        /// Ggl partner part by part. Because this is a struct, each pass copies it, so the merging
        /// inside ToThirdColString never changes the caller's values.
        /// </summary>
        struct ThirdColData
        {
            public string FplNameText;
            public string FplTunnelText;
            public string FplSignaltypText;
            public string FplIconTextPre;
            public string FplIconTextSufKomma;
            public string FplIconTextSufDirekt;

            /// <summary>
            /// Joins two parts with ", " and skips empty ones. ("A", "B") gives "A, B", (null, "B")
            /// gives "B", and two empty values return the second one.
            /// </summary>
            static Func<string, string, string> proppandCommaIfNotNull = (s1, s2) =>
            {
                if (String.IsNullOrEmpty(s1))
                {
                    return s2;
                }
                if (String.IsNullOrEmpty(s2))
                {
                    return s1;
                }
                return s1 + ", " + s2;
            };
            /// <summary>
            /// Merges another row's parts into this one, field by field. NoTimePartToString uses it
            /// to fold the previous Ggl row's parts into the current Ggl data.
            /// </summary>
            public void Add(ThirdColData other)
            {
                this.FplNameText = proppandCommaIfNotNull(this.FplNameText, other.FplNameText);
                this.FplTunnelText = proppandCommaIfNotNull(this.FplTunnelText, other.FplTunnelText);
                this.FplSignaltypText = proppandCommaIfNotNull(this.FplSignaltypText, other.FplSignaltypText);
                this.FplIconTextPre = proppandCommaIfNotNull(this.FplIconTextPre, other.FplIconTextPre);
                this.FplIconTextSufKomma = proppandCommaIfNotNull(this.FplIconTextSufKomma, other.FplIconTextSufKomma);
                this.FplIconTextSufDirekt = proppandCommaIfNotNull(this.FplIconTextSufDirekt, other.FplIconTextSufDirekt);
            }

            /// <summary>
            /// True when any of the six parts is non-empty. The split into two terms does not
            /// change that result.
            /// </summary>
            public bool HasContent
            {
                get
                {
                    return !(
                        String.IsNullOrEmpty(this.FplNameText) &&
                        String.IsNullOrEmpty(this.FplTunnelText) &&
                        String.IsNullOrEmpty(this.FplSignaltypText) &&
                        String.IsNullOrEmpty(this.FplIconTextPre) &&
                        String.IsNullOrEmpty(this.FplIconTextSufKomma)
                    ) || !String.IsNullOrEmpty(this.FplIconTextSufDirekt);
                }
            }
        }

        /// <summary>
        /// Builds the name-column parts for this row alone. prohibitGglSymbols is true when the row
        /// is rendered as a Ggl partner, and it keeps icons 3, 4, 5, 6, 20, 21, 28 and 29 out. The
        /// row's own FplRglGgl of 3 also hides the tunnel text and icons 18 and 19 unless
        /// UseDebugGgl is set.
        /// </summary>
        ThirdColData ToThirdColData(Buchfahrplan.LineStringConversionSettings settings, bool prohibitGglSymbols)
        {
            var res = new ThirdColData();

            // Only the value 3 counts here. Rows with 2 are treated like ordinary rows in this
            // method.
            bool hasGgl = (this.FplRglGgl == 3);

            if (this.FplName != null)
                res.FplNameText = this.FplName.FplNameText;

            // With ShowTunnel off the tunnel text stays null, so ToThirdColString adds nothing for
            // it.
            if (settings.ShowTunnel == false)
            {
            }
            else if (this.FplTunnel != null && (!hasGgl || settings.UseDebugGgl))
                res.FplTunnelText = this.FplTunnel.FplNameText;

            // Without ResolveSignalPos the signal text stays null, except that types 10 and 12 on
            // a named row get an empty but non-null string. This matters because ToThirdColString
            // strips shared name words only when both sides have non-null signal text.
            if (!settings.ResolveSignalPos)
            {
                if (this.FplSignaltyp != null && this.FplName != null && this.FplSignaltyp.FplSignaltypNr == 10)
                    res.FplSignaltypText = "";
                if (this.FplSignaltyp != null && this.FplName != null && this.FplSignaltyp.FplSignaltypNr == 12)
                    res.FplSignaltypText = "";
            }
            else
            {
                if (this.FplSignaltyp != null)
                {
                    // Indexed by FplSignaltypNr. Entry 13 is null, so that type yields no signal
                    // text, the same as an unresolved one.
                    var signalTypString = new []{
						"?0",
						"?Tafel",
						"?Weiche",
						"?Gs",
						"?Bü",
						"Ls",
						"?Vsig",
						"Esig",
						"Zsig",
						"Asig",
						"Bksig",
						"?Dsig",
						"LZB-Bk",
						null,
						"?So",
					};
                    // Numbers past the end of the table get "?" followed by the number, so 20
                    // gives "?20".
                    if (this.FplSignaltyp.FplSignaltypNr < signalTypString.Length)
                        res.FplSignaltypText = signalTypString[this.FplSignaltyp.FplSignaltypNr];
                    else
                        res.FplSignaltypText = "?" + this.FplSignaltyp.FplSignaltypNr.ToString();

                    // A named row of type 10 or 12 shows no signal label, which leaves just the
                    // name.
                    if (this.FplName != null && this.FplSignaltyp.FplSignaltypNr == 10)
                        res.FplSignaltypText = "";
                    if (this.FplName != null && this.FplSignaltyp.FplSignaltypNr == 12)
                        res.FplSignaltypText = "";

                    // Drops the name when it only repeats the signal label, so the label is not
                    // printed twice.
                    if (this.FplName != null && res.FplNameText == res.FplSignaltypText)
                        res.FplNameText = null;
                }
            }

            // Icons go into three buckets. FplIconTextPre is printed before everything else,
            // FplIconTextSufKomma joins the comma-separated list, and FplIconTextSufDirekt follows
            // after a plain space.
            if (this.FplIcon != null)
            {
                // Indexed by FplIconNr. The parts between '@' signs are style markup for the
                // output. Entries 3 and 4 depend on ResolveGNTLong.
                string[] iconString = new []{
                    "?0",
                    "?",
                    "?",
                    settings.ResolveGNTLong ? "@[@[GNT-Anfang]@]@" : "@[@[GNT]@]@",
                    settings.ResolveGNTLong ? "@[@[GNT-Ende]@]@" : "@[@[GNT]-Ende@]@",
                    "@[@[LZB]@]@",
                    "@[@[LZB]-Ende@]@",
                    "▽",
                    "ⱶ",
                    "Ne 2",
                    "Ne 4",
					"El 1v",
					"El 1",
					"El 2",
					"El 3",
					"El 4",
					"El 5",
					"¥", // Rangierstraße Ende
					"@!(@(I)@)@", // OBERSTROM
					"@!(@(I)-Ende@)@", // OBERSTROM
					"@[@[ZS]-Ende@]@",
					"@[@[ZS]@]@",
					"GPA", //ELEKTRONISCHE STECKDOSE VORHANDEN
					"?",
					"⌒",
					"?25", //BOGEN
					"←",
					" @[@[←]@]@",
					"@[@[ETCS]@]@", //ETCS
					"@[@[ETCS]-Ende@]@",
					"@[@◆@]@",
					"→",
				};
                // Without style output the markup is removed. Splitting on '@' puts it at the odd
                // positions, which are then cleared. For "@[@[LZB]@]@" the parts are "", "[",
                // "[LZB]", "]", "", which leaves "[LZB]". Entries without '@' stay unchanged.
                if (!settings.ShowStyleInformation)
                    for (int i = 0; i < iconString.Length; i++)
                    {
                        var parts = iconString[i].Split('@');
                        for (int k = 1; k < parts.Length; k += 2)
                            parts[k] = "";

                        iconString[i] = string.Join("", parts);
                    }

                // Icons 18 and 19 always go to the prefix bucket.
                var iconListTypA = new List<int>(new[] { 18, 19 });
                // Icons 26 and 31 go to the direct suffix only while no earlier icon in FplIcon
                // has gone to the comma bucket.
                var iconListTypB = new List<int>(new[] { 26, 31 });

                // Icon numbers this row may show. A disabled option contributes -1, which matches
                // no real icon. Icons 7 and 8 are always listed, and icons missing from the list
                // are ignored.
                var iconList = new List<int>(new[]{
					settings.ResolveEndAWB ? 17 : -1,
					settings.ResolveLZB && !prohibitGglSymbols ? 5 : -1,
					settings.ResolveLZBEnde && !prohibitGglSymbols ? 6 : -1,
					settings.ResolveETCS ? 27 : -1,
					settings.ResolveETCS && !prohibitGglSymbols ? 28 : -1,
					settings.ResolveETCS && !prohibitGglSymbols ? 29 : -1,
					settings.ResolveETCS ? 30 : -1,
					settings.ResolveZS && !prohibitGglSymbols ? 20 : -1,
					settings.ResolveZS && !prohibitGglSymbols ? 21 : -1,
					settings.ResolvePfeilsymbole ? 26 : -1,
					settings.ResolvePfeilsymbole ? 31 : -1,
					settings.ResolveOberstrom && (!hasGgl || settings.UseDebugGgl) ? 18 : -1,
					settings.ResolveOberstrom && (!hasGgl || settings.UseDebugGgl) ? 19 : -1,
					settings.ResolveGNTAlways && !prohibitGglSymbols ? 3 : -1,
					settings.ResolveGNTAlways && !prohibitGglSymbols ? 4 : -1,
					settings.ResolveEl1v3 ? 11 : -1,
					settings.ResolveEl1v3 ? 14 : -1,
					settings.ResolveEl14 ? 12 : -1,
					settings.ResolveEl14 ? 15 : -1,
					settings.ResolveEl25 ? 13 : -1,
					settings.ResolveEl25 ? 16 : -1,
					settings.ResolveNe24 ? 9 : -1,
					settings.ResolveNe24 ? 10 : -1,
					7,
					8,
				});
                

                // Set once an icon lands in the comma bucket. From then on icons 26 and 31 land
                // there too, so the order of FplIcon decides their bucket.
                bool wasTypB = false;
                foreach (var icon in this.FplIcon)
                {
                    if (iconList.Contains(icon.FplIconNr))
                    {
                        if (iconListTypA.Contains(icon.FplIconNr))
                        {
                            // Within one bucket the strings are joined with a single space, so
                            // icons 18 and 19 together give both strings separated by one space.
                            if (String.IsNullOrEmpty(res.FplIconTextPre))
                                res.FplIconTextPre = iconString[icon.FplIconNr];
                            else
                                res.FplIconTextPre = res.FplIconTextPre + " " + iconString[icon.FplIconNr];
                        }
                        else if (iconListTypB.Contains(icon.FplIconNr) && wasTypB == false)
                        {
                            if (String.IsNullOrEmpty(res.FplIconTextSufDirekt))
                                res.FplIconTextSufDirekt = iconString[icon.FplIconNr];
                            else
                                res.FplIconTextSufDirekt = res.FplIconTextSufDirekt + " " + iconString[icon.FplIconNr];
                        }
                        else
                        {
                            wasTypB = true;
                            if (String.IsNullOrEmpty(res.FplIconTextSufKomma))
                                res.FplIconTextSufKomma = iconString[icon.FplIconNr];
                            else
                                res.FplIconTextSufKomma = res.FplIconTextSufKomma + " " + iconString[icon.FplIconNr];
                        }
                    }
                }
            }

            // On a Ggl row with icon 18 or 19 the name is hidden unless UseDebugGgl is set. The
            // same condition already kept those two icons out of iconList.
            if (hasGgl && !settings.UseDebugGgl && (this.ContainsIcon(18) || this.ContainsIcon(19)))
            {
                res.FplNameText = null;
            }
            return res;
        }

        /// <summary>
        /// Turns rgl's parts into one string. When hasGgl and UseGgl are both set, ggl's parts are
        /// first moved into rgl and wrapped in 〈 〉. Both structs are copies, so the changes stay
        /// local. In every other case ggl is ignored.
        /// </summary>
        static string ToThirdColString(Buchfahrplan.LineStringConversionSettings settings, bool hasGgl, ThirdColData rgl, ThirdColData ggl)
        {
            if (hasGgl && settings.UseGgl)
            {
                // Debug mode formats each side on its own by calling itself with hasGgl false,
                // then joins the results as "rgl, 〈ggl〉". An empty side is left out.
                if (settings.UseDebugGgl)
                {
                    var preStrRgl = ToThirdColString(settings, false, rgl, ggl);
                    var preStrGgl = ToThirdColString(settings, false, ggl, rgl);
                    if (!String.IsNullOrEmpty(preStrRgl) && !String.IsNullOrEmpty(preStrGgl))
                        return preStrRgl + ", " + "〈" + preStrGgl + "〉";
                    if (!String.IsNullOrEmpty(preStrGgl))
                        return "〈" + preStrGgl + "〉";
                    return preStrRgl;
                }
                else
                {
                    // Both rows are named. The blocks below merge the names into rgl.FplNameText
                    // and clear ggl's name. Each side's direct suffix is moved behind its own name
                    // so it is not lost or printed at the end.
                    if (!String.IsNullOrEmpty(rgl.FplNameText) && !String.IsNullOrEmpty(ggl.FplNameText))
                    {
                        if (rgl.FplSignaltypText != null && ggl.FplSignaltypText != null)
                        {
                            // Ortsnamen suchen
                            var rglList = new List<string>(rgl.FplNameText.Split(' '));
                            var gglList = new List<string>(ggl.FplNameText.Split(' '));

                            // Removes the leading words the two names share. For rgl "X Nord" and
                            // ggl "X Süd" the word "X" is removed, which leaves "Nord" and "Süd".
                            while (rglList.Count > 0 && gglList.Count > 0)
                            {
                                if (rglList[0] == gglList[0])
                                {
                                    rglList.RemoveAt(0);
                                    gglList.RemoveAt(0);
                                }
                                else
                                {
                                    break;
                                }
                            }

                            // If both names still have words left, rgl keeps its full name and ggl
                            // contributes only its remaining tail. The example above gives "X
                            // Nord, 〈Süd〉".
                            if (rglList.Count > 0 && gglList.Count > 0)
                            {
                                var preStringRgl = rgl.FplNameText;
                                if (!String.IsNullOrEmpty(rgl.FplIconTextSufDirekt))
                                    preStringRgl = preStringRgl + " " + rgl.FplIconTextSufDirekt;
                                rgl.FplIconTextSufDirekt = null;

                                var preStringGgl = String.Join(" ", gglList.ToArray());
                                if (!String.IsNullOrEmpty(ggl.FplIconTextSufDirekt))
                                    preStringGgl = preStringGgl + " " + ggl.FplIconTextSufDirekt;
                                ggl.FplIconTextSufDirekt = null;

                                rgl.FplNameText = preStringRgl + ", 〈" + preStringGgl + "〉";
                                ggl.FplNameText = null;
                            }

                            // Runs only when the previous block did not merge, for example when
                            // one name is a leading part of the other. It then joins the full
                            // names.
                            if (rgl.FplNameText != null && ggl.FplNameText != null)
                            {
                                var preStringRgl = rgl.FplNameText;
                                if (!String.IsNullOrEmpty(rgl.FplIconTextSufDirekt))
                                    preStringRgl = preStringRgl + " " + rgl.FplIconTextSufDirekt;
                                rgl.FplIconTextSufDirekt = null;

                                var preStringGgl = ggl.FplNameText;
                                if (!String.IsNullOrEmpty(ggl.FplIconTextSufDirekt))
                                    preStringGgl = preStringGgl + " " + ggl.FplIconTextSufDirekt;
                                ggl.FplIconTextSufDirekt = null;

                                rgl.FplNameText = preStringRgl + ", 〈" + preStringGgl + "〉";
                                ggl.FplNameText = null;
                            }
                        }

                        // Both names can still be set here only when one signal text was null.
                        // Identical names are then left alone, and only rgl's copy is printed.
                        if (rgl.FplNameText != null && ggl.FplNameText != null)
                        {
                            if (rgl.FplNameText != ggl.FplNameText)
                            {
                                var preStringRgl = rgl.FplNameText;
                                if (!String.IsNullOrEmpty(rgl.FplIconTextSufDirekt))
                                    preStringRgl = preStringRgl + " " + rgl.FplIconTextSufDirekt;
                                rgl.FplIconTextSufDirekt = null;

                                var preStringGgl = ggl.FplNameText;
                                if (!String.IsNullOrEmpty(ggl.FplIconTextSufDirekt))
                                    preStringGgl = preStringGgl + " " + ggl.FplIconTextSufDirekt;
                                ggl.FplIconTextSufDirekt = null;

                                rgl.FplNameText = preStringRgl + ", 〈" + preStringGgl + "〉";
                                ggl.FplNameText = null;
                            }
                        }
                    }
                    else if (!String.IsNullOrEmpty(ggl.FplNameText))
                    {
                        // Only the Ggl row has a name. It is shown in 〈 〉 in rgl's place, together
                        // with its direct suffix.
                        if (!String.IsNullOrEmpty(ggl.FplIconTextSufDirekt))
                            ggl.FplNameText = ggl.FplNameText + " " + ggl.FplIconTextSufDirekt;
                        ggl.FplIconTextSufDirekt = null;
                        rgl.FplNameText = "〈" + ggl.FplNameText + "〉";
                        ggl.FplNameText = null;
                    }
                    else if (!String.IsNullOrEmpty(rgl.FplNameText))
                    {
                        // Only the own row is named. Its direct suffix is attached to the name
                        // here so it is not printed again at the end.
                        if (!String.IsNullOrEmpty(rgl.FplIconTextSufDirekt))
                            rgl.FplNameText = rgl.FplNameText + " " + rgl.FplIconTextSufDirekt;
                        rgl.FplIconTextSufDirekt = null;
                    }

                    // A direct suffix still left at this point, on a side without a name, is
                    // attached to that side's signal text.
                    if (!String.IsNullOrEmpty(rgl.FplSignaltypText) && !String.IsNullOrEmpty(rgl.FplIconTextSufDirekt))
                    {
                        rgl.FplSignaltypText = rgl.FplSignaltypText + " " + rgl.FplIconTextSufDirekt;
                        rgl.FplIconTextSufDirekt = null;
                    }
                    if (!String.IsNullOrEmpty(ggl.FplSignaltypText) && !String.IsNullOrEmpty(ggl.FplIconTextSufDirekt))
                    {
                        ggl.FplSignaltypText = ggl.FplSignaltypText + " " + ggl.FplIconTextSufDirekt;
                        ggl.FplIconTextSufDirekt = null;
                    }

                    // The remaining parts all follow one pattern. Both present gives "rgl, 〈ggl〉",
                    // only ggl gives "〈ggl〉", and only rgl stays as it is.
                    if (!String.IsNullOrEmpty(rgl.FplSignaltypText) && !String.IsNullOrEmpty(ggl.FplSignaltypText))
                    {
                        rgl.FplSignaltypText = rgl.FplSignaltypText + ", 〈" + ggl.FplSignaltypText + "〉";
                        ggl.FplSignaltypText = null;
                    }
                    else if (!String.IsNullOrEmpty(ggl.FplSignaltypText))
                    {
                        rgl.FplSignaltypText = "〈" + ggl.FplSignaltypText + "〉";
                        ggl.FplSignaltypText = null;
                    }

                    if (!String.IsNullOrEmpty(rgl.FplIconTextPre) && !String.IsNullOrEmpty(ggl.FplIconTextPre))
                    {
                        rgl.FplIconTextPre = rgl.FplIconTextPre + ", 〈" + ggl.FplIconTextPre + "〉";
                        ggl.FplIconTextPre = null;
                    }
                    else if (!String.IsNullOrEmpty(ggl.FplIconTextPre))
                    {
                        rgl.FplIconTextPre = "〈" + ggl.FplIconTextPre + "〉";
                        ggl.FplIconTextPre = null;
                    }

                    if (!String.IsNullOrEmpty(rgl.FplIconTextSufKomma) && !String.IsNullOrEmpty(ggl.FplIconTextSufKomma))
                    {
                        rgl.FplIconTextSufKomma = rgl.FplIconTextSufKomma + ", 〈" + ggl.FplIconTextSufKomma + "〉";
                        ggl.FplIconTextSufKomma = null;
                    }
                    else if (!String.IsNullOrEmpty(ggl.FplIconTextSufKomma))
                    {
                        rgl.FplIconTextSufKomma = "〈" + ggl.FplIconTextSufKomma + "〉";
                        ggl.FplIconTextSufKomma = null;
                    }

                    if (!String.IsNullOrEmpty(rgl.FplIconTextSufDirekt) && !String.IsNullOrEmpty(ggl.FplIconTextSufDirekt))
                    {
                        rgl.FplIconTextSufDirekt = rgl.FplIconTextSufDirekt + ", 〈" + ggl.FplIconTextSufDirekt + "〉";
                        ggl.FplIconTextSufDirekt = null;
                    }
                    else if (!String.IsNullOrEmpty(ggl.FplIconTextSufDirekt))
                    {
                        rgl.FplIconTextSufDirekt = "〈" + ggl.FplIconTextSufDirekt + "〉";
                        ggl.FplIconTextSufDirekt = null;
                    }
                }
            }
            else
            {
            }

            //then create the string
            var pars = new List<string>();
            // Signal, name, tunnel and comma-suffix icons are joined with ", ", and the prefix
            // icons and direct suffix are then added around that with spaces. For example, prefix
            // "(I)", signal "Esig", name "X" and direct suffix "→" give "(I) Esig, X →".
            if (!String.IsNullOrEmpty(rgl.FplSignaltypText))
                pars.Add(rgl.FplSignaltypText);
            if (!String.IsNullOrEmpty(rgl.FplNameText))
                pars.Add(rgl.FplNameText);
            if (!String.IsNullOrEmpty(rgl.FplTunnelText))
                pars.Add(rgl.FplTunnelText);
            if (!String.IsNullOrEmpty(rgl.FplIconTextSufKomma))
                pars.Add(rgl.FplIconTextSufKomma);

            var tmp = String.Join(", ", pars.ToArray());
            
            pars.Clear();
            if (!String.IsNullOrEmpty(rgl.FplIconTextPre))
                pars.Add(rgl.FplIconTextPre);
            if (!String.IsNullOrEmpty(tmp))
                pars.Add(tmp);
            if (!String.IsNullOrEmpty(rgl.FplIconTextSufDirekt))
                pars.Add(rgl.FplIconTextSufDirekt);

            // Empty pieces were skipped throughout, so a row with no parts gives an empty string.
            return String.Join(" ", pars.ToArray());
        }

        string ToThirdColRechtsString(Buchfahrplan.LineStringConversionSettings settings, bool prohibitGglSymbols, string fplNameText)
        {
            if (!settings.ShowNameRechts)
                return fplNameText;

            if (this.FplNameRechts != null)
            {
                if (String.IsNullOrEmpty(fplNameText))
                    fplNameText = "@r@" + this.FplNameRechts.FplNameText;
                else
                    fplNameText = fplNameText + " @r@ " + this.FplNameRechts.FplNameText;
            }

            return fplNameText;
        }

        /// <summary>
        /// Folds this row's limits, capped at speedLimit, into the running values nextR and nextG.
        /// A value is taken only when the row has a km element, debug is set, or the running value
        /// is still -1. With gnt set, FplvMaxGNT is preferred over FplvMax. For vMax 22.2 and
        /// speedLimit 16.7 the running value becomes 16.7.
        /// </summary>
        public void ApplySpeedLimit(float speedLimit, FplZeile gglEntry, ref float nextR, ref float nextG, bool debug, bool gnt)
        {
            bool hasGgl = (this.FplRglGgl == 3);
            bool hasIne = (this.FplRglGgl == 2);
            // A Ggl row feeds only nextG.
            if (hasGgl)
            {
                if (this.FplvMaxGNT != null && (this.Fplkm != null || debug || nextG == -1) && gnt)
                    nextG = Math.Min(this.FplvMaxGNT.vMax, speedLimit);
                else if (this.FplvMax != null && (this.Fplkm != null || debug || nextG == -1))
                    nextG = Math.Min(this.FplvMax.vMax, speedLimit);
            }
            else
            {
                if (this.FplvMaxGNT != null && (this.Fplkm != null || debug || nextR == -1) && gnt)
                    nextR = Math.Min(this.FplvMaxGNT.vMax, speedLimit);
                else if (this.FplvMax != null && (this.Fplkm != null || debug || nextR == -1))
                    nextR = Math.Min(this.FplvMax.vMax, speedLimit);

                // An ordinary row with a Ggl partner takes nextG from the partner under the same
                // rules.
                if (gglEntry != null)
                {
                    if (gglEntry.FplvMaxGNT != null && (gglEntry.Fplkm != null || debug || nextG == -1) && gnt)
                        nextG = Math.Min(gglEntry.FplvMaxGNT.vMax, speedLimit);
                    else if (gglEntry.FplvMax != null && (gglEntry.Fplkm != null || debug || nextG == -1))
                        nextG = Math.Min(gglEntry.FplvMax.vMax, speedLimit);
                }
                else if (!hasIne)
                {
                    // Without a partner, a row that is not Ine (FplRglGgl 2) also sets nextG from
                    // its own limits, so nextG follows nextR. An Ine row leaves nextG unchanged.
                    if (this.FplvMaxGNT != null && (this.Fplkm != null || debug || nextG == -1) && gnt)
                        nextG = Math.Min(this.FplvMaxGNT.vMax, speedLimit);
                    else if (this.FplvMax != null && (this.Fplkm != null || debug || nextG == -1))
                        nextG = Math.Min(this.FplvMax.vMax, speedLimit);
                }
            }
        }

        /// <summary>
        /// Appends the km, speed and name columns to line and their style to style. The out flag
        /// reports whether a km jump or a Ggl signal merge pushed extra text into the row. With
        /// RelocateMultiliners the speed data comes from previousEntry and previous2Entry instead
        /// of this row. The arrays are read from speedLimitIndexBefore - 2 up to
        /// speedLimitIndexBefore + 1.
        /// </summary>
        public void NoTimePartToString(ref string line, ref string style, Buchfahrplan.LineStringConversionSettings settings, FplZeile previousEntry, FplZeile previousEntryGgl, FplZeile previous2Entry, FplZeile previous2EntryGgl, FplZeile gglEntry, int[] saegeOrNull, float[] speedLimits, float[] speedLimitsG, float[] speedLimitsGNT, float[] speedLimitsGGNT, int speedLimitIndexBefore, out bool kmsprungOrGglSigCollision, FplZeile rechtsEntry, List<string> fussnoten)
        {
            bool usePreviousData = settings.RelocateMultiliners;
            string bufferdColumnTwo = null;
            string bufferdColumnTwoGNT = null;
            bool bufferdColumnTwoIsInvers = false;
            bool bufferdColumnTwoIsInversGNT = false;
            // currentLimit2* is the limit the speed cell shows. Its index is speedLimitIndexBefore
            // when relocating and one less otherwise. The GNT arrays are read at the same
            // positions.
            var currentLimit2G = speedLimitsG[usePreviousData ? speedLimitIndexBefore : speedLimitIndexBefore - 1];
            var currentLimit2 = speedLimits[usePreviousData ? speedLimitIndexBefore : speedLimitIndexBefore - 1];
            var currentLimit2GGNT = speedLimitsGGNT[usePreviousData ? speedLimitIndexBefore : speedLimitIndexBefore - 1];
            var currentLimit2GNT = speedLimitsGNT[usePreviousData ? speedLimitIndexBefore : speedLimitIndexBefore - 1];
            // currentLimit*3 always reads one index back. It is compared with the index before it
            // to decide whether the 〈Ggl〉 speed is added.
            var currentLimitG3 = speedLimitsG[usePreviousData ? speedLimitIndexBefore - 1 : speedLimitIndexBefore - 1];
            var currentLimit3 = speedLimits[usePreviousData ? speedLimitIndexBefore - 1 : speedLimitIndexBefore - 1];
            var currentLimitG3GNT = speedLimitsGGNT[usePreviousData ? speedLimitIndexBefore - 1 : speedLimitIndexBefore - 1];
            var currentLimit3GNT = speedLimitsGNT[usePreviousData ? speedLimitIndexBefore - 1 : speedLimitIndexBefore - 1];
            var kmsprungOrGglSigCollision1a = false;

            bool bufferdColumnTwoIsRc = false;
            bool bufferdColumnTwoIsRcA = false;
            bool bufferdColumnTwoIsRcGNT = false;
            bool bufferdColumnTwoIsRcAGNT = false;
            // Computes the speed cell into bufferdColumnTwo and its style flags. It reads the
            // limits through captured variables so that sorryForRgl can swap GNT values in before
            // calling it.
            var berechnetColumnTwoTemp = new Action(delegate()
            {
                // The Raw and Ggl flags look at the row the cell belongs to, which is this row or
                // previousEntry when relocating. The Ine flags look one row further back, at
                // previous2Entry, when relocating.
                bool hasVMaxRaw = (!usePreviousData && this.FplvMax != null) || (usePreviousData && previousEntry != null && previousEntry.FplvMax != null);
                bool hasVMaxIne = (!usePreviousData && this.FplvMax != null) || (usePreviousData && previous2Entry != null && previous2Entry.FplvMax != null);
                bool hasVMaxGgl = (!usePreviousData && gglEntry != null && gglEntry.FplvMax != null) || (usePreviousData && previousEntryGgl != null && previousEntryGgl.FplvMax != null);
                bool hasVMaxInePlusGgl = (!usePreviousData && gglEntry != null && gglEntry.FplvMax != null) || (usePreviousData && previous2EntryGgl != null && previous2EntryGgl.FplvMax != null);
                if (hasVMaxRaw || hasVMaxGgl)
                {
                    var v3 = speedLimits[usePreviousData ? speedLimitIndexBefore - 1 : speedLimitIndexBefore - 2];
                    var v3G = speedLimitsG[usePreviousData ? speedLimitIndexBefore - 1 : speedLimitIndexBefore - 2];
                    // The stored limits are compared after rounding, so an unchanged limit leaves
                    // the cell empty. Example without relocating, at index 2 with limits {-1,
                    // 16.67, ...}: 16.67 differs from -1, so the cell shows "60".
                    if (Math.Round(currentLimit2) == Math.Round(v3) && Math.Round(currentLimit2G) == Math.Round(v3G))
                        bufferdColumnTwo = "";
                    else
                    {
                        bufferdColumnTwo = (currentLimit2 * 3.6).ToString("0");
                        // The cell is invers when the row that set the limit, own or Ggl, has
                        // vMaxTyp 1 or 3. rcA records that a value was written.
                        if (usePreviousData)
                            bufferdColumnTwoIsInvers = (hasVMaxRaw && (previousEntry.FplvMax.vMaxTyp == 1 || previousEntry.FplvMax.vMaxTyp == 3)) || (hasVMaxGgl && (previousEntryGgl.FplvMax.vMaxTyp == 1 || previousEntryGgl.FplvMax.vMaxTyp == 3));
                        else
                            bufferdColumnTwoIsInvers = (hasVMaxRaw && (this.FplvMax.vMaxTyp == 1 || this.FplvMax.vMaxTyp == 3)) || (hasVMaxGgl && (gglEntry.FplvMax.vMaxTyp == 1 || gglEntry.FplvMax.vMaxTyp == 3));
                        bufferdColumnTwoIsRcA = true;
                    }
                }
                else
                    bufferdColumnTwo = "";

                // Adds the Ggl limit in 〈 〉 only when the one-back limits changed and the Ggl
                // limit differs from the own one. For 22.22 against 16.67 the cell gains ", 〈80〉",
                // or just "〈80〉" when it was empty.
                if (hasVMaxIne || hasVMaxInePlusGgl)
                {
                    var v3G = speedLimitsG[usePreviousData ? speedLimitIndexBefore - 2 : speedLimitIndexBefore - 2];
                    var v3 = speedLimits[usePreviousData ? speedLimitIndexBefore - 2 : speedLimitIndexBefore - 2];
                    if (Math.Round(currentLimitG3) == Math.Round(v3G) && Math.Round(currentLimit3) == Math.Round(v3))
                    {
                    }
                    else if (Math.Round(currentLimit3) != Math.Round(currentLimitG3))
                    {
                        if (String.IsNullOrEmpty(bufferdColumnTwo))
                            bufferdColumnTwo = "〈" + (currentLimitG3 * 3.6).ToString("0") + "〉";
                        else
                            bufferdColumnTwo = bufferdColumnTwo + ", 〈" + (currentLimitG3 * 3.6).ToString("0") + "〉";
                        bufferdColumnTwoIsRc = true;
                    }
                }
                else
                {
                }
            });
            // With Use1ab2abAlways, computes the GNT speed cell. It swaps the GNT arrays, GNT
            // limits and each entry's FplvMaxGNT into what berechnetColumnTwoTemp reads, saves the
            // result in the *GNT variables, then restores everything. It always ends with a normal
            // run, so bufferdColumnTwo and its flags afterwards hold the non-GNT result.
            var sorryForRgl = new Action(delegate()
            {
                if (settings.Use1ab2abAlways)
                {
                    var swp1 = speedLimitsG;
                    var swp2 = speedLimits;

                    var swp3 = this.FplvMax;
                    var swp4 = gglEntry == null ? null : gglEntry.FplvMax;
                    var swp5 = previousEntry == null ? null : previousEntry.FplvMax;
                    var swp6 = previousEntryGgl == null ? null : previousEntryGgl.FplvMax;
                    var swp7 = previous2Entry == null ? null : previous2Entry.FplvMax;
                    var swp8 = previous2EntryGgl == null ? null : previous2EntryGgl.FplvMax;
                    var swp9 = currentLimit2;
                    var swp10 = currentLimit2G;
                    var swp11 = currentLimit3;
                    var swp12 = currentLimitG3;
                    var swp13 = bufferdColumnTwoIsRc;
                    var swp14 = bufferdColumnTwoIsRcA;
                    var swp15 = bufferdColumnTwoIsInvers;
                    // Entries without FplvMaxGNT keep their FplvMax, so for them the GNT cell
                    // works from the normal limit element.
                    speedLimitsG = speedLimitsGGNT;
                    speedLimits = speedLimitsGNT;
                    if (this.FplvMaxGNT != null) this.FplvMax = this.FplvMaxGNT;
                    if (gglEntry != null && gglEntry.FplvMaxGNT != null) gglEntry.FplvMax = gglEntry.FplvMaxGNT;
                    if (previousEntry != null && previousEntry.FplvMaxGNT != null) previousEntry.FplvMax = previousEntry.FplvMaxGNT;
                    if (previousEntryGgl != null && previousEntryGgl.FplvMaxGNT != null) previousEntryGgl.FplvMax = previousEntryGgl.FplvMaxGNT;
                    if (previous2Entry != null && previous2Entry.FplvMaxGNT != null) previous2Entry.FplvMax = previous2Entry.FplvMaxGNT;
                    if (previous2EntryGgl != null && previous2EntryGgl.FplvMaxGNT != null) previous2EntryGgl.FplvMax = previous2EntryGgl.FplvMaxGNT;
                    currentLimit2 = currentLimit2GNT;
                    currentLimit2G = currentLimit2GGNT;
                    currentLimit3 = currentLimit3GNT;
                    currentLimitG3 = currentLimitG3GNT;
                    // Cleared so the GNT flags reflect only what the GNT run itself sets.
                    bufferdColumnTwoIsRc = false;
                    bufferdColumnTwoIsRcA = false;
                    berechnetColumnTwoTemp();
                    bufferdColumnTwoGNT = bufferdColumnTwo;
                    bufferdColumnTwoIsInversGNT = bufferdColumnTwoIsInvers;
                    bufferdColumnTwoIsRcGNT = bufferdColumnTwoIsRc;
                    bufferdColumnTwoIsRcAGNT = bufferdColumnTwoIsRcA;
                    bufferdColumnTwoIsRc = swp13;
                    bufferdColumnTwoIsRcA = swp14;
                    bufferdColumnTwoIsInvers = swp15;

                    // Restores the arrays and the caller's entries, so FplvMax of the passed rows
                    // differs only between the swap and this point.
                    speedLimitsG = swp1;
                    speedLimits = swp2;
                    this.FplvMax = swp3;
                    if (gglEntry != null) gglEntry.FplvMax = swp4;
                    if (previousEntry != null) previousEntry.FplvMax = swp5;
                    if (previousEntryGgl != null) previousEntryGgl.FplvMax = swp6;
                    if (previous2Entry != null) previous2Entry.FplvMax = swp7;
                    if (previous2EntryGgl != null) previous2EntryGgl.FplvMax = swp8;
                    currentLimit2 = swp9;
                    currentLimit2G = swp10;
                    currentLimit3 = swp11;
                    currentLimitG3 = swp12;
                }
                else
                {
                    // No GNT cell is built here. The GNT column is only written when
                    // Use1ab2abAlways is set.
                    bufferdColumnTwoGNT = null;
                }
                berechnetColumnTwoTemp();
            });

            // When relocating, the speed cell is computed before the km logic. Otherwise it is
            // computed just before the columns are added.
            if (usePreviousData)
                sorryForRgl();

            var fplLine = new List<string>();

            var hasGgl = (this.FplRglGgl == 3);
            // kmxx is set when this row has a limit and a km element (or debug is on) and the
            // shown limit differs from the next index, on the own or the Ggl side. At index 2
            // without relocating it compares speedLimits[1] with speedLimits[2], and rounded 17
            // against 22 sets it. When set, the km is printed.
            var kmxx = (this.FplvMax != null && (this.Fplkm != null || settings.UseDebugGgl) && (Math.Round(currentLimit2) != Math.Round(speedLimits[usePreviousData ? speedLimitIndexBefore + 1 : speedLimitIndexBefore]) || Math.Round(currentLimit2G) != Math.Round(speedLimitsG[usePreviousData ? speedLimitIndexBefore + 1 : speedLimitIndexBefore])));
            // kmcb applies the same test to the Ggl partner, comparing only the Ggl limits.
            var kmcb = (gglEntry != null && gglEntry.FplvMax != null && (gglEntry.Fplkm != null || settings.UseDebugGgl) && Math.Round(currentLimit2G) != Math.Round(speedLimitsG[usePreviousData ? speedLimitIndexBefore + 1 : speedLimitIndexBefore]));
            var kmrcomplGNTxxx = (this.FplvMaxGNT != null && (this.Fplkm != null || settings.UseDebugGgl) && (Math.Round(currentLimit2GNT) != Math.Round(speedLimitsGNT[usePreviousData ? speedLimitIndexBefore + 1 : speedLimitIndexBefore]) || Math.Round(currentLimit2GGNT) != Math.Round(speedLimitsGGNT[usePreviousData ? speedLimitIndexBefore + 1 : speedLimitIndexBefore])));
            var kmrcomplGNTcb = (gglEntry != null && gglEntry.FplvMaxGNT != null && (gglEntry.Fplkm != null || settings.UseDebugGgl) && Math.Round(currentLimit2GGNT) != Math.Round(speedLimitsGGNT[usePreviousData ? speedLimitIndexBefore + 1 : speedLimitIndexBefore]));
            // A change in the normal limits also counts for GNT, so any row whose normal km cell
            // gets a value also gets one in the GNT km cell.
            kmrcomplGNTxxx = kmrcomplGNTxxx || kmxx;
            kmrcomplGNTcb = kmrcomplGNTcb || kmcb;
            // Marks the km cell invers when a speed change here comes from a limit of vMaxTyp 1 or
            // 3, own or Ggl.
            var kmUpdateRcDkv = (kmxx || kmcb) && ((this.FplvMax != null && (this.FplvMax.vMaxTyp == 1 || this.FplvMax.vMaxTyp == 3)) || (gglEntry != null && gglEntry.FplvMax != null && (gglEntry.FplvMax.vMaxTyp == 1 || gglEntry.FplvMax.vMaxTyp == 3)));
            var kmUpdateRcDkvGNT = (kmrcomplGNTxxx || kmrcomplGNTcb) && ((this.FplvMaxGNT != null && (this.FplvMaxGNT.vMaxTyp == 1 || this.FplvMaxGNT.vMaxTyp == 3)) || (gglEntry != null && gglEntry.FplvMaxGNT != null && (gglEntry.FplvMaxGNT.vMaxTyp == 1 || gglEntry.FplvMaxGNT.vMaxTyp == 3)));
            kmUpdateRcDkvGNT = kmUpdateRcDkvGNT || kmUpdateRcDkv;

            bool showKmSpecialByss = false;
            // Shows the km at a saege boundary, that is, when the value one index before or after
            // is lower than the current one. At the end of the array the next value falls back to
            // the current one, which never triggers.
            if (settings.ShowSaegezahnEnde && saegeOrNull != null)
            {
                var s0 = saegeOrNull[speedLimitIndexBefore];
                var s1 = saegeOrNull[speedLimitIndexBefore - 1];
                var s2 = (speedLimitIndexBefore + 1 < saegeOrNull.Length ? saegeOrNull[speedLimitIndexBefore + 1] : s0);

                showKmSpecialByss = showKmSpecialByss || s1 < s0 || s2 < s0;
            }

            // Only the own row may show icons 3, 4, 5, 6, 20, 21, 28 and 29. The partner's parts
            // are built without them.
            var thirdRawData = ToThirdColData(settings, false);
            var thirdGglData = new ThirdColData();
            if (gglEntry != null)
                thirdGglData = gglEntry.ToThirdColData(settings, true);

            var deleteTSigInGgl = false;
            var deleteTSigInRgl = false;
            if (settings.UseGglMultiline)
            {
                // When both this row and its Ggl partner have signal type 10 or 12, the partner's
                // parts are dropped entirely.
                if (gglEntry != null &&
                    ((gglEntry.FplSignaltyp != null && gglEntry.FplSignaltyp.FplSignaltypNr == 10) ||
                     (gglEntry.FplSignaltyp != null && gglEntry.FplSignaltyp.FplSignaltypNr == 12)) &&
                    ((FplSignaltyp != null && FplSignaltyp.FplSignaltypNr == 10) ||
                     (FplSignaltyp != null && FplSignaltyp.FplSignaltypNr == 12)))
                {
                    thirdGglData = new ThirdColData();
                }

                // When the previous pair both had type 10 or 12, the previous partner's parts are
                // folded into the current Ggl data. The row then reports a collision if there was
                // anything to show.
                if (previousEntryGgl != null && previousEntry != null &&
                    ((previousEntryGgl.FplSignaltyp != null && previousEntryGgl.FplSignaltyp.FplSignaltypNr == 10) ||
                     (previousEntryGgl.FplSignaltyp != null && previousEntryGgl.FplSignaltyp.FplSignaltypNr == 12)) &&
                    ((previousEntry.FplSignaltyp != null && previousEntry.FplSignaltyp.FplSignaltypNr == 10) ||
                     (previousEntry.FplSignaltyp != null && previousEntry.FplSignaltyp.FplSignaltypNr == 12)))
                {
                    deleteTSigInRgl = thirdRawData.HasContent || thirdGglData.HasContent;
                    deleteTSigInGgl = true;

                    // Add joins part by part, so the previous partner's name follows the current
                    // one after ", ".
                    thirdGglData.Add(previousEntryGgl.ToThirdColData(settings, true));
                }
            }
            // hasGgl is also passed as true when previous parts were folded in without a current
            // partner, so those parts are still merged and shown.
            var thirdRechts = ToThirdColString(settings, gglEntry != null || deleteTSigInGgl, thirdRawData, thirdGglData);
            // A Ggl row is rendered from its partner's side: the roles swap, and this row's own
            // parts end up in 〈 〉.
            if (hasGgl)
                thirdRechts = ToThirdColString(settings, true, thirdGglData, thirdRawData);

            // A km is shown when the row has one and there is name text, a saege boundary, a km
            // jump or a visible tunnel. showKmCb applies the same rule to the partner.
            bool showKmGgl = (this.Fplkm != null) && (!String.IsNullOrEmpty(thirdRechts) ||  showKmSpecialByss || this.Fplkm.HasKmSprung || (this.FplTunnel != null && (!hasGgl || settings.UseDebugGgl) && settings.ShowTunnel));
            bool showKmCb = (gglEntry != null) && (!String.IsNullOrEmpty(thirdRechts) || showKmSpecialByss || (gglEntry.Fplkm != null && gglEntry.Fplkm.HasKmSprung) || (this.FplTunnel != null && (!hasGgl || settings.UseDebugGgl) && settings.ShowTunnel));

            string kmgnt;
            // The first match wins, in this order: a speed change here, icon 7 with ShowVsig1, the
            // general rule when the km has no column of its own (Use3b off), then the same three
            // checks for the partner. The value is formatted "0.0", so 12.34 gives "12.3".
            if (kmxx && this.Fplkm != null)
                kmgnt = this.Fplkm.km.ToString("0.0");
            else if (settings.ShowVsig1 && this.Fplkm != null && this.FplIcon != null && this.ContainsIcon(7))
                kmgnt = this.Fplkm.km.ToString("0.0");
            else if (!settings.Use3b && this.Fplkm != null && showKmGgl)
                kmgnt = this.Fplkm.km.ToString("0.0");
            else if (kmcb && gglEntry.Fplkm != null)
                kmgnt = gglEntry.Fplkm.km.ToString("0.0");
            else if (settings.ShowVsig1 && gglEntry != null && gglEntry.Fplkm != null && gglEntry.FplIcon != null && gglEntry.ContainsIcon(7))
                kmgnt = gglEntry.Fplkm.km.ToString("0.0");
            else if (!settings.Use3b && gglEntry != null && gglEntry.Fplkm != null && showKmCb)
                kmgnt = gglEntry.Fplkm.km.ToString("0.0");
            else
                kmgnt = "";

            string kmgt;
            // Same chain for the GNT km cell, driven by the GNT change flags.
            if (kmrcomplGNTxxx && this.Fplkm != null)
                kmgt = this.Fplkm.km.ToString("0.0");
            else if (settings.ShowVsig1 && this.Fplkm != null && this.FplIcon != null && this.ContainsIcon(7))
                kmgt = this.Fplkm.km.ToString("0.0");
            else if (!settings.Use3b && this.Fplkm != null && showKmGgl)
                kmgt = this.Fplkm.km.ToString("0.0");
            else if (kmrcomplGNTcb && gglEntry.Fplkm != null)
                kmgt = gglEntry.Fplkm.km.ToString("0.0");
            else if (settings.ShowVsig1 && gglEntry != null && gglEntry.Fplkm != null && gglEntry.FplIcon != null && gglEntry.ContainsIcon(7))
                kmgt = gglEntry.Fplkm.km.ToString("0.0");
            else if (!settings.Use3b && gglEntry != null && gglEntry.Fplkm != null && showKmCb)
                kmgt = gglEntry.Fplkm.km.ToString("0.0");
            else
                kmgt = "";

            // On a Ggl row with a km jump the km is wrapped in 〈 〉.
            if (!String.IsNullOrEmpty(kmgnt) && hasGgl && this.Fplkm != null && this.Fplkm.HasKmSprung)
                kmgnt = "〈" + kmgnt + "〉";
            if (!String.IsNullOrEmpty(kmgt) && hasGgl && this.Fplkm != null && this.Fplkm.HasKmSprung)
                kmgt = "〈" + kmgt + "〉";

            if (!settings.Use3b)
            {
                // When relocating, the previous row's jump target is put in front. On its own it
                // fills the cell, for example "15.0". With a km already present it becomes "15.0,
                // 12.3" and flags a collision. A previous Ggl row wraps it in 〈 〉.
                if (usePreviousData && previousEntry != null && previousEntry.Fplkm != null && previousEntry.Fplkm.HasKmSprung)
                {
                    var hasGglF = previousEntry.FplRglGgl == 3;
                    if (String.IsNullOrEmpty(kmgnt) && hasGglF)
                        kmgnt = "〈" + previousEntry.Fplkm.FplkmNeu.ToString("0.0") + "〉";
                    else if (String.IsNullOrEmpty(kmgnt))
                        kmgnt = previousEntry.Fplkm.FplkmNeu.ToString("0.0");
                    else
                    {
                        if (hasGglF)
                            kmgnt = "〈" + previousEntry.Fplkm.FplkmNeu.ToString("0.0") + "〉, " + kmgnt;
                        else
                            kmgnt = previousEntry.Fplkm.FplkmNeu.ToString("0.0") + ", " + kmgnt;
                        kmsprungOrGglSigCollision1a = true;
                    }

                    if (String.IsNullOrEmpty(kmgt) && hasGglF)
                        kmgt = "〈" + previousEntry.Fplkm.FplkmNeu.ToString("0.0") + "〉";
                    else if (String.IsNullOrEmpty(kmgt))
                        kmgt = previousEntry.Fplkm.FplkmNeu.ToString("0.0");
                    else
                    {
                        if (hasGglF)
                            kmgt = "〈" + previousEntry.Fplkm.FplkmNeu.ToString("0.0") + "〉, " + kmgt;
                        else
                            kmgt = previousEntry.Fplkm.FplkmNeu.ToString("0.0") + ", " + kmgt;
                        kmsprungOrGglSigCollision1a = true;
                    }
                }
            }

            // Without relocating, the speed cell is computed here from this row's own data.
            if (!usePreviousData)
                sorryForRgl();

            // -- Kilomterspalte
            if (settings.Use2ForSpeed)
                fplLine.Add(kmgnt);

            // Geschwindigkeiten
            fplLine.Add(bufferdColumnTwo);

            // With Use2ForSpeed the km comes before the speed; otherwise the speed comes first.
            if (!settings.Use2ForSpeed)
                fplLine.Add(kmgnt);

            // The GNT pair of cells follows in the same order, using the values sorryForRgl left
            // in the GNT variables.
            if (settings.Use1ab2abAlways)
            {
                // Without relocating, the computation runs again here with the same inputs as
                // before.
                if (!usePreviousData)
                    sorryForRgl();

                if (settings.Use2ForSpeed)
                    fplLine.Add(kmgt);
                fplLine.Add(bufferdColumnTwoGNT);
                if (!settings.Use2ForSpeed)
                    fplLine.Add(kmgt);
            }

            // A separate rechtsEntry supplies the right-hand name when given. Otherwise this row's
            // own FplNameRechts is used.
            if (rechtsEntry != null)
                fplLine.Add(rechtsEntry.ToThirdColRechtsString(settings, false, thirdRechts));
            else
                fplLine.Add(ToThirdColRechtsString(settings, false, thirdRechts));

            // -- Kilometerspalte
            if (!settings.Use3b)
            {
            }
            else if (this.Fplkm != null && this.Fplkm.HasKmSprung && hasGgl)
                fplLine.Add("〈" + this.Fplkm.km.ToString("0.0") + "〉");
            else if (this.Fplkm != null && showKmGgl)
                fplLine.Add(this.Fplkm.km.ToString("0.0"));
            else
                fplLine.Add("");

            // Sprünge in der vorherigen Zeile ergänzen
            if (!settings.Use3b)
            {
            }
            else if (usePreviousData && previousEntry != null && previousEntry.Fplkm != null && previousEntry.Fplkm.HasKmSprung)
            {
                // With Use3b the km has its own last cell, so the previous row's jump target is
                // merged into that cell in the same way as above.
                var hasGglF = previousEntry.FplRglGgl == 3;
                if (String.IsNullOrEmpty(fplLine[fplLine.Count - 1]) && hasGglF)
                    fplLine[fplLine.Count - 1] = "〈" + previousEntry.Fplkm.FplkmNeu.ToString("0.0") + "〉";
                else if (String.IsNullOrEmpty(fplLine[fplLine.Count - 1]))
                    fplLine[fplLine.Count - 1] = previousEntry.Fplkm.FplkmNeu.ToString("0.0");
                else
                {
                    if (hasGglF)
                        fplLine[fplLine.Count - 1] = "〈" + previousEntry.Fplkm.FplkmNeu.ToString("0.0") + "〉, " + fplLine[fplLine.Count - 1];
                    else
                        fplLine[fplLine.Count - 1] = previousEntry.Fplkm.FplkmNeu.ToString("0.0") + ", " + fplLine[fplLine.Count - 1];
                    kmsprungOrGglSigCollision1a = true;
                }
            }
            // Every cell is followed by a tab, the last one included, so the time part can be
            // appended directly.
            line = line + String.Join("\t", fplLine.ToArray()) + "\t";

            // Builds one list of style words per column, joins each list with ",", and separates
            // the columns with "|" or "!" in the same order the cells were written above.
            if (settings.ShowStyleInformation)
            {
                // Underline style for a speed change. vMaxTyp 2 or 3 gives " _ _" and other values
                // give " __". ShowSpeedHeighleit swaps the underscores for hyphens.
                var transformVMaxVerk = new Func<EntryvMax, string>(delegate(EntryvMax vMax)
                {
                    string part;
                    if (vMax.vMaxTyp == 2 || vMax.vMaxTyp == 3)
                        part = " _ _";
                    else
                        part = " __";

                    if (settings.ShowSpeedHeighleit)
                        part = part.Replace("_", "-");

                    return part;
                });

                var styleStrData = new List<List<string>>();
                // h moves the name slot and the Use3b km slot two places further when the two GNT
                // cells exist.
                var h = settings.Use1ab2abAlways ? 2 : 0;
                styleStrData.Add(new List<string>()); // Trennzeichen 2
                styleStrData.Add(new List<string>()); // Kilometer
                if (settings.Use1ab2abAlways)
                {
                    styleStrData.Add(new List<string>()); // Gschwindigkeit 2
                    styleStrData.Add(new List<string>()); // Kilomterer 2
                }
                styleStrData.Add(new List<string>()); // Name
                if (settings.Use3b)
                    styleStrData.Add(new List<string>()); // Kilometer 2

                // Geschwindigkeiten
                if (kmxx)
                {
                    // Use2ForSpeed swaps slots 0 and 1 to match the cell order, so the underline
                    // always lands on the speed cell and "b" on the km cell.
                    styleStrData[settings.Use2ForSpeed ? 1 : 0].Add(transformVMaxVerk(this.FplvMax));
                    if (settings.ShowSpeedHeighleit)
                        styleStrData[settings.Use2ForSpeed ? 0 : 1].Add("b");
                }
                else if (kmcb)
                {
                    styleStrData[settings.Use2ForSpeed ? 1 : 0].Add(transformVMaxVerk(gglEntry.FplvMax));
                    if (settings.ShowSpeedHeighleit)
                        styleStrData[settings.Use2ForSpeed ? 0 : 1].Add("b");
                }

                // These flags come from the run that computed bufferdColumnTwo, so they describe
                // the text actually written.
                if (bufferdColumnTwoIsRcA)
                {
                    styleStrData[settings.Use2ForSpeed ? 1 : 0].Add("rcA");
                    if (settings.ShowSpeedHeighleit)
                        styleStrData[settings.Use2ForSpeed ? 1 : 0].Add("b");
                }
                if (bufferdColumnTwoIsRc)
                    styleStrData[settings.Use2ForSpeed ? 1 : 0].Add("rc");
                if (bufferdColumnTwoIsInvers)
                    styleStrData[settings.Use2ForSpeed ? 1 : 0].Add("invers");

                // A speed change with vMaxTyp 1 or 3 puts "invers" on the km cell.
                if (kmUpdateRcDkv)
                    styleStrData[settings.Use2ForSpeed ? 0 : 1].Add("invers");

                // Geschwindigkeiten von GNT
                if (!settings.Use1ab2abAlways)
                {
                }
                else if (kmrcomplGNTxxx)
                {
                    // When the row has no FplvMaxGNT, the underline type for the GNT cell falls
                    // back to FplvMax.
                    styleStrData[settings.Use2ForSpeed ? 3 : 2].Add(transformVMaxVerk(this.FplvMaxGNT ?? this.FplvMax));
                    if (settings.ShowSpeedHeighleit)
                        styleStrData[settings.Use2ForSpeed ? 2 : 3].Add("b");
                }
                else if (kmrcomplGNTcb)
                {
                    styleStrData[settings.Use2ForSpeed ? 3 : 2].Add(transformVMaxVerk(gglEntry.FplvMaxGNT ?? gglEntry.FplvMax));
                    if (settings.ShowSpeedHeighleit)
                        styleStrData[settings.Use2ForSpeed ? 2 : 3].Add("b");
                }

                if (!settings.Use1ab2abAlways)
                {
                }
                else if (bufferdColumnTwoIsRcAGNT)
                {
                    // Same flags for the GNT speed cell, taken from the GNT run of sorryForRgl.
                    styleStrData[settings.Use2ForSpeed ? 3 : 2].Add("rcA");
                    if (settings.ShowSpeedHeighleit)
                        styleStrData[settings.Use2ForSpeed ? 3 : 2].Add("b");
                }
                if (!settings.Use1ab2abAlways)
                {
                }
                else if (bufferdColumnTwoIsRcGNT)
                    styleStrData[settings.Use2ForSpeed ? 3 : 2].Add("rc");
                if (!settings.Use1ab2abAlways)
                {
                }
                else if (bufferdColumnTwoIsInversGNT)
                    styleStrData[settings.Use2ForSpeed ? 3 : 2].Add("invers");

                if (!settings.Use1ab2abAlways)
                {
                }
                else if (kmUpdateRcDkvGNT)
                    styleStrData[settings.Use2ForSpeed ? 2 : 3].Add("invers");

                // Kilometer
                if (this.Fplkm != null && this.Fplkm.HasKmSprung)
                {
                    // A km jump underlines the km: the separate cell with Use3b, otherwise the km
                    // cell next to the speed, plus the GNT km cell when it exists.
                    if (settings.Use3b)
                        styleStrData[3 + h].Add("_");
                    else
                    {
                        styleStrData[settings.Use2ForSpeed ? 0 : 1].Add("_");
                        if (settings.Use1ab2abAlways)
                            styleStrData[settings.Use2ForSpeed ? 2 : 3].Add("_");
                    }
                }

                // The first two slots always get "r". The GNT pair gets "i" and "r".
                styleStrData[0].Add("r");
                styleStrData[1].Add("r");
                if (settings.Use1ab2abAlways)
                {
                    styleStrData[2].Add("i");
                    styleStrData[3].Add("i");
                    styleStrData[2].Add("r");
                    styleStrData[3].Add("r");
                }

                // Namen (aktuell werden diese nie als invers markiert)
                if (fplLine[2 + h] == "@[@[GNT-Anfang]@]@" || fplLine[2 + h] == "@[@[GNT-Ende]@]@")
                    styleStrData[2 + h].Add("i");
                // Adds "b" to the name of a plain named row: no FplRglGgl or 0, a name and a km,
                // but neither a signal type nor icons.
                if (settings.ShowBfHeighleit && (this.FplRglGgl == 0 || this.FplRglGgl == null) && this.FplName != null && this.Fplkm != null && this.FplSignaltyp == null && this.FplIcon == null)
                    styleStrData[2 + h].Add("b");

                // The separate Use3b km slot also always gets "r".
                if (settings.Use3b)
                    styleStrData[3 + h].Add("r");

                if (settings.UseDotStyleFor3)
                    styleStrData[2 + h].Add("dot-padding-right");

                // Icon 1 marks the name cell "rcA".
                if (this.FplIcon != null && this.ContainsIcon(1))
                    styleStrData[2 + h].Add("rcA");

                if (settings.ShowSaegezaehne && this.FplSaegelinien != null && this.FplSaegelinien.FplAnzahl != 0)
                    styleStrData[2 + h].Add("saege=" + this.FplSaegelinien.FplAnzahl);

                // A tunnel entry gets "t[" when FplTunnelAnfang is nonzero and "]t" otherwise. On
                // Ggl rows it is hidden unless debugging, just like the tunnel text.
                if (settings.ShowTunnel && this.FplTunnel != null && this.FplTunnel.FplTunnelAnfang != 0 && (!hasGgl || settings.UseDebugGgl))
                    styleStrData[2 + h].Add("t[");
                if (settings.ShowTunnel && this.FplTunnel != null && this.FplTunnel.FplTunnelAnfang == 0 && (!hasGgl || settings.UseDebugGgl))
                    styleStrData[2 + h].Add("]t");

                // Every slot gets "colored", so with this option no slot stays empty.
                if (settings.Show123Highleiting)
                {
                    foreach (var styleStr in styleStrData)
                        styleStr.Add("colored");
                }

                // An empty slot becomes a single space so the separators stay lined up with the
                // cells.
                var styleStr2 = new List<string>();
                foreach (var styleStr in styleStrData)
                {
                    if (styleStr.Count == 0)
                        styleStr2.Add(" ");
                    else
                        styleStr2.Add(String.Join(",", styleStr.ToArray()));
                }

                // Inserts run from the end towards the start so that earlier indices stay valid.
                // Without Use3b and GNT cells, [s0, s1, name] becomes "|s0|s1|name|", for example
                // "|r|r| |".
                styleStr2.Insert(styleStr2.Count, (settings.Use3b || settings.Show123Highleiting) ? "!" : "|");
                if (settings.Use3b)
                    styleStr2.Insert(3 + h, "|");
                styleStr2.Insert(2 + h, settings.Use3b ? "!" : "|");
                if (settings.Use1ab2abAlways)
                {
                    styleStr2.Insert(1 + h, "|");
                    styleStr2.Insert(h, "|");
                }
                styleStr2.Insert(1, "|");
                styleStr2.Insert(0, settings.Show123Highleiting ? "!" : "|");

                var newStyle = String.Join("", styleStr2.ToArray());

                // Joins with the style already built so that neighbouring parts share one
                // separator. A trailing '.' on the old style or a leading '.' on the new one is
                // dropped; otherwise one of the two touching separators is removed.
                if (style.Length == 0)
                    style = newStyle;
                else if (style[style.Length - 1] == '.')
                    style = style.Remove(style.Length - 1) + newStyle;
                else if (newStyle[0] == '.')
                    style = style + newStyle.Remove(0, 1);
                else if ((style[style.Length - 1] == '|'))
                    style = style.Remove(style.Length - 1) + newStyle;
                else
                    style = style + newStyle.Remove(0, 1);
            }

            if (settings.ShowStyleInformation)
            {
                // Invariant formatting keeps '.' as the decimal point, so 1234.5 gives
                // "laufweg-1234-5".
                var laufweg = "laufweg-" + FplLaufweg.ToString(System.Globalization.NumberFormatInfo.InvariantInfo).Replace(".", "-");
                // The class goes in front, with a comma only when style does not start with a
                // column separator.
                if (String.IsNullOrEmpty(style))
                    style = laufweg;
                else if (style.StartsWith("|") || style.StartsWith("!") || style.StartsWith("."))
                    style = laufweg + style;
                else
                    style = laufweg + "," + style;
            }

            // Reports a collision when the signal merge found content or when a km jump was pushed
            // into a cell that already had a value.
            kmsprungOrGglSigCollision = deleteTSigInRgl || kmsprungOrGglSigCollision1a;
        }

        /// <summary>
        /// Appends the arrival and departure cells, plus a marker cell with Use6, to line, and
        /// their style to style. current4Hour and current5Hour hold the last printed arrival and
        /// departure hours; -1 makes the first hour count as new. When fussnoten is given, it
        /// collects footnote texts, and the printed number is a text's position in that list.
        /// </summary>
        public void TimePartToString(ref string line, ref string style, Buchfahrplan.LineStringConversionSettings settings, FplZeile previousEntry, FplZeile gglEntry, ref int current4Hour, ref int current5Hour, List<string> fussnoten)
        {
            var hasGgl = (this.FplRglGgl == 3);
            var hasIne = (this.FplRglGgl == 2);

            // Zeitspalte
            var fplLine = new List<string>();

            // Example with ShowHours off, ShowFirstHours on, and ShowSeconds and ShowTimeFraction
            // on: ":mm" becomes ":mm:" and then ".mm.". A first arrival at 14:05:37 prints
            // "14.05." plus 37 / 6 = 6, giving "14.05.6". A later arrival at 14:07:15 in the same
            // hour prints ".07.2".
            string baseTimeFormat = settings.ShowHours ? "HH:mm" : ":mm";
            if (settings.ShowSeconds && settings.ShowTimeFraction)
                baseTimeFormat = baseTimeFormat + ":";
            else if (settings.ShowSeconds)
                baseTimeFormat = baseTimeFormat + ":ss";

            // The hour is prefixed only when hours are hidden in general but ShowFirstHours asks
            // for them at each hour change.
            var hourKmPart = (settings.ShowHours || !settings.ShowFirstHours) ? "" : "HH";

            // Seconds are then shown as tenths of a minute, appended to the formatted text as
            // Second / 6.
            if (settings.ShowTimeFraction)
                baseTimeFormat = baseTimeFormat.Replace(":", ".");

            // Direction-change mark: "1)" when there is no footnote list, otherwise a superscript
            // footnote number.
            string kopfMachen;
            if (!this.FplRichtungswechsel)
                kopfMachen = "";
            else if (!settings.ResolveRichtungswechsel)
                kopfMachen = "";
            else if (fussnoten == null)
                kopfMachen = "1)";
            else
            {
                // The footnote text is added only once, and later rows find it and reuse its
                // position.
                var kopfMachenFussnote = trB("Kopf machen");
                if (!fussnoten.Contains(kopfMachenFussnote))
                    fussnoten.Add(kopfMachenFussnote);
                int lineBreakIndex = fussnoten.IndexOf(kopfMachenFussnote) + 1;
                // Maps each digit to its superscript, so position 1 gives "¹)" and position 12
                // gives "¹²)".
                kopfMachen = lineBreakIndex.ToString().Replace("0", "⁰").Replace("1", "¹").Replace("2", "²").Replace("3", "³").Replace("4", "⁴").Replace("5", "⁵").Replace("6", "⁶").Replace("7", "⁷").Replace("8", "⁸").Replace("9", "⁹");
                kopfMachen += ")";

                // Puts "footnote-uses-N" at the front of style, with a comma unless style starts
                // with a separator.
                if (settings.ShowStyleInformation)
                {
                    if (String.IsNullOrEmpty(style))
                        style = "footnote-uses-" + lineBreakIndex;
                    else if (style.StartsWith("|") || style.StartsWith("!") || style.StartsWith("."))
                        style = "footnote-uses-" + lineBreakIndex + style;
                    else
                        style = "footnote-uses-" + lineBreakIndex + "," + style;
                }
            }

            // Halt marker taken from the arrival kind. Standard, Hilfseintrag and unknown values
            // give none.
            string betriebshalt;
            if (this.FplAnk == null)
                betriebshalt = "";
            else if (this.FplAnk.FplEintrag == EntryAnk.EnumFplEintrag.Bedarfshalt)
                betriebshalt = "x";
            else if (this.FplAnk.FplEintrag == EntryAnk.EnumFplEintrag.Betriebshalt)
                betriebshalt = "+";
            else if (this.FplAnk.FplEintrag == EntryAnk.EnumFplEintrag.Hilfseintrag)
                betriebshalt = "";
            else
                betriebshalt = "";

            // A Hilfseintrag neither prints the hour nor updates current4Hour, so the next real
            // arrival is compared with the one before it.
            var ankTimeFormat = baseTimeFormat;
            if (this.FplAnk != null && this.FplAnk.FplEintrag == EntryAnk.EnumFplEintrag.Hilfseintrag)
            {
            }
            else if (this.FplAnk != null && this.FplAnk.Ank.Hour != current4Hour)
            {
                ankTimeFormat = hourKmPart + baseTimeFormat;
                current4Hour = this.FplAnk.Ank.Hour;
            }

            // With Use6 the marker and the direction mark get their own cell; otherwise they are
            // placed around the arrival time.
            var betriebshaltPrefix = settings.Use6 ? "" : betriebshalt;
            // Ggl rows print no times unless UseDebugGgl is set. With seconds but no fraction, the
            // formatted text is as long as its pattern, so removing the last character drops the
            // ones digit of the seconds: 14:05:37 with "HH:mm:ss" gives "14:05:3".
            if (this.FplAnk != null && this.FplAnk.FplEintrag == EntryAnk.EnumFplEintrag.Hilfseintrag)
                fplLine.Add("");
            else if (hasGgl && !settings.UseDebugGgl)
                fplLine.Add("");
            else if (this.FplAnk != null && !settings.ShowSeconds)
                fplLine.Add(betriebshaltPrefix + this.FplAnk.Ank.ToString(ankTimeFormat) + (settings.Use6 ? "" : kopfMachen));
            else if (this.FplAnk != null && settings.ShowTimeFraction)
                fplLine.Add(betriebshaltPrefix + this.FplAnk.Ank.ToString(ankTimeFormat) + (this.FplAnk.Ank.Second / 6).ToString("0") + (settings.Use6 ? "" : kopfMachen));
            else if (this.FplAnk != null)
                fplLine.Add(betriebshaltPrefix + this.FplAnk.Ank.ToString(ankTimeFormat).Remove(ankTimeFormat.Length - 1) + (settings.Use6 ? "" : kopfMachen));
            else
                fplLine.Add("");

            // With Use6 the marker cell is added even when the row has no arrival, so the number
            // of cells stays fixed.
            if (!settings.Use6)
            {
            }
            else
                fplLine.Add(betriebshalt + kopfMachen);

            // Departure uses its own hour counter, current5Hour, under the same rules. It also
            // skips the hour update when the arrival is a Hilfseintrag.
            var abfTimeFormat = baseTimeFormat;
            if (this.FplAnk != null && this.FplAnk.FplEintrag == EntryAnk.EnumFplEintrag.Hilfseintrag)
            {
            }
            else if (this.FplAbf != null && this.FplAbf.Abf.Hour != current5Hour)
            {
                abfTimeFormat = hourKmPart + baseTimeFormat;
                current5Hour = this.FplAbf.Abf.Hour;
            }
            // Same as the arrival cell, but without the halt marker and the direction mark.
            if (this.FplAnk != null && this.FplAnk.FplEintrag == EntryAnk.EnumFplEintrag.Hilfseintrag)
                fplLine.Add("");
            else if (hasGgl && !settings.UseDebugGgl)
                fplLine.Add("");
            else if (this.FplAbf != null && !settings.ShowSeconds)
                fplLine.Add(this.FplAbf.Abf.ToString(abfTimeFormat));
            else if (this.FplAbf != null && settings.ShowTimeFraction)
                fplLine.Add(this.FplAbf.Abf.ToString(abfTimeFormat) + (this.FplAbf.Abf.Second / 6).ToString("0"));
            else if (this.FplAbf != null)
                fplLine.Add(this.FplAbf.Abf.ToString(abfTimeFormat).Remove(abfTimeFormat.Length - 1));
            else
                fplLine.Add("");

            // As in the untimed part, each cell ends with a tab.
            line = line + String.Join("\t", fplLine.ToArray()) + "\t";

            if (settings.ShowStyleInformation)
            {
                // ShowStopTimeHeighleit adds "b" to the first time cell.
                var extraStandTime = settings.ShowStopTimeHeighleit ? ",b" : "";

                // Three slots with Use6 and two otherwise, matching the cells written above.
                string ceil;
                if (settings.Use6)
                    ceil = "|r" + extraStandTime + "|c|r|";
                else
                    ceil = "|r" + extraStandTime + "|r|";

                // style normally ends in a separator from the untimed part, so the leading "|" of
                // ceil is dropped to share it. A trailing '.' is replaced instead.
                if (style.Length == 0)
                    style = ceil;
                else if (style[style.Length - 1] == '.')
                    style = style.Remove(style.Length - 1) + ceil;
                else
                    style = style + ceil.Remove(0, 1);
            }
        }

        /// <summary>
        /// Renders the full row. The untimed cells come first, then the time cells, both written
        /// into the same line. With ShowStyleInformation the style string is appended directly
        /// after the line's final tab.
        /// </summary>
        public string ToString(Buchfahrplan.LineStringConversionSettings settings, FplZeile previousEntry, FplZeile previousEntryGgl, FplZeile previous2Entry, FplZeile previous2EntryGgl, FplZeile gglEntry, int[] saegeOrNull, float[] speedLimits, float[] speedLimitsG, float[] speedLimitsGNT, float[] speedLimitsGGNT, int speedLimitIndexBefore, ref int current4Hour, ref int current5Hour, FplZeile rechtsEntry, List<string> fussnoten)
        {
            string line = "";
            string style = "";

            var kmsprungOrGglSigCollision = false;
            NoTimePartToString(ref line, ref style, settings, previousEntry, previousEntryGgl, previous2Entry, previous2EntryGgl, gglEntry, saegeOrNull, speedLimits, speedLimitsG, speedLimitsGNT, speedLimitsGGNT, speedLimitIndexBefore, out kmsprungOrGglSigCollision, rechtsEntry, fussnoten);
            TimePartToString(ref line, ref style, settings, previousEntry, gglEntry, ref current4Hour, ref current5Hour, fussnoten);

            if (!settings.ShowStyleInformation)
                return line;

            return line + style;
        }

        /// <summary>
        /// Treats the format as a year to pick a preset: below the first threshold DE1965, below
        /// the second DE1979, otherwise DE2006. A non-numeric or null format keeps the debug
        /// preset.
        /// </summary>
        public string ToString(string format, IFormatProvider formatProvider)
        {
            var settings = Buchfahrplan.CreateDefaultDebugConfig(false);

            int year;
            if (Int32.TryParse(format, out year))
            {
                if (year < 1972)
                    settings = Buchfahrplan.CreateDefaultDE1965Config(false);
                else if (year < 1999)
                    settings = Buchfahrplan.CreateDefaultDE1979Config(false);
                else
                    settings = Buchfahrplan.CreateDefaultDE2006Config(false);
            }

            // With no neighbouring rows, every array holds -1 at the four indices that index 2
            // reads, so no speed change is detected, and -1 makes each hour count as new.
            int current4Hour = -1;
            int current5Hour = -1;
            return this.ToString(settings, null, null, null, null, null, null, (new float[] { -1f, -1f, -1f, -1f }), (new float[] { -1f, -1f, -1f, -1f }), (new float[] { -1f, -1f, -1f, -1f }), (new float[] { -1f, -1f, -1f, -1f }), 2, ref current4Hour, ref current5Hour, null, null);
        }
        /// <summary>
        /// Same as the formatted overload, always with the debug preset.
        /// </summary>
        public override string ToString()
        {
            var settings = Buchfahrplan.CreateDefaultDebugConfig(false);
            int current4Hour = -1;
            int current5Hour = -1;
            return this.ToString(settings, null, null, null, null, null, null, (new float[] { -1f, -1f, -1f, -1f }), (new float[] { -1f, -1f, -1f, -1f }), (new float[] { -1f, -1f, -1f, -1f }), (new float[] { -1f, -1f, -1f, -1f }), 2, ref current4Hour, ref current5Hour, null, null);
        }
    }
}
