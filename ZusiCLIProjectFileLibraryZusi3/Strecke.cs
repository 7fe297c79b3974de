using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using System.Xml.XPath;
using System.IO;
using System.ComponentModel;

namespace ZusiCLIProject.FileLibrary.Zusi3
{
    /// <summary>
    /// Entspricht einer Zusi 3.x Strecke (Element &lt;Strecke&gt; in der *.st3-Datei)
    /// </summary>
    public class Strecke
    {
        /// <summary>
        /// Register ab diesem Wert werden automatisch zugewiesen
        /// </summary>
        public const int MinAutomatikRegister = 5000;

        private Datei landschaftsdatei;
        private Standort[] standorte;
        private Referenz[] referenzen;
        private Element[] streckenelemente;
        private Fahrstrasse[] fahrstrassen;
        private UTM utminfo;

        /// <summary>
        /// A null buffer means "not built". The lookup methods then fall back to linear scans.
        /// </summary>
        private Dictionary<int, Referenz> referenzenById = null;
        private Dictionary<int, Element> streckenelementeById = null;
        /// <summary>
        /// The list of elements per register number is filled by RefreshRegisterById and is not
        /// serialised.
        /// </summary>
        private Dictionary<int, RegisterDestination[]> registerById;
        private int minUsedManualRegister;
        private int maxUsedManualRegister;
        private int minUsedAutoRegister;
        private int maxUsedAutoRegister;
        /// <summary>
        /// Unknown attributes and child elements are collected here so that they are written back
        /// unchanged on save. Every class in this file follows the same pattern.
        /// </summary>
        private XmlAttribute[] attributes;
        private XmlElement[] elements;

        /// <summary>
        /// Führt ggf Neuberechnungen des Streckenpunkt-Puffer durch (zB nach dem Ändern einiger Referenzpunkte)
        /// </summary>
        public void RefreshRegisterById()
        {
            // Without elements the index is set to null, not to an empty dictionary, and all four
            // range values become 0. Callers must check RegisterById for null before reading it.
            if (Streckenelemente == null)
            {
                RegisterById = null;
                MinUsedManualRegister = 0;
                MaxUsedManualRegister = 0;
                MinUsedAutoRegister = 0;
                MaxUsedAutoRegister = 0;
            }
            else
            {

                //Neue Dictionary für Register-Puffer
                RegisterById = new Dictionary<int, RegisterDestination[]>();
                // These start values are sentinels so that the first register found always
                // replaces them through Math.Min and Math.Max. If no element carries a register in
                // a range, that range keeps Min = int.MaxValue and Max = int.MinValue, so callers
                // must treat Min > Max as "none used" rather than as real numbers.
                MinUsedManualRegister = int.MaxValue;
                MaxUsedManualRegister = int.MinValue;
                MinUsedAutoRegister = int.MaxValue;
                MaxUsedAutoRegister = int.MinValue;

                //Alle Strecken-Elemente abarbeiten
                foreach (Element e in Streckenelemente)
                {

                    /********** Netze-Blau **********/
                    //BlueDirectionInfo überhaupt vorhanden?
                    if ((e.BlueDirectionInfo != null) &&
                        //... und Register gesetzt?
                        (e.BlueDirectionInfo.Register != 0))
                    {
                        //Register-Nummern
                        int regnumber = e.BlueDirectionInfo.Register;
                        // The boundary value itself counts as automatic. Register 5000 updates the
                        // Auto range, while 4999 updates the Manual range.
                        if (regnumber >= MinAutomatikRegister)
                        {
                            //Automatikregister
                            MinUsedAutoRegister = Math.Min(MinUsedAutoRegister, regnumber);
                            MaxUsedAutoRegister = Math.Max(MaxUsedAutoRegister, regnumber);
                        }
                        else
                        {
                            //manuelles Register
                            MinUsedManualRegister = Math.Min(MinUsedManualRegister, regnumber);
                            MaxUsedManualRegister = Math.Max(MaxUsedManualRegister, regnumber);
                        }

                        //Gibt es schon einen Eintrag?
                        RegisterDestination[] olddst = null;
                        List<RegisterDestination> dst;
                        // Entries for one register number collect across all elements. The stored
                        // array is copied into a list, extended and stored again, so each addition
                        // costs a copy of the existing entries.
                        if (RegisterById.TryGetValue(regnumber, out olddst))
                        {
                            //Und dann...
                            dst = new List<RegisterDestination>(olddst);
                        }
                        else
                        {
                            //...und wenn nicht, dann...
                            dst = new List<RegisterDestination>();
                        }

                        //Eintrag hinzufügen und ggf neu anlegen
                        dst.Add(new RegisterDestination(regnumber, e, e.BlueDirectionInfo, this));
                        // Entries appear in the order of Streckenelemente, and within one element
                        // the Blue entry comes before the Green entry. An element that uses the
                        // same register in both directions therefore gets two separate entries
                        // with different ElementInfo objects.
                        RegisterById[regnumber] = dst.ToArray();
                    }

                    /********** Netze-Grün **********/
                    //GreenDirectionInfo überhaupt vorhanden?
                    if ((e.GreenDirectionInfo != null) &&
                        //... und Register gesetzt?
                        (e.GreenDirectionInfo.Register != 0))
                    {
                        //Register-Nummern
                        int regnumber = e.GreenDirectionInfo.Register;
                        // This is the same collection as for the Blue direction, applied to the
                        // Green ElementInfo. Register 0 means "no register" and is skipped, so it
                        // never appears as a key or in a range.
                        if (regnumber >= MinAutomatikRegister)
                        {
                            //Automatikregister
                            MinUsedAutoRegister = Math.Min(MinUsedAutoRegister, regnumber);
                            MaxUsedAutoRegister = Math.Max(MaxUsedAutoRegister, regnumber);
                        }
                        else
                        {
                            //manuelles Register
                            MinUsedManualRegister = Math.Min(MinUsedManualRegister, regnumber);
                            MaxUsedManualRegister = Math.Max(MaxUsedManualRegister, regnumber);
                        }

                        //Gibt es schon einen Eintrag?
                        RegisterDestination[] olddst = null;
                        List<RegisterDestination> dst;
                        if (RegisterById.TryGetValue(regnumber, out olddst))
                        {
                            //Und dann...
                            dst = new List<RegisterDestination>(olddst);
                        }
                        else
                        {
                            //...und wenn nicht, dann...
                            dst = new List<RegisterDestination>();
                        }

                        //Eintrag hinzufügen und ggf neu anlegen
                        dst.Add(new RegisterDestination(regnumber, e, e.GreenDirectionInfo, this));
                        RegisterById[regnumber] = dst.ToArray();
                    }

                }
            }
        }

        /// <summary>
        /// Referenzpunkt-Puffer
        /// </summary>
        [XmlIgnore]
        private Dictionary<int, Referenz> ReferenzenById
        {
            get { return referenzenById; }
            set { referenzenById = value; }
        }

        /// <summary>
        /// Streckenelement-Puffer
        /// </summary>
        [XmlIgnore]
        private Dictionary<int, Element> StreckenelementeById
        {
            get { return streckenelementeById; }
            set { streckenelementeById = value; }
        }

        /// <summary>
        /// Streckenelemente, die unter einem bestimmten Register erreichbar sind (und ihre dortigen Informationselemente)
        /// </summary>
        [XmlIgnore]
        public Dictionary<int, RegisterDestination[]> RegisterById
        {
            get { return registerById; }
            set { registerById = value; }
        }

        /// <summary>
        /// This value type records one place where a register is set: the number, the element, the
        /// direction info that carries it, and the owning Strecke.
        /// </summary>
        public struct RegisterDestination
        {
            private int register;
            private Element destElement;
            private ElementInfo destElementInfo;
            private Strecke destStr;

            /// <summary>
            /// The call to this() is needed because C# requires all struct fields to be assigned
            /// before properties may be used in a struct constructor.
            /// </summary>
            public RegisterDestination(int Register, Element DestElement, ElementInfo DestElementInfo, Strecke DestStr)
                : this()
            {
                this.Register = Register;
                this.DestElement = DestElement;
                this.DestStr = DestStr;
                this.DestElementInfo = DestElementInfo;
            }

