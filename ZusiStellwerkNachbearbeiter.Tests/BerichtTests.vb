Imports System.Reflection
Imports ZusiCLIProject.FileLibrary.Zusi3

''' <summary>JavaScript Zugfolgestellen and Zweifel an Signalbeschriftungen, and the rules they rest on.</summary>
Public Class BerichtTests
    ''' <summary>
    ''' A new temporary installation for each test instance; xUnit creates one instance per test, so
    ''' files written below are not shared between tests.
    ''' </summary>
    Private ReadOnly inst As New Installation()

    ''' <summary>
    ''' Builds a StrElement numbered nr holding one signal in normal or counter direction. The
    ''' Betriebsstelle serves both as Signalname and NameBetriebsstelle, the Stellwerk is always
    ''' "Stw", and each Beschriftung becomes its own SignalFrame under Signals\Beschriftungen.
    ''' </summary>
    Private Shared Function Element(nr As Integer, norm As Boolean, betriebsstelle As String, ParamArray beschriftungen As String()) As XElement
        Dim signal = <Signal Signalname=<%= betriebsstelle %> NameBetriebsstelle=<%= betriebsstelle %> Stellwerk="Stw">
                         <%= From b In beschriftungen Select <SignalFrame><Datei Dateiname=<%= "Signals\Beschriftungen\" & b %>/></SignalFrame> %>
                     </Signal>
        Return <StrElement Nr=<%= nr %>><%= If(norm, <InfoNormRichtung><%= signal %></InfoNormRichtung>, <InfoGegenRichtung><%= signal %></InfoGegenRichtung>) %></StrElement>
    End Function

    ''' <summary>
    ''' Names are module letter plus element reference: start "A1" gives Ref "1" in Routes\A.st3, so
    ''' only the first character picks the module. The route name is start and target joined by a
    ''' space, e.g. "A1 A9".
    ''' </summary>
    Private Shared Function Fahrstrasse(start As String, ziel As String) As XElement
        Return <Fahrstrasse FahrstrName=<%= start & " " & ziel %>>
                   <FahrstrStart Ref=<%= start.Substring(1) %>><Datei Dateiname=<%= "Routes\" & start(0) & ".st3" %>/></FahrstrStart>
                   <FahrstrZiel Ref=<%= ziel.Substring(1) %>><Datei Dateiname=<%= "Routes\" & ziel(0) & ".st3" %>/></FahrstrZiel>
               </Fahrstrasse>
    End Function

    ''' <summary>
    ''' Returns the module text with one ReferenzElemente per element, followed by the elements and
    ''' the routes. ReferenzNr and StrElement both equal the element number, and StrNorm is 1 only
    ''' when the element has normal-direction info.
    ''' </summary>
    Private Shared Function Modul(elemente As XElement(), ParamArray fahrstrassen As XElement()) As String
        Return <Zusi><Strecke>
                   <%= From e In elemente Select <ReferenzElemente ReferenzNr=<%= e.@Nr %> StrElement=<%= e.@Nr %> StrNorm=<%= If(e.<InfoNormRichtung>.Any(), "1", "0") %>/> %>
                   <%= elemente %><%= fahrstrassen %>
               </Strecke></Zusi>.ToString()
    End Function

    ''' <summary>
    ''' Checks the JavaScript output of Button6_Click: a route without a target is reported as an
    ''' error naming the module's landscape, and Blockstellen are replaced by the Betriebsstellen
    ''' before and after them.
    ''' </summary>
    <Fact>
    Public Sub Button6_KopiertReplaceAufrufeFuerBlockstellen()
        ' Adorf - Bk Mitte - Bdorf in both directions across modules A and B, and Bdorf - Sbk 7 - Adorf.
        ' Reference 9 names an element A lacks, so route A1 A9 has no target.
        inst.Schreibe("Routes\A.st3", Modul({Element(1, True, "Adorf"), Element(2, True, "Bk Mitte"), Element(3, False, "Bk Mitte"), Element(4, False, "Adorf")},
                                           Fahrstrasse("A1", "A2"), Fahrstrasse("A3", "A4"), Fahrstrasse("A1", "A9")).Replace("<Strecke>", "<Strecke><Datei Dateiname=""A.ls3"" /><ReferenzElemente ReferenzNr=""9"" StrElement=""99"" />"))
        ' Module B has Bdorf three times and Sbk 7 at element 4. Routes B3 B4 and B4 A4 place Sbk
        ' 7 between Bdorf and Adorf, while A2 B1 and B2 A3 link Bk Mitte to Bdorf.
        inst.Schreibe("Routes\B.st3", Modul({Element(1, True, "Bdorf"), Element(2, False, "Bdorf"), Element(3, False, "Bdorf"), Element(4, False, "Sbk 7")},
                                           Fahrstrasse("A2", "B1"), Fahrstrasse("B2", "A3"), Fahrstrasse("B3", "B4"), Fahrstrasse("B4", "A4")))
        ' Only B is in the Stellwerk list, yet A is still read: the error names its route A1 A9
        ' and its landscape A.ls3.
        inst.Schreibe("StellwerkList.xml", <StellwerksListe><Stellwerk Name="Bf"><Vorhanden Name="Bf" Modul="Routes\B.st3"/></Stellwerk></StellwerksListe>.ToString())

        Using form As New Form1()
            ' One error message and then the summary; the order of the two message boxes is part
            ' of the assertion.
            Assert.Equal({"Schwerwiegender Fehler: Ziel der Fahrstraße konnte nicht ermittelt werden: A1 A9 Zugehörige Landschaft: A.ls3",
                          "Es wurden für 1/1 Blockstellen Zuordnungen gefunden, 4 gingen über Ersatzmaßnahmen, 2 Fehler in die Zwischenablage kopiert"},
                         Installation.Klicke(form, "Button6_Click"))
        End Using
        ' The result goes to the clipboard as one JavaScript comment block framed by Begin and
        ' Ende Automatik lines; splitting with StringSplitOptions.None keeps empty lines.
        Dim zeilen = Clipboard.GetText().Split({Environment.NewLine}, StringSplitOptions.None)
        ' The first line carries the program version, so only its start is compared.
        Assert.StartsWith(" /* Begin Automatik - ZusiStellwerkNachbearbeiter Version ", zeilen(0))
        ' Sbk 7 has a single neighbour on each side, so it is replaced plainly: as start by Bdorf,
        ' as target by Adorf. Bk Mitte reaches both Bdorf and Adorf in each role, so it is listed
        ' under Mehrere Lösungen. It is resolved by four replacements of whole start-target pairs,
        ' e.g. 'Adorf - Bk Mitte # ' becomes 'Adorf - Bdorf # ' from routes A1 A2 and A2 B1.
        Assert.Equal({" /* Fehlerfrei als Start */ ", "  .replace('Sbk 7 - ', 'Bdorf - ')",
                      " /* Fehlerfrei als Ziel */ ", "  .replace('Sbk 7 # ', 'Adorf # ')",
                      " /* Konflikt aufgelöst */ ",
                      "  .replace('Adorf - Bk Mitte # ', 'Adorf - Bdorf # ')", "  .replace('Bdorf - Bk Mitte # ', 'Bdorf - Adorf # ')",
                      "  .replace('Bk Mitte - Adorf # ', 'Bdorf - Adorf # ')", "  .replace('Bk Mitte - Bdorf # ', 'Adorf - Bdorf # ')",
                      " /* Keine Ergebnisse gefunden Ziel * ", " * Keine Ergebnisse gefunden Start * ",
                      " * Keine Ergebnisse gefunden Auflöseversuch Ziel * ", " * Keine Ergebnisse gefunden Auflöseversuch Start * ",
                      " * Mehrere Lösungen Ziel * ", "Bk Mitte: Bdorf, Adorf", " * Mehrere Lösungen Start * ", "Bk Mitte: Bdorf, Adorf",
                      " * Mehrere Lösungen Auflöseversuch Ziel * ", " * Mehrere Lösungen Auflöseversuch Start * ", " * Ende Automatik */ "}, zeilen.Skip(1))
    End Sub

    ''' <summary>
    ''' The answer to the Kassel question decides whether the four-digit Ls signal of Stellwerk
    ''' Kassel counts as similar (Yes: 2 similar, 1 error) or as an error (No: 1 similar, 2 errors).
    ''' </summary>
    <Theory>
    <InlineData(True, "Ein", 2, 1)>
    <InlineData(False, "Aus", 1, 2)>
    Public Sub Button9_VergleichtBeschriftungenMitSignalnamen(kassel As Boolean, modus As String, aehnlich As Integer, fehler As Integer)
        ' Six signals cover the report categories. A with Sigbeschr_A is a full match, Hs 12 with
        ' 1 and 2 needs a prefix, and B has only a mast and no Beschriftung. 12/Befi is only
        ' lightly similar, N3 with P and 4 lands in Kategorie 1, and Ls 1234 depends on the Kassel
        ' mode.
        Dim signale = <Zusi><Strecke>
                          <StrElement Nr="1"><InfoNormRichtung>
                              <Signal Signalname="A" Stellwerk="Stw"><SignalFrame><Datei Dateiname="Signals\Beschriftungen\Sigbeschr_A.lod.ls3"/></SignalFrame></Signal>
                              <Signal Signalname="Hs 12" Stellwerk="Stw">
                                  <SignalFrame><Datei Dateiname="Signals\Mast.ls3"/></SignalFrame>
                                  <SignalFrame><Datei Dateiname="Signals\Beschriftungen\Sigbeschr_1.lod.ls3"/></SignalFrame>
                                  <SignalFrame><Datei Dateiname="Signals\Beschriftungen\Sigbeschr_2.lod.ls3"/></SignalFrame>
                              </Signal></InfoNormRichtung>
                              <InfoGegenRichtung><Signal Signalname="B" Stellwerk="Stw"><SignalFrame><Datei Dateiname="Signals\Mast.ls3"/></SignalFrame></Signal></InfoGegenRichtung></StrElement>
                          <StrElement Nr="3"><InfoGegenRichtung>
                              <Signal Signalname="12/Befi" Stellwerk="Stw">
                                  <SignalFrame><Datei Dateiname="Signals\Beschriftungen\Sigbeschr_1.lod.ls3"/></SignalFrame>
                                  <SignalFrame><Datei Dateiname="Signals\Beschriftungen\Sigbeschr_2.lod.ls3"/></SignalFrame>
                              </Signal></InfoGegenRichtung></StrElement>
                          <StrElement Nr="4"><InfoNormRichtung>
                              <Signal Signalname="N3" Stellwerk="Stw">
                                  <SignalFrame><Datei Dateiname="Signals\Beschriftungen\Sigbeschr_P.lod.ls3"/></SignalFrame>
                                  <SignalFrame><Datei Dateiname="Signals\Beschriftungen\Sigbeschr_4.lod.ls3"/></SignalFrame>
                              </Signal>
                              <Signal Signalname="Ls 1234" Stellwerk="Kassel">
                                  <SignalFrame><Datei Dateiname="Signals\Beschriftungen\Sigbeschr_2.lod.ls3"/></SignalFrame>
                                  <SignalFrame><Datei Dateiname="Signals\Beschriftungen\Sigbeschr_3.lod.ls3"/></SignalFrame>
                                  <SignalFrame><Datei Dateiname="Signals\Beschriftungen\Sigbeschr_4.lod.ls3"/></SignalFrame>
                              </Signal></InfoNormRichtung></StrElement>
                      </Strecke></Zusi>
        inst.Schreibe("Routes\A.st3", signale.ToString())
        inst.Schreibe("StellwerkList.xml", <StellwerksListe><Stellwerk Name="Stw"><Vorhanden Name="Stw" Modul="Routes\A.st3"/></Stellwerk></StellwerksListe>.ToString())

        Using form As New Form1()
            ' Every modal dialog, the Kassel question included, is answered by this function; Yes
            ' or No comes from the theory row.
            Dim texte = Installation.Klicke(form, "Button9_Click", Function(f, text) If(kassel, DialogResult.Yes, DialogResult.No))
            Assert.Equal({"Quirksmodus Kassel Vierstellige Ls?", String.Format("Es wurden für {0} Fehler und, 1 Zweifel ermittelt und in die Zwischenablage kopiert.", fehler)}, texte)
        End Using
        ' Report lines have the form Stellwerk::Signalname::@element number, followed by the frame
        ' files in brackets.
        Dim erwartet As New List(Of String) From {"########## Kategorie 1 ##########", "Programm konnte keine Ähnlichkeit ermitteln: " & fehler, "",
            "Stw::N3::@4  ( Sigbeschr_P.lod.ls3 , Sigbeschr_4.lod.ls3 )"}
        ' Without Kassel mode the Ls 1234 signal joins N3 in Kategorie 1, listed after it.
        If Not kassel Then erwartet.Add("Kassel::Ls 1234::@4  ( Sigbeschr_2.lod.ls3 , Sigbeschr_3.lod.ls3 , Sigbeschr_4.lod.ls3 )")
        ' Kategorie 2 holds 12/Befi; the closing counts cover the remaining signals, and the
        ' prefix count is the theory's aehnlich.
        erwartet.AddRange({"", "", "", "########## Kategorie 2 ##########", "Programm konnte nur leichte Ähnlichkeiten ermitteln (i.d.R. Ähnliche Zahlen): 1", "",
            "Stw::12/Befi::@3  ( Sigbeschr_1.lod.ls3 , Sigbeschr_2.lod.ls3 )", "", "", "",
            "########## Weitere Kategorien ##########", "Keine Beschriftung erkannt: 1", "100%ige Übereinstimmung: 1",
            "Präfixe Hs, Ls oder ähnlich mussten hinzugedichtet oder umsortiert werden: " & aehnlich,
            "Quirksmodus für vierstellige Ls-Signalnummern (z.B. Kassel Rbf): " & modus, ""})
        Assert.Equal(erwartet, Clipboard.GetText().Split({Environment.NewLine}, StringSplitOptions.None))
    End Sub

    ''' <summary>
    ''' An element info whose only signal carries this Betriebsstelle; Nothing gives an element
    ''' without a signal array.
    ''' </summary>
    Private Shared Function Info(betriebsstelle As String) As Strecke.ElementInfo
        Return New Strecke.ElementInfo With {.Signale = If(betriebsstelle Is Nothing, Nothing, {New Strecke.Signal With {.NameBetriebsstelle = betriebsstelle}})}
    End Function

    ''' <summary>
    ''' Calls a private instance method of Form1 on a fresh form by reflection. When typen is given,
    ''' the generic method is first closed over those types. The form is disposed once the call has
    ''' returned its result.
    ''' </summary>
    Private Shared Function Rufe(Of T)(name As String, typen As Type(), ParamArray argumente As Object()) As T
        Dim methode As MethodInfo = GetType(Form1).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance)
        If typen IsNot Nothing Then methode = methode.MakeGenericMethod(typen)
        Using form As New Form1()
            Return CType(methode.Invoke(form, argumente), T)
        End Using
    End Function

    ''' <summary>
    ''' Uses the chain Adorf → Bk 1 → Sbk 2 → {Bdorf, LZB-Bk 3, element without signals}. From each
    ''' start the walk passes over the Bk and Sbk stations and ends at Bdorf plus a Nothing entry.
    ''' Neither the LZB-Bk element nor the signal-less one is listed.
    ''' </summary>
    <Fact>
    Public Sub SammleZugfolgestellen_FolgtBlockstellenBisZurNaechstenBetriebsstelle()
        Dim adorf = Info("Adorf"), bk = Info("Bk 1"), sbk = Info("Sbk 2"), bdorf = Info("Bdorf"), lzb = Info("LZB-Bk 3"), ohne = Info(Nothing)
        Dim fahrstrassen As New Dictionary(Of Strecke.ElementInfo, List(Of Strecke.ElementInfo)) From {
            {adorf, New List(Of Strecke.ElementInfo) From {bk}}, {bk, New List(Of Strecke.ElementInfo) From {sbk}},
            {sbk, New List(Of Strecke.ElementInfo) From {bdorf, lzb, ohne}}}
        Dim ergebnis = Rufe(Of Dictionary(Of Strecke.ElementInfo, List(Of Strecke.ElementInfo)))("SammleZugfolgestellen", Nothing, fahrstrassen)
        For Each start In {adorf, bk, sbk}
            Assert.Equal({bdorf, Nothing}, ergebnis(start))
        Next
        ' The value type is passed as the generic argument; the result holds only the starts whose
        ' Betriebsstelle is a Blockstelle, Bk 1 and Sbk 2, not Adorf.
        Dim blockstellen = Rufe(Of Dictionary(Of Strecke.ElementInfo, List(Of Strecke.ElementInfo)))("RemovedZugfolgestellen", {GetType(List(Of Strecke.ElementInfo))}, ergebnis)
        Assert.Equal({bk, sbk}, blockstellen.Keys)
    End Sub

    ''' <summary>
    ''' Splits a name-to-targets map by target count. Exactly one target yields a plain pair from
    ''' ReduceToSingle, more than one a list entry from ReduceToMultiple, and none a key from
    ''' SammleKeysOfZero.
    ''' </summary>
    <Fact>
    Public Sub ReduceToSingleMultipleUndKeysOfZero_TeilenNachAnzahlDerZiele()
        Dim namen As New Dictionary(Of String, List(Of String)) From {
            {"Bk 1", New List(Of String) From {"Adorf"}}, {"Bk 2", New List(Of String) From {"Adorf", "Bdorf"}}, {"Bk 3", New List(Of String)}}
        ' Both generic parameters are String, for the key and the target type.
        Dim typen = {GetType(String), GetType(String)}
        Assert.Equal(New Dictionary(Of String, String) From {{"Bk 1", "Adorf"}}, Rufe(Of Dictionary(Of String, String))("ReduceToSingle", typen, namen))
        Assert.Equal({"Bk 2"}, Rufe(Of Dictionary(Of String, List(Of String)))("ReduceToMultiple", typen, namen).Keys)
        Assert.Equal({"Bk 3"}, Rufe(Of List(Of String))("SammleKeysOfZero", typen, namen))
    End Sub
End Class
