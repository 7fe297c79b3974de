' Collects signal-box positions from loaded route modules into the station list and saves it, and
' swaps linked signal model files while realigning each signal's matrix rows and events. The click
' handler first loads every module reachable through route start and target points into a shared
' buffer keyed by module. It then scans each listed module's viewpoints and landscape links for
' signal-box names and turns their offsets into positions using the route's UTM reference point.
' Positions not yet known are added to a placeholder entry before the list is serialized.
' TauscheSignalmodelle takes the same buffer and a map from old to new file names.
Imports ZusiCLIProject.FileLibrary.Zusi3
Imports System.Xml
Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Builds positions from two sources per listed module: viewpoints named like a signal box
    ''' (Blickpunkt) and landscape links whose file names mention one (LsLink). It then merges new
    ''' ones into the placeholder entry. liste starts as Nothing and is used right after
    ''' LoadSt3FromSL, so that call has to fill it.
    ''' </summary>
    Private Sub Button10_Click(sender As Object, e As EventArgs) Handles Button10.Click
        Dim ZusiDataDirs() As String = Datei.GetZusiDataDirs()

        ' The output goes to the first data directory, so GetZusiDataDirs must return at least one
        ' entry.
        Dim path As String = ZusiDataDirs(0)
        Dim liste As StellwerksListe = Nothing
        Dim buff As Dictionary(Of String, Zusi) = LoadSt3FromSL(liste)

        Dim count As Integer
        ' Passes repeat until one leaves buff's count unchanged, so modules reached only through
        ' modules loaded in the previous pass are loaded too.
        Do
            count = buff.Count
            ' Iterates over a copy of the values because Load can add to buff, and changing a
            ' Dictionary while enumerating it throws.
            For Each modul In New List(Of Zusi)(buff.Values)
                For Each Strecke In modul.Strecken
                    If Strecke.Fahrstrassen IsNot Nothing Then
                        For Each fs In Strecke.Fahrstrassen
                            ' Only the first start and target point are followed; a route with no
                            ' points or a file that fails to load raises, and the empty Catch
                            ' skips just that point.
                            Try
                                fs.Startpunkte(0).Datei.Load(ZusiDataDirs, buff)
                            Catch ex As Exception

                            End Try
                            Try
                                fs.Zielpunkte(0).Datei.Load(ZusiDataDirs, buff)
                            Catch ex As Exception

                            End Try
                        Next
                    End If
                Next
            Next
        Loop While count <> buff.Count

        Dim positionen As New List(Of StellwerksListe.Stellwerk.StellwerkLocation)
        For Each Stellwerk In liste.Stellwerke
            For Each vorkommen In Stellwerk.Vorhanden
                Dim zs3 As Zusi = Nothing
                ' Only the first Strecke's Standorte are searched for viewpoints.
                If buff.TryGetValue(vorkommen.Modul, zs3) Then
                    If zs3.Strecken(0).Standorte Is Nothing Then
                        vorkommen.Modul = vorkommen.Modul
                    Else
                        Dim s = zs3.Strecken(0).Standorte
                        For Each standort In s
                            standort = standort
                            ' A viewpoint without a name becomes "" so the string tests below
                            ' cannot throw.
                            standort.Name = If(standort.Name, "")
                            Dim blickpunktPosition As StellwerksListe.Stellwerk.StellwerkLocation = Nothing

                            ' Lowercasing both sides makes each test case-insensitive. Any of the
                            ' six patterns creates a location, and later matches just replace it
                            ' with another empty one. E.g. "Stw Nord" matches by prefix, "Blick
                            ' vom Stellwerk Ost" by containment.
                            If standort.Name.ToLower.StartsWith("Fdl ".ToLower) Then
                                blickpunktPosition = New StellwerksListe.Stellwerk.StellwerkLocation
                            End If
                            If standort.Name.ToLower.StartsWith("Stellwerk ".ToLower) Then
                                blickpunktPosition = New StellwerksListe.Stellwerk.StellwerkLocation
                            End If
                            If standort.Name.ToLower.StartsWith("Stw ".ToLower) Then
                                blickpunktPosition = New StellwerksListe.Stellwerk.StellwerkLocation
                            End If
                            If standort.Name.ToLower.Contains("vom Stellwerk ".ToLower) Then
                                blickpunktPosition = New StellwerksListe.Stellwerk.StellwerkLocation
                            End If
                            If standort.Name.ToLower.Contains("aus Stellwerk ".ToLower) Then
                                blickpunktPosition = New StellwerksListe.Stellwerk.StellwerkLocation
                            End If
                            If standort.Name.ToLower.StartsWith("am Stellwerk ".ToLower) Then
                                blickpunktPosition = New StellwerksListe.Stellwerk.StellwerkLocation
                            End If

                            ' A name holding "bei Stellwerk " or a non-leading "am Stellwerk "
                            ' that matched no pattern above ends the scan of this module's
                            ' remaining viewpoints, rather than skipping only this one.
                            If blickpunktPosition Is Nothing AndAlso standort.Name.ToLower.Contains("bei Stellwerk ".ToLower) OrElse blickpunktPosition Is Nothing AndAlso standort.Name.ToLower.Contains("am Stellwerk ".ToLower) Then
                                Exit For
                            End If
                            If blickpunktPosition Is Nothing AndAlso (standort.Name.ToLower.ToLower.Contains("Fdl ".ToLower) Or standort.Name.ToLower.ToLower.Contains("Stellwerk ".ToLower)) Then
                                blickpunktPosition = blickpunktPosition
                            End If
                            If blickpunktPosition IsNot Nothing Then
                                blickpunktPosition.Typ = StellwerksListe.Stellwerk.StellwerkLocation.StellwerksLocationTyp.Blickpunkt
                                blickpunktPosition.Modul = vorkommen.Modul
                                blickpunktPosition.Name = standort.Name
                                ' The position is the viewpoint's local offset plus the first
                                ' Strecke's UTM reference point, per axis. E.g. local X 120 with
                                ' reference X 500000 gives 500120.
                                blickpunktPosition.X = standort.Location.X + zs3.Strecken(0).UTMPoint.ToLocation.X
                                blickpunktPosition.Y = standort.Location.Y + zs3.Strecken(0).UTMPoint.ToLocation.Y
                                blickpunktPosition.Z = standort.Location.Z + zs3.Strecken(0).UTMPoint.ToLocation.Z
                                ' The zones come from the same reference point, so X, Y and Z only
                                ' mean something together with them.
                                blickpunktPosition.UTM_Zone = zs3.Strecken(0).UTMPoint.Zone
                                blickpunktPosition.UTM_Zone2 = zs3.Strecken(0).UTMPoint.Zone2
                                positionen.Add(blickpunktPosition)
                            End If
                        Next
                    End If
                End If
                ' A module left out of the buffer, e.g. by Einzelabfrage, adds nothing.
                If zs3 Is Nothing Then Continue For
                For Each Strecke In zs3.Strecken
                    ' Each Strecke's landscape file is loaded into the shared buffer, and only its
                    ' first Landschaft is examined.
                    Strecke.LandschaftsDatei.Load(ZusiDataDirs, buff)
                    Dim land = Strecke.LandschaftsDatei.Content.Landschaften(0)
                    ' A landscape without links adds nothing.
                    If land.Verknuepfungen Is Nothing Then Continue For
                    For Each verkn In land.Verknuepfungen

                        ' Grouped links other than "Kachel" are not descended into; outside these
                        ' two route folders they are skipped as well.
                        If verkn.GruppenName <> "" And verkn.GruppenName <> "Kachel" Then
                            If land.Verknuepfungen(0).Datei.Dateiname.ToLower.Contains("Routes\Deutschland\32U_0005_0057\000537_005690_Ihringshausen\".ToLower) Or land.Verknuepfungen(0).Datei.Dateiname.ToLower.Contains("Routes\Deutschland\32U_0004_0057\000394_005696_Hengstey\".ToLower) Then

                            Else
                                Continue For
                            End If
                        Else
                            ' Positions below are sums of offsets with no rotation applied, so a
                            ' rotated link is accepted only when the landscape's first link lies
                            ' in one of these route folders. Otherwise the link is skipped.
                            If verkn.Rotaion.X <> 0 Or verkn.Rotaion.Y <> 0 Or verkn.Rotaion.Z <> 0 Then

                                If land.Verknuepfungen(0).Datei.Dateiname.ToLower.Contains("Routes\Deutschland\32U_0004_0056\000360_005648_Koeln-Muelheim\".ToLower) Or land.Verknuepfungen(0).Datei.Dateiname.ToLower.Contains("Routes\Deutschland\32U_0005_0057\000471_005689_Brilon_Wald\".ToLower) Or land.Verknuepfungen(0).Datei.Dateiname.ToLower.Contains("Routes\Deutschland\32U_0005_0057\000531_005696_Immenhausen\".ToLower) _
                                 Or land.Verknuepfungen(0).Datei.Dateiname.ToLower.Contains("Routes\Deutschland\32U_0005_0057\000531_005690_Obervellmar\".ToLower) Or land.Verknuepfungen(0).Datei.Dateiname.ToLower.Contains("Routes\Deutschland\32U_0005_0057\000530_005701_Grebenstein\".ToLower) _
                                 Or land.Verknuepfungen(0).Datei.Dateiname.ToLower.Contains("Routes\Deutschland\32U_0005_0057\000532_005693_Moenchehof\".ToLower) Or land.Verknuepfungen(0).Datei.Dateiname.ToLower.Contains("Routes\Deutschland\32U_0005_0061\000489_006071_Niebuell\".ToLower) Then

                                Else
                                    Continue For
                                End If
                            End If
                            ' Only ungrouped or "Kachel" links reach this point; the linked file's
                            ' first Landschaft is loaded and its own links are scanned one level
                            ' deep.
                            verkn.Datei.Load(ZusiDataDirs, buff)
                            Dim landschaft As Landschaft = verkn.Datei.Content.Landschaften(0)
                            If landschaft.Verknuepfungen Is Nothing Then Continue For
                            For Each verkn_ In landschaft.Verknuepfungen
                                Dim linkPosition As StellwerksListe.Stellwerk.StellwerkLocation = Nothing
                                ' Matching is case-insensitive and uses the file name only.
                                ' "Bestwig" is removed before the "stw" test because that word
                                ' itself contains "stw", so a name whose only "stw" is inside
                                ' "Bestwig" is not taken.
                                If verkn_.Datei.NameOnly.ToLower.Contains("Stellwerk".ToLower) Then
                                    linkPosition = New StellwerksListe.Stellwerk.StellwerkLocation
                                End If
                                If verkn_.Datei.NameOnly.ToLower.Replace("Bestwig".ToLower, "").Contains("Stw".ToLower) Then
                                    linkPosition = New StellwerksListe.Stellwerk.StellwerkLocation
                                End If

                                If linkPosition IsNot Nothing Then
                                    linkPosition.Typ = StellwerksListe.Stellwerk.StellwerkLocation.StellwerksLocationTyp.LsLink
                                    linkPosition.Modul = vorkommen.Modul
                                    linkPosition.Name = verkn_.Datei.NameOnly
                                    ' Sums the inner link's offset, the outer link's offset and
                                    ' the reference point of Strecken(0), even when the link came
                                    ' from a later Strecke. E.g. inner X 5, outer X 2000 and
                                    ' reference X 400000 give 402005.
                                    linkPosition.X = verkn_.Location.X + verkn.Location.X + zs3.Strecken(0).UTMPoint.ToLocation.X
                                    linkPosition.Y = verkn_.Location.Y + verkn.Location.Y + zs3.Strecken(0).UTMPoint.ToLocation.Y
                                    linkPosition.Z = verkn_.Location.Z + verkn.Location.Z + zs3.Strecken(0).UTMPoint.ToLocation.Z
                                    linkPosition.UTM_Zone = zs3.Strecken(0).UTMPoint.Zone
                                    linkPosition.UTM_Zone2 = zs3.Strecken(0).UTMPoint.Zone2
                                    positionen.Add(linkPosition)
                                End If
                            Next
                        End If
                    Next
                Next
            Next
        Next

        liste = liste

        ' The placeholder entry is found by its fixed name; if several exist, the last one wins.
        Dim platzhalter As StellwerksListe.Stellwerk = Nothing
        For Each stellwerk In liste.Stellwerke
            If stellwerk.Name = "<Platzhalter Stellwerkspositionen>" Then
                platzhalter = stellwerk
            End If
        Next

        ' Without one, a new entry with an empty Bauform is appended so the found positions have
        ' somewhere to go.
        If platzhalter Is Nothing Then
            platzhalter = New StellwerksListe.Stellwerk
            platzhalter.Name = "<Platzhalter Stellwerkspositionen>"
            platzhalter.Bauform = ""
            liste.Stellwerke.Add(platzhalter)
        End If
        ' i counts only the positions actually added, for the final message.
        Dim i As Integer = 0
        ' A position is skipped when any signal box, the placeholder included, already has one
        ' with the same Typ and Name and a Modul equal ignoring case. Because the placeholder is
        ' searched too, a position found twice in this run is added once.
        For Each zStlLoc In positionen
            For Each stellwerk In liste.Stellwerke
                If stellwerk.StellwerkLocations IsNot Nothing Then
                    For Each eStlLoc In stellwerk.StellwerkLocations
                        If eStlLoc.Typ = zStlLoc.Typ And eStlLoc.Name = zStlLoc.Name And eStlLoc.Modul.ToLower = zStlLoc.Modul.ToLower Then
                            GoTo BNext
                        End If
                    Next
                End If
            Next
            i += 1
            platzhalter.StellwerkLocations.Add(zStlLoc)
BNext:
        Next

        ' Overwrites StellwerkList.xml as UTF-8, indented two spaces. The Finally flushes and
        ' closes the file even if Serialize throws; the message after it reports how many
        ' positions were new.
        Dim xml As XmlTextWriter = New XmlTextWriter(path & "/StellwerkList.xml", System.Text.Encoding.UTF8)
        xml.Formatting = System.Xml.Formatting.Indented
        xml.Indentation = 2
        Try
            liste.Serialize(xml)
        Finally
            xml.Flush()
            xml.Close()
        End Try
        MessageBox.Show(String.Format("{0} neue Positionen aufgesammelt", i), "Fertig!", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
    ''' <summary>
    ''' Swaps every signal file link whose name is a key in ersetzungen for the mapped file. Each
    ''' matrix row is then resized to the new animation count. Returns True once any link was
    ''' swapped.
    ''' </summary>
    Private Function TauscheSignalmodelle(ByVal ZusiDataDirs() As String, ByVal ZusiExeDirs() As String, ByVal sigs As List(Of Strecke.Signal), ByVal buff As Dictionary(Of String, Zusi), ByVal ersetzungen As Dictionary(Of String, String)) As Boolean
        ' gefragt, once set by Cancel, makes every later uncertain event in this call be skipped
        ' without asking, across all signals.
        Dim getauscht As Boolean = False
        Dim gefragt As Boolean = False
        For Each sig In sigs
            If sig.Dateilinks IsNot Nothing Then
                ' names lists the animation names of all frames in order. A frame with no
                ' animations still adds one "", which shifts the indices of later frames' names by
                ' one. zsSpalten collects the indices of entries named "Zs1", "Zs7" or "Zs8".
                Dim zsSpalten As New List(Of Integer)
                Dim names As New List(Of String)
                For Each lin In sig.Dateilinks
                    Dim n As String() = lin.CalculateAnimationen
                    If n.Length = 0 Then
                        names.Add("")
                    End If
                    names.AddRange(n)
                Next
                Dim i As Integer = -1
                For Each animationsName In names
                    i += 1
                    If animationsName = "Zs1" Then
                        zsSpalten.Add(i)
                    End If
                    If animationsName = "Zs7" Then
                        zsSpalten.Add(i)
                    End If
                    If animationsName = "Zs8" Then
                        zsSpalten.Add(i)
                    End If
                Next
                For Each dl As Strecke.Signal.Frame In sig.Dateilinks
                    ' A frame whose file name is Nothing is looked up as "" and so matches only an
                    ' "" key.
                    If ersetzungen.ContainsKey(If(dl.Datei.Dateiname, "")) Then
                        ' breakOnIndex is used as the first column of this frame's block in
                        ' Signalbild; ffoutcount is the block's width before the swap, newoutcount
                        ' its width after.
                        Dim breakOnIndex As Integer = sig.CountAnimationenBefore(dl)
                        ' The rows to adjust are the signal's own matrix plus those of every
                        ' replacement signal; a missing Ersatzsignale array is replaced by an
                        ' empty one on the signal itself.
                        Dim Matrixzellen As New List(Of Strecke.Signal.Matrix)(sig.Matrixzellen)
                        If sig.Ersatzsignale Is Nothing Then sig.Ersatzsignale = {}
                        For Each e In sig.Ersatzsignale
                            Matrixzellen.AddRange(e.Matrixzellen)
                        Next
                        Dim ffoutcount As Integer = dl.AnimationenCount
                        ' The old content is dropped before Load so the frame holds only what is
                        ' loaded for the new name; RefreshAnimationen then supplies the new count.
                        dl.Datei.Dateiname = ersetzungen(dl.Datei.Dateiname)
                        dl.Datei.Content = Nothing
                        dl.Datei.Load(ZusiDataDirs, buff)
                        dl.RefreshAnimationen()
                        getauscht = True
                        Dim newoutcount As Integer = dl.AnimationenCount
                        For Each mat In Matrixzellen
                            ' failed is True when the row shows any Zs1, Zs7 or Zs8 column;
                            ' indices beyond the row's length are ignored.
                            Dim failed As Boolean = False
                            For Each a In zsSpalten
                                If mat.Signalbild.Length > a Then
                                    failed = failed Or mat.Signalbild(a)
                                End If
                            Next
                            ' Only rows with at least one column after the old block are resized;
                            ' others keep their width, and a Zs row among them triggers
                            ' "Störung.". E.g. breakOnIndex 3, ffoutcount 2, newoutcount 4, length
                            ' 7: two False are inserted at index 5, giving length 9 with the block
                            ' at 3..6 and old column 5 now at 7. With newoutcount 1 instead, index
                            ' 4 is removed once. At most one of the two loops runs.
                            If mat.Signalbild.Length > breakOnIndex + ffoutcount Then
                                Dim new_ As New List(Of Boolean)(mat.Signalbild)
                                For i3 As Integer = ffoutcount To newoutcount - 1
                                    new_.Insert(breakOnIndex + ffoutcount, False)
                                Next
                                For i2 As Integer = newoutcount To ffoutcount - 1
                                    new_.RemoveAt(breakOnIndex + newoutcount)
                                Next
                                ' For a Zs row, the lit bit moves from the block's first column to
                                ' its new last one, e.g. from 3 to 6 above. If the first is not
                                ' lit or the last already is, a warning appears unless CheckBox4
                                ' is checked.
                                If failed Then
                                    If new_(breakOnIndex) And Not new_(breakOnIndex + newoutcount - 1) Then
                                        new_(breakOnIndex) = False
                                        new_(breakOnIndex + newoutcount - 1) = True
                                    Else
                                        If Not CheckBox4.Checked Then MessageBox.Show("Störung..")
                                    End If
                                End If
                                mat.Signalbild = new_.ToArray
                                If mat.Ereignisse IsNot Nothing Then
                                    Dim newevents As List(Of Strecke.Event) = Nothing
                                    Dim neededevents As New List(Of Integer)
                                    ' Only events 28, 38 and 29 with a nonzero Wert are treated as
                                    ' column indices and may be shifted.
                                    neededevents.AddRange({28, 38, 29})
                                    For Each ev In mat.Ereignisse
                                        If ev.Er = 39 Or ev.Er = 40 Then
                                            ev.Er = ev.Er
                                        End If
                                        ' names and zsSpalten describe the old layout while
                                        ' Signalbild is already the new one, so an index past
                                        ' breakOnIndex is shifted by newoutcount - ffoutcount
                                        ' before reading it.
                                        If ev.Er = 28 AndAlso zsSpalten.Count > 0 AndAlso (names(zsSpalten(0)) = "Zs1" Or names(zsSpalten(0)) = "Zs7") AndAlso (zsSpalten(0) <= breakOnIndex AndAlso mat.Signalbild(zsSpalten(0)) OrElse zsSpalten(0) > breakOnIndex AndAlso mat.Signalbild(zsSpalten(0) + newoutcount - ffoutcount)) Then
                                            ev.Er = ev.Er
                                            sig.Signalname = sig.Signalname
                                            sig.NameBetriebsstelle = sig.NameBetriebsstelle
                                            MessageBox.Show(String.Format("Fehler: Detection könnte ein Gegengleis kennzeichnen in Zs1 oder Zs7 erkannt haben : {0} Signal: {1}", sig.NameBetriebsstelle, sig.Signalname), "Beifang", MessageBoxButtons.OK, MessageBoxIcon.Hand)

                                        End If
                                        If neededevents.Contains(ev.Er) And ev.Wert <> 0 Then
                                            Dim steigung As Integer
                                            ' CheckBox4 forces a shift of exactly one; otherwise
                                            ' the shift equals the change in block width, e.g. 4 -
                                            ' 2 = 2.
                                            If CheckBox4.Checked Then
                                                steigung = 1
                                            Else
                                                steigung = newoutcount - ffoutcount
                                            End If


                                            ' name1P is the old-layout name at Wert and name2P the
                                            ' one the shift would point to; both are compared with
                                            ' Beschr when it is a single letter.
                                            Dim name1P As String = names(ev.Wert)
                                            ' Past the old layout's last column there is no name.
                                            Dim name2P As String = If(ev.Wert + steigung < names.Count, names(ev.Wert + steigung), "")
                                            ' The first four branches let the event through:
                                            ' Beschr is not one character, only the shifted name
                                            ' ends with the letter, Wert is not past breakOnIndex,
                                            ' or the old name does not end with it. The remaining
                                            ' case, an old name ending in the letter, is
                                            ' uncertain. The user is asked unless an earlier
                                            ' Cancel set gefragt; No skips this event, Cancel
                                            ' skips it and all later ones, Yes lets it through.
                                            If (If(ev.Beschr, "")).Length <> 1 Then
                                                name1P = name1P
                                            ElseIf Not name1P.ToLower.EndsWith(ev.Beschr.ToLower) And name2P.ToLower.EndsWith(ev.Beschr.ToLower) Then
                                                name2P = name2P
                                            ElseIf ev.Wert <= breakOnIndex Then
                                                name1P = name1P
                                            ElseIf Not name1P.ToLower.EndsWith(ev.Beschr.ToLower) Then
                                                name1P = name1P
                                            ElseIf gefragt Then
                                                Continue For
                                            Else
                                                Dim res As DialogResult = MessageBox.Show(String.Format("Soll Buchstabe {0} von {1} auf {2} geändert werden? Abbrechen: Alle unsicheren skipen", ev.Beschr, name1P, name2P), "Unsicherheit", MessageBoxButtons.YesNoCancel)
                                                If res = DialogResult.Cancel Then
                                                    gefragt = True
                                                    Continue For
                                                ElseIf res = DialogResult.No Then
                                                    Continue For
                                                End If
                                                name1P = name1P
                                            End If
                                            ' Only values past breakOnIndex move. E.g. Wert 6 with
                                            ' steigung 2 becomes 8, and an event 19 is appended
                                            ' recording the product name, the event number, Beschr
                                            ' and the old value 6.
                                            If ev.Wert > breakOnIndex Then
                                                Dim wert As Integer = ev.Wert
                                                ev.Wert += steigung
                                                ' newevents is copied from the row's events on the
                                                ' first shift, so a row without shifts keeps its
                                                ' original array; after the loop the copy, with its
                                                ' log entries, replaces it.
                                                If newevents Is Nothing Then newevents = New List(Of Strecke.Event)(mat.Ereignisse)
                                                Dim neuesEreignis As New Strecke.Event
                                                neuesEreignis.Er = 19
                                                neuesEreignis.Beschr = String.Format("{0}: SignalbildWertErhöht: {1}, Beschr: {2}, Alter Wert: {3}", My.Application.Info.ProductName, ev.Er, ev.Beschr, wert)
                                                newevents.Add(neuesEreignis)
                                            End If
                                        End If
                                    Next
                                    If newevents IsNot Nothing Then mat.Ereignisse = newevents.ToArray
                                End If
                            ElseIf failed Then
                                MessageBox.Show("Störung.")
                            End If
                        Next
                    End If

                Next
            End If
        Next
        Return getauscht
    End Function

End Class