            public int Register { get { return register; } set { register = value; } }
            public Element DestElement { get { return destElement; } set { destElement = value; } }
            public ElementInfo DestElementInfo { get { return destElementInfo; } set { destElementInfo = value; } }
            public Strecke DestStr { get { return destStr; } set { destStr = value; } }
        }

        /// <summary>
        /// kleinster Wert&lt;<seealso cref="MinAutomatikRegister"/> der in den Streckenelementen verwendet wird
        /// </summary>
        [XmlIgnore]
        [EditorBrowsable(EditorBrowsableState.Advanced)]
        public int MinUsedManualRegister { get { return minUsedManualRegister; } set { minUsedManualRegister = value; } }
        /// <summary>
        /// größter Wert&lt;<seealso cref="MinAutomatikRegister"/> der in den Streckenelementen verwendet wird
        /// </summary>
        [XmlIgnore]
        [EditorBrowsable(EditorBrowsableState.Advanced)]
        public int MaxUsedManualRegister { get { return maxUsedManualRegister; } set { maxUsedManualRegister = value; } }

        /// <summary>
        /// kleinster Wert&gt;=<seealso cref="MinAutomatikRegister"/> der in den Streckenelementen verwendet wird
        /// </summary>
        [XmlIgnore]
        [EditorBrowsable(EditorBrowsableState.Advanced)]
        public int MinUsedAutoRegister { get { return minUsedAutoRegister; } set { minUsedAutoRegister = value; } }
        /// <summary>
        /// größter Wert&gt;=<seealso cref="MinAutomatikRegister"/> der in den Streckenelementen verwendet wird
        /// </summary>
        [XmlIgnore]
        [EditorBrowsable(EditorBrowsableState.Advanced)]
        public int MaxUsedAutoRegister { get { return maxUsedAutoRegister; } set { maxUsedAutoRegister = value; } }

        /// <summary>
        /// Verlinkung zu Landschaftsdatei (Element &lt;Datei&gt;)
        /// </summary>
        [XmlElement("Datei")]
        public Datei LandschaftsDatei
        {
            get { return landschaftsdatei; }
            set { landschaftsdatei = value; }
        }

        /// <summary>
        /// Alle unbenannten Standorte (Element &lt;StreckenStandort&gt;)
        /// </summary>
        [XmlElement("StreckenStandort")]
        public Standort[] Standorte
        {
            get { return standorte; }
            set { standorte = value; }
        }

        /// <summary>
        /// Alle unbenannten Referenzpunkte (Element &lt;ReferenzElemente&gt;)
        /// </summary>
        [XmlElement("ReferenzElemente")]
        public Referenz[] Referenzen
        {
            get { return referenzen; }
            set { referenzen = value; }
        }

        /// <summary>
        /// Alle Streckenelemente (Element &lt;StrElement&gt;)
        /// </summary>
        [XmlElement("StrElement")]
        public Element[] Streckenelemente
        {
            get { return streckenelemente; }
            set { streckenelemente = value; }
        }

        /// <summary>
        /// Alle Fahrstrassen (Element &lt;Fahrstrasse&gt;)
        /// </summary>
        [XmlElement("Fahrstrasse")]
        public Fahrstrasse[] Fahrstrassen
        {
            get { return fahrstrassen; }
            set { fahrstrassen = value; }
        }

        /// <summary>
        /// UTM-Koordinaten des Punktes (0, 0, 0) der Zusi-Karte (Element &lt;UTM&gt;)
        /// </summary>
        [XmlElement("UTM")]
        public UTM UTMPoint
        {
            get { return utminfo; }
            set { utminfo = value; }
        }

        /// <summary>
        /// Weist im Referenzpunkt-Puffer nach Einträgen mit der angegebenen ID. Erstellt den Referenzpunkt-Puffer, falls notwendig
        /// </summary>
        /// <param name="id">ID des Referenzpunktes</param>
        /// <returns>Eintrag oder <b>null</b>, falls der Referenzpunkt nicht existiert</returns>
        public Referenz Get_ReferenzById(int id)
        {
            // With a built buffer, the lookup is a dictionary access. Without one, the list is
            // scanned linearly and the first match wins, and no buffer is created here.
            if (referenzenById != null)
            {
                Referenz r = null;
                // TryGetValue leaves r as null when the ID is absent, which gives the documented
                // null result.
                referenzenById.TryGetValue(id, out r);
                return r;
            }
            else
            {
                foreach (Referenz r in Referenzen)
                {
                    if (r.ReferenzNr == id)
                        return r;
                }
                return null;
            }
        }

        /// <summary>
        /// Weist im Streckenpunkt-Puffer nach Einträgen mit der angegebenen ID. Erstellt den Streckenelement-Puffer, falls notwendig
        /// </summary>
        /// <param name="id">ID des Streckenelementes</param>
        /// <returns>Eintrag oder <b>null</b>, falls das Streckenelement nicht existiert</returns>
        public Element Get_ElementById(int id)
        {
            // This follows the same rule as Get_ReferenzById. The buffer is used if present,
            // otherwise the first element with that Nummer is returned, and the buffer is not
            // built.
            if (streckenelementeById != null)
            {
                Element e = null;
                streckenelementeById.TryGetValue(id, out e);
                return e;
            }
            else
            {
                foreach (Element e in Streckenelemente)
                {
                    if (e.Nummer == id)
                        return e;
                }
                return null;
            }
        }

        /// <summary>
        /// Lädt den Referenzpunkt- und den Streckenelement-Puffer, falls sie null sind.
        /// </summary>
        public void UpdateBufferIfInvalidated()
        {
            // Both buffers are rebuilt together even if only one of them is missing.
            if ((referenzenById == null) || (streckenelementeById == null))
                RefreshBuffer();
        }

        /// <summary>
        /// Schmeißt den Referenzpunkt- und den Streckenelement-Puffer weg.
        /// </summary>
        public void InvalidateBuffer()
        {
            // Only the two lookup buffers are dropped. RegisterById is independent of them and is
            // rebuilt only by RefreshRegisterById.
            referenzenById = null;
            streckenelementeById = null;
        }

        /// <summary>
        /// Erstellt den Referenzpunkt- und den Streckenelement-Puffer neu.
        /// </summary>
        public void RefreshBuffer()
        {
            // The reference buffer is built in a local variable and assigned only after all
            // references were added. A duplicate reference therefore leaves the old reference
            // buffer in place.
            Dictionary<int, Referenz> rbi = new Dictionary<int, Referenz>();
            foreach (Referenz r in Referenzen)
            {
                try
                {
                    // Dictionary.Add throws ArgumentException on a duplicate key. The exception is
                    // rethrown with the duplicated number and the original exception as its inner
                    // exception.
                    rbi.Add(r.ReferenzNr, r);
                }
                catch (ArgumentException e)
                {
                    throw new ArgumentException(string.Format("Referenz {0} ist doppelt", r.ReferenzNr), e);
                }
            }
            // The reference buffer is already replaced here. If the element loop below then throws
            // on a duplicate element number, the new reference buffer stays in place together with
            // the old element buffer.
            referenzenById = rbi;

            Dictionary<int, Element> ebi = new Dictionary<int, Element>();
            // A null Streckenelemente or Referenzen array makes the foreach throw a
            // NullReferenceException.
            foreach (Element e in Streckenelemente)
            {
                try
                {
                    ebi.Add(e.Nummer, e);
                }
                catch (ArgumentException ex)
                {
                    throw new ArgumentException(string.Format("Streckenelement {0} ist doppelt", e.Nummer), ex);
                }
            }
            streckenelementeById = ebi;
        }

        /// <seealso cref="XmlAnyAttributeAttribute"/>
        [XmlAnyAttribute]
        public XmlAttribute[] Attributes
        {
            get { return attributes; }
            set { attributes = value; }
        }

        /// <seealso cref="XmlAnyElementAttribute"/>
        [XmlAnyElement]
        public XmlElement[] Elements
        {
            get { return elements; }
            set { elements = value; }
        }

        /// <summary>
        /// Positions- und Winkelinformationen.
        /// </summary>
        public struct UTM
        {
            private int we;
            private int ns;
            private int zone;
            private string zone2;
            private XmlAttribute[] attributes;
            private XmlElement[] elements;

