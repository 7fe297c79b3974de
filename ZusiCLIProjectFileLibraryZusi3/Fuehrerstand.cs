/*
 * Maps a Fuehrerstand XML document onto nested classes that XmlSerializer reads and writes. The
 * root holds Grafik entries, and each Grafik holds two lists of the same Melder shape. Each Melder
 * carries its corner points, texture sets and pointer support points. Every class pairs its named
 * members with catch-all arrays for the attributes and elements it does not map, so loading and
 * saving again keeps unknown content instead of dropping it. The classes only store data and do no
 * validation; the one piece of logic is the Punkt.Point conversion to System.Drawing.PointF.
 */
using System.Xml.Serialization;
using System.Drawing;

namespace ZusiCLIProject.FileLibrary.Zusi3 {
    /// <summary>
    /// Root type, built through the compiler-supplied parameterless constructor. With no XmlRoot
    /// attribute, the serializer expects a root element named Fuehrerstand unless it is constructed
    /// with a different root.
    /// </summary>
    public class Fuehrerstand {

        private System.Xml.XmlAttribute[] anyAttrField;

        private System.Xml.XmlElement[] anyField;

        private Grafik[] grafikField;

        /// <summary>
        /// XmlAnyAttribute collects every attribute of this element that no other member maps.
        /// Since Fuehrerstand maps no attributes of its own, all of them land here and are written
        /// back on save.
        /// </summary>
        [System.Xml.Serialization.XmlAnyAttributeAttribute()]
        public System.Xml.XmlAttribute[] Attributes {
            get => this.anyAttrField;
            set => this.anyAttrField = value;
        }

        /// <summary>
        /// An unnamed XmlAnyElement takes every child element not claimed by a named mapping, which
        /// here means anything other than Grafik.
        /// </summary>
        [System.Xml.Serialization.XmlAnyElementAttribute()]
        public System.Xml.XmlElement[] Elements {
            get => this.anyField;
            set => this.anyField = value;
        }

        /// <summary>
        /// Flat array mapping: each Grafik child element becomes one entry, with no wrapping
        /// element around the list. When the array is null, nothing is written for it.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("Grafik")]
        public Grafik[] Grafiken {
            get => this.grafikField;
            set => this.grafikField = value;
        }

        /// <summary>
        /// Nested public types serialize like top-level ones; Punkt and Melder sit inside Grafik
        /// and are referenced by their short names from Melder's members.
        /// </summary>
        public class Grafik {

            private System.Xml.XmlAttribute[] anyAttrField;

            private System.Xml.XmlElement[] anyField;

            private Melder[] melderField;

            private Melder[] zeigerinstrumenteField;

            [System.Xml.Serialization.XmlAnyAttributeAttribute()]
            public System.Xml.XmlAttribute[] Attributes {
                get => this.anyAttrField;
                set => this.anyAttrField = value;
            }

            [System.Xml.Serialization.XmlAnyElementAttribute()]
            public System.Xml.XmlElement[] Elements {
                get => this.anyField;
                set => this.anyField = value;
            }

            [System.Xml.Serialization.XmlElementAttribute("Melder")]
            public Melder[] Melders {
                get => this.melderField;
                set => this.melderField = value;
            }

            /// <summary>
            /// Zeigerinstrument elements are read into the same Melder type as Melder elements, so
            /// both kinds share every field. The element name alone decides which list an entry
            /// lands in, and on save each array is written back under its own element name.
            /// </summary>
            [System.Xml.Serialization.XmlElementAttribute("Zeigerinstrument")]
            public Melder[] Zeigerinstrumente {
                get => this.zeigerinstrumenteField;
                set => this.zeigerinstrumenteField = value;
            }

            /// <summary>
            /// Holds one X/Y pair as float attributes. A missing attribute reads as 0, and both are
            /// always written, because a float has no omitted state here.
            /// </summary>
            public class Punkt {

                private System.Xml.XmlAttribute[] anyAttrField;

                private System.Xml.XmlElement[] anyField;

                private float xField;

                private float yField;

                [System.Xml.Serialization.XmlAnyAttributeAttribute()]
                public System.Xml.XmlAttribute[] Attributes {
                    get => this.anyAttrField;
                    set => this.anyAttrField = value;
                }
                
                [System.Xml.Serialization.XmlAnyElementAttribute()]
                public System.Xml.XmlElement[] Elements {
                    get => this.anyField;
                    set => this.anyField = value;
                }

                [System.Xml.Serialization.XmlAttributeAttribute("X")]
                public float X {
                    get => this.xField;
                    set => this.xField = value;
                }

                [System.Xml.Serialization.XmlAttributeAttribute("Y")]
                public float Y {
                    get => this.yField;
                    set => this.yField = value;
                }

                /// <summary>
                /// XmlIgnore keeps the serializer from writing this property as an element. It is
                /// only a view over X and Y, which remain the stored values.
                /// </summary>
                [System.Xml.Serialization.XmlIgnore]
                public PointF Point {
                    // Builds a fresh PointF from the current X and Y on each read. PointF is a
                    // struct, so the caller gets a copy, and changing that copy does not touch
                    // this Punkt.
                    get => new PointF(X, Y);
                    // Splits the point back into the two serialized attributes. For example,
                    // assigning new PointF(1.5f, 2f) writes X="1.5" Y="2" on the next save,
                    // because XmlSerializer formats floats with the invariant culture.
                    set {
                        X = value.X;
                        Y = value.Y;
                    }
                }
            }

