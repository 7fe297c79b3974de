/*
 * Maps a train element onto objects: a list of FahrplanEintrag children, each read from
 * attributes, plus catch-all arrays for unmapped XML. The two time attributes go through string
 * properties. XmlIgnore keeps the DateTime properties out of the XML, and AnkInternal and
 * AbfInternal convert between DateTime and one fixed text form. The file therefore depends neither
 * on the machine's culture nor on XmlSerializer's own date format.
 */
using System;
using System.Xml.Serialization;
using System.Xml;

namespace ZusiCLIProject.FileLibrary.Zusi3
{
    public class Zug
    {
        private System.Xml.XmlAttribute[] anyAttrField;

        private System.Xml.XmlElement[] anyField;

        private Zug.FahrplanEintrag[] eintraegeField;

        [System.Xml.Serialization.XmlAnyAttributeAttribute()]
        public System.Xml.XmlAttribute[] Attributes
        {
            get
            {
                return this.anyAttrField;
            }
            set
            {
                this.anyAttrField = value;
            }
        }

        [System.Xml.Serialization.XmlAnyElementAttribute()]
        public System.Xml.XmlElement[] Elements
        {
            get
            {
                return this.anyField;
            }
            set
            {
                this.anyField = value;
            }
        }

        /// <summary>
        /// One array item per FahrplanEintrag child, in document order.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("FahrplanEintrag")]
        public Zug.FahrplanEintrag[] Eintraege
        {
            get
            {
                return this.eintraegeField;
            }
            set
            {
                this.eintraegeField = value;
            }
        }

        /// <summary>
        /// One FahrplanEintrag child; each mapped value is an XML attribute, and unmapped
        /// attributes or children land in the catch-all arrays.
        /// </summary>
        public class FahrplanEintrag
        {

            private System.Xml.XmlAttribute[] anyAttrField;

            private System.Xml.XmlElement[] anyField;

            /// <summary>
            /// Backing fields keep their default values when an attribute is missing from the file.
            /// </summary>
            private System.DateTime ankField;

            private System.DateTime abfField;

            private string betrstField;

            private int fplEintragField;

            private int ersatzsignalzeilePlus1Field;

            private int fzgVerbandAktionField;

            private int fzgVerbandAktionWendesignalField;

            private float fzgVerbandWendeSignalabstandField;

            [System.Xml.Serialization.XmlAnyAttributeAttribute()]
            public System.Xml.XmlAttribute[] Attributes
            {
                get
                {
                    return this.anyAttrField;
                }
                set
                {
                    this.anyAttrField = value;
                }
            }

            [System.Xml.Serialization.XmlAnyElementAttribute()]
            public System.Xml.XmlElement[] Elements
            {
                get
                {
                    return this.anyField;
                }
                set
                {
                    this.anyField = value;
                }
            }
            
            /// <summary>
            /// Public so that XmlSerializer can reach it, and hidden from IntelliSense by
            /// EditorBrowsable. The getter always returns text, so even an unset Ank is written out
            /// as the text of DateTime's default value.
            /// </summary>
            [System.Xml.Serialization.XmlAttributeAttribute("Ank")]
            [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
            public String AnkInternal
            {
                get
                {
                    // A fixed 24-hour format with whole seconds: fractions of a second and
                    // DateTime.Kind are not written, so they are lost on a round trip.
                    return Ank.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture);
                }
                set
                {
                    // DateTime.Parse reads the fixed form whatever the current culture and throws
                    // FormatException on text it cannot read, which stops the whole Deserialize
                    // call.
                    Ank = DateTime.Parse(value, System.Globalization.CultureInfo.InvariantCulture);
                }
            }

            /// <summary>
            /// XmlIgnore stops XmlSerializer from writing this DateTime a second time in its own
            /// format.
            /// </summary>
            [System.Xml.Serialization.XmlIgnore()]
            public System.DateTime Ank
            {
                get
                {
                    return this.ankField;
                }
                set
                {
                    this.ankField = value;
                }
            }

            /// <summary>
            /// Follows the same pattern as AnkInternal: a fixed "yyyy-MM-dd HH:mm:ss" text when
            /// writing, and DateTime.Parse with the invariant culture when reading.
            /// </summary>
            [System.Xml.Serialization.XmlAttributeAttribute("Abf")]
            [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
            public String AbfInternal
            {
                get
                {
                    return Abf.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture);
                }
                set
                {
                    Abf = DateTime.Parse(value, System.Globalization.CultureInfo.InvariantCulture);
                }
            }

            [System.Xml.Serialization.XmlIgnore()]
            public System.DateTime Abf
            {
                get
                {
                    return this.abfField;
                }
                set
                {
                    this.abfField = value;
                }
            }

            /// <summary>
            /// An XmlAttribute without a name uses the property name Betrst; a null value writes no
            /// attribute.
            /// </summary>
            [System.Xml.Serialization.XmlAttributeAttribute()]
            public string Betrst
            {
                get
                {
                    return this.betrstField;
                }
                set
                {
                    this.betrstField = value;
                }
            }

            /// <summary>
            /// XmlSerializer always writes this and the following int attributes; through
            /// Zusi.Serialize those equal to 0 are dropped, and reading a file without them leaves
            /// 0.
            /// </summary>
            [System.Xml.Serialization.XmlAttributeAttribute()]
            public int FplEintrag
            {
                get
                {
                    return this.fplEintragField;
                }
                set
                {
                    this.fplEintragField = value;
                }
            }

            [System.Xml.Serialization.XmlAttributeAttribute()]
            public int ErsatzsignalzeilePlus1
            {
                get
                {
                    return this.ersatzsignalzeilePlus1Field;
                }
                set
                {
                    this.ersatzsignalzeilePlus1Field = value;
                }
            }

            [System.Xml.Serialization.XmlAttributeAttribute()]
            public int FzgVerbandAktion
            {
                get
                {
                    return this.fzgVerbandAktionField;
                }
                set
                {
                    this.fzgVerbandAktionField = value;
                }
            }

            [System.Xml.Serialization.XmlAttributeAttribute()]
            public int FzgVerbandAktionWendesignal
            {
                get
                {
                    return this.fzgVerbandAktionWendesignalField;
                }
                set
                {
                    this.fzgVerbandAktionWendesignalField = value;
                }
            }

            /// <summary>
            /// Written in XmlSerializer's invariant number format, so 0 appears as 0 and the Zusi
            /// writer drops it like the int values.
            /// </summary>
            [System.Xml.Serialization.XmlAttributeAttribute()]
            public float FzgVerbandWendeSignalabstand
            {
                get
                {
                    return this.fzgVerbandWendeSignalabstandField;
                }
                set
                {
                    this.fzgVerbandWendeSignalabstandField = value;
                }
            }
        }
    }
}