            /// <summary>
            /// Weltweit eindeutige (in der jeweiligen Zone) UTM-Koordinate (West-Ost). Ist Attribut &lt;UTM_WE&gt;
            /// </summary>
            [XmlAttribute("UTM_WE")]
            public int WE
            {
                get { return we; }
                set { we = value; }
            }
            /// <summary>
            /// Weltweit eindeutige (in der jeweiligen Zone) UTM-Koordinate (Nord-Süd). Ist Attribut &lt;UTM_NS&gt;
            /// </summary>
            [XmlAttribute("UTM_NS")]
            public int NS
            {
                get { return ns; }
                set { ns = value; }
            }
            /// <summary>
            /// Weltweit eindeutige UTM-Zonen-Nummer. Ist Attribut &lt;UTM_Zone&gt;
            /// </summary>
            [XmlAttribute("UTM_Zone")]
            public int Zone
            {
                get { return zone; }
                set { zone = value; }
            }
            /// <summary>
            /// Weltweit eindeutiger UTM-Zonen-Buchstabe (für die genaue Eingrenzung der Nord-Süd-Position). Ist Attribut &lt;UTM_Zone2&gt;
            /// </summary>
            [XmlAttribute("UTM_Zone2")]
            public string Zone2
            {
                get { return zone2; }
                set { zone2 = value; }
            }

            /// <seealso cref="XmlAnyAttributeAttribute"/>
            [XmlAnyAttribute]
            public XmlAttribute[] Attributes
            {
                get { return attributes; }
                set { attributes = value; }
            }

            /// <seealso cref="XmlAnyElementAttribute"/>
            [XmlAnyElement]
            public XmlElement[] Elements
            {
                get { return elements; }
                set { elements = value; }
            }

            /// <summary>
            /// Konvertiert diese Position von UTM-Einheiten nach Zusi-Einheiten
            /// </summary>
            /// <returns>Position in Zusi-Einheiten</returns>
            public Location ToLocation()
            {
                // UTM values are stored in whole kilometres and Zusi units in metres, hence the
                // factor 1000. For example, WE = 400 gives X = 400000. Z is always 0 because the
                // UTM point carries no height.
                return new Location() { X = this.WE * 1000, Y = this.NS * 1000, Z = 0 };
            }

            public static Strecke.UTM FromLocationGrob(Location l, int Zone, string Zone2)
            {
                // Division followed by the int cast truncates toward zero, so the metre remainder
                // is lost. For example, X = 400999.9 gives WE = 400, and X = -1500 gives -1, not
                // -2. ToLocation therefore does not restore the input.
                return new Strecke.UTM() { WE = (int)(l.X / 1000d), NS = (int)(l.Y / 1000d), Zone = Zone, Zone2 = Zone2 };
            }
        }

        /// <summary>
        /// Ein Schaltereignis zu einem bestimmten Element. Ist Element &lt;Ereignis&gt;
        /// </summary>
        public class Event
        {
            private float wert;
            private string beschreibung;
            private int empfaenger;
            private XmlAttribute[] attributes;
            private XmlElement[] elements;

            /// <summary>
            /// Schaltwert des Ereignisses. Ist Attribut &lt;Wert&gt;
            /// </summary>
            [XmlAttribute("Wert")]
            public float Wert
            {
                get { return wert; }
                set { wert = value; }
            }
            /// <summary>
            /// Beschreibung des Ereignisses. Ist Attribut &lt;Beschr&gt;
            /// </summary>
            [XmlAttribute("Beschr")]
            public string Beschr
            {
                get { return beschreibung; }
                set { beschreibung = value; }
            }
            /// <summary>
            /// Empfänger des Ereignisses. Ist Attribut &lt;Er&gt;
            /// </summary>
            [XmlAttribute("Er")]
            public int Er
            {
                get { return empfaenger; }
                set { empfaenger = value; }
            }

            /// <seealso cref="XmlAnyAttributeAttribute"/>
            [XmlAnyAttribute]
            public XmlAttribute[] Attributes
            {
                get { return attributes; }
                set { attributes = value; }
            }

            /// <seealso cref="XmlAnyElementAttribute"/>
            [XmlAnyElement]
            public XmlElement[] Elements
            {
                get { return elements; }
                set { elements = value; }
            }
        }

        /// <summary>
        /// Entspricht einem unbenannten Streckenstandort (Element &lt;StreckenStandort&gt;)
        /// </summary>
        public class Standort
        {
            private string name;
            private Location location;
            private Location lookAt;
            private Location up;
            private XmlAttribute[] attributes;
            private XmlElement[] elements;

            /// <summary>
            /// Name des Standortes. Ist Attribut &lt;StrInfo&gt;
            /// </summary>
            [XmlAttribute("StrInfo")]
            public string Name
            {
                get { return name; }
                set { name = value; }
            }
            /// <summary>
            /// Position des Streckenstandortes. Ist Element &lt;p&gt;
            /// </summary>
            [XmlElement("p")]
            public Location Location
            {
                get { return location; }
                set { location = value; }
            }
            /// <summary>
            /// Blickrichtung des Standortes. Ist Element &lt;lookat&gt;
            /// </summary>
            [XmlElement("lookat")]
            public Location LookAt
            {
                get { return lookAt; }
                set { lookAt = value; }
            }
            /// <summary>
            /// Hoch-Richtung des Standortes. Ist Element &lt;up&gt;
            /// </summary>
            [XmlElement("up")]
            public Location Up
            {
                get { return up; }
                set { up = value; }
            }

            /// <seealso cref="XmlAnyAttributeAttribute"/>
            [XmlAnyAttribute]
            public XmlAttribute[] Attributes
            {
                get { return attributes; }
                set { attributes = value; }
            }

            /// <seealso cref="XmlAnyElementAttribute"/>
            [XmlAnyElement]
            public XmlElement[] Elements
            {
                get { return elements; }
                set { elements = value; }
            }
        }

        /// <summary>
        /// Entspricht einem unbenannten Streckenreferenzpunkt (Element &lt;ReferenzElemente&gt;)
        /// </summary>
        public class Referenz
        {
            private string info;
            private int typ;
            private bool norm;
            private int referenz;
            private int refnr;
            private ElementInfo destination;
            private XmlAttribute[] attributes;
            private XmlElement[] elements;

            /// <summary>
            /// Kommentar(!) des Referenzpunktes. Ist Attribut &lt;Info&gt;
            /// </summary>
            [XmlAttribute("Info")]
            public string Info
            {
                get { return info; }
                set { info = value; }
            }
            /// <summary>
            /// Typ des Referenzpunktes. Ist Attribut &lt;RefTyp&gt;
            /// </summary>
            [XmlAttribute("RefTyp")]
            public int Typ
            {
                get { return typ; }
                set { typ = value; }
            }
            /// <summary>
            /// Normrichtung des Streckenelements. Ist Attribut &lt;StrNorm&gt;
            /// </summary>
            [XmlAttribute("StrNorm")]
            public bool StreckenelementNormrichtung
            {
                get { return norm; }
                set { norm = value; }
            }
            /// <summary>
            /// ID des zugehörigen Streckenelementes. Ist Attribut &lt;StrElement&gt;
            /// </summary>
            [XmlAttribute("StrElement")]
            public int StreckenelementNr
            {
                get { return referenz; }
                set { referenz = value; }
            }
            /// <summary>
            /// ID dieses Referenzpunktes. Ist Attribut &lt;ReferenzNr&gt;
            /// </summary>
            [XmlAttribute("ReferenzNr")]
            public int ReferenzNr
            {
                get { return refnr; }
                set { refnr = value; }
            }

            /// <summary>
            /// das Informationselement (InfoNormRichtung oder InfoGegenRichtung), das der Referenzpunkt im Streckenelement trifft
            /// </summary>
            [XmlIgnore]
            public ElementInfo Destination
            {
                get { return destination; }
                set { destination = value; }
            }

            /// <summary>
            /// Sucht das zugehörige Streckenelement und weist <see cref="Destination"/> neu zu
            /// </summary>
            /// <param name="file">Strecke, die die Verlinkung haltet</param>
            public void Reload(Strecke file)
            {
                // If the element is not found, Destination keeps its previous value instead of
                // being cleared.
                Element e = file.Get_ElementById(StreckenelementNr);
                if (e != null)
                {
                    // StrNorm true selects the Norm direction info, stored as GreenDirectionInfo.
                    // False selects the opposite direction info, stored as BlueDirectionInfo.
                    if (StreckenelementNormrichtung)
                        Destination = e.GreenDirectionInfo;
                    else
                        Destination = e.BlueDirectionInfo;
                }
            }