            /// <summary>
            /// One instrument entry, used by both Grafik lists. Scalar settings are attributes,
            /// while points, textures and support points are child elements.
            /// </summary>
            public class Melder {

                private System.Xml.XmlAttribute[] anyAttrField;

                private System.Xml.XmlElement[] anyField;

                private int physikGroesseField;

                private float faktorField;

                private string instrNameField;

                private int maxBildNrField;

                private Punkt pt1Field;

                private FstTextur[] fstTexturField;

                private Punkt pt2Field;

                private Punkt pt3Field;

                private Punkt pt4Field;

                private ZeigerStuetzpunkt[] zeigerStuetzpunkteField;

                [System.Xml.Serialization.XmlAnyAttributeAttribute()]
                public System.Xml.XmlAttribute[] Attributes {
                    get => this.anyAttrField;
                    set => this.anyAttrField = value;
                }
                
                [System.Xml.Serialization.XmlAnyElementAttribute()]
                public System.Xml.XmlElement[] Elements {
                    get => this.anyField;
                    set => this.anyField = value;
                }

                /// <summary>
                /// The int and float attributes below are value types with no matching Specified
                /// member. XmlSerializer therefore always writes them and leaves 0 when one is
                /// missing on read, and a non-numeric value makes deserialization fail.
                /// </summary>
                [System.Xml.Serialization.XmlAttributeAttribute("PhysikGroesse")]
                public int PhysikGroesse {
                    get => this.physikGroesseField;
                    set => this.physikGroesseField = value;
                }

                [System.Xml.Serialization.XmlAttributeAttribute("Faktor")]
                public float Faktor {
                    get => this.faktorField;
                    set => this.faktorField = value;
                }

                /// <summary>
                /// InstrName is a reference type: a null value leaves the attribute out on save,
                /// and a missing attribute reads as null.
                /// </summary>
                [System.Xml.Serialization.XmlAttributeAttribute("InstrName")]
                public string InstrName {
                    get => this.instrNameField;
                    set => this.instrNameField = value;
                }

                [System.Xml.Serialization.XmlAttributeAttribute("MaxBildNr")]
                public int MaxBildNr {
                    get => this.maxBildNrField;
                    set => this.maxBildNrField = value;
                }

                /// <summary>
                /// Each of the four InstrPkt elements maps to a single Punkt. An absent one stays
                /// null, so code reading Pt1 through Pt4 must handle null.
                /// </summary>
                [System.Xml.Serialization.XmlElementAttribute("InstrPkt1")]
                public Punkt Pt1 {
                    get => this.pt1Field;
                    set => this.pt1Field = value;
                }

                /// <summary>
                /// XmlSerializer writes element members in their declaration order. A saved Melder
                /// therefore puts InstrPkt1 first, then all FstTextur entries, then InstrPkt2 to
                /// InstrPkt4, then the ZeigerStuetzpunkt entries.
                /// </summary>
                [System.Xml.Serialization.XmlElementAttribute("FstTextur")]
                public FstTextur[] Texturen {
                    get => this.fstTexturField;
                    set => this.fstTexturField = value;
                }

                [System.Xml.Serialization.XmlElementAttribute("InstrPkt2")]
                public Punkt Pt2 {
                    get => this.pt2Field;
                    set => this.pt2Field = value;
                }

                [System.Xml.Serialization.XmlElementAttribute("InstrPkt3")]
                public Punkt Pt3 {
                    get => this.pt3Field;
                    set => this.pt3Field = value;
                }

                [System.Xml.Serialization.XmlElementAttribute("InstrPkt4")]
                public Punkt Pt4 {
                    get => this.pt4Field;
                    set => this.pt4Field = value;
                }

                /// <summary>
                /// Repeated ZeigerStuetzpunkt elements flatten into this array in document order,
                /// with no wrapping element.
                /// </summary>
                [System.Xml.Serialization.XmlElementAttribute("ZeigerStuetzpunkt")]
                public ZeigerStuetzpunkt[] ZeigerStuetzpunkte {
                    get => this.zeigerStuetzpunkteField;
                    set => this.zeigerStuetzpunkteField = value;
                }

                /// <summary>
                /// One pointer support point, held entirely as attributes. Its float values default
                /// to 0 when absent, while ZeigerFarbe stays null.
                /// </summary>
                public class ZeigerStuetzpunkt {

                    private System.Xml.XmlAttribute[] anyAttrField;

                    private System.Xml.XmlElement[] anyField;

                    private float zeigerXField;

                    private float zeigerYField;

                    private string zeigerFarbeField;

                    private float zeigerLaengeField;

                    private float zeigerBreiteField;

                    private float zeigerWinkelField;

                    private float zeigerWertField;

