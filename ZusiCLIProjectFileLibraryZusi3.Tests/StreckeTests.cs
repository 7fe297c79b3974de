/*
 * Tests for route data. They cover register numbers of route modules and how a timetable maps them
 * to global numbers, looking up elements and references by number (also in other modules), signal
 * frames with animation counts, the packed Signalbild bits of a matrix cell, and UTM conversion.
 * Module files are written to a temp folder and loaded through a shared buffer.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Xunit;

namespace ZusiCLIProject.FileLibrary.Zusi3.Tests
{
    /// <summary>
    /// Registers of a timetable, elements and references, signal animations and pictures, UTM
    /// positions.
    /// </summary>
    public class StreckeTests
    {
        static string Element(int nr, int regNorm, int regGegen)
        {
            // Sets the register numbers for both directions of one element.
            return string.Format("<StrElement Nr=\"{0}\"><InfoNormRichtung Reg=\"{1}\"/><InfoGegenRichtung Reg=\"{2}\"/></StrElement>", nr, regNorm, regGegen);
        }

        [Fact]
        public void Fahrplan_NummeriertDieRegisterAllerModuleFortlaufend()
        {
            string daten = DateiTests.NeuerOrdner();
            File.WriteAllText(Path.Combine(daten, "a.st3"), "<Zusi><Strecke>" + Element(1, 3, 7) + Element(2, 6000, 0) + Element(3, 6002, 3) + "</Strecke></Zusi>");
            File.WriteAllText(Path.Combine(daten, "b.st3"), "<Zusi><Strecke>" + Element(1, 2, 4) + "</Strecke></Zusi>");
            File.WriteAllText(Path.Combine(daten, "z.trn"), "<Zusi><Zug/></Zusi>");
            // The third module entry names no file, so it stays unloaded.
            Fahrplan f = ZusiTests.Lies("<Zusi><Fahrplan><StrModul><Datei Dateiname=\"a.st3\"/></StrModul><StrModul><Datei Dateiname=\"b.st3\"/></StrModul><StrModul><Datei Dateiname=\"\"/></StrModul>" +
                "<Zug><Datei Dateiname=\"z.trn\"/></Zug></Fahrplan></Zusi>").Fahrplaene[0];

            var puffer = new Dictionary<string, Zusi>();
            // The buffer ends up with a.st3, b.st3 and z.trn. The module entry with an empty name
            // adds nothing.
            f.LoadStr(new[] { daten }, puffer);
            f.LoadZug(new[] { daten }, puffer);
            Assert.Equal(3, puffer.Count);
            Strecke a = f.Streckendateien[0].Datei.Content.Strecken[0], b = f.Streckendateien[1].Datei.Content.Strecken[0];
            a.RefreshRegisterById();
            b.RefreshRegisterById();
            // Register 3 is used twice in a: by element 1 in the normal direction and by element 3
            // in the opposite direction. The value 0 of element 2 is not counted.
            Assert.Equal(2, a.RegisterById[3].Length);
            // In the test data, 3 to 7 count as manual registers and 6000 to 6002 as automatic
            // ones.
            Assert.Equal(new[] { 3, 7, 6000, 6002 }, new[] { a.MinUsedManualRegister, a.MaxUsedManualRegister, a.MinUsedAutoRegister, a.MaxUsedAutoRegister });

            f.RefreshRegisterTable();
            // Global numbers run on from module to module, and gaps inside a module's range are
            // kept. Manual 3 to 7 of a become 0 to 4, then 2 to 4 of b become 5 to 7. Automatic
            // 6000 to 6002 become 5001 to 5003.
            Assert.Equal(new Dictionary<int, int> { { 3, 0 }, { 7, 4 }, { 6000, 5001 }, { 6002, 5003 } }, f.StrRegisterToGlobal[a]);
            Assert.Equal(new Dictionary<int, int> { { 2, 5 }, { 4, 7 } }, f.StrRegisterToGlobal[b]);
            // Global 7 is register 4 of b, which was set on InfoGegenRichtung and is therefore
            // reached as BlueDirectionInfo.
            Assert.Same(b.Streckenelemente[0].BlueDirectionInfo, f.SimRegisterById[7][0].DestElementInfo);

            File.WriteAllText(Path.Combine(daten, "b.st3"), "<Zusi><Strecke/></Zusi>");
            // Reload with a null buffer re-reads the changed b.st3.
            f.ReloadStr(new[] { daten }, null);
            f.ReloadZug(new[] { daten }, null);
            Assert.Null(f.Streckendateien[1].Datei.Content.Strecken[0].Streckenelemente);
            f.Streckendateien = null;
            // Without any route modules the global table ends up null.
            f.RefreshRegisterTable();
            Assert.Null(f.SimRegisterById);
        }

        /// <summary>
        /// Reference 1 has StrNorm set and reference 2 does not. The route starts at local
        /// reference 1 and ends at reference 9 in the module b.st3.
        /// </summary>
        const string Referenzen =
            "<Zusi><Strecke><ReferenzElemente ReferenzNr=\"1\" StrElement=\"5\" StrNorm=\"1\"/><ReferenzElemente ReferenzNr=\"2\" StrElement=\"5\"/>" +
            "<StrElement Nr=\"5\"><InfoNormRichtung km=\"1\"/><InfoGegenRichtung km=\"2\"/></StrElement>" +
            "<Fahrstrasse><FahrstrStart Ref=\"1\"/><FahrstrZiel Ref=\"9\"><Datei Dateiname=\"b.st3\"/></FahrstrZiel></Fahrstrasse></Strecke></Zusi>";

        [Fact]
        public void Referenzen_FuehrenZuElementUndRichtung_AuchInFremdmodulen()
        {
            Strecke s = ZusiTests.Lies(Referenzen).Strecken[0];
            // This lookup works even before RefreshBuffer has been called.
            Assert.Equal(2, s.Get_ReferenzById(2).ReferenzNr);
            s.RefreshBuffer();
            Assert.Same(s.Streckenelemente[0], s.Get_ElementById(5));
            Assert.Null(s.Get_ElementById(6));
            Assert.Null(s.Get_ReferenzById(3));

            s.Referenzen[0].Load(s);
            s.Referenzen[1].Load(s);
            // StrNorm="1" leads to the green (normal) direction, and a missing StrNorm to the blue
            // one.
            Assert.Same(s.Streckenelemente[0].GreenDirectionInfo, s.Referenzen[0].Destination);
            Assert.Same(s.Streckenelemente[0].BlueDirectionInfo, s.Referenzen[1].Destination);

            Strecke.Fahrstrasse fs = s.Fahrstrassen[0];
            fs.Startpunkte[0].Load(s);
            Assert.Same(s.Referenzen[0], fs.Startpunkte[0].Destination);
            fs.Zielpunkte[0].Datei.Content = ZusiTests.Lies("<Zusi><Strecke><ReferenzElemente ReferenzNr=\"8\"/></Strecke><Strecke><ReferenzElemente ReferenzNr=\"9\"/></Strecke></Zusi>");
            // The target number is looked up in every Strecke of the linked file, and here it is
            // found in the second one.
            fs.Zielpunkte[0].Load(s);
            Assert.Same(fs.Zielpunkte[0].Datei.Content.Strecken[1].Referenzen[0], fs.Zielpunkte[0].Destination);
        }

        [Fact]
        public void RefreshBuffer_MeldetDoppelteNummern()
        {
            Strecke s = ZusiTests.Lies(Referenzen.Replace("ReferenzNr=\"2\"", "ReferenzNr=\"1\"")).Strecken[0];
            Assert.Equal("Referenz 1 ist doppelt", Assert.Throws<ArgumentException>(() => s.RefreshBuffer()).Message);
            s = ZusiTests.Lies(Referenzen.Replace("</StrElement>", "</StrElement><StrElement Nr=\"5\"/>")).Strecken[0];
            // Without an explicit RefreshBuffer, the buffer is built on first use and reports the
            // duplicate element.
            Assert.Equal("Streckenelement 5 ist doppelt", Assert.Throws<ArgumentException>(() => s.UpdateBufferIfInvalidated()).Message);
        }

        [Fact]
        public void Signal_ZaehltAnimationenJeFrameUndPacktSignalbilder()
        {
            // Three frames: one with an empty Datei, a model whose Animationen="1" is preset, and
            // a mast without animations.
            Strecke.Signal sig = ZusiTests.Lies(
                "<Zusi><Strecke><StrElement><InfoNormRichtung><Signal>" +
                "<SignalFrame><Datei/></SignalFrame><SignalFrame Animationen=\"1\"><Datei Dateiname=\"s.ls3\"/></SignalFrame><SignalFrame><Datei Dateiname=\"m.ls3\"/></SignalFrame>" +
                "<MatrixEintrag Signalbild=\"5\"/></Signal></InfoNormRichtung></StrElement></Strecke></Zusi>").Strecken[0].Streckenelemente[0].GreenDirectionInfo.Signale[0];
            Strecke.Signal.Frame leer = sig.Dateilinks[0], modell = sig.Dateilinks[1], mast = sig.Dateilinks[2];
            modell.Datei.Content = ZusiTests.Lies("<Zusi><Landschaft><Animation AniBeschreibung=\"Hp0\"/></Landschaft><Landschaft/><Landschaft><Animation AniBeschreibung=\"Hp1\"/><Animation AniBeschreibung=\"Zs1\"/></Landschaft></Zusi>");
            mast.Datei.Content = ZusiTests.Lies("<Zusi><Landschaft/></Zusi>");

            // An empty frame still yields one entry, "". The model lists the animations of all its
            // landscapes in order and skips the empty one.
            Assert.Equal(new[] { "" }, leer.CalculateAnimationen());
            Assert.Equal(new[] { "Hp0", "Hp1", "Zs1" }, modell.CalculateAnimationen());
            leer.SetAnimationen();
            modell.SetAnimationen();
            mast.SetAnimationen();
            // SetAnimationen leaves the model's preset 1 in place. Only RefreshAnimationen
            // recomputes it to 3.
            Assert.Equal(new int?[] { 1, 1, 0 }, new[] { leer.AnimationenCount, modell.AnimationenCount, mast.AnimationenCount });
            modell.RefreshAnimationen();
            Assert.Equal(3, modell.AnimationenCount);
            // The frames before the mast have 1 + 3 = 4 animations. A frame that does not belong
            // to the signal throws.
            Assert.Equal(4, sig.CountAnimationenBefore(mast));
            Assert.Equal(5, sig.CountAnimationen());
            Assert.Throws<ArgumentOutOfRangeException>(() => sig.CountAnimationenBefore(new Strecke.Signal.Frame()));

            Strecke.Signal.Matrix m = sig.Matrixzellen[0];
            // Signalbild 5 is binary 101, read starting from the lowest bit.
            Assert.Equal(new[] { true, false, true }, m.Signalbild);
            m.Signalbild = new[] { false, true, true, false, false };
            // The bits false, true, true give 2 + 4 = 6, and trailing false entries add nothing.
            Assert.Equal(6, m.SignalbildInternal);
            m.Signalbild = new bool[64];
            m.Signalbild[63] = true;
            // Bit 63 is the sign bit of a long.
            Assert.Equal(long.MinValue, m.SignalbildInternal);
            m.SignalbildInternal = 0;
            Assert.Empty(m.Signalbild);
            m.Signalbild = new bool[65];
            // A long holds only 64 bits, so 65 entries throw when read.
            Assert.Throws<ArgumentOutOfRangeException>(() => m.SignalbildInternal);
        }

        [Fact]
        public void Utm_RechnetInMeterUndSchneidetBeimRueckwegAb()
        {
            // UTM values are in kilometres, so 537 becomes 537000 m.
            Location l = new Strecke.UTM { WE = 537, NS = 5690, Zone = 32, Zone2 = "U" }.ToLocation();
            Assert.Equal(new[] { 537000f, 5690000f, 0f }, new[] { l.X, l.Y, l.Z });
            // The way back divides by 1000 and cuts toward zero: 400999.9 becomes 400 and -1500
            // becomes -1.
            Strecke.UTM u = Strecke.UTM.FromLocationGrob(new Location { X = 400999.9f, Y = -1500f }, 33, "T");
            Assert.Equal(new object[] { 400, -1, 33, "T" }, new object[] { u.WE, u.NS, u.Zone, u.Zone2 });
        }
    }
}
