/*
 * Maps a scenery element of the XML file onto objects: Animation children with their numbered
 * AniNrs parts, and Verknuepfte children that link a further file with a position, a rotation and
 * a group name. The types only hold data for XmlSerializer. Each level keeps unmapped attributes
 * and child elements in catch-all arrays, so a read-then-write cycle keeps them. When written
 * through Zusi.Serialize, booleans come out as 1 and 0, and attributes whose text is 0 are left
 * out. Reading such a file gives false or 0 again, since an absent attribute leaves the field at
 * its default.
 */
using System.Xml.Serialization;
using System.Xml;

namespace ZusiCLIProject.FileLibrary.Zusi3
{
    public class Landschaft
    {
        private Animation[] animationenField;

        private Verknuepfung[] verknuepfungenField;

        private System.Xml.XmlAttribute[] anyAttrField;

        private System.Xml.XmlElement[] anyField;

        [System.Xml.Serialization.XmlElementAttribute("Animation")]
        public Animation[] Animationen
        {
            get
            {
                return this.animationenField;
            }
            set
            {
                this.animationenField = value;
            }
        }

        /// <summary>
        /// The element name comes from the attribute, not from the property, so the property can be
        /// renamed but the string must stay Verknuepfte to match the files.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("Verknuepfte")]
        public Verknuepfung[] Verknuepfungen
        {
            get
            {
                return this.verknuepfungenField;
            }
            set
            {
                this.verknuepfungenField = value;
            }
        }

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
        /// One Animation entry: AniID, AniBeschreibung and AniLoopen are read from attributes, and
        /// its numbered parts from AniNrs child elements.
        /// </summary>
        public class Animation
        {
            private bool aniLoopenField;

            private int aniIDField;

            private string aniBeschreibungField;

            private AniNrs[] aniNummernField;

            private System.Xml.XmlAttribute[] anyAttrField;

            private System.Xml.XmlElement[] anyField;

            /// <summary>
            /// Written through Zusi.Serialize, true becomes 1 and false becomes 0, and a 0 is then
            /// dropped, so a false AniLoopen leaves no attribute in the file. Reading accepts 1, 0,
            /// true and false.
            /// </summary>
            [System.Xml.Serialization.XmlAttributeAttribute("AniLoopen")]
            public bool AniLoopen
            {
                get
                {
                    return this.aniLoopenField;
                }
                set
                {
                    this.aniLoopenField = value;
                }
            }

            /// <summary>
            /// XmlSerializer always writes an int attribute, but the Zusi writer drops it when the
            /// value is 0; reading a file without AniID leaves 0.
            /// </summary>
            [System.Xml.Serialization.XmlAttributeAttribute("AniID")]
            public int AniID
            {
                get
                {
                    return this.aniIDField;
                }
                set
                {
                    this.aniIDField = value;
                }
            }

            [System.Xml.Serialization.XmlAttributeAttribute("AniBeschreibung")]
            public string AniBeschreibung
            {
                get
                {
                    return this.aniBeschreibungField;
                }
                set
                {
                    this.aniBeschreibungField = value;
                }
            }

            /// <summary>
            /// Each AniNrs child holds one AniNr number, and the array follows the document order.
            /// </summary>
            [System.Xml.Serialization.XmlElementAttribute("AniNrs")]
            public AniNrs[] AniNummern
            {
                get
                {
                    return this.aniNummernField;
                }
                set
                {
                    this.aniNummernField = value;
                }
            }
            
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
            /// Holds one AniNr attribute as its own element, so unmapped XML next to it is kept
            /// too.
            /// </summary>
            public class AniNrs
            {
                private int aniNrField;

                private System.Xml.XmlAttribute[] anyAttrField;

                private System.Xml.XmlElement[] anyField;

                [System.Xml.Serialization.XmlAttributeAttribute("AniNr")]
                public int AniNr
                {
                    get
                    {
                        return this.aniNrField;
                    }
                    set
                    {
                        this.aniNrField = value;
                    }
                }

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
            }
        }

        /// <summary>
        /// A Verknuepfte child: the linked Datei, its p and phi child elements as Location values,
        /// and the GruppenName attribute.
        /// </summary>
        public class Verknuepfung
        {

            private Datei datei;

            private Location positionField;

            private Location rotationField;

            private string gruppenNameField;

            private System.Xml.XmlAttribute[] anyAttrField;

            private System.Xml.XmlElement[] anyField;

            /// <summary>
            /// The short XmlElement spelling names the same attribute class as XmlElementAttribute
            /// used elsewhere.
            /// </summary>
            [System.Xml.Serialization.XmlElement("Datei")]
            public Datei Datei
            {
                get
                {
                    return this.datei;
                }
                set
                {
                    this.datei = value;
                }
            }

            [System.Xml.Serialization.XmlElement("p")]
            public Location Location
            {
                get
                {
                    return this.positionField;
                }
                set
                {
                    this.positionField = value;
                }
            }

            [System.Xml.Serialization.XmlElement("phi")]
            public Location Rotaion
            {
                get
                {
                    return this.rotationField;
                }
                set
                {
                    this.rotationField = value;
                }
            }

            /// <summary>
            /// A null GruppenName is not written at all, and a text of exactly 0 is also dropped by
            /// the Zusi writer.
            /// </summary>
            [System.Xml.Serialization.XmlAttributeAttribute("GruppenName")]
            public string GruppenName
            {
                get
                {
                    return this.gruppenNameField;
                }
                set
                {
                    this.gruppenNameField = value;
                }
            }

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
        }
    }
}
