/*
 * Holds a three-component float position mapped to the XML attributes X, Y and Z, keeping any
 * other attributes and child elements in catch-all arrays.
 */
using System.Xml.Serialization;
using System.Xml;

namespace ZusiCLIProject.FileLibrary.Zusi3
{
    public class Location
    {
        float x;
        [XmlAttribute("X")]
        public float X { get { return x; } set { x = value; } }
        float y;
        [XmlAttribute("Y")]
        public float Y { get { return y; } set { y = value; } }
        float z;
        [XmlAttribute("Z")]
        public float Z { get { return z; } set { z = value; } }

        // Hier sollen nur Elemente laden, für die es in der XSD nicht vorgesehen ist.
        XmlAttribute[] attributes;
        [XmlAnyAttribute()]
        public XmlAttribute[] Attributes
        {
            get { return this.attributes; }
            set { this.attributes = value; }
        }

        XmlElement[] elements;
        /// <summary>
        /// Child elements not mapped to a property are collected here when reading and emitted
        /// again when writing.
        /// </summary>
        [XmlAnyElement()]
        public XmlElement[] Elements
        {
            get { return this.elements; }
            set { this.elements = value; }
        }
    }
}