                    [System.Xml.Serialization.XmlAnyAttributeAttribute()]
                    public System.Xml.XmlAttribute[] Attributes {
                        get => this.anyAttrField;
                        set => this.anyAttrField = value;
                    }

                    [System.Xml.Serialization.XmlAnyElementAttribute()]
                    public System.Xml.XmlElement[] Elements {
                        get => this.anyField;
                        set => this.anyField = value;
                    }

                    [System.Xml.Serialization.XmlAttributeAttribute("ZeigerX")]
                    public float ZeigerX {
                        get => this.zeigerXField;
                        set => this.zeigerXField = value;
                    }

                    [System.Xml.Serialization.XmlAttributeAttribute("ZeigerY")]
                    public float ZeigerY {
                        get => this.zeigerYField;
                        set => this.zeigerYField = value;
                    }

                    /// <summary>
                    /// Kept as the raw attribute text with no parsing, so any string round-trips
                    /// unchanged.
                    /// </summary>
                    [System.Xml.Serialization.XmlAttributeAttribute("ZeigerFarbe")]
                    public string ZeigerFarbe {
                        get => this.zeigerFarbeField;
                        set => this.zeigerFarbeField = value;
                    }

                    [System.Xml.Serialization.XmlAttributeAttribute("ZeigerLaenge")]
                    public float ZeigerLaenge {
                        get => this.zeigerLaengeField;
                        set => this.zeigerLaengeField = value;
                    }

                    [System.Xml.Serialization.XmlAttributeAttribute("ZeigerBreite")]
                    public float ZeigerBreite {
                        get => this.zeigerBreiteField;
                        set => this.zeigerBreiteField = value;
                    }

                    [System.Xml.Serialization.XmlAttributeAttribute("ZeigerWinkel")]
                    public float ZeigerWinkel {
                        get => this.zeigerWinkelField;
                        set => this.zeigerWinkelField = value;
                    }

                    [System.Xml.Serialization.XmlAttributeAttribute("ZeigerWert")]
                    public float ZeigerWert {
                        get => this.zeigerWertField;
                        set => this.zeigerWertField = value;
                    }
                }

                /// <summary>
                /// Groups the EinzelTextur entries of one FstTextur element. A Melder can hold
                /// several of these, each with its own list.
                /// </summary>
                public class FstTextur {

                    private System.Xml.XmlAttribute[] anyAttrField;

                    private System.Xml.XmlElement[] anyField;

                    private EinzelTextur[] einzelTexturField;

                    [System.Xml.Serialization.XmlAnyAttributeAttribute()]
                    public System.Xml.XmlAttribute[] Attributes {
                        get => this.anyAttrField;
                        set => this.anyAttrField = value;
                    }

                    [System.Xml.Serialization.XmlAnyElementAttribute()]
                    public System.Xml.XmlElement[] Elements {
                        get => this.anyField;
                        set => this.anyField = value;
                    }

                    [System.Xml.Serialization.XmlElementAttribute("EinzelTextur")]
                    public EinzelTextur[] Texturen {
                        get => this.einzelTexturField;
                        set => this.einzelTexturField = value;
                    }

                    /// <summary>
                    /// One texture entry: four float attributes plus a Datei child element.
                    /// </summary>
                    public class EinzelTextur {

                        private System.Xml.XmlAttribute[] anyAttrField;

                        private System.Xml.XmlElement[] anyField;

                        private float uolField;

                        private float volField;

                        private float uurField;

                        private float vurField;

                        private Datei texturDateiField;

                        [System.Xml.Serialization.XmlAnyAttributeAttribute()]
                        public System.Xml.XmlAttribute[] Attributes {
                            get => this.anyAttrField;
                            set => this.anyAttrField = value;
                        }
                        
                        [System.Xml.Serialization.XmlAnyElementAttribute()]
                        public System.Xml.XmlElement[] Elements {
                            get => this.anyField;
                            set => this.anyField = value;
                        }

                        /// <summary>
                        /// Uol, Vol, Uur and Vur are read and written as plain floats with no range
                        /// check, so every value passes through unchanged.
                        /// </summary>
                        [System.Xml.Serialization.XmlAttributeAttribute("Uol")]
                        public float Uol {
                            get => this.uolField;
                            set => this.uolField = value;
                        }

                        [System.Xml.Serialization.XmlAttributeAttribute("Vol")]
                        public float Vol {
                            get => this.volField;
                            set => this.volField = value;
                        }

                        [System.Xml.Serialization.XmlAttributeAttribute("Uur")]
                        public float Uur {
                            get => this.uurField;
                            set => this.uurField = value;
                        }

                        [System.Xml.Serialization.XmlAttributeAttribute("Vur")]
                        public float Vur {
                            get => this.vurField;
                            set => this.vurField = value;
                        }

                        /// <summary>
                        /// Datei is mapped as a child element. When it is absent, TexturDatei stays
                        /// null, and a null value is left out on save.
                        /// </summary>
                        [System.Xml.Serialization.XmlElementAttribute("Datei")]
                        public Datei TexturDatei {
                            get => this.texturDateiField;
                            set => this.texturDateiField = value;
                        }
                    }
                }
            }
        }
    }
}