            /// <summary>
            /// Fügt die Verlinkung, falls notwendig, hinzu
            /// </summary>
            /// <param name="file">Strecke, die die Verlinkung halten würde</param>
            public void Load(Strecke file)
            {
                // Load only fills an empty link. Reload always replaces it, for example after the
                // elements were changed.
                if (Destination == null)
                    Reload(file);
            }

            /// <seealso cref="XmlAnyAttributeAttribute"/>
            [XmlAnyAttribute]
            public XmlAttribute[] Attributes
            {
                get { return attributes; }
                set { attributes = value; }
            }

            /// <seealso cref="XmlAnyElementAttribute"/>
            [XmlAnyElement]
            public XmlElement[] Elements
            {
                get { return elements; }
                set { elements = value; }
            }

            /// <summary>
            /// Entspricht einem Streckenreferenzpunkt in einer Fahrstrasse o.ä. (Element &lt;FahrstrStart&gt;, &lt;FahrstrZiel&gt;,
            /// &lt;FahrstrRegister&gt;, &lt;FahrstrAufloesung&gt;, &lt;FahrstrTeilaufloesung&gt;, &lt;FahrstrSigHaltfall&gt; oder &lt;FahrstrWeiche&gt;)
            /// </summary>
            public class Eintrag
            {
                private int referenzNr;
                private Datei file;
                private Referenz destination;
                private XmlAttribute[] attributes;
                private XmlElement[] elements;

                /// <summary>
                /// ID dieses Referenzpunktes. Ist Attribut &lt;Ref&gt;
                /// </summary>
                [XmlAttribute("Ref")]
                public int ReferenzNr
                {
                    get { return referenzNr; }
                    set { referenzNr = value; }
                }

                /// <summary>
                /// Verlinkung zu einer externen Datei. Ist Element &lt;Datei&gt;
                /// </summary>
                [XmlElement("Datei")]
                public Datei Datei
                {
                    get { return file; }
                    set { file = value; }
                }

                /// <summary>
                /// Der zugehörige Referenzpunkt
                /// </summary>
                [XmlIgnore]
                public Referenz Destination
                {
                    get { return destination; }
                    set { destination = value; }
                }

                /// <summary>
                /// Weist die Zugehörigkeit des Eintrags zum Referenzpunkt nach. Muss ggf über die <see cref="Datei"/> eine neue Strecke laden
                /// </summary>
                /// <param name="file">die Strecke, die die Referenz haltet</param>
                /// <remarks><see cref="Datei.Dateiname"/> wird falls notwendig genutzt, um über <see cref="Datei.Content"/> die Strecken der verlinkten Datei zu durchsuchen</remarks>
                public void Reload(Strecke file)
                {
                    // Without a linked file, or with an empty file name, the reference number is
                    // resolved in the Strecke passed in.
                    if ((Datei == null) || string.IsNullOrEmpty(Datei.Dateiname))
                        Destination = file.Get_ReferenzById(ReferenzNr);
                    else
                    {
                        // The Strecken of the linked file are searched in order and the first one
                        // containing the number wins. If none matches, Destination ends up null,
                        // because every miss overwrites it.
                        foreach (Strecke s in Datei.Content.Strecken)
                        {
                            Destination = s.Get_ReferenzById(ReferenzNr);
                            if (Destination != null)
                                return;
                        }
                    }
                }

                /// <summary>
                /// Weist die Zugehörigkeit des Eintrags zum Referenzpunkt nach. Fügt die Verlinkung falls notwendig und möglich hinzu.
                /// </summary>
                /// <param name="file">die Strecke, die die Referenz haltet</param>
                /// <seealso cref="Reload(Strecke)"/>
                public void Load(Strecke file)
                {
                    // This only resolves when Destination is still null, so an existing link is
                    // kept. Call Reload to force a new lookup.
                    if (Destination == null)
                        Reload(file);
                }

                /// <seealso cref="XmlAnyAttributeAttribute"/>
                [XmlAnyAttribute]
                public XmlAttribute[] Attributes
                {
                    get { return attributes; }
                    set { attributes = value; }
                }

                /// <seealso cref="XmlAnyElementAttribute"/>
                [XmlAnyElement]
                public XmlElement[] Elements
                {
                    get { return elements; }
                    set { elements = value; }
                }
            }
        }

        /// <summary>
        /// Entspricht einer Fahrstrasse (Element &lt;Fahrstrasse&gt;)
        /// </summary>
        public class Fahrstrasse
        {
            private string name;
            private string strName;
            private int rglGgl;
            private string typ;
            private float zufallswert;
            private float laenge;
            private Referenz.Eintrag[] starts;
            private Referenz.Eintrag[] ziels;
            private Referenz.Eintrag[] registers;
            private Referenz.Eintrag[] aufloesungenGes;
            private Referenz.Eintrag[] aufloesungenTeil;
            private Referenz.Eintrag[] haltfaelle;
            private Referenz.Eintrag[] weichen;
            private HauptsignalEintrag[] signale;
            private VorsignalEintrag[] vorsignale;
            private XmlAttribute[] attributes;
            private XmlElement[] elements;

            /// <summary>
            /// Name der Fahrstrasse. Ist Attribut &lt;FahrstrName&gt;
            /// </summary>
            [XmlAttribute("FahrstrName")]
            public string FahrstrName
            {
                get { return name; }
                set { name = value; }
            }
            /// <summary>
            /// Strasseneigentümer. Ist Attribut &lt;FahrstrStrecke&gt;
            /// </summary>
            [XmlAttribute("FahrstrStrecke")]
            public string FahrstrStrecke
            {
                get { return strName; }
                set { strName = value; }
            }
            /// <summary>
            /// Rechts- oder Linksverkehr (-1: Rechts, 1: Links). Ist Attribut &lt;RglGgl&gt;
            /// </summary>
            [XmlAttribute("RglGgl")]
            public int RglGgl
            {
                get { return rglGgl; }
                set { rglGgl = value; }
            }
            /// <summary>
            /// Typ der Fahrstrasse. Ist Attribut &lt;FahrstrTyp&gt;
            /// </summary>
            [XmlAttribute("FahrstrTyp")]
            public string FahrstrTyp
            {
                get { return typ; }
                set { typ = value; }
            }
            /// <summary>
            /// Zufallswert. <see cref="Event.Wert"/> wird hiermit verglichen. Ist Attribut &lt;ZufallsWert&gt;
            /// </summary>
            [XmlAttribute("ZufallsWert")]
            public float ZufallsWert
            {
                get { return zufallswert; }
                set { zufallswert = value; }
            }
            /// <summary>
            /// Ungenaue Länge der Fahrstrasse (Angabe des Editors). Ist Attribut &lt;Laenge&gt;
            /// </summary>
            [XmlAttribute("Laenge")]
            public float Laenge
            {
                get { return laenge; }
                set { laenge = value; }
            }
            /// <summary>
            /// Startpunkte der Fahrstrasse. Ist Element &lt;FahrstrStart&gt;
            /// </summary>
            [XmlElement("FahrstrStart")]
            public Referenz.Eintrag[] Startpunkte
            {
                get { return starts; }
                set { starts = value; }
            }
            /// <summary>
            /// Zielpunkte der Fahrstrasse. Ist Element &lt;FahrstrZiel&gt;
            /// </summary>
            [XmlElement("FahrstrZiel")]
            public Referenz.Eintrag[] Zielpunkte
            {
                get { return ziels; }
                set { ziels = value; }
            }
            /// <summary>
            /// Benötigte Fahrstrassenregister. Ist Element &lt;FahrstrRegister&gt;
            /// </summary>
            [XmlElement("FahrstrRegister")]
            public Referenz.Eintrag[] Register
            {
                get { return registers; }
                set { registers = value; }
            }
            /// <summary>
            /// Befehlsstellen für Gesamtaflösung (Blockentsperrung oder Fahrstrassenauflösung). Ist Element &lt;FahrstrAufloesung&gt;
            /// </summary>
            [XmlElement("FahrstrAufloesung")]
            public Referenz.Eintrag[] AufloesungenGes
            {
                get { return aufloesungenGes; }
                set { aufloesungenGes = value; }
            }
            /// <summary>
            /// Befehlsstellen für Teilauflösung der Fahrstrasse. Ist Element &lt;FahrstrTeilaufloesung&gt;
            /// </summary>
            [XmlElement("FahrstrTeilaufloesung")]
            public Referenz.Eintrag[] AufloesungenTeil
            {
                get { return aufloesungenTeil; }
                set { aufloesungenTeil = value; }
            }
            /// <summary>
            /// Gefahrener Zug muss das Signal einstellen (WICHTIG!). Ist Element &lt;FahrstrSigHaltfall&gt;
            /// </summary>
            [XmlElement("FahrstrSigHaltfall")]
            public Referenz.Eintrag[] Haltfall
            {
                get { return haltfaelle; }
                set { haltfaelle = value; }
            }
            /// <summary>
            /// Einzustellende Stellungen der Weichen für Normalfahrt. Ist Element &lt;FahrstrWeiche&gt;
            /// </summary>
            [XmlElement("FahrstrWeiche")]
            public Referenz.Eintrag[] Weichen
            {
                get { return weichen; }
                set { weichen = value; }
            }
            /// <summary>
            /// Einzustellende Signalbegriffe. Ist Element &lt;FahrstrSignal&gt;
            /// </summary>
            [XmlElement("FahrstrSignal")]
            public HauptsignalEintrag[] Signale
            {
                get { return signale; }
                set { signale = value; }
            }
            /// <summary>
            /// Einzustellende Vorsignalbegriffe. Ist Element &lt;FahrstrVSignal&gt;
            /// </summary>
            [XmlElement("FahrstrVSignal")]
            public VorsignalEintrag[] Vorsignale
            {
                get { return vorsignale; }
                set { vorsignale = value; }
            }

