/*
 * Tests for Datei: reading installation folders from the registry, resolving a relative name
 * against a list of data folders, loading and reloading content through an optional shared buffer,
 * and NameOnly. NeuerOrdner gives every test its own empty folder under the temp path.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.Win32;
using Xunit;

namespace ZusiCLIProject.FileLibrary.Zusi3.Tests
{
    /// <summary>
    /// Finding the installation and linked files.
    /// </summary>
    public class DateiTests
    {
        internal static string NeuerOrdner()
        {
            // The Guid in "N" form makes the name unique between runs. The folder is left in place
            // after the test.
            return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ZusiLibTest" + Guid.NewGuid().ToString("N"))).FullName;
        }

        [Fact]
        public void GetZusiDataDirsUndExeDirs_LesenBeideSchluesselOhneLeere()
        {
            // Mono's registry emulation keeps its values under this path. A fresh folder keeps the
            // values written here apart from earlier runs.
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", NeuerOrdner());
            Registry.SetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Zusi3", "DatenVerzeichnis", "/daten");
            // The empty Steam value must not appear in the result.
            Registry.SetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Zusi3", "DatenVerzeichnisSteam", "");
            Registry.SetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Zusi3", "DatenVerzeichnisOffiziell", "/offiziell");
            Registry.SetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Zusi3", "ZusiVerzeichnis", "/programm");

            // Values are collected from both the plain SOFTWARE key and the Wow6432Node key.
            Assert.Equal(new[] { "/daten", "/offiziell" }, Datei.GetZusiDataDirs());
            Assert.Equal(new[] { "/programm" }, Datei.GetZusiExeDirs());
        }

        [Fact]
        public void TryFindFirstExistingFile_ErsterOrdnerMitDerDateiGewinnt()
        {
            string a = NeuerOrdner(), b = NeuerOrdner(), c = NeuerOrdner();
            Directory.CreateDirectory(Path.Combine(b, "Routes"));
            File.WriteAllText(Path.Combine(b, "Routes/x.st3"), "");
            File.WriteAllText(Path.Combine(c, "Routes.st3"), "");

            // Folders are searched in the order given, and the hit is returned with backslashes.
            Assert.Equal(b + @"\Routes\x.st3", Datei.TryFindFirstExistingFile(new[] { a, b, c }, @"Routes\x.st3"));
            // When no folder holds the file, the name comes back unchanged. Null becomes "", and
            // "\" stays "\".
            Assert.Equal(@"Routes\y.st3", Datei.TryFindFirstExistingFile(new[] { a, b }, @"Routes\y.st3"));
            Assert.Equal("", Datei.TryFindFirstExistingFile(new[] { a }, null));
            Assert.Equal(@"\", Datei.TryFindFirstExistingFile(new[] { a }, @"\"));
        }

        [Fact]
        public void LoadUndReload_LesenUeberDenPufferUndBehaltenGeladenes()
        {
            string daten = NeuerOrdner();
            File.WriteAllText(Path.Combine(daten, "a.ls3"), "<Zusi><Landschaft><Animation AniBeschreibung=\"Hp0\"/></Landschaft></Zusi>");
            var puffer = new Dictionary<string, Zusi>();
            Datei d1 = new Datei { Dateiname = "a.ls3" }, d2 = new Datei { Dateiname = "a.ls3" };

            d1.Load(new[] { daten }, puffer);
            // The second load with the same buffer must return the very same Zusi object.
            d2.Load(new[] { daten }, puffer);
            Assert.Equal("Hp0", d1.Content.Landschaften[0].Animationen[0].AniBeschreibung);
            Assert.Same(d1.Content, d2.Content);

            File.WriteAllText(Path.Combine(daten, "a.ls3"), "<Zusi><Landschaft/></Zusi>");
            Zusi alt = d1.Content;
            // Load with content already present keeps that content even though the file changed.
            // Only Reload reads the file again.
            d1.Load(new[] { daten }, null);
            Assert.Same(alt, d1.Content);
            d1.Reload(new[] { daten }, null);
            Assert.Null(d1.Content.Landschaften[0].Animationen);

            Datei fehlt = new Datei { Dateiname = "b.ls3" }, leer = new Datei { Dateiname = "" };
            // A name that cannot be found throws. An empty name loads nothing and leaves Content
            // null.
            Assert.Throws<FileNotFoundException>(() => fehlt.Load(new[] { daten }, puffer));
            leer.Load(new[] { daten }, puffer);
            Assert.Null(leer.Content);
        }

        [Fact]
        public void NameOnly_NimmtDenLetztenTeilNachBeidenTrennern()
        {
            // Both "\" and "/" count as separators, and a missing name gives "".
            Assert.Equal("c.xml", new Datei { Dateiname = @"a\b/c.xml" }.NameOnly);
            Assert.Equal(@"\\", new Datei { Dateiname = @"\\" }.NameOnly);
            Assert.Equal("", new Datei().NameOnly);
        }
    }
}
