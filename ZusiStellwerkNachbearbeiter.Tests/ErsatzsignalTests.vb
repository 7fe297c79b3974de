Imports System.IO

''' <summary>Ersatzsignale anpassen (Button4) on two modules and small signal models.</summary>
Public Class ErsatzsignalTests
    ''' <summary>
    ''' Per-test installation; the fake editor and all modules below are written into it.
    ''' </summary>
    Private ReadOnly inst As New Installation()
    ''' <summary>
    ''' File to which the fake Zusi3DEditor appends each argument it is started with, one per line.
    ''' </summary>
    Private ReadOnly aufrufe As String

    ''' <summary>A signal of frames Mast, model, Zs (Zs1, Zs7, Zs8); its second row lights Hp0 and Zs1.</summary>
    Private Shared Function Signal(stw As String, modell As String, Optional animationen As String = Nothing) As XElement
        ' Every signal is named A at Betriebsstelle X; only Stellwerk, model and Animationen
        ' differ, so the Stellwerk's Bauform decides which replacement applies.
        Return <Signal Signalname="A" NameBetriebsstelle="X" Stellwerk=<%= stw %>>
                   <SignalFrame><Datei Dateiname="Signals\Mast.ls3"/></SignalFrame>
                   <SignalFrame Animationen=<%= animationen %>><Datei Dateiname=<%= modell %>/></SignalFrame>
                   <SignalFrame><Datei Dateiname="Signals\Zs.lod.ls3"/></SignalFrame>
                   <MatrixEintrag Signalbild="3"/>
                   <MatrixEintrag Signalbild="11"><Ereignis Er="29" Wert="4"/></MatrixEintrag>
               </Signal>
    End Function

    ''' <summary>
    ''' Builds one installation: a shell-script editor, signal models with known animation counts,
    ''' module a with three signals and module b with one. The Stellwerk list ties Af to Sp Dr S60,
    ''' which supports Nebenrot, and Bf and Cf to E43, which supports Gr0.
    ''' </summary>
    Public Sub New()
        aufrufe = Path.Combine(inst.Programm, "aufrufe.txt")
        ' The editor is a shell script that only logs its arguments, so these tests need sh and
        ' chmod on the machine.
        File.WriteAllText(Path.Combine(inst.Programm, "Zusi3DEditor.exe"), "#!/bin/sh" & vbLf & "printf '%s\n' ""$@"" >> '" & aufrufe & "'" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(inst.Programm, "Zusi3DEditor.exe")).WaitForExit()
        inst.Schreibe("Signals\Mast.ls3", Installation.Modell())
        ' Asig has two animations and Asig-V2 three, with Gr0 added; Esig-V2 likewise adds Hp0
        ' Nebenrot to Esig's two. The count is what Button4 writes as the frame's Animationen
        ' after a swap.
        inst.Schreibe("Signals\Asig.lod.ls3", Installation.Modell("Hp0", "Hp1"))
        inst.Schreibe("Signals\Asig-V2.lod.ls3", Installation.Modell("Hp0", "Hp1", "Gr0"))
        inst.Schreibe("Signals\Esig.lod.ls3", Installation.Modell("Hp0", "Hp1"))
        inst.Schreibe("Signals\Esig-V2.lod.ls3", Installation.Modell("Hp0", "Hp1", "Hp0 Nebenrot"))
        inst.Schreibe("Signals\Zs.lod.ls3", Installation.Modell("Zs1", "Zs7", "Zs8"))
        inst.Schreibe("Routes\A\a.st3",
            <Zusi><Strecke>
                <StrElement Nr="1"><InfoNormRichtung><%= Signal("Bf", "Signals\Asig.lod.ls3") %></InfoNormRichtung></StrElement>
                <StrElement Nr="2"><InfoGegenRichtung><%= Signal("Af", "Signals\Esig.lod.ls3") %></InfoGegenRichtung></StrElement>
                <StrElement Nr="3"><InfoNormRichtung><%= Signal("Af", "Signals\Esig-V2.lod.ls3", "2") %></InfoNormRichtung></StrElement>
            </Strecke></Zusi>.ToString())
        inst.Schreibe("Routes\B\b.st3",
            <Zusi><Strecke>
                <StrElement Nr="1"><InfoGegenRichtung><%= Signal("Cf", "Signals\Asig.lod.ls3") %></InfoGegenRichtung></StrElement>
            </Strecke></Zusi>.ToString())
        ' Replacement entries map an old model to a new one per feature; Gr0 runs both ways, so an
        ' Asig-V2 signal on an E43 Stellwerk can also be turned back into Asig.
        inst.Schreibe("StellwerkList.xml",
            <StellwerksListe>
                <Stellwerk Name="Af" Bauform="Sp Dr S60"><Vorhanden Name="Af" Modul="Routes\A\a.st3"/></Stellwerk>
                <Stellwerk Name="Bf" Bauform="E43"><Vorhanden Name="Bf" Modul="Routes\A\a.st3"/></Stellwerk>
                <Stellwerk Name="Cf" Bauform="E43"><Vorhanden Name="Cf" Modul="Routes\B\b.st3"/></Stellwerk>
                <BauformFeature Name="Sp Dr S60" SupportsHp0NebenrotZs1="true"/>
                <BauformFeature Name="E43" SupportsGr0="true"/>
                <Gr0Ersetzungseintrag OldFile="Signals\Asig.lod.ls3" NewFile="Signals\Asig-V2.lod.ls3"/>
                <Gr0Ersetzungseintrag OldFile="Signals\Asig-V2.lod.ls3" NewFile="Signals\Asig.lod.ls3"/>
                <NebenrotErsetzungseintrag OldFile="Signals\Esig.lod.ls3" NewFile="Signals\Esig-V2.lod.ls3"/>
                <NebenrotErsetzungseintrag OldFile="Signals\Esig-V1.lod.ls3" NewFile="Signals\Esig-V2.lod.ls3"/>
            </StellwerksListe>.ToString())
    End Sub

    ''' <summary>
    ''' Sets the four checkboxes Button4_Click reads and clicks it on a fresh form, returning the
    ''' recorded message texts. CheckBox2 is Gr0, CheckBox3 Nebenrot, CheckBox4 only Zs2 and
    ''' CheckBox1 Einzelabfrage.
    ''' </summary>
    Private Function Klicke(gr0 As Boolean, nebenrot As Boolean, Optional nurZs2 As Boolean = False, Optional einzelabfrage As Boolean = False, Optional antwort As Func(Of Form, String, DialogResult) = Nothing) As List(Of String)
        Using form As New Form1()
            CType(form.Controls("CheckBox2"), CheckBox).Checked = gr0
            CType(form.Controls("CheckBox3"), CheckBox).Checked = nebenrot
            CType(form.Controls("CheckBox4"), CheckBox).Checked = nurZs2
            CType(form.Controls("CheckBox1"), CheckBox).Checked = einzelabfrage
            Return Installation.Klicke(form, "Button4_Click", antwort)
        End Using
    End Function

    ''' <summary>Per signal element: model file, Animationen, row pictures and events (Er=Wert).</summary>
    Private Function Signale(modul As String) As String()
        ' Each line reads: element number, model, Animationen, then rows. The element number is
        ' taken two levels up, and the model is the second frame's file. Animationen is left empty
        ' when absent, giving two spaces. Each matrix row follows as Signalbild:Er=Wert, with Er
        ' 19 events left out because Notizen reads those.
        Return inst.Lies(modul).SelectNodes("//Signal").Cast(Of XmlElement).Select(
            Function(s) CType(s.ParentNode.ParentNode, XmlElement).GetAttribute("Nr") & " " &
                s.SelectSingleNode("SignalFrame[2]/Datei/@Dateiname").Value & " " & s.SelectSingleNode("SignalFrame[2]").Attributes("Animationen")?.Value & " " &
                String.Join(" ", s.SelectNodes("MatrixEintrag").Cast(Of XmlElement).Select(Function(m) m.GetAttribute("Signalbild") & ":" &
                    String.Join(",", m.SelectNodes("Ereignis[@Er!=19]").Cast(Of XmlElement).Select(Function(ev) ev.GetAttribute("Er") & "=" & ev.GetAttribute("Wert")))))).ToArray()
    End Function

    Private Function Notizen(modul As String, pfad As String) As String()
        ' Texts of the Er 19 note events below pfad.
        Return inst.Lies(modul).SelectNodes(pfad & "/Ereignis[@Er='19']/@Beschr").Cast(Of XmlAttribute).Select(Function(a) a.Value).ToArray()
    End Function

    <Fact>
    Public Sub Button4_TauschtSignalmodelleUndPasstSignalbilderAn()
        ' In b the event points at the last column, Zs8.
        inst.Schreibe("Routes\B\b.st3", File.ReadAllText(Path.Combine(inst.Daten, "Routes/B/b.st3")).Replace("Wert=""4""", "Wert=""5"""))
        ' Both features on: Asig on Bf (E43) becomes Asig-V2 and Esig on Af becomes Esig-V2.
        ' Element 3 already has Esig-V2 with Animationen 2 and stays as it was.
        Dim texte = Klicke(True, True)

        ' The new model has one animation more, so Animationen becomes 3 and row 3 stays 3. Row 11
        ' becomes 25, and its event value goes from 4 to 5 because the column it points at moved
        ' by one.
        Assert.Equal({"1 Signals\Asig-V2.lod.ls3 3 3: 25:29=5", "2 Signals\Esig-V2.lod.ls3 3 3: 25:29=5", "3 Signals\Esig-V2.lod.ls3 2 3: 11:29=4"}, Signale("Routes\A\a.st3"))
        ' The raised event value is logged as a note on that matrix row, giving the old value 4.
        Assert.Equal({"ZusiStellwerkNachbearbeiter: SignalbildWertErhöht: 29, Beschr: , Alter Wert: 4"}, Notizen("Routes\A\a.st3", "//StrElement[@Nr='1']//MatrixEintrag"))
        ' One version note per module, under element 2's counter-direction info, lists the actions
        ' done in that module.
        Dim notiz = Assert.Single(Notizen("Routes\A\a.st3", "//InfoGegenRichtung"))
        Assert.StartsWith("ZusiStellwerkNachbearbeiter: Version ", notiz)
        Assert.EndsWith("Durchgeführte Aktionen: Anpassung gemäß Vorlage Gr0 Anpassung gemäß Vorlage Nebenrot ", notiz)
        ' In b the event pointing at Zs8 goes from 5 to 6.
        Assert.Equal({"1 Signals\Asig-V2.lod.ls3 3 3: 25:29=6"}, Signale("Routes\B\b.st3"))
        ' The editor is started once per changed module, with the data folder and the backslash
        ' path joined.
        Assert.Equal({inst.Daten & "\Routes\A\a.st3", inst.Daten & "\Routes\B\b.st3"}, File.ReadAllLines(aufrufe))
        ' The per-module message names each feature with the Stellwerk and Bauform it was applied
        ' for.
        Assert.Equal("Im Modul a.st3 wurde folgendes Angepasst:Gr0;Bf, E43;Nebenrot;Af, Sp Dr S60", texte(1))
        Assert.Equal("Fertig!", texte.Last())
    End Sub

    ''' <summary>
    ''' With only Gr0, Esig on Af keeps its model. With only Nebenrot, both Asig signals keep
    ''' theirs, so b is not changed and the editor runs once instead of twice.
    ''' </summary>
    <Theory>
    <InlineData(True, False, "1 Signals\Asig-V2.lod.ls3 3 3: 25:29=5|2 Signals\Esig.lod.ls3 2 3: 11:29=4|3 Signals\Esig-V2.lod.ls3 2 3: 11:29=4", "1 Signals\Asig-V2.lod.ls3 3 3: 25:29=5", "Anpassung gemäß Vorlage Gr0 ")>
    <InlineData(False, True, "1 Signals\Asig.lod.ls3 2 3: 11:29=4|2 Signals\Esig-V2.lod.ls3 3 3: 25:29=5|3 Signals\Esig-V2.lod.ls3 2 3: 11:29=4", "1 Signals\Asig.lod.ls3  3: 11:29=4", "Anpassung gemäß Vorlage Nebenrot ")>
    Public Sub Button4_NurGr0OderNurNebenrot(gr0 As Boolean, nebenrot As Boolean, a As String, b As String, aktion As String)
        Klicke(gr0, nebenrot)
        Assert.Equal(a.Split("|"c), Signale("Routes\A\a.st3"))
        Assert.Equal({b}, Signale("Routes\B\b.st3"))
        Assert.EndsWith("Durchgeführte Aktionen: " & aktion, Assert.Single(Notizen("Routes\A\a.st3", "//InfoGegenRichtung")))
        Assert.Equal(If(gr0, 2, 1), File.ReadAllLines(aufrufe).Length)
    End Sub

    <Fact>
    Public Sub Button4_ModellMitWenigerAnimationen_NimmtDieLetztenSpaltenDesBlocks()
        ' Frames Zs, Asig-V2 (3 animations, back to Asig with 2), Mast; the row lights Zs1, Hp0 and the mast.
        inst.Schreibe("Routes\B\b.st3",
            <Zusi><Strecke><StrElement Nr="1"><InfoGegenRichtung>
                <Signal Signalname="A" NameBetriebsstelle="X" Stellwerk="Cf">
                    <SignalFrame><Datei Dateiname="Signals\Zs.lod.ls3"/></SignalFrame>
                    <SignalFrame><Datei Dateiname="Signals\Asig-V2.lod.ls3"/></SignalFrame>
                    <SignalFrame><Datei Dateiname="Signals\Mast.ls3"/></SignalFrame>
                    <MatrixEintrag Signalbild="73"><Ereignis Er="28"/></MatrixEintrag>
                </Signal></InfoGegenRichtung></StrElement></Strecke></Zusi>.ToString())
        ' Cf is E43 and Gr0 maps Asig-V2 back to Asig, so the middle frame shrinks from three
        ' animations to two.
        Dim texte = Klicke(True, False)
        ' The handler also reports a possible Gegengleis marking, naming Betriebsstelle X and
        ' signal A.
        Assert.Contains("Fehler: Detection könnte ein Gegengleis kennzeichnen in Zs1 oder Zs7 erkannt haben : X Signal: A", texte)
        ' Signalbild 73 becomes 49, the columns being taken from the end of the shrunken frame's
        ' block.
        Assert.Equal("49", inst.Lies("Routes\B\b.st3").SelectSingleNode("//MatrixEintrag/@Signalbild").Value)
    End Sub

    <Fact>
    Public Sub Button4_NurZs2_BearbeitetSignaleMitNeuemModellNach()
        ' Only Zs2 with Nebenrot leaves signals on old models alone. Only element 3, already on
        ' Esig-V2, is changed: Animationen becomes 3, row 11 becomes 19 and event 4 becomes 5.
        Klicke(False, True, nurZs2:=True)
        Assert.Equal({"1 Signals\Asig.lod.ls3 2 3: 11:29=4", "2 Signals\Esig.lod.ls3 2 3: 11:29=4", "3 Signals\Esig-V2.lod.ls3 3 3: 19:29=5"}, Signale("Routes\A\a.st3"))
        Assert.EndsWith("Durchgeführte Aktionen: Nachbearbeitung Zs2 etc gemäß Vorlage Nebenrot ", Assert.Single(Notizen("Routes\A\a.st3", "//InfoGegenRichtung")))
    End Sub

    <Fact>
    Public Sub Button4_Einzelabfrage_SchreibtNurDieImDialogBelassenenModule()
        Dim vorschlag As String = Nothing
        ' FormModulwahl proposes the modules to change in TextBox1, one per line; this answer
        ' keeps only a, and every other dialog is confirmed.
        Klicke(True, True, einzelabfrage:=True, antwort:=
            Function(f, text)
                If TypeOf f Is FormModulwahl Then
                    vorschlag = f.Controls("TextBox1").Text
                    f.Controls("TextBox1").Text = "Routes\A\a.st3"
                End If
                Return DialogResult.OK
            End Function)
        ' Only a reaches the editor and b keeps its old model, so what is left in the text box is
        ' what gets written.
        Assert.Equal({"Routes\A\a.st3", "Routes\B\b.st3"}, vorschlag.Split({Environment.NewLine}, StringSplitOptions.None))
        Assert.Equal({inst.Daten & "\Routes\A\a.st3"}, File.ReadAllLines(aufrufe))
        Assert.Equal({"1 Signals\Asig.lod.ls3  3: 11:29=4"}, Signale("Routes\B\b.st3"))
    End Sub

    ''' <summary>
    ''' Runs a command in the data folder with its arguments joined by spaces, waits for it and
    ''' requires exit code 0.
    ''' </summary>
    Private Sub Svn(ParamArray argumente As String())
        Dim p As Process = Process.Start(New ProcessStartInfo(argumente(0), String.Join(" ", argumente.Skip(1))) With {.UseShellExecute = False, .WorkingDirectory = inst.Daten})
        p.WaitForExit()
        Assert.Equal(0, p.ExitCode)
    End Sub

    <Fact>
    Public Sub Button4_SvnArbeitskopie_AbbrechenBeiNichtCommitetemModul()
        ' The repository lies next to the data folder. Checkout with --force turns the existing
        ' data folder into a working copy, and all modules are committed.
        Dim repo As String = Path.Combine(Path.GetDirectoryName(inst.Daten), "repo")
        Svn("svnadmin", "create", repo)
        Svn("svn", "-q", "checkout", "--force", "file://" & repo, ".")
        Svn("svn", "-q", "add", "--force", ".")
        Svn("svn", "-q", "commit", "-m", "Module")
        ' Changing b after the commit leaves it with uncommitted changes.
        inst.Schreibe("Routes\B\b.st3", File.ReadAllText(Path.Combine(inst.Daten, "Routes/B/b.st3")).Replace("Signalname=""A""", "Signalname=""B"""))

        ' The SVN question for b is cancelled; every other dialog is confirmed.
        Dim texte = Klicke(True, True, antwort:=Function(f, text) If(text.StartsWith("SVN-Commit"), DialogResult.Cancel, DialogResult.OK))

        ' a is still adapted and reported, while b is skipped with a message naming its full path
        ' and keeps its old model.
        Assert.Equal({"Im Modul a.st3 wurde folgendes Angepasst:Gr0;Bf, E43;Nebenrot;Af, Sp Dr S60", "SVN-Commit von Datei " & inst.Daten & "\Routes\B\b.st3 nicht aktuell."}, texte)
        Assert.Equal({"1 Signals\Asig.lod.ls3  3: 11:29=4"}, Signale("Routes\B\b.st3"))
    End Sub
End Class