            /// <seealso cref="XmlAnyAttributeAttribute"/>
            [XmlAnyAttribute]
            public XmlAttribute[] Attributes
            {
                get { return attributes; }
                set { attributes = value; }
            }

            /// <seealso cref="XmlAnyElementAttribute"/>
            [XmlAnyElement]
            public XmlElement[] Elements
            {
                get { return elements; }
                set { elements = value; }
            }

            /// <summary>
            /// Entspricht einem einzustellenden Hauptsignalbegriff in einer Fahrstrasse (Element &lt;FahrstrSignal&gt;)
            /// </summary>
            public class HauptsignalEintrag : Referenz.Eintrag
            {
                private int zeile;
                private bool ersatz;

                /// <summary>
                /// Signalzeile, die auf dem Mast angebracht sein soll. Ist Attribut &lt;FahrstrSignalZeile&gt;
                /// </summary>
                [XmlAttribute("FahrstrSignalZeile")]
                public int ValidZeile
                {
                    get { return zeile; }
                    set { zeile = value; }
                }
                /// <summary>
                /// Signalbild eines Ersatzsignals. Ist Attribut &lt;FahrstrSignalErsatzsignal&gt;
                /// </summary>
                [XmlAttribute("FahrstrSignalErsatzsignal")]
                public bool IsErsatzsignal
                {
                    get { return ersatz; }
                    set { ersatz = value; }
                }
            }

            /// <summary>
            /// Entspricht einem einzustellenden Vorsignalbegriff in einer Fahrstrasse (Element &lt;FahrstrVSignal&gt;)
            /// </summary>
            public class VorsignalEintrag : Referenz.Eintrag
            {
                private int spalte;

                /// <summary>
                /// Signalspalte, die auf dem Mast angebracht sein soll. Ist Attribut &lt;FahrstrSignalSpalte&gt;
                /// </summary>
                [XmlAttribute("FahrstrSignalSpalte")]
                public int ValidSpalte
                {
                    get { return spalte; }
                    set { spalte = value; }
                }
            }
        }

        /// <summary>
        /// Entspricht einem (Haupt-, Vor- o. Kombi-)Signal (Element &lt;Signal&gt;)
        /// </summary>
        public class Signal
        {
            private float zwangshelligkeit;
            private int boundingR;
            private int signaltyp;
            private int signalflags;
            private float zufallswert;
            private string name;
            private string stellwerk;
            private string bst;
            private XmlAttribute[] attributes;
            private XmlElement[] elements;
            private Frame[] dateilinks;
            private Matrix[] matrixzellen;
            private Ersatzsignal[] ersatzsignale;

            /// <summary>
            /// Zählt die von allen <see cref="Dateilinks"/> benötigten Animationen. Jeder Dateilink zählt mindestens als 1 Animation.
            /// </summary>
            /// <returns>Anzahl an Animationen</returns>
            public int CountAnimationen()
            {
                return CountAnimationenBefore(null);
            }

            /// <summary>
            /// Zählt die benötigten Animationen der <see cref="Dateilinks"/> vor dem angegebenen Dateilink.
            /// </summary>
            /// <param name="SearchUntil">der Dateilink, bei dem das Zählen abgebrochen werden soll. Wird nicht mitgezählt. <b>null</b> zum Zählen aller Animationen</param>
            /// <returns>Anzahl an Animationen im angegebenen Bereich</returns>
            /// <exception cref="System.ArgumentOutOfRangeException"><paramref name="SearchUntil"/> wird nicht gefunden</exception>
            public int CountAnimationenBefore(Frame SearchUntil)
            {
                // Each Dateilink counts as at least one animation, even when AnimationenCount is
                // 0. For example, links with counts 0, 3 and 2 give 1 + 3 + 2 = 6 in total, and
                // counting up to the third link gives 1 + 3 = 4.
                int count = 0;
                foreach (Frame d in Dateilinks)
                {
                    // Casting both sides to object forces a reference comparison, so only the very
                    // same Frame instance stops the count, never an equal-looking copy.
                    if ((object)d == (object)SearchUntil)
                        return count;
                    // AnimationenCount must have a value for every link counted here, because
                    // .Value throws on an empty Nullable. SetAnimationen or RefreshAnimationen has
                    // to run on each Frame first.
                    count += Math.Max(d.AnimationenCount.Value, 1);
                }
                // Reaching the end is only valid when counting everything. A non-null SearchUntil
                // that is not among the Dateilinks throws.
                if (SearchUntil == null)
                    return count;
                else
                    throw new ArgumentOutOfRangeException("SearchUntil");
            }

            /// <summary>
            /// Lineare Zwangshelligkeit des Signals. Ist Attribut &lt;Zwangshelligkeit&gt;
            /// </summary>
            [XmlAttribute("Zwangshelligkeit")]
            public float Zwangshelligkeit
            {
                get { return zwangshelligkeit; }
                set { zwangshelligkeit = value; }
            }

            /// <summary>
            /// Bounding-Radius des Signals. Ist Attribut &lt;BoundingR&gt;
            /// </summary>
            [XmlAttribute("BoundingR")]
            public int BoundingR
            {
                get { return boundingR; }
                set { boundingR = value; }
            }

            /// <summary>
            /// Signaltyp des Signals. Ist Attribut &lt;SignalTyp&gt;. 0: Hauptsignal, 1: Vorsignal, 2: Kombisignal
            /// </summary>
            [XmlAttribute("SignalTyp")]
            public int SignalTyp
            {
                get { return signaltyp; }
                set { signaltyp = value; }
            }

            /// <summary>
            /// Signalflags des Signals. Ist Attribut &lt;SignalFlags&gt;
            /// </summary>
            [XmlAttribute("SignalFlags")]
            public int SignalFlags
            {
                get { return signalflags; }
                set { signalflags = value; }
            }

            /// <summary>
            /// Zufallswert. <see cref="Event.Wert"/> wird hiermit verglichen. Ist Attribut &lt;ZufallsWert&gt;
            /// </summary>
            [XmlAttribute("ZufallsWert")]
            public float ZufallsWert
            {
                get { return zufallswert; }
                set { zufallswert = value; }
            }

            /// <summary>
            /// Signalname. Ist Attribut &lt;Signalname&gt;
            /// </summary>
            [XmlAttribute("Signalname")]
            public string Signalname
            {
                get { return name; }
                set { name = value; }
            }

            /// <summary>
            /// Entspehendes Stellwerk der Befehlsstelle des Signals. Ist Attribut &lt;Stellwerk&gt;
            /// </summary>
            [XmlAttribute("Stellwerk")]
            public string Stellwerk
            {
                get { return stellwerk; }
                set { stellwerk = value; }
            }

