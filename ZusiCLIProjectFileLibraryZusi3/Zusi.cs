/*
 * Represents the root Zusi element of a file and converts it to and from XML. Deserialize and
 * Serialize share one XmlSerializer that is built on first use and kept in a static field.
 * Serialize sends its output through XmlWriterReplaceTrueFalse, which passes calls on to the
 * caller's writer but rewrites the text true and false to 1 and 0. It also leaves out attributes
 * whose text is 0 or one of the two XML Schema namespace URIs. The Info element is held by a class
 * that maps nothing of its own and keeps all of its content in catch-all arrays.
 */
using System;
using System.Xml;
using System.Xml.Serialization;
using System.ComponentModel;

namespace ZusiCLIProject.FileLibrary.Zusi3
{
    [System.Xml.Serialization.XmlTypeAttribute("Zusi")]
    public class Zusi
    {
        /// <summary>
        /// Every attribute and child of Info lands in the two catch-all arrays and is written back
        /// as read.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        public class TemporaryUndefinedElementClass
        {
            private System.Xml.XmlAttribute[] anyAttrField;

            private System.Xml.XmlElement[] anyField;

            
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
        /// A decorator over another XmlWriter in which most members forward to Base unchanged.
        /// Attributes are held back at WriteStartAttribute and only started on Base once
        /// WriteString shows their value, so a whole attribute can be dropped.
        /// </summary>
        public class XmlWriterReplaceTrueFalse : XmlWriter
        {
            public XmlWriter Base { get; private set; }

            /// <summary>
            /// When false, attribute starts go straight to Base and nothing is dropped, though true
            /// and false are still rewritten.
            /// </summary>
            public Boolean delayWSA = true;

            /// <summary>
            /// Prefix, local name and namespace of the held-back attribute, kept until WriteString
            /// decides its fate.
            /// </summary>
            private String wsaP = null;
            private String wsaL = null;
            private String wsaN = null;

            /// <summary>
            /// waitWSA means an attribute start is still pending for Base; droppedWSA, set below,
            /// means the pending attribute was discarded, so its end must not reach Base.
            /// </summary>
            private Boolean waitWSA = false;

            private Boolean droppedWSA = false;

            public XmlWriterReplaceTrueFalse(XmlWriter base_)
            {
                this.Base = base_;
            }

            /// <summary>
            /// Closes the wrapped writer as well.
            /// </summary>
            public override void Close()
            {
                this.Base.Close();
            }

            public override void Flush()
            {
                this.Base.Flush();
            }

            public override string LookupPrefix(string ns)
            {
                return this.Base.LookupPrefix(ns);
            }

            public override void WriteBase64(byte[] buffer, int index, int count)
            {
                this.Base.WriteBase64(buffer, index, count);
            }

            public override void WriteCData(string text)
            {
                this.Base.WriteCData(text);

            }

            public override void WriteCharEntity(char ch)
            {
                this.Base.WriteCharEntity(ch);

            }

            public override void WriteChars(char[] buffer, int index, int count)
            {
                this.Base.WriteChars(buffer, index, count);
            }

            public override void WriteComment(string text)
            {
                this.Base.WriteComment(text);
            }

            public override void WriteDocType(string name, string pubid, string sysid, string subset)
            {
                this.Base.WriteDocType(name, pubid, sysid, subset);
            }

            /// <summary>
            /// For a dropped attribute Base never saw a start, so the end is swallowed and both
            /// flags are reset for the next attribute.
            /// </summary>
            public override void WriteEndAttribute()
            {
                if (droppedWSA)
                {
                    waitWSA = false;
                    droppedWSA = false;
                }
                else
                    this.Base.WriteEndAttribute();
            }

            public override void WriteEndDocument()
            {
                this.Base.WriteEndDocument();
            }

            public override void WriteEndElement()
            {
                this.Base.WriteEndElement();
            }

            public override void WriteEntityRef(string name)
            {
                this.Base.WriteEntityRef(name);
            }

            public override void WriteFullEndElement()
            {
                this.Base.WriteFullEndElement();
            }

            public override void WriteProcessingInstruction(string name, string text)
            {
                this.Base.WriteProcessingInstruction(name, text);
            }

            public override void WriteRaw(char[] buffer, int index, int count)
            {
                this.Base.WriteRaw(buffer, index, count);

            }

            public override void WriteRaw(string data)
            {
                this.Base.WriteRaw(data);
            }

            /// <summary>
            /// Only records the attribute; nothing reaches Base until its value arrives in
            /// WriteString.
            /// </summary>
            public override void WriteStartAttribute(string prefix, string localName, string ns)
            {
                if (delayWSA)
                {
                    this.wsaP = prefix;
                    this.wsaL = localName;
                    this.wsaN = ns;
                    this.waitWSA = true;
                    this.droppedWSA = false;
                }
                else
                    this.Base.WriteStartAttribute(prefix, localName, ns);
            }

            public override void WriteStartDocument()
            {
                this.Base.WriteStartDocument();
            }

            public override void WriteStartDocument(bool standalone)
            {
                this.Base.WriteStartDocument(standalone);
            }

            public override void WriteStartElement(string prefix, string localName, string ns)
            {
                this.Base.WriteStartElement(prefix, localName, ns);
            }

            public override WriteState WriteState
            {
                get
                {
                    return this.Base.WriteState;
                }
            }

            /// <summary>
            /// Runs for element text and attribute values alike, so any text that lowercases to
            /// true or false becomes 1 or 0. A string attribute whose text is false is therefore
            /// dropped below too.
            /// </summary>
            public override void WriteString(string text)
            {
                if (text.ToLower() == "true")
                    text = "1";
                else if (text.ToLower() == "false")
                    text = "0";

                // The value decides what happens to the pending attribute. For name="5", the start
                // and then 5 go to Base. A 0 value, including a rewritten false, drops the
                // attribute, and so do the XML Schema namespace URIs, which removes the xmlns
                // declarations XmlSerializer writes for them.
                if (waitWSA && text != "0" && text != "http://www.w3.org/2001/XMLSchema-instance" && text != "http://www.w3.org/2001/XMLSchema")
                {
                    this.Base.WriteStartAttribute(wsaP, wsaL, wsaN);
                    // Cleared so that later chunks of the same value are written straight to Base.
                    waitWSA = false;
                }
                else if (waitWSA)
                {
                    droppedWSA = true;
                    return;
                }

                this.Base.WriteString(text);
            }

            public override void WriteSurrogateCharEntity(char lowChar, char highChar)
            {
                this.Base.WriteSurrogateCharEntity(lowChar, highChar);
            }

            public override void WriteWhitespace(string ws)
            {
                this.Base.WriteWhitespace(ws);
            }
        }

        private TemporaryUndefinedElementClass _info;

        private Strecke[] strecken;

        private Landschaft[] landschaften;

        private Fahrplan[] fahrplaene;

        private Fuehrerstand[] fuehrerstaende;

        private Buchfahrplan[] buchfahrplaene;

        private Zug[] zuege;

        private System.Xml.XmlAttribute[] anyAttrField;

        private System.Xml.XmlElement[] anyField;

        /// <summary>
        /// Shared by all instances; built by whichever of Deserialize or Serialize runs first and
        /// reused after that.
        /// </summary>
        private static XmlSerializer Serializer = null;

        [System.Xml.Serialization.XmlElementAttribute("Info")]
        public TemporaryUndefinedElementClass InfoBuffer
        {
            get
            {
                return this._info;
            }
            set
            {
                this._info = value;
            }
        }

        [System.Xml.Serialization.XmlElementAttribute("Strecke")]
        public Strecke[] Strecken
        {
            get
            {
                return this.strecken;
            }
            set
            {
                this.strecken = value;
            }
        }

        [System.Xml.Serialization.XmlElementAttribute("Landschaft")]
        public Landschaft[] Landschaften
        {
            get
            {
                return this.landschaften;
            }
            set
            {
                this.landschaften = value;
            }
        }

        /// <summary>
        /// Each Fahrplan child becomes one item; its register tables are not in the XML and stay
        /// null until RefreshRegisterTable runs on it.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("Fahrplan")]
        public Fahrplan[] Fahrplaene
        {
            get
            {
                return this.fahrplaene;
            }
            set
            {
                this.fahrplaene = value;
            }
        }

        [System.Xml.Serialization.XmlElementAttribute("Fuehrerstand")]
        public Fuehrerstand[] Fuehrerstaende
        {
            get
            {
                return this.fuehrerstaende;
            }
            set
            {
                this.fuehrerstaende = value;
            }
        }

        [System.Xml.Serialization.XmlElementAttribute("Buchfahrplan")]
        public Buchfahrplan[] Buchfahrplaene
        {
            get
            {
                return this.buchfahrplaene;
            }
            set
            {
                this.buchfahrplaene = value;
            }
        }

        /// <summary>
        /// Zug children of the root become Zug objects, while Zug children inside a Fahrplan are
        /// mapped separately to Fahrplan.Zugdateieintrag.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("Zug")]
        public Zug[] Zuege
        {
            get
            {
                return this.zuege;
            }
            set
            {
                this.zuege = value;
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
        /// Reads a whole Zusi document from the stream; XmlSerializer wraps read failures, such as
        /// a time DateTime.Parse rejects, in an InvalidOperationException.
        /// </summary>
        public static Zusi Deserialize(System.IO.Stream stream)
        {
            if (Zusi.Serializer == null)
                Zusi.Serializer = new XmlSerializer(typeof(Zusi));

            return (Zusi)Zusi.Serializer.Deserialize(stream);
        }

        /// <summary>
        /// Writes through a new XmlWriterReplaceTrueFalse around the caller's writer. The wrapper
        /// is not closed here, so the caller keeps owning and closing the writer. Because each call
        /// gets a fresh wrapper, pending-attribute state never carries over between calls.
        /// </summary>
        public void Serialize(XmlWriter stream)
        {
            if (Zusi.Serializer == null)
                Zusi.Serializer = new XmlSerializer(typeof(Zusi));

            Zusi.Serializer.Serialize(new XmlWriterReplaceTrueFalse(stream), this);
        }
    }
}
