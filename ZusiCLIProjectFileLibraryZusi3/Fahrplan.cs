/*
 * Maps a timetable element of the XML file onto objects: StrModul children become route-file
 * entries with a Datei plus p and phi positions, Zug children become train-file entries holding
 * only a Datei, and anything unmapped is kept in catch-all arrays. LoadStr, ReloadStr, LoadZug and
 * ReloadZug pass the same base paths and the same dictionary to each entry's Datei, in array
 * order. RefreshRegisterTable then reads each route entry's Datei.Content and renumbers the
 * registers of each Strecke it finds into one timetable-wide numbering. That numbering goes into
 * two lookup tables that are not serialized.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.Xml;

namespace ZusiCLIProject.FileLibrary.Zusi3
{
    public class Fahrplan
    {
        private Streckendateieintrag[] streckendateienField;

        private Zugdateieintrag[] zugdateienField;

        private System.Xml.XmlAttribute[] anyAttrField;

        private System.Xml.XmlElement[] anyField;

        [System.Xml.Serialization.XmlElementAttribute("StrModul")]
        public Streckendateieintrag[] Streckendateien
        {
            get
            {
                return this.streckendateienField;
            }
            set
            {
                this.streckendateienField = value;
            }
        }

        [System.Xml.Serialization.XmlElementAttribute("Zug")]
        public Zugdateieintrag[] Zugdateien
        {
            get
            {
                return this.zugdateienField;
            }
            set
            {
                this.zugdateienField = value;
            }
        }

        /// <summary>
        /// XmlAnyAttribute and XmlAnyElement collect the attributes and child elements that no
        /// other member maps, so they are written back unchanged when the object is serialized
        /// again.
        /// </summary>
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
        /// Calls Reload on each route entry's Datei, skipping null entries and entries without a
        /// Datei; a null array makes the call do nothing. The same buffer dictionary goes to every
        /// call, so all entries work against one shared dictionary keyed by string.
        /// </summary>
        public void ReloadStr(IEnumerable<String> zusiBasepath, Dictionary<string, Zusi> buffer)
        {
            if(Streckendateien == null)
                return;

            foreach (var eintrag in Streckendateien)
            {
                if (eintrag == null || eintrag.Datei == null)
                {
                    continue;
                }

                eintrag.Datei.Reload(zusiBasepath, buffer);
            }
        }

        /// <summary>
        /// Same walk and null checks as ReloadStr, but calls Load instead of Reload.
        /// </summary>
        public void LoadStr(IEnumerable<String> zusiBasepath, Dictionary<string, Zusi> buffer)
        {
            if (Streckendateien == null)
                return;

            foreach (var eintrag in Streckendateien)
            {
                if (eintrag == null || eintrag.Datei == null)
                {
                    continue;
                }

                eintrag.Datei.Load(zusiBasepath, buffer);
            }
        }

        /// <summary>
        /// Applies the same null checks to the train entries and calls Reload on each Datei.
        /// </summary>
        public void ReloadZug(IEnumerable<String> zusiBasepath, Dictionary<string, Zusi> buffer)
        {
            if (Zugdateien == null)
                return;

            foreach (var eintrag in Zugdateien)
            {
                if (eintrag == null || eintrag.Datei == null)
                {
                    continue;
                }

                eintrag.Datei.Reload(zusiBasepath, buffer);
            }
        }

        /// <summary>
        /// Calls Load on each train entry's Datei with the shared buffer, skipping null entries.
        /// </summary>
        public void LoadZug(IEnumerable<String> zusiBasepath, Dictionary<string, Zusi> buffer)
        {
            if (Zugdateien == null)
                return;

            foreach (var eintrag in Zugdateien)
            {
                if (eintrag == null || eintrag.Datei == null)
                {
                    continue;
                }

                eintrag.Datei.Load(zusiBasepath, buffer);
            }
        }
        /// <summary>
        /// Maps a timetable-wide register number to the destinations its Strecke listed under its
        /// own number. It stays null until RefreshRegisterTable runs, because XmlIgnore keeps it
        /// out of the file.
        /// </summary>
        [XmlIgnore]
        public Dictionary<Int32, Strecke.RegisterDestination[]> SimRegisterById { set; get; }

        /// <summary>
        /// For each Strecke object, maps that Strecke's own register numbers to the timetable-wide
        /// numbers RefreshRegisterTable gave them.
        /// </summary>
        [XmlIgnore]
        public Dictionary<Strecke, Dictionary<Int32, Int32>> StrRegisterToGlobal { set; get; }

        /// <summary>
        /// Rebuilds both tables from scratch on each call, dropping earlier dictionaries, and sets
        /// both to null when there are no route entries. Manual registers (below
        /// Strecke.MinAutomatikRegister) and automatic registers are numbered in two separate runs,
        /// with each Strecke taking the next block of each run.
        /// </summary>
        public void RefreshRegisterTable()
        {
            if (Streckendateien == null)
            {
                SimRegisterById = null;
                StrRegisterToGlobal = null;
                return;
            }

            SimRegisterById = new Dictionary<int, Strecke.RegisterDestination[]>();
            StrRegisterToGlobal = new Dictionary<Strecke, Dictionary<Int32, Int32>>();

            // Next free global number per kind: manual numbers start at 0, automatic ones just
            // above MinAutomatikRegister.
            Int32 countManual = 0;
            Int32 countAuto = Strecke.MinAutomatikRegister + 1;

            foreach (Fahrplan.Streckendateieintrag str in Streckendateien)
            {
                // Entries without content or without Strecke elements are skipped and take up no
                // numbers.
                if (str == null ||
                    str.Datei == null ||
                    str.Datei.Content == null ||
                    str.Datei.Content.Strecken == null)
                {
                    continue;
                }

                foreach (Strecke strDet in str.Datei.Content.Strecken)
                {
                    Dictionary<Int32, Int32> strDict = new Dictionary<Int32, Int32>();
                    foreach (KeyValuePair<Int32, Strecke.RegisterDestination[]> pair in strDet.RegisterById)
                    {
                        Int32 globalRegId = pair.Key;
                        // Shifting by the counter minus the Strecke's lowest used number moves its
                        // whole block without closing gaps. Example: manual registers 5 and 7 with
                        // MinUsedManualRegister 5 and countManual 3 become 3 and 5.
                        if (globalRegId < Strecke.MinAutomatikRegister)
                        {
                            globalRegId += countManual - strDet.MinUsedManualRegister;
                        }
                        else
                        {
                            globalRegId += countAuto - strDet.MinUsedAutoRegister;
                        }
                        // Dictionary.Add throws ArgumentException if a global number repeats, or
                        // if the same Strecke object comes up twice below; the tables then stay
                        // partly filled.
                        SimRegisterById.Add(globalRegId, pair.Value);
                        strDict.Add(pair.Key, globalRegId);
                    }
                    StrRegisterToGlobal.Add(strDet, strDict);

                    // A minimum of Int32.MaxValue means the Strecke used no register of that kind,
                    // so the counter stays where it is. Otherwise the counter advances by the
                    // whole span max - min + 1: with minimum 5 and maximum 7, by 3.
                    if (strDet.MinUsedManualRegister != Int32.MaxValue)
                        countManual += (strDet.MaxUsedManualRegister - strDet.MinUsedManualRegister) + 1;
                    if (strDet.MinUsedAutoRegister != Int32.MaxValue)
                        countAuto += (strDet.MaxUsedAutoRegister - strDet.MinUsedAutoRegister) + 1;
                }
            }
        }

        /// <summary>
        /// One StrModul child: the route file plus its p and phi child elements as Location values,
        /// which map to the properties Locion and Rotaion.
        /// </summary>
        public class Streckendateieintrag
        {

            private Datei datei;

            private Location positionField;

            private Location rotationField;

            private System.Xml.XmlAttribute[] anyAttrField;

            private System.Xml.XmlElement[] anyField;

            [System.Xml.Serialization.XmlElementAttribute("Datei")]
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
            [System.Xml.Serialization.XmlElementAttribute("p")]
            public Location Locion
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

            [System.Xml.Serialization.XmlElementAttribute("phi")]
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
        /// <summary>
        /// One Zug child of the timetable, carrying only the Datei of the train file plus any
        /// unmapped XML.
        /// </summary>
        public class Zugdateieintrag
        {
            private Datei datei;

            private System.Xml.XmlAttribute[] anyAttrField;

            private System.Xml.XmlElement[] anyField;

            [System.Xml.Serialization.XmlElementAttribute("Datei")]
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