            /// <summary>
            /// Name der Betriebsstelle. Ist Attribut &lt;NameBetriebsstelle&gt;
            /// </summary>
            [XmlAttribute("NameBetriebsstelle")]
            public string NameBetriebsstelle
            {
                get { return bst; }
                set { bst = value; }
            }

            /// <seealso cref="XmlAnyAttributeAttribute"/>
            [XmlAnyAttribute]
            public XmlAttribute[] Attributes
            {
                get { return attributes; }
                set { attributes = value; }
            }

            /// <seealso cref="XmlAnyElementAttribute"/>
            [XmlAnyElement]
            public XmlElement[] Elements
            {
                get { return elements; }
                set { elements = value; }
            }

            /// <summary>
            /// Dateilinks zu 3d-Modellen des Signals. Sind Elemente &lt;SignalFrame&gt;
            /// </summary>
            [XmlElement("SignalFrame")]
            public Frame[] Dateilinks
            {
                get { return dateilinks; }
                set { dateilinks = value; }
            }

            /// <summary>
            /// Signalzeilen des Signals. Sind Elemente &lt;MatrixEintrag&gt;
            /// </summary>
            [XmlElement("MatrixEintrag")]
            public Matrix[] Matrixzellen
            {
                get { return matrixzellen; }
                set { matrixzellen = value; }
            }

            /// <summary>
            /// Kombierte Signalbildnummern als Ersatzfallnummer. Sind Elemente &lt;Ersatzsignal&gt;
            /// </summary>
            [XmlElement("Ersatzsignal")]
            public Ersatzsignal[] Ersatzsignale
            {
                get { return ersatzsignale; }
                set { ersatzsignale = value; }
            }

            /// <summary>
            /// Entspricht einem Dateilink eines Signals (Element &lt;SignalFrame&gt;)
            /// </summary>
            public class Frame
            {
                #region WeichenSignale
                private bool weich_pos1;
                private bool weich_pos0;
                private string weich_beschr;
                private int weich_nr;
                private int weich_index;

                /// <summary>
                /// Frame wird sichtbar (angezeigt), wenn die Weichenstellung gekippt ist, also ==1. Ist Attribut &lt;WeichenbaugruppePos1&gt;
                /// </summary>
                [XmlAttribute("WeichenbaugruppePos1")]
                public bool WeichenbaugruppePos1
                {
                    get { return weich_pos1; }
                    set { weich_pos1 = value; }
                }

                /// <summary>
                /// Frame wird sichtbar (angezeigt), wenn die Weichenstellung NICHT gekippt ist, also ==0. Ist Attribut &lt;WeichenbaugruppePos0&gt;
                /// </summary>
                [XmlAttribute("WeichenbaugruppePos0")]
                public bool WeichenbaugruppePos0
                {
                    get { return weich_pos0; }
                    set { weich_pos0 = value; }
                }

                /// <summary>
                /// Kommentar des Frames. Ist Attribut &lt;WeichenbaugruppeBeschreibung&gt;
                /// </summary>
                [XmlAttribute("WeichenbaugruppeBeschreibung")]
                public string WeichenbaugruppeBeschreibung
                {
                    get { return weich_beschr; }
                    set { weich_beschr = value; }
                }

                /// <summary>
                /// Nummer der Weiche, die dieses Signal-Frame steuert. Ist Attribut &lt;WeichenbaugruppeNr&gt;
                /// </summary>
                [XmlAttribute("WeichenbaugruppeNr")]
                public int WeichenbaugruppeNummer
                {
                    get { return weich_nr; }
                    set { weich_nr = value; }
                }

                /// <summary>
                /// Index im Aufbau des Signal-Subobjektes. Ist Attribut &lt;WeichenbaugruppeIndex&gt;
                /// </summary>
                [XmlAttribute("WeichenbaugruppeIndex")]
                public int WeichenbaugruppeIndex
                {
                    get { return weich_index; }
                    set { weich_index = value; }
                }
                #endregion WeichenSignale

                /// <summary>
                /// The nullable type distinguishes "not yet counted" from a real count of 0, and
                /// SetAnimationen relies on that difference.
                /// </summary>
                private Nullable<int> animationen;

                /// <summary>
                /// Anzahl an Animationen, die benötigt werden. Ist Attribut &lt;Animationen&gt;
                /// </summary>
                /// <seealso cref="AnimationenCount"/>
                [XmlAttribute("Animationen")]
                public string AnimationenCountInternal
                {
                    // XmlSerializer cannot write a Nullable<int> as an attribute, so this string
                    // property carries the value. A missing count is written as an empty attribute
                    // value.
                    get
                    {
                        return AnimationenCount.HasValue ? AnimationenCount.Value.ToString() : "";
                    }
                    set
                    {
                        // An empty or absent attribute maps back to "no value". Any non-numeric
                        // text makes int.Parse throw a FormatException during deserialisation.
                        if (string.IsNullOrEmpty(value))
                            AnimationenCount = null;
                        else
                            AnimationenCount = int.Parse(value);
                    }
                }

                /// <summary>
                /// Anzahl an Animationen, die benötigt werden. Ist somit auch Attribut &lt;Animationen&gt;
                /// </summary>
                /// <seealso cref="AnimationenCountInternal"/>
                [XmlIgnore]
                public Nullable<int> AnimationenCount
                {
                    get { return animationen; }
                    set { animationen = value; }
                }

                /// <summary>
                /// Berechnet die Animationsstellen-Beschreibung für alle Animationen, die im File verwendet werden.
                /// </summary>
                /// <returns>Ein Array mit Animationsstellen-Beschreibungen</returns>
                public string[] CalculateAnimationen()
                {
                    // A Frame without a linked file still yields one empty description, so
                    // RefreshAnimationen stores a count of 1 for it.
                    if (string.IsNullOrEmpty(this.Datei.Dateiname))
                        return new string[] { "" };

                    List<string> descs = new List<string>();

                    Landschaft l = this.Datei.Content.Landschaften[0];

                    // Animation descriptions from all Landschaften of the linked file are
                    // concatenated in file order. Landschaften without animations contribute
                    // nothing.
                    foreach (Landschaft ll in this.Datei.Content.Landschaften)
                    {
                        if (ll.Animationen == null)
                            continue;
                        foreach (Landschaft.Animation a in ll.Animationen)
                            descs.Add(a.AniBeschreibung);
                    }

                    return descs.ToArray();
                }

                /// <summary>
                /// Berechnet die Animationen, falls dies nicht schon durch <see cref="AnimationenCount"/> geschehen ist.
                /// </summary>
                public void SetAnimationen()
                {
                    // An existing count, including one read from the file, is kept. Use
                    // RefreshAnimationen to force a recalculation.
                    if (!AnimationenCount.HasValue)
                        RefreshAnimationen();
                }

                /// <summary>
                /// (Neu-) Berechnet die Animationen. Überschreibt evtl vorhandene vorherige Berechnungen.
                /// </summary>
                public void RefreshAnimationen()
                {
                    // The stored count equals the number of descriptions. For example, two
                    // Landschaften with 2 and 3 animations give 5.
                    AnimationenCount = CalculateAnimationen().Length;
                }

                private Location location;
                private Location angle;
                private Datei file;
                private Event[] ereignisse;
                private XmlAttribute[] attributes;
                private XmlElement[] elements;

                /// <summary>
                /// Verlinkung zu 3d-Modell. Ist Element &lt;Datei&gt;
                /// </summary>
                [XmlElement("Datei")]
                public Datei Datei
                {
                    get { return file; }
                    set { file = value; }
                }

                /// <summary>
                /// Schaltereignisse des Frames. Sind Elemente &lt;Ereignis&gt;
                /// </summary>
                [XmlElement("Ereignis")]
                public Event[] Ereignisse
                {
                    get { return ereignisse; }
                    set { ereignisse = value; }
                }

                /// <summary>
                /// Relative Position des Frames. Ist Element &lt;p&gt;
                /// </summary>
                [XmlElement("p")]
                public Location Location
                {
                    get { return location; }
                    set { location = value; }
                }

                /// <summary>
                /// Relativer Winkel des Frames. Ist Element &lt;phi&gt;
                /// </summary>
                [XmlElement("phi")]
                public Location Angle
                {
                    get { return angle; }
                    set { angle = value; }
                }

                /// <seealso cref="XmlAnyAttributeAttribute"/>
                [XmlAnyAttribute]
                public XmlAttribute[] Attributes
                {
                    get { return attributes; }
                    set { attributes = value; }
                }

