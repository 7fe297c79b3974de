Imports System.IO
Imports System.Reflection

''' <summary>Stellwerke sammeln (all or picked modules), Stw-Positionen and Streckenelemente sammeln on two small route modules.</summary>
Public Class SammelTests
    ''' <summary>
    ''' Fresh installation per test, holding the modules and landscapes written below.
    ''' </summary>
    Private ReadOnly inst As New Installation()

    ''' <summary>
    ''' A bare signal; only its Stellwerk matters for collecting.
    ''' </summary>
    Private Shared Function Signal(stw As String) As XElement
        Return <Signal Signalname="1" Stellwerk=<%= stw %>/>
    End Function

    ''' <summary>
    ''' Module a names the Stellwerke Af (twice), Bf, BÜ 1, Sbk 12, LZB-Bk 3 and an empty one, plus
    ''' two Streckenstandorte; b names Af and Cf. Both give a UTM origin in kilometres: a at
    ''' 537/5690, b at 538/5690.
    ''' </summary>
    Public Sub New()
        inst.Schreibe("Routes\Deutschland\A\a.st3",
            <Zusi><Strecke>
                <Datei Dateiname="Routes\Deutschland\A\a.ls3"/>
                <StreckenStandort StrInfo="Fdl Af"><p X="10" Y="20" Z="1"/></StreckenStandort>
                <StreckenStandort StrInfo="Bahnsteig"><p X="50"/></StreckenStandort>
                <StrElement Nr="1"><InfoNormRichtung><%= Signal("Af") %><%= Signal("BÜ 1") %></InfoNormRichtung>
                    <InfoGegenRichtung><%= Signal("Bf") %><%= Signal("Sbk 12") %></InfoGegenRichtung></StrElement>
                <StrElement Nr="2"><InfoNormRichtung><%= Signal("LZB-Bk 3") %><%= Signal("") %><%= Signal("Af") %></InfoNormRichtung></StrElement>
                <StrElement Nr="3"/>
                <UTM UTM_WE="537" UTM_NS="5690" UTM_Zone="32" UTM_Zone2="U"/>
            </Strecke></Zusi>.ToString())
        inst.Schreibe("Routes\Deutschland\B\b.st3",
            <Zusi><Strecke>
                <Datei Dateiname="Routes\Deutschland\B\b.ls3"/>
                <StrElement Nr="5"><InfoGegenRichtung><%= Signal("Af") %><%= Signal("Cf") %></InfoGegenRichtung></StrElement>
                <UTM UTM_WE="538" UTM_NS="5690" UTM_Zone="32" UTM_Zone2="U"/>
            </Strecke></Zusi>.ToString())
        ' a.ls3 links bahnhof.ls3 three times: at 200/100, inside group Gruppe, and rotated.
        inst.Schreibe("Routes\Deutschland\A\a.ls3",
            <Zusi><Landschaft>
                <Verknuepfte><Datei Dateiname="Routes\Deutschland\A\bahnhof.ls3"/><p X="200" Y="100"/><phi/></Verknuepfte>
                <Verknuepfte GruppenName="Gruppe"><Datei Dateiname="Routes\Deutschland\A\bahnhof.ls3"/><p/><phi/></Verknuepfte>
                <Verknuepfte><Datei Dateiname="Routes\Deutschland\A\bahnhof.ls3"/><p/><phi Z="1.5"/></Verknuepfte>
            </Landschaft></Zusi>.ToString())
        ' bahnhof.ls3 holds the Stellwerk_Af model at 10/5/2 and one other house.
        inst.Schreibe("Routes\Deutschland\A\bahnhof.ls3",
            <Zusi><Landschaft>
                <Verknuepfte><Datei Dateiname="Lod\Stellwerk_Af.ls3"/><p X="10" Y="5" Z="2"/><phi/></Verknuepfte>
                <Verknuepfte><Datei Dateiname="Lod\Bestwig_Haus.ls3"/><p X="1"/><phi/></Verknuepfte>
            </Landschaft></Zusi>.ToString())
        ' b's landscape links only an empty tile inside a group.
        inst.Schreibe("Routes\Deutschland\B\b.ls3",
            <Zusi><Landschaft>
                <Verknuepfte GruppenName="Kachel"><Datei Dateiname="Routes\Deutschland\B\kachel.ls3"/><p/><phi/></Verknuepfte>
            </Landschaft></Zusi>.ToString())
        inst.Schreibe("Routes\Deutschland\B\kachel.ls3", <Zusi><Landschaft/></Zusi>.ToString())
    End Sub

    ''' <summary>
    ''' Lists each occurrence as Stellwerk:Vorhanden name@module file name; backslashes become
    ''' slashes so Path.GetFileName can split the path on Unix.
    ''' </summary>
    Private Function Vorkommen() As String()
        Dim doc = inst.Lies("StellwerkList.xml")
        Return doc.SelectNodes("//Stellwerk/Vorhanden").Cast(Of XmlElement).Select(
            Function(v) CType(v.ParentNode, XmlElement).GetAttribute("Name") & ":" & v.GetAttribute("Name") & "@" & Path.GetFileName(v.GetAttribute("Modul").Replace("\", "/"))).ToArray()
    End Function

    <Fact>
    Public Sub Button1_SammeltAusContentRoutes_OhneBlockstellen_UndNurEinmal()
        ' content_Routes.txt lists absolute paths, an .ls3 among them, which adds nothing.
        inst.Schreibe("content_Routes.txt", String.Join(Environment.NewLine,
            {inst.Daten & "\Routes\Deutschland\A\a.st3", inst.Daten & "\Routes\Deutschland\A\a.ls3", inst.Daten & "\Routes\Deutschland\B\b.st3"}))
        Using form As New Form1()
            ' Three Stellwerke Af, Bf and Cf are found, while BÜ, Sbk, LZB-Bk and the empty name
            ' are not collected. Af twice in a counts once, so there are four occurrences in all.
            Assert.Equal({"3 neue Stellwerke, 4 neue Vorkommen aufgesammelt"}, Installation.Klicke(form, "Button1_Click"))
            Assert.Equal({"Af:Af@a.st3", "Af:Af@b.st3", "Bf:Bf@a.st3", "Cf:Cf@b.st3"}, Vorkommen().OrderBy(Function(s) s))
            ' A second run finds everything already listed.
            Assert.Equal({"0 neue Stellwerke, 0 neue Vorkommen aufgesammelt"}, Installation.Klicke(form, "Button1_Click"))
        End Using
        Dim doc = inst.Lies("StellwerkList.xml")
        ' New Stellwerke get Bauform ???, and the newly made list receives two Gr0 and two
        ' Nebenrot replacement entries.
        Assert.Equal("???", doc.SelectSingleNode("//Stellwerk[@Name='Af']/@Bauform").Value)
        Assert.Equal(2, doc.SelectNodes("//Gr0Ersetzungseintrag").Count)
        Assert.Equal(2, doc.SelectNodes("//NebenrotErsetzungseintrag").Count)
    End Sub

    <Fact>
    Public Sub Button1_DurchsuchtOhneContentRoutesDenRoutesOrdner()
        Using form As New Form1()
            ' Without content_Routes.txt the Routes folder is searched, giving the same four
            ' occurrences.
            Assert.Equal({"3 neue Stellwerke, 4 neue Vorkommen aufgesammelt"}, Installation.Klicke(form, "Button1_Click"))
        End Using
        Assert.Equal({"Af:Af@a.st3", "Af:Af@b.st3", "Bf:Bf@a.st3", "Cf:Cf@b.st3"}, Vorkommen().OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub Button8_SammeltNurDieGewaehltenModule()
        ' As Button8_Click does with the dialog's file names: the data folder taken out.
        Dim gewaehlt As String = Path.Combine(inst.Daten, "Routes/Deutschland/B/b.st3").Replace(inst.Daten, "")
        Using form As New Form1()
            ' SammleStellwerke is called directly with the picked list, bypassing the file dialog
            ' of Button8_Click.
            Dim methode = GetType(Form1).GetMethod("SammleStellwerke", BindingFlags.NonPublic Or BindingFlags.Instance)
            Assert.Equal({"2 neue Stellwerke, 2 neue Vorkommen aufgesammelt"},
                         Installation.Beantworte(Sub() methode.Invoke(form, {New String() {gewaehlt}})))
        End Using
        ' Only b's Stellwerke Af and Cf are collected.
        Assert.Equal({"Af:Af@b.st3", "Cf:Cf@b.st3"}, Vorkommen().OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub Button10_SammeltBlickpunkteUndLandschaftsLinksMitUtmUrsprung()
        inst.Schreibe("StellwerkList.xml",
            <StellwerksListe>
                <Stellwerk Name="Af" Bauform="Sp Dr S60"><Vorhanden Name="Af" Modul="Routes\Deutschland\A\a.st3"/></Stellwerk>
                <Stellwerk Name="Cf" Bauform="E43"><Vorhanden Name="Cf" Modul="Routes\Deutschland\B\b.st3"/></Stellwerk>
            </StellwerksListe>.ToString())
        Using form As New Form1()
            ' Two positions are found, the Fdl Af standpoint and the Stellwerk_Af link; a second
            ' run adds nothing.
            Assert.Equal({"2 neue Positionen aufgesammelt"}, Installation.Klicke(form, "Button10_Click"))
            Assert.Equal({"0 neue Positionen aufgesammelt"}, Installation.Klicke(form, "Button10_Click"))
            ' A landscape without links, and a module left out by Einzelabfrage.
            inst.Schreibe("Routes\Deutschland\B\b.ls3", <Zusi><Landschaft/></Zusi>.ToString())
            ' With Einzelabfrage each module is asked for in turn. a is declined and b's landscape
            ' now has no links, so nothing new is found.
            CType(form.Controls("CheckBox1"), CheckBox).Checked = True
            Assert.Equal({"Soll Routes\Deutschland\A\a.st3 ausgewertet werden?", "Soll Routes\Deutschland\B\b.st3 ausgewertet werden?", "0 neue Positionen aufgesammelt"},
                         Installation.Klicke(form, "Button10_Click", Function(f, text) If(text.Contains("a.st3"), DialogResult.No, DialogResult.Yes)))
        End Using
        ' Positions are stored under a Stellwerk named <Platzhalter Stellwerkspositionen>.
        Dim orte = inst.Lies("StellwerkList.xml").SelectNodes("//Stellwerk[@Name='<Platzhalter Stellwerkspositionen>']/StellwerkLocation").Cast(Of XmlElement).ToArray()
        Assert.Equal(2, orte.Length)
        ' Coordinates add the module's UTM origin in metres to the local point: 537 km plus 10
        ' gives X 537010, and 5690 km plus 20 gives Y 5690020.
        Assert.Equal({"Blickpunkt", "Fdl Af", "537010", "5690020", "1", "32", "U"},
                     {"Typ", "Name", "X", "Y", "Z", "UTM_Zone", "UTM_Zone2"}.Select(Function(a) orte(0).GetAttribute(a)))
        ' Link offsets add up through the nesting: bahnhof at 200/100 plus the model at 10/5 gives
        ' 537210 and 5690105. The other two bahnhof links add no further entry.
        Assert.Equal({"LsLink", "Stellwerk_Af.ls3", "537210", "5690105", "2"},
                     {"Typ", "Name", "X", "Y", "Z"}.Select(Function(a) orte(1).GetAttribute(a)))
        ' Link entries also record the module they were found through.
        Assert.Equal("Routes\Deutschland\A\a.st3", orte(1).GetAttribute("Modul"))
    End Sub

    <Fact>
    Public Sub Button3_SchreibtElementnummernJeVorkommen()
        ' Af occurs in a and in b; Bf's occurrence carries an extra attribute Alt.
        inst.Schreibe("StellwerkList.xml",
            <StellwerksListe>
                <Stellwerk Name="Af" Bauform="Sp Dr S60">
                    <Vorhanden Name="Af" Modul="Routes\Deutschland\A\a.st3"/><Vorhanden Name="Af" Modul="Routes\Deutschland\B\b.st3"/>
                </Stellwerk>
                <Stellwerk Name="Bf" Bauform="E43"><Vorhanden Name="Bf" Modul="Routes\Deutschland\A\a.st3" Alt="x"/></Stellwerk>
            </StellwerksListe>.ToString())
        Using form As New Form1()
            Assert.Equal({"Zu 2 Stellwerken Elemente aufgesammelt."}, Installation.Klicke(form, "Button3_Click"))
        End Using
        Dim doc = inst.Lies("StellwerkList-MitEle.xml")
        ' Each occurrence gets the comma-joined numbers of the elements where its Stellwerk has a
        ' signal: Af in a at 1 and 2, Af in b at 5, Bf in a at 1.
        Assert.Equal({"1,2", "5", "1"}, doc.SelectNodes("//Vorhanden/@Elemente").Cast(Of XmlAttribute).Select(Function(a) a.Value))
        ' Other attributes of an occurrence are kept.
        Assert.Equal("x", doc.SelectSingleNode("//Stellwerk[@Name='Bf']/Vorhanden/@Alt").Value)
        ' The result goes to StellwerkList-MitEle.xml, and the source list stays without Elemente.
        Assert.Null(inst.Lies("StellwerkList.xml").SelectSingleNode("//@Elemente"))
    End Sub
End Class
