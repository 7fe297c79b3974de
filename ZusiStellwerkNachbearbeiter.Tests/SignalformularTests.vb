Imports System.IO

''' <summary>FormConditionalSigReplace and FormIndusiDiagnose on modules the tests write.</summary>
Public Class SignalformularTests
    Implements IDisposable

    ''' <summary>
    ''' A new instance is created for each test, so every test writes its modules and models into
    ''' its own installation through Schreibe and reads results back with Lies.
    ''' </summary>
    Private ReadOnly inst As New Installation()
    ''' <summary>
    ''' Every form opened through Oeffne is kept here so that Dispose can release it after the test.
    ''' </summary>
    Private ReadOnly formulare As New List(Of Form)

    Public Sub Dispose() Implements IDisposable.Dispose
        formulare.ForEach(Sub(f) f.Dispose())
    End Sub

    ''' <summary>
    ''' Builds one frame per model path, each with a Datei and a p X="1" position, followed by the
    ''' given matrix rows. A Nothing path gives a Datei without Dateiname, which is why D is
    ''' reported with only "Mast.ls3".
    ''' </summary>
    Private Shared Function Signal(name As String, modelle As String(), ParamArray zeilen As XElement()) As XElement
        Return <Signal NameBetriebsstelle="X" Signalname=<%= name %>>
                   <%= From m In modelle Select <SignalFrame><Datei Dateiname=<%= m %>/><p X="1"/></SignalFrame> %>
                   <%= zeilen %>
               </Signal>
    End Function

    ''' <summary>
    ''' Passes the handler name to Installation.Oeffne and registers the form so that it is disposed
    ''' even when an assertion fails.
    ''' </summary>
    Private Function Oeffne(Of T As Form)(handler As String) As T
        Dim f As T = Installation.Oeffne(Of T)(handler)
        formulare.Add(f)
        Return f
    End Function

    ' --- FormConditionalSigReplace ---

    Private Const Vsig As String = "Signals\Vsig.lod.ls3", Zusatz As String = "Signals\Zusatz.lod.ls3", Mast As String = "Signals\Mast.ls3", Kennlicht As String = "Signals\Kennlicht.ls3"

    ''' <summary>
    ''' Of the four signals, A and C carry the searched Vsig model without the condition model
    ''' Zusatz. D has no Vsig, and B already has both models and no rows. A's last row also carries
    ''' an Er 29 event with Wert 4.
    ''' </summary>
    Private Sub SchreibeStrecke()
        inst.Schreibe(Mast, Installation.Modell())
        inst.Schreibe(Vsig, Installation.Modell("Vr0", "Vr1"))
        inst.Schreibe(Zusatz, Installation.Modell("Zs3v"))
        inst.Schreibe(Kennlicht, Installation.Modell("Kennlicht"))
        inst.Schreibe("Routes\A.st3",
            <Zusi><Strecke>
                <StrElement Nr="1"><InfoNormRichtung><%= Signal("A", {Mast, Vsig, Kennlicht}, <MatrixEintrag Signalbild="3"/>, <MatrixEintrag Signalbild="2"/>, <MatrixEintrag Signalbild="13"><Ereignis Er="29" Wert="4"/></MatrixEintrag>) %>
                    <%= Signal("D", {Nothing, Mast}, <MatrixEintrag Signalbild="3"/>) %></InfoNormRichtung></StrElement>
                <StrElement Nr="2"><InfoGegenRichtung><%= Signal("B", {Vsig, Zusatz}) %></InfoGegenRichtung></StrElement>
                <StrElement Nr="3"><InfoGegenRichtung><%= Signal("C", {Mast, Vsig, Kennlicht}, <MatrixEintrag Signalbild="9"/>) %></InfoGegenRichtung></StrElement>
            </Strecke></Zusi>.ToString())
    End Sub

    ''' <summary>
    ''' Fills in the form, or lets btnStrEl build the element list when elemente is Nothing, then
    ''' saves to A_neu.st3. Each saved signal is rendered as "Name: files rows", and every row is
    ''' its Signalbild followed by "/Er=WertBeschr" for each event, so "13/29=4" is Signalbild 13
    ''' with Er 29 and Wert 4.
    ''' </summary>
    Private Function Ersetzung(Optional elemente As String = Nothing, Optional ersetzen As Boolean = False, Optional anzahl As Integer = 1, Optional werte As String = Nothing) As String()
        Dim f = Oeffne(Of FormConditionalSigReplace)("Button11_Click")
        f.Controls("txtSt3Open").Text = inst.Daten & "\Routes\A.st3"
        f.Controls("txtSt3Save").Text = inst.Daten & "\Routes\A_neu.st3"
        f.Controls("txtSigSuch").Text = Vsig
        f.Controls("txtCond").Text = Zusatz
        f.Controls("txtSigNeu").Text = Zusatz
        If elemente Is Nothing Then
            Installation.Klicke(f, "btnStrEl_Click")
        Else
            f.Controls("txtStrEl").Text = elemente
        End If
        CType(f.Controls("radioReplace"), RadioButton).Checked = ersetzen
        CType(f.Controls("numAni"), NumericUpDown).Value = anzahl
        If werte IsNot Nothing Then f.Controls("txtAniReplace").Text = werte
        Installation.Klicke(f, "btnSave_Click")
        ' Backslashes become slashes before GetFileName, so only the file name is shown for each
        ' frame.
        Return inst.Lies("Routes\A_neu.st3").SelectNodes("//Signal").Cast(Of XmlElement).Select(
            Function(s) s.GetAttribute("Signalname") & ": " & String.Join(",", s.SelectNodes("SignalFrame/Datei/@Dateiname").Cast(Of XmlAttribute).Select(Function(a) Path.GetFileName(a.Value.Replace("\", "/")))) & " " &
                String.Join(" ", s.SelectNodes("MatrixEintrag").Cast(Of XmlElement).Select(Function(m) m.GetAttribute("Signalbild") &
                    String.Concat(m.SelectNodes("Ereignis").Cast(Of XmlElement).Select(Function(ev) "/" & ev.GetAttribute("Er") & "=" & ev.GetAttribute("Wert") & ev.GetAttribute("Beschr")))))).ToArray()
    End Function

    <Fact>
    Public Sub FormConditionalSigReplace_SuchtElementeUndErgaenztSignale()
        SchreibeStrecke()
        Dim f = Oeffne(Of FormConditionalSigReplace)("Button11_Click")
        ' Before the test sets its own module, the form opens with a preset route path below the
        ' data directory.
        Assert.Equal(inst.Daten & "\Routes\Deutschland\32U_0005_0060\000504_006037_Husum\Husum_2006.st3", f.Controls("txtSt3Open").Text)
        f.Controls("txtSt3Open").Text = inst.Daten & "\Routes\A.st3"
        f.Controls("txtSigSuch").Text = Vsig
        f.Controls("txtCond").Text = Zusatz
        Installation.Klicke(f, "btnStrEl_Click")
        ' Only A and C are listed. B already carries Zusatz and D lacks Vsig, and the "g" and "b"
        ' letters follow InfoNormRichtung and InfoGegenRichtung.
        Assert.Equal("0001 g  //X A" & Environment.NewLine & "0003 b  //X C", f.Controls("txtStrEl").Text)

        ' In the default mode Zusatz is inserted after Vsig. On A, rows 3 and 2 stay the same, 13
        ' becomes 21, the Er 29 value rises from 4 to 5, and an Er 19 note records the old value.
        ' C's 9 becomes 17.
        Assert.Equal({"A: Mast.ls3,Vsig.lod.ls3,Zusatz.lod.ls3,Kennlicht.ls3 3 2 21/29=5/19=ZusiStellwerkNachbearbeiter: SignalbildWertErhöht: 29, Beschr: , Alter Wert: 4",
                      "D: Mast.ls3 3", "B: Vsig.lod.ls3,Zusatz.lod.ls3 ", "C: Mast.ls3,Vsig.lod.ls3,Zusatz.lod.ls3,Kennlicht.ls3 17"}, Ersetzung())
        ' The inserted third frame of A has the same p X value of 1 as the frames that Signal
        ' wrote.
        Assert.Equal("1", inst.Lies("Routes\A_neu.st3").SelectSingleNode("//Signal[@Signalname='A']/SignalFrame[3]/p/@X").Value)
    End Sub

    <Fact>
    Public Sub FormConditionalSigReplace_ErsetztNurDasModell()
        SchreibeStrecke()
        ' With replace mode and count 0 on A alone, only Vsig is swapped for Zusatz. The rows,
        ' including 13/29=4, stay as they were, no note is added, and C is left untouched.
        Assert.Equal({"A: Mast.ls3,Zusatz.lod.ls3,Kennlicht.ls3 3 2 13/29=4", "D: Mast.ls3 3", "B: Vsig.lod.ls3,Zusatz.lod.ls3 ", "C: Mast.ls3,Vsig.lod.ls3,Kennlicht.ls3 9"},
                     Ersetzung("0001 g  //X A", ersetzen:=True, anzahl:=0))
    End Sub

    ''' <summary>
    ''' Each case gives the count, the optional value mapping, and the expected start of A's line:
    ''' 3, 2 and 13 become 11, 10 and 21; then 7, 6 and 9; then 3, 2 and 5. The Er 29 value moves to
    ''' 5, 4 and 3.
    ''' </summary>
    <Theory>
    <InlineData(1, "1->3", "A: Mast.ls3,Zusatz.lod.ls3,Kennlicht.ls3 11 10 21/29=5")>
    <InlineData(0, "1->2", "A: Mast.ls3,Zusatz.lod.ls3,Kennlicht.ls3 7 6 9/29=4")>
    <InlineData(-1, Nothing, "A: Mast.ls3,Zusatz.lod.ls3,Kennlicht.ls3 3 2 5/29=3")>
    Public Sub FormConditionalSigReplace_VerschiebtUndBelegtSpaltenUm(anzahl As Integer, werte As String, erwartet As String)
        SchreibeStrecke()
        Dim signale = Ersetzung("0001 g  //X A", ersetzen:=True, anzahl:=anzahl, werte:=werte)
        Assert.StartsWith(erwartet, signale(0))
        ' Whatever the count, a note that ends with the old Er 29 value of 4 is appended.
        Assert.EndsWith("Alter Wert: 4", signale(0))
        ' D, on the same element without the searched model, stays as it was.
        Assert.Equal("D: Mast.ls3 3", signale(1))
        ' GetAttribute returns an empty string when the attribute is absent, so the replaced frame
        ' must carry no Animationen attribute.
        Assert.Equal("", CType(inst.Lies("Routes\A_neu.st3").SelectSingleNode("//Signal[@Signalname='A']/SignalFrame[2]"), XmlElement).GetAttribute("Animationen"))
    End Sub

    <Fact>
    Public Sub FormConditionalSigReplace_ZeileOhneRichtungWirdAbgewiesen()
        SchreibeStrecke()
        ' A line without a direction letter makes the save throw, and no output module is written.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() Ersetzung("0001  //X A"))
        Assert.False(File.Exists(Path.Combine(inst.Daten, "Routes/A_neu.st3")))
    End Sub

    ' --- FormIndusiDiagnose ---

    Private Const Magnet As String = "Signals\Indusi\Magnet.ls3"

    ''' <summary>
    ''' S1 and S2 have a main signal model plus the magnet, S3 has a distant signal model plus the
    ''' magnet, and S4 has no magnet. S2's row already carries Er 2000, and element 1 also holds an
    ''' unrelated event 3001.
    ''' </summary>
    Private Sub SchreibeIndusiStrecke()
        inst.Schreibe(Magnet, Installation.Modell())
        inst.Schreibe("Signals\Hsig.lod.ls3", Installation.Modell("Hp0", "Hp1"))
        inst.Schreibe("Signals\Vsig.lod.ls3", Installation.Modell("Vr0", "Vr1"))
        inst.Schreibe("Routes\A.st3",
            <Zusi><Strecke>
                <StrElement Nr="1"><InfoNormRichtung><Ereignis Er="3001" Beschr="x"/>
                    <%= Signal("S1", {"Signals\Hsig.lod.ls3", Magnet}, <MatrixEintrag Signalbild="1"/>, <MatrixEintrag Signalbild="2"/>) %>
                    <%= Signal("S2", {"Signals\Hsig.lod.ls3", Magnet}, <MatrixEintrag Signalbild="1"><Ereignis Er="2000"/></MatrixEintrag>) %></InfoNormRichtung></StrElement>
                <StrElement Nr="2"><InfoGegenRichtung>
                    <%= Signal("S3", {"Signals\Vsig.lod.ls3", Magnet}, <MatrixEintrag Signalbild="1"/>) %>
                    <%= Signal("S4", {"Signals\Hsig.lod.ls3"}, <MatrixEintrag Signalbild="1"/>) %></InfoGegenRichtung></StrElement>
            </Strecke></Zusi>.ToString())
        inst.Schreibe("Routes\B.st3", <Zusi><Strecke><StrElement Nr="1"/></Strecke></Zusi>.ToString())
        ' Module A is listed twice with different casing, yet the expected input list names it
        ' only once and places it before B.
        inst.Schreibe("StellwerkList.xml",
            <StellwerksListe>
                <Stellwerk Name="Bf"><Vorhanden Name="Bf" Modul="Routes\B.st3"/></Stellwerk>
                <Stellwerk Name="Af"><Vorhanden Name="Af" Modul="Routes\A.st3"/><Vorhanden Name="Af2" Modul="routes\a.st3"/></Stellwerk>
            </StellwerksListe>.ToString())
    End Sub

    <Fact>
    Public Sub FormIndusiDiagnose_MeldetFehlendeFrequenzenUndLegtKorrekturAb()
        SchreibeIndusiStrecke()
        Dim f = Oeffne(Of FormIndusiDiagnose)("Button12_Click")
        Assert.Equal("Routes\A.st3" & Environment.NewLine & "Routes\B.st3", f.Controls("txtInput").Text)
        Assert.Equal("", f.Controls("txtMagnete").Text)
        ' The magnet path is entered in upper case, and S1 and S3 are still detected, so the
        ' comparison ignores case.
        f.Controls("txtMagnete").Text = Magnet.ToUpper()
        CType(f.Controls("CheckBox1"), CheckBox).Checked = True
        Installation.Klicke(f, "Button1_Click")
        ' S1, S2 and S3 count as Indusi and S4 does not. S2 already has 2000, so only S1 (2000 Hz)
        ' and S3 (1000 Hz) are reported.
        Assert.Equal({"Routes\A.st3", "Fehler 2 bei 3 Indusi und 1 Nicht-Indusi Signalen.",
                      " Signal X S1 @1 hat Magnet und erwartet 2000 Hz", " Signal X S3 @2 hat Magnet und erwartet 1000 Hz oder ähnliches", "", ""},
                     f.Controls("txtOutput").Text.Split({Environment.NewLine}, StringSplitOptions.None))
        Dim korrektur = inst.Lies("Routes\A.st3.Indusikorrekturvorschlag.st3")
        ' The proposal adds 2000 to S1's first row only, keeps S2's 2000, adds 1000 to S3, and
        ' leaves S4 empty.
        Assert.Equal({"1:2000", "2:", "1:2000", "1:1000", "1:"}, korrektur.SelectNodes("//MatrixEintrag").Cast(Of XmlElement).Select(
            Function(m) m.GetAttribute("Signalbild") & ":" & String.Join(",", m.SelectNodes("Ereignis/@Er").Cast(Of XmlAttribute).Select(Function(a) a.Value))))
        ' B holds no signals, so no proposal file is written for it.
        Assert.False(File.Exists(Path.Combine(inst.Daten, "Routes/B.st3.Indusikorrekturvorschlag.st3")))
    End Sub

    <Fact>
    Public Sub FormIndusiDiagnose_TestListetEreignisseJeElement()
        SchreibeIndusiStrecke()
        Dim f = Oeffne(Of FormIndusiDiagnose)("Button12_Click")
        ' With "test" in txt2000, the form lists events per element instead of checking: element 1
        ' in direction g has event 3001 with Beschr x, and the counts stay at 0.
        f.Controls("txt2000").Text = "test"
        Installation.Klicke(f, "Button1_Click")
        Assert.Equal({"Routes\A.st3", "Fehler 0 bei 0 Indusi und 0 Nicht-Indusi Signalen.", "1g = 3001(x0)", "1g = 3001(x0)", "", ""},
                     f.Controls("txtOutput").Text.Split({Environment.NewLine}, StringSplitOptions.None))
    End Sub
End Class