                /// <seealso cref="XmlAnyElementAttribute"/>
                [XmlAnyElement]
                public XmlElement[] Elements
                {
                    get { return elements; }
                    set { elements = value; }
                }
            }

            /// <summary>
            /// Entspricht einem Element des darzustellenden <see cref="Signal"/>bildes (Element &lt;MatrixEintrag&gt;)
            /// </summary>
            public class Matrix
            {
                private int signalID;
                private float matrixGeschw;
                /// <summary>
                /// A null Signalbild is allowed and serialises as 0. The array may hold at most 64
                /// entries.
                /// </summary>
                private bool[] signalbild;
                private Event[] ereignisse;
                private XmlAttribute[] attributes;
                private XmlElement[] elements;

                /// <summary>
                /// Identifikationsnummer des <see cref="Signal"/>bildelementes. Ist Attribut &lt;SignalID&gt;
                /// </summary>
                [XmlAttribute("SignalID")]
                public int SignalID
                {
                    get { return signalID; }
                    set { signalID = value; }
                }

                /// <summary>
                /// Wahrnehmungszeit für die ergänzte Bedeutung im <see cref="Signal"/>bild. Ist Attribut &lt;MatrixGeschw&gt;
                /// </summary>
                [XmlAttribute("MatrixGeschw")]
                public float MatrixGeschw
                {
                    get { return matrixGeschw; }
                    set { matrixGeschw = value; }
                }

                /// <summary>
                /// Layout des in diesem <see cref="Signal"/>bildelement anzuzeigenden <see cref="Signal"/>bildes
                /// </summary>
                /// <remarks>Ist <see cref="Signalbild"/> <b>null</b>, wird 0 geschrieben; mehr als 64 Einträge führen zu einer Ausnahme</remarks>
                [XmlAttribute("Signalbild")]
                public long SignalbildInternal
                {
                    // This converts the bool array to a 64-bit value, where array index i becomes
                    // bit i, counted from the least significant bit on a little-endian machine.
                    // For example, { true, false, true } becomes 5.
                    get
                    {
                        // A null Signalbild is written as 0, which reads back as an empty array.
                        if (Signalbild == null) return 0;

                        List<bool> now = new List<bool>(Signalbild);
                        // More than 64 entries cannot fit into a long, so they throw instead of
                        // being truncated.
                        if (now.Count > 64) throw new ArgumentOutOfRangeException("Signalbild");
                        // The array is padded with false up to 64 entries so that the BitArray
                        // yields exactly 8 bytes, which BitConverter.ToInt64 needs.
                        while (now.Count < 64)
                        {
                            now.Add(false);
                        }

                        System.Collections.BitArray ba = new System.Collections.BitArray(now.ToArray());
                        // 64 bits / 8 = 8 bytes.
                        byte[] data = new byte[ba.Count / 8];
                        ba.CopyTo(data, 0);

                        return BitConverter.ToInt64(data, 0);
                    }
                    set
                    {
                        // GetBytes returns 8 bytes, so the BitArray always holds 64 bits and da
                        // always has 64 entries.
                        System.Collections.BitArray ba = new System.Collections.BitArray(BitConverter.GetBytes(value));
                        bool[] da = new bool[ba.Count];
                        ba.CopyTo(da, 0);

                        List<bool> now = new List<bool>(da);

                        // Trailing false entries are dropped, so a round trip can shorten the
                        // array. For example, { true, false } is written as 1 and read back as {
                        // true }. A value of 0 reads back as an empty array, not as null.
                        while ((now.Count > 0) && !now[now.Count - 1])
                        {
                            now.RemoveAt(now.Count - 1);
                        }

                        Signalbild = now.ToArray();

                    }
                }

                /// <summary>
                /// Layout des in diesem <see cref="Signal"/>bildelement anzuzeigenden <see cref="Signal"/>bildes. Ist Attributwert von &lt;Signalbild&gt;
                /// </summary>
                [XmlIgnore]
                public bool[] Signalbild
                {
                    get { return signalbild; }
                    set { signalbild = value; }
                }

                /// <summary>
                /// Schaltereignisse des <see cref="Signal"/>bildelementes. Sind Elemente &lt;Ereignis&gt;
                /// </summary>
                [XmlElement("Ereignis")]
                public Event[] Ereignisse
                {
                    get { return ereignisse; }
                    set { ereignisse = value; }
                }

                /// <seealso cref="XmlAnyAttributeAttribute"/>
                [XmlAnyAttribute]
                public XmlAttribute[] Attributes
                {
                    get { return attributes; }
                    set { attributes = value; }
                }

                /// <seealso cref="XmlAnyElementAttribute"/>
                [XmlAnyElement]
                public XmlElement[] Elements
                {
                    get { return elements; }
                    set { elements = value; }
                }
            }

            /// <summary>
            /// Entspricht einem Ersatzsignalen (Element &lt;Ersatzsignal&gt;)
            /// </summary>
            public class Ersatzsignal
            {
                private string ersatzsigBezeichnung;
                private Matrix[] matrixzellen;
                private XmlAttribute[] attributes;
                private XmlElement[] elements;

                /// <summary>
                /// SignalBild-Beschreibung des Ersatzsignals. Ist Attribut &lt;ErsatzsigBezeichnung&gt;
                /// </summary>
                [XmlAttribute("ErsatzsigBezeichnung")]
                public string ErsatzsigBezeichnung
                {
                    get { return ersatzsigBezeichnung; }
                    set { ersatzsigBezeichnung = value; }
                }

                /// <summary>
                /// Bildelemente des <see cref="Signal"/>bildes des Ersatzsignals. Sind Elemente &lt;MatrixEintrag&gt;
                /// </summary>
                [XmlElement("MatrixEintrag")]
                public Matrix[] Matrixzellen
                {
                    get { return matrixzellen; }
                    set { matrixzellen = value; }
                }

                /// <seealso cref="XmlAnyAttributeAttribute"/>
                [XmlAnyAttribute]
                public XmlAttribute[] Attributes
                {
                    get { return attributes; }
                    set { attributes = value; }
                }

                /// <seealso cref="XmlAnyElementAttribute"/>
                [XmlAnyElement]
                public XmlElement[] Elements
                {
                    get { return elements; }
                    set { elements = value; }
                }
            }
        }

        /// <summary>
        /// Entspricht einem informeller Information "auf der Strecke" (Element &lt;ZusatzInfo&gt;)
        /// </summary>
        public class ElementInfo
        {
            private Event[] ereignisse;
            private Signal[] signale;
            private bool ksHauptsignal;
            private int ksHauptsignalID;
            private int reg;
            private bool pos;
            private float kilometrierung;
            private float vmax;
            private XmlAttribute[] attributes;
            private XmlElement[] elements;

            /// <summary>
            /// Schaltereignisse dieser Information. Sind Elemente &lt;Ereignis&gt;
            /// </summary>
            [XmlElement("Ereignis")]
            public Event[] Ereignisse
            {
                get { return ereignisse; }
                set { ereignisse = value; }
            }

            /// <summary>
            /// Informelle Verlinkung mit Signalen. Sind Elemente &lt;Signal&gt;
            /// </summary>
            [XmlElement("Signal")]
            public Signal[] Signale
            {
                get { return signale; }
                set { signale = value; }
            }

            /// <summary>
            /// Information, ob die Weiche die Bewegung des angebundenen Signals übernimmt. Ist Attribut &lt;KoppelWeicheNorm&gt;
            /// </summary>
            [XmlAttribute("KoppelWeicheNorm")]
            public bool KoppelWeicheNorm
            {
                get { return ksHauptsignal; }
                set { ksHauptsignal = value; }
            }

            /// <summary>
            /// Nummer des Signals, von dem die Weichenstellung übernommen werden soll. Ist Attribut &lt;KoppelWeicheNr&gt;
            /// </summary>
            [XmlAttribute("KoppelWeicheNr")]
            public int KoppelWeicheNummer
            {
                get { return ksHauptsignalID; }
                set { ksHauptsignalID = value; }
            }

            /// <summary>
            /// Fahrstrassenregister im Streckenelement. Ist Attribut &lt;Reg&gt;
            /// </summary>
            [XmlAttribute("Reg")]
            public int Register
            {
                get { return reg; }
                set { reg = value; }
            }

