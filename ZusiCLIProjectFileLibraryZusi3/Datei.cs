/*
 * Represents a reference to another Zusi file as stored in XML: the path and info flag are
 * serialized, while the parsed content of the referenced file is loaded on demand. Static helpers
 * read candidate data and program folders from the registry, and TryFindFirstExistingFile resolves
 * a relative path against such folders. Load calls Reload only when nothing is loaded yet. Reload
 * first checks an optional shared cache keyed by the path string, otherwise reads and deserializes
 * the file and adds the result to that cache. Unknown XML attributes and elements are kept so they
 * are written back on serialization.
 */
using System;
using System.Collections;
using System.Xml.Serialization;
using Microsoft.Win32;
using ZusiCLIProject.FileLibrary.Zusi3;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace ZusiCLIProject.FileLibrary.Zusi3
{
    public class Datei
    {
        bool nurInfo;
        [XmlAttribute("NurInfo")]
        public bool NurInfo { get { return nurInfo; } set { nurInfo = value; } }

        string dateiname;
        [XmlAttribute("Dateiname")]
        public string Dateiname { get { return dateiname; } set { dateiname = value; } }

        /// <summary>
        /// Parsed contents of the referenced file; null until Reload fills it, and excluded from
        /// XML so only the path is stored.
        /// </summary>
        Zusi content;
        [XmlIgnore()]
        public Zusi Content
        {
            get { return this.content; }
            set { this.content = value; }
        }
        [XmlIgnore()]
        public string NameOnly
        {
            get
            {
                if (string.IsNullOrEmpty(this.Dateiname))
                    return "";
                // Splits on both slash kinds and returns the last segment, e.g. "Routes\A\b.st3"
                // gives "b.st3"; a name made only of separators yields no parts and is returned as
                // is.
                string[] parts = Dateiname.Split(new char[] { System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar }, StringSplitOptions.RemoveEmptyEntries);
                if (parts.Length == 0)
                    return this.Dateiname;
                return parts[parts.Length - 1];
            }
        }

        /// <summary>
        /// Liefert die in der Registry bekannten Orte für Zusi-Datendateien zurück.
        /// </summary>
        /// <returns></returns>
        public static string[] GetZusiDataDirs()
        {
            // Registry.GetValue returns null for a missing key and the "" default for a missing
            // value; both are removed at the end, so only paths actually set remain, each native
            // view followed by its Wow6432Node view.
            List<string> dirs = new List<string>();
            dirs.Add((string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Zusi3", "DatenVerzeichnis", ""));
            dirs.Add((string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Zusi3", "DatenVerzeichnis", ""));
            dirs.Add((string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Zusi3", "DatenVerzeichnisSteam", ""));
            dirs.Add((string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Zusi3", "DatenVerzeichnisSteam", ""));
            dirs.Add((string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Zusi3", "DatenVerzeichnisOffiziell", ""));
            dirs.Add((string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Zusi3", "DatenVerzeichnisOffiziell", ""));
            dirs.Add((string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Zusi3", "DatenVerzeichnisOffiziellSteam", ""));
            dirs.Add((string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Zusi3", "DatenVerzeichnisOffiziellSteam", ""));
            dirs.RemoveAll(s1 => string.IsNullOrEmpty(s1));
            return dirs.ToArray();
        }

        /// <summary>
        /// Liefert die in der Registry bekannten Orte für Zusi.exe zurück.
        /// </summary>
        /// <returns></returns>
        public static string[] GetZusiExeDirs()
        {
            // Same pattern as GetZusiDataDirs, covering normal, Steam and demo program folders.
            List<string> dirs = new List<string>();
            dirs.Add((string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Zusi3", "ZusiVerzeichnis", ""));
            dirs.Add((string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Zusi3", "ZusiVerzeichnis", ""));
            dirs.Add((string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Zusi3", "ZusiVerzeichnisSteam", ""));
            dirs.Add((string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Zusi3", "ZusiVerzeichnisSteam", ""));
            dirs.Add((string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Zusi3", "ZusiVerzeichnisDemo", ""));
            dirs.Add((string)Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Zusi3", "ZusiVerzeichnisDemo", ""));
            dirs.RemoveAll(s1 => string.IsNullOrEmpty(s1));
            return dirs.ToArray();
        }

        /// <summary>
        /// Versucht einen Dateipfad absolut zu machen, wenn dieser noch nicht absolut ist.
        /// </summary>
        /// <param name="zusiBasepath">Die Ordner in denen nach Dateien gesucht werden soll.</param>
        /// <param name="Dateiname">Der gegebene Dateipfad. Wird ggf. gegen alle Ordner aus
        /// der zusiBasepath Liste gesucht.</param>
        /// <returns></returns>
        public static string TryFindFirstExistingFile(IEnumerable<string> zusiBasepath, string Dateiname)
        {
            // Empty names and a bare separator are not searched and come back unchanged.
            if (!string.IsNullOrEmpty(Dateiname) && Dateiname != @"\" && Dateiname != @"/")
            {
                foreach (string basedir in zusiBasepath)
                {
                    // Joins with a backslash and takes the first folder holding the file, e.g.
                    // folders C:\A, D:\B and name x.st3 test C:\A\x.st3, then D:\B\x.st3.
                    if (System.IO.File.Exists(basedir + @"\" + Dateiname))
                    {
                        return basedir + @"\" + Dateiname;
                    }
                }
            }
            // With no match the name is returned as given, or "" for null.
            return Dateiname ?? "";
        }

        public void Reload(IEnumerable<string> zusiBasepath, Dictionary<string, Zusi> buffer)
        {
            Zusi content = null;
            // The cache is keyed by the raw Dateiname string, so the same file spelled differently
            // is read again.
            if(buffer != null)
                buffer.TryGetValue(Dateiname ?? "", out content);
            // Reads only on a cache miss with a usable name; otherwise Content becomes the cached
            // value or null.
            if (content == null &&
                !string.IsNullOrEmpty(Dateiname) && Dateiname != @"\" && Dateiname != @"/")
            {
                string path = TryFindFirstExistingFile(zusiBasepath, Dateiname);
                // If no folder held the file, OpenRead uses the name as given and throws when it
                // does not exist, leaving Content unchanged.
                System.IO.Stream stream = System.IO.File.OpenRead(path);
                try
                {
                    content = Zusi.Deserialize(stream);
                }
                finally
                {
                    stream.Close(); stream.Dispose();
                }
                // Later Datei objects naming the same path then share this one Zusi instance.
                if (buffer != null)
                    buffer.Add(Dateiname, content);
            }
            // Always overwrites Content, so reloading with an unusable name clears earlier
            // content.
            this.Content = content;
        }
        public void Load(IEnumerable<string> zusiBasepath, Dictionary<string, Zusi> buffer)
        {
            // Once Content is set this does nothing; Reload forces a fresh read.
            if (Content != null)
                return;
            Reload(zusiBasepath, buffer);
        }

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
        /// Unrecognized child elements land here and are written back on serialization.
        /// </summary>
        [XmlAnyElement()]
        public XmlElement[] Elements
        {
            get { return this.elements; }
            set { this.elements = value; }
        }
    }
}
