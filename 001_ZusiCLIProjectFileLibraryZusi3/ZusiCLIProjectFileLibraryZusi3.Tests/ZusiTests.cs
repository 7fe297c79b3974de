using System.IO;
using System.Text;
using System.Xml;
using Xunit;

namespace ZusiCLIProject.FileLibrary.Zusi3.Tests
{
    public class ZusiTests
    {
        internal static Zusi Lies(string xml)
        {
            return Zusi.Deserialize(new MemoryStream(Encoding.UTF8.GetBytes(xml)));
        }

        internal static string Schreibe(Zusi z)
        {
            StringBuilder sb = new StringBuilder();
            using (XmlWriter w = XmlWriter.Create(sb, new XmlWriterSettings { OmitXmlDeclaration = true }))
                z.Serialize(w);
            return sb.ToString();
        }

        [Fact]
        public void Strecke_LesenUndSchreiben_EinsNullUndOhneNullwerte()
        {
            Zusi z = Lies(
                "<Zusi><Info DateiTyp=\"Strecke\" Version=\"A.1\"/><Strecke>" +
                "<Datei Dateiname=\"Routes\\a.ls3\" NurInfo=\"1\"/>" +
                "<UTM UTM_WE=\"537\" UTM_NS=\"5690\" UTM_Zone=\"32\" UTM_Zone2=\"U\"/>" +
                "<StrElement Nr=\"7\" Anschluss=\"0\" Neu=\"x\"><g X=\"1.5\" Y=\"0\"/>" +
                "<InfoNormRichtung vMax=\"22.2\" km=\"0\" pos=\"1\" Reg=\"5001\">" +
                "<Signal Signalname=\"A\" Stellwerk=\"Af\" SignalTyp=\"0\"/></InfoNormRichtung></StrElement>" +
                "</Strecke></Zusi>");

            Strecke s = z.Strecken[0];
            Assert.True(s.LandschaftsDatei.NurInfo);
            Assert.Equal(537, s.UTMPoint.WE);
            Assert.True(s.Streckenelemente[0].GreenDirectionInfo.KilometrierungPositiv);
            Assert.Equal("Af", s.Streckenelemente[0].GreenDirectionInfo.Signale[0].Stellwerk);

            s.Streckenelemente[0].GreenDirectionInfo.KilometrierungPositiv = false;
            s.Streckenelemente[0].GreenDirectionInfo.KoppelWeicheNorm = true;
            string xml = Schreibe(z);

            Assert.Equal(
                "<Zusi><Info DateiTyp=\"Strecke\" Version=\"A.1\" /><Strecke>" +
                "<Datei NurInfo=\"1\" Dateiname=\"Routes\\a.ls3\" />" +
                "<StrElement Nr=\"7\" Neu=\"x\"><g X=\"1.5\" />" +
                "<InfoNormRichtung KoppelWeicheNorm=\"1\" Reg=\"5001\" vMax=\"22.2\"><Signal Signalname=\"A\" Stellwerk=\"Af\" /></InfoNormRichtung></StrElement>" +
                "<UTM UTM_WE=\"537\" UTM_NS=\"5690\" UTM_Zone=\"32\" UTM_Zone2=\"U\" />" +
                "</Strecke></Zusi>", xml);
        }
    }
}