            /// <summary>
            /// Positiver Kilometrierunsrichtung. Ist Attribut &lt;pos&gt;
            /// </summary>
            [XmlAttribute("pos")]
            public bool KilometrierungPositiv
            {
                get { return pos; }
                set { pos = value; }
            }

            /// <summary>
            /// Ist-Kilometer. Ist Attribut &lt;km&gt;
            /// </summary>
            [XmlAttribute("km")]
            public float Kilometrierung
            {
                get { return kilometrierung; }
                set { kilometrierung = value; }
            }

            /// <summary>
            /// Maximalgeschwindigkeit der Strecke. Ist Attribut &lt;vMax&gt;
            /// </summary>
            [XmlAttribute("vMax")]
            public float vMax
            {
                get { return vmax; }
                set { vmax = value; }
            }

            /// <seealso cref="XmlAnyAttributeAttribute"/>
            [XmlAnyAttribute]
            public XmlAttribute[] Attributes
            {
                get { return attributes; }
                set { attributes = value; }
            }

            /// <seealso cref="XmlAnyElementAttribute"/>
            [XmlAnyElement]
            public XmlElement[] Elements
            {
                get { return elements; }
                set { elements = value; }
            }
        }

        /// <summary>
        /// Entspricht einem (Nicht-) Informationselement im Streckennetz (Element &lt;StrElement&gt;)
        /// </summary>
        /// <remarks>Bezeichnung überspitzt dargestellt, da nicht alle Elemente nur informativ sind</remarks>
        public class Element
        {
            private int nummer;
            private int anschluss;
            /// <summary>
            /// The flags are stored as a long so that bits above 31 survive a round trip.
            /// </summary>
            private long fkt;
            private Location greenLocation;
            private Location blueLocation;
            private ElementInfo greenDirectionInfo;
            private ElementInfo blueDirectionInfo;
            private Nachfolger[] greenNachfolger;
            private Nachfolger[] blueNachfolger;
            private NachfolgerFremdmodul[] greenNachfolgerFremdmodul;
            private NachfolgerFremdmodul[] blueNachfolgerFremdmodul;
            private XmlAttribute[] attributes;
            private XmlElement[] elements;

            /// <summary>
            /// Eindeutige ID des Streckenelementes. Ist Attribut &lt;Nr&gt;
            /// </summary>
            [XmlAttribute("Nr")]
            public int Nummer
            {
                get { return nummer; }
                set { nummer = value; }
            }

            /// <summary>
            /// Anschluss im Hauptelement. Ist Attribut &lt;Anschluss&gt;
            /// </summary>
            [XmlAttribute("Anschluss")]
            public int Anschluss
            {
                get { return anschluss; }
                set { anschluss = value; }
            }

            /// <summary>
            /// Bit-Flags der Streckenfunktionen. Ist Attribut &lt;Fkt&gt;
            /// </summary>
            [XmlAttribute("Fkt")]
            public long Functions
            {
                get { return fkt; }
                set { fkt = value; }
            }

            /// <summary>
            /// Koordinate des Kilometrierungsanschlusses in Normrichtung. Ist Element &lt;g&gt;
            /// </summary>
            [XmlElement("g")]
            public Location GreenLocation
            {
                get { return greenLocation; }
                set { greenLocation = value; }
            }

            /// <summary>
            /// Koordinate des Kilometrierungsanschlusses entgegen der Normrichtung. Ist Element &lt;b&gt;
            /// </summary>
            [XmlElement("b")]
            public Location BlueLocation
            {
                get { return blueLocation; }
                set { blueLocation = value; }
            }

            /// <summary>
            /// Information in Normrichtung. Ist Element &lt;InfoNormRichtung&gt;
            /// </summary>
            [XmlElement("InfoNormRichtung")]
            public ElementInfo GreenDirectionInfo
            {
                get { return greenDirectionInfo; }
                set { greenDirectionInfo = value; }
            }

            /// <summary>
            /// Information entgegen der Normrichtung. Ist Element &lt;InfoGegenRichtung&gt;
            /// </summary>
            [XmlElement("InfoGegenRichtung")]
            public ElementInfo BlueDirectionInfo
            {
                get { return blueDirectionInfo; }
                set { blueDirectionInfo = value; }
            }

            /// <summary>
            /// Zusätzliche, ggf nicht abzufahrende Nachfolgermöglichkeiten. Sind Elemente &lt;NachNorm&gt;
            /// </summary>
            [XmlElement("NachNorm")]
            public Nachfolger[] GreenNachfolger
            {
                get { return greenNachfolger; }
                set { greenNachfolger = value; }
            }

            /// <summary>
            /// Zusätzliche, ggf nicht abzufahrende Nachfolgermöglichkeiten. Sind Elemente &lt;NachGegen&gt;
            /// </summary>
            [XmlElement("NachGegen")]
            public Nachfolger[] BlueNachfolger
            {
                get { return blueNachfolger; }
                set { blueNachfolger = value; }
            }

            /// <summary>
            /// Zusätzliche, ggf nicht abzufahrende Nachfolgermöglichkeiten. Sind Elemente &lt;NachNormModul&gt;
            /// </summary>
            [XmlElement("NachNormModul")]
            public NachfolgerFremdmodul[] GreenNachfolgerFremdmodul
            {
                get { return greenNachfolgerFremdmodul; }
                set { greenNachfolgerFremdmodul = value; }
            }

            /// <summary>
            /// Zusätzliche, ggf nicht abzufahrende Nachfolgermöglichkeiten. Sind Elemente &lt;NachGegenModul&gt;
            /// </summary>
            [XmlElement("NachGegenModul")]
            public NachfolgerFremdmodul[] BlueNachfolgerFremdmodul
            {
                get { return blueNachfolgerFremdmodul; }
                set { blueNachfolgerFremdmodul = value; }
            }

            /// <seealso cref="XmlAnyAttributeAttribute"/>
            [XmlAnyAttribute]
            public XmlAttribute[] Attributes
            {
                get { return attributes; }
                set { attributes = value; }
            }

            /// <seealso cref="XmlAnyElementAttribute"/>
            [XmlAnyElement]
            public XmlElement[] Elements
            {
                get { return elements; }
                set { elements = value; }
            }

            /// <summary>
            /// Sonstiger Streckennachfolger
            /// </summary>
            public class Nachfolger
            {
                private int nummer;
                private XmlAttribute[] attributes;
                private XmlElement[] elements;

                /// <summary>
                /// ID des Nachfolgers. Ist Attribut &lt;Nr&gt;
                /// </summary>
                [XmlAttribute("Nr")]
                public int Nummer
                {
                    get { return nummer; }
                    set { nummer = value; }
                }

                /// <seealso cref="XmlAnyAttributeAttribute"/>
                [XmlAnyAttribute]
                public XmlAttribute[] Attributes
                {
                    get { return attributes; }
                    set { attributes = value; }
                }

                /// <seealso cref="XmlAnyElementAttribute"/>
                [XmlAnyElement]
                public XmlElement[] Elements
                {
                    get { return elements; }
                    set { elements = value; }
                }
            }

            /// <summary>
            /// Sonstiger Streckennachfolger in einem anderen Modul
            /// </summary>
            public class NachfolgerFremdmodul
            {
                /// <summary>
                /// The value is read from the same attribute name Nr as Nachfolger.Nummer, but as a
                /// long.
                /// </summary>
                private long anschlRef;
                private Datei file;
                private XmlAttribute[] attributes;
                private XmlElement[] elements;

                /// <summary>
                /// ID des Nachfolgers. Ist Attribut &lt;Nr&gt;
                /// </summary>
                [XmlAttribute("Nr")]
                public long AnschlussReferenz
                {
                    get { return anschlRef; }
                    set { anschlRef = value; }
                }

                /// <summary>
                /// Nachfolger-relevantes Teilmodul in anderer Datei
                /// </summary>
                [XmlElement("Datei")]
                public Datei Datei
                {
                    get { return file; }
                    set { file = value; }
                }

                /// <seealso cref="XmlAnyAttributeAttribute"/>
                [XmlAnyAttribute]
                public XmlAttribute[] Attributes
                {
                    get { return attributes; }
                    set { attributes = value; }
                }

                /// <seealso cref="XmlAnyElementAttribute"/>
                [XmlAnyElement]
                public XmlElement[] Elements
                {
                    get { return elements; }
                    set { elements = value; }
                }
            }
        }
    }
}
