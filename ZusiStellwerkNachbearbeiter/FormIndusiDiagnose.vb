' Checks the signals of a list of signal-box files for track magnets and adds missing 2000 or 1000
' events to their signal matrix rows. On Shown, the input box is filled with the distinct module
' paths from the station list. Button1 then reads each listed file and builds a column-name list
' from the animations of every signal frame. It maps the names typed into txt2000 and txt1000 onto
' those columns and checks each matrix row. Findings go to txtOutput, and corrected copies can be
' written. Typing "test" into txt2000 runs doTest instead, which only lists the events found next
' to signals.
Imports ZusiCLIProject.FileLibrary
Imports ZusiCLIProject.FileLibrary.Zusi3
Imports System.Xml
Imports System.Text

Public Class FormIndusiDiagnose
    ''' <summary>
    ''' Fills txtInput with the module paths named in the station list, one per line, so Button1 has
    ''' something to process. The user can edit this list before pressing the button.
    ''' </summary>
    Private Sub FormIndusiDiagnose_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        ' Both directories come from the 32-bit registry view. The station list is looked up
        ' directly under the data directory.
        Dim valInst As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Zusi3", "DatenVerzeichnis", Nothing).ToString
        Dim valZusi As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Zusi3", "ZusiVerzeichnis", Nothing).ToString

        'Stellwerksliste laden
        Dim dtStellwerke As New Form1.StellwerksListe 'Das Dataset für alle Stellwerke
        If System.IO.File.Exists(valInst & "/StellwerkList.xml") Then
            Dim fs As System.IO.Stream = System.IO.File.OpenRead(valInst & "/StellwerkList.xml")
            ' Try/Finally closes the stream even when Deserialize throws; the exception still
            ' leaves the Shown handler.
            Try
                dtStellwerke = Form1.StellwerksListe.Deserialize(fs)
            Finally
                fs.Close()
                fs.Dispose()
            End Try
        End If

        'Stellwerke filtern
        Dim StellwerkeFiltered As New Dictionary(Of String, ZusiCLIProject.FileLibrary.Zusi3.Zusi)(StringComparer.InvariantCultureIgnoreCase)
        Dim dateiListe As New List(Of String)

        ' The dictionary serves only as a case-insensitive set, and its values stay Nothing.
        ' "A.st3" and "a.ST3" collapse into the first spelling met.
        For Each stw As Form1.StellwerksListe.Stellwerk In dtStellwerke.Stellwerke
            For Each stwv As Form1.StellwerksListe.Stellwerk.StellwerkVorhanden In stw.Vorhanden
                ' The ContainsKey check keeps Add from throwing when several stations share a
                ' module.
                If Not StellwerkeFiltered.ContainsKey(stwv.Modul) Then StellwerkeFiltered.Add(stwv.Modul, Nothing)
            Next
        Next

        dateiListe = New List(Of String)(StellwerkeFiltered.Keys)
        ' The sort uses the default culture-aware string comparison before the names are joined
        ' one per line.
        dateiListe.Sort()
        txtInput.Text = String.Join(Environment.NewLine, dateiListe.ToArray)
    End Sub
    ''' <summary>
    ''' For each input line, this finds the file in the data directories and checks every signal in
    ''' both directions. It may add events to matrix rows and reports the signals whose rows needed
    ''' one.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' The literal text "test" in the 2000 box switches to the diagnostic dump and skips the
        ' check entirely.
        If txt2000.Text = "test" Then Me.doTest() : Return

        ' Files are searched across all data directories, but corrected copies always go to the
        ' first one.
        Dim zusiDir() As String = Datei.GetZusiDataDirs
        Dim outputDir As String = zusiDir(0)

        ' Each box is split on Environment.NewLine with empty lines dropped. Lines are not
        ' trimmed, so stray spaces stay part of a name and stop it from matching.
        Dim liste() As String = txtInput.Text.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        Dim magnete As New List(Of String)(txtMagnete.Text.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries))
        ' A lowercased copy of the magnet list, used at 89 for a case-insensitive exact match
        ' against frame file names.
        Dim magneteLower As New List(Of String)(txtMagnete.Text.ToLower.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries))
        Dim signale2000() As String = txt2000.Text.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        Dim signale1000() As String = txt1000.Text.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        ' This dictionary is handed to every Datei.Load call, so it is shared by all files of one
        ' click.
        Dim zusis As New Dictionary(Of String, Zusi)
        Dim liste2 As New List(Of String)
        For Each stw In liste
            Dim fs As System.IO.Stream = System.IO.File.OpenRead(Datei.TryFindFirstExistingFile(zusiDir, "/" + stw))
            Dim stwD As Zusi
            Try
                stwD = Zusi.Deserialize(fs)
            Finally
                fs.Close()
                fs.Dispose()
            End Try

            Dim bookmarkList As New List(Of String)
            ' Counters per file: signals without a magnet, signals with a magnet, and magnet
            ' signals that needed at least one added event.
            Dim CountSignalneIndusiohneMagnet As Integer = 0, CountSignaleIndusiMitMagnet = 0, CountSignaleIndusiMitErsatzMagnet = 0

            For Each stwStrecke In stwD.Strecken
                ' Each signal is paired with its element number, so the report can say where it
                ' stands ("@123").
                Dim signallist As New List(Of KeyValuePair(Of Integer, Strecke.Signal))
                For Each element As Strecke.Element In stwStrecke.Streckenelemente
                    ' Blue-direction signals are collected before green ones, and only directions
                    ' that actually hold signals are used.
                    If element.BlueDirectionInfo IsNot Nothing AndAlso element.BlueDirectionInfo.Signale IsNot Nothing AndAlso element.BlueDirectionInfo.Signale.Length > 0 Then
                        For Each s As Strecke.Signal In element.BlueDirectionInfo.Signale
                            signallist.Add(New KeyValuePair(Of Integer, Strecke.Signal)(element.Nummer, s))
                        Next
                    End If
                    If element.GreenDirectionInfo IsNot Nothing AndAlso element.GreenDirectionInfo.Signale IsNot Nothing AndAlso element.GreenDirectionInfo.Signale.Length > 0 Then
                        For Each s As Strecke.Signal In element.GreenDirectionInfo.Signale
                            signallist.Add(New KeyValuePair(Of Integer, Strecke.Signal)(element.Nummer, s))
                        Next
                    End If
                Next

                For Each sigkvp In signallist
                    Dim sig As Strecke.Signal = sigkvp.Value

                    Dim namelist As New List(Of String)

                    If sig.Dateilinks IsNot Nothing Then
                        'Check, ob Indusi
                        Dim hasIndusi As Boolean = False
                        ' A signal counts as having a magnet if any frame's file name equals a
                        ' line of txtMagnete, ignoring case. The match is on the whole string, so
                        ' "Magnet.ls3" does not match "Sub\Magnet.ls3".
                        For Each f As Strecke.Signal.Frame In sig.Dateilinks
                            If f.Datei.Dateiname <> "" Then
                                hasIndusi = hasIndusi OrElse magneteLower.Contains(f.Datei.Dateiname.ToLower)
                                If Not hasIndusi AndAlso f.Datei.Dateiname.Contains("Indusi") Then
                                    hasIndusi = hasIndusi
                                End If
                            End If
                        Next
                        ' Signals without a magnet are only counted; their matrix is left
                        ' untouched.
                        If Not hasIndusi Then
                            CountSignalneIndusiohneMagnet += 1
                            Continue For
                        Else
                            CountSignaleIndusiMitMagnet += 1
                        End If


                        ' Builds namelist with one entry per animation of each frame, in frame
                        ' order. A position in namelist is used below as the index into a matrix
                        ' row's Signalbild.
                        For Each f As Strecke.Signal.Frame In sig.Dateilinks
                            If f.Datei.Dateiname <> "" Then
                                f.Datei.Load(zusiDir, zusis)
                                f.SetAnimationen()
                                Dim animationList As New List(Of String)(f.CalculateAnimationen)
                                ' AnimationenCount forces the column count. For a count of 3,
                                ' animations [a,b,c,d,e] become [a,b,c], and [a] becomes
                                ' [a,"<obsolett>","<obsolett>"].
                                If f.AnimationenCount IsNot Nothing Then
                                    While animationList.Count > f.AnimationenCount.Value
                                        animationList.RemoveAt(animationList.Count - 1)
                                    End While
                                    While animationList.Count < f.AnimationenCount.Value
                                        animationList.Add("<obsolett>")
                                    End While
                                End If
                                ' A frame without animations still takes one column, named after
                                ' its file, so a whole file can be listed in txt2000 or txt1000.
                                If animationList.Count = 0 Then
                                    animationList.Add(f.Datei.NameOnly)
                                End If

                                namelist.AddRange(animationList)
                            End If
                        Next


                        Dim Pos2000entries As New List(Of Integer)
                        Dim Pos1000entries As New List(Of Integer)
                        ' IndexOf is case-sensitive and returns only the first match. A name that
                        ' occurs twice maps only its first column, and names not found are
                        ' skipped.
                        For Each s In signale2000
                            Dim entry As Integer = namelist.IndexOf(s)
                            If entry >= 0 Then
                                Pos2000entries.Add(entry)
                            End If
                        Next
                        For Each s In signale1000
                            Dim entry As Integer = namelist.IndexOf(s)
                            If entry >= 0 Then
                                Pos1000entries.Add(entry)
                            End If
                        Next

                        ' Rows of the main signal and of every substitute signal are checked
                        ' together.
                        Dim alleMatrixzeilen As New List(Of Strecke.Signal.Matrix)(sig.Matrixzellen)
                        If sig.Ersatzsignale IsNot Nothing Then
                            For Each es As Strecke.Signal.Ersatzsignal In sig.Ersatzsignale
                                alleMatrixzeilen.AddRange(es.Matrixzellen)
                            Next
                        End If

                        Dim fehler2000 As Boolean = False
                        Dim fehler1000 As Boolean = False

                        ' A row needs a frequency if any of that frequency's columns is set in
                        ' Signalbild. The length check leaves short or missing Signalbild arrays
                        ' counted as not set.
                        For Each m As Strecke.Signal.Matrix In alleMatrixzeilen
                            Dim Follow2000False As Boolean = False
                            For Each ientry In Pos2000entries
                                Follow2000False = Follow2000False OrElse (m.Signalbild IsNot Nothing AndAlso m.Signalbild.Length > ientry AndAlso m.Signalbild(ientry))
                            Next
                            Dim Follow1000False As Boolean = False
                            For Each ientry In Pos1000entries
                                Follow1000False = Follow1000False OrElse (m.Signalbild IsNot Nothing AndAlso m.Signalbild.Length > ientry AndAlso m.Signalbild(ientry))
                            Next

                            Dim ereignisNummern As New List(Of Integer)
                            If m.Ereignisse IsNot Nothing Then
                                For Each _e In m.Ereignisse
                                    ereignisNummern.Add(_e.Er)
                                Next
                            End If

                            ' A 2000 row must carry event 2000. A 1000 row is satisfied by 2000,
                            ' 1000 or 500. For example, a row lighting a 1000 column with events
                            ' {500} passes, while one with no events fails and gets 1000.
                            Dim fehlerIndusi2000 As Boolean = Follow2000False And Not ereignisNummern.Contains(2000)
                            Dim fehlerIndusi1000 As Boolean = Follow1000False And Not (ereignisNummern.Contains(2000) Or ereignisNummern.Contains(1000) Or ereignisNummern.Contains(500))

                            ' These flags stay True once any row of the signal has failed.
                            fehler2000 = If(fehler2000, True, fehlerIndusi2000)
                            fehler1000 = If(fehler1000, True, fehlerIndusi1000)

                            If fehlerIndusi2000 Or fehlerIndusi1000 Then
                                ' The existing events are copied, one is appended, and the array
                                ' is replaced, so earlier events keep their order. A row failing
                                ' both checks gets only 2000, which also satisfies the 1000 rule.
                                Dim neueEreignisse As New List(Of Strecke.Event)
                                If m.Ereignisse IsNot Nothing Then
                                    neueEreignisse = New List(Of Strecke.Event)(m.Ereignisse)
                                End If
                                Dim neuesEreignis As New Strecke.Event
                                If fehlerIndusi2000 Then
                                    neuesEreignis.Er = 2000
                                Else
                                    neuesEreignis.Er = 1000
                                End If
                                neueEreignisse.Add(neuesEreignis)
                                m.Ereignisse = neueEreignisse.ToArray
                            End If
                        Next

                        ' Each message names the operating site, the signal and the element number
                        ' from signallist.
                        If fehler2000 Then bookmarkList.Add(" Signal " + sig.NameBetriebsstelle + " " + sig.Signalname + " @" & sigkvp.Key & " hat Magnet und erwartet 2000 Hz")
                        If fehler1000 Then bookmarkList.Add(" Signal " + sig.NameBetriebsstelle + " " + sig.Signalname + " @" & sigkvp.Key & " hat Magnet und erwartet 1000 Hz oder ähnliches")
                        ' This counts once per signal, however many of its rows were changed.
                        If fehler1000 Or fehler2000 Then CountSignaleIndusiMitErsatzMagnet += 1
                    End If
                Next

            Next
            ' Only files with at least one finding are reported and written. Each report block is
            ' followed by two blank lines.
            If bookmarkList.Count > 0 Then
                liste2.Add(stw)
                liste2.Add("Fehler " & CountSignaleIndusiMitErsatzMagnet & " bei " & CountSignaleIndusiMitMagnet & " Indusi und " & CountSignalneIndusiohneMagnet & " Nicht-Indusi Signalen.")
                liste2.AddRange(bookmarkList)
                liste2.Add("")
                liste2.Add("")
                If CheckBox1.Checked Then
                    ' The copy keeps the input's relative path plus a suffix under the first data
                    ' directory, so any subfolders in stw must already exist there.
                    Dim writer As New XmlTextWriter(outputDir + "/" + stw + ".Indusikorrekturvorschlag.st3", Encoding.UTF8)
                    ' The XML is indented by one of the writer's default indent characters per
                    ' level.
                    writer.Indentation = 1
                    writer.Formatting = Formatting.Indented
                    stwD.Serialize(writer)
                    writer.Flush()
                    writer.Close()
                End If
            End If
        Next
        txtOutput.Text = String.Join(Environment.NewLine, liste2.ToArray)
    End Sub

    ''' <summary>
    ''' Lists, for each element direction that holds signals, that direction's events in the form
    ''' Er(BeschrWert), prefixed with the element number and "b" or "g". The three counters are
    ''' never raised, so the header line always reports zeros.
    ''' </summary>
    Public Sub doTest()
        Dim fs As IO.Stream
        Dim valInst As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Zusi3", "DatenVerzeichnis", Nothing).ToString
        Dim valZusi As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Zusi3", "ZusiVerzeichnis", Nothing).ToString


        Dim liste() As String = txtInput.Text.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)

        Dim zusis As New Dictionary(Of String, Zusi)
        Dim liste2 As New List(Of String)
        For Each stw In liste
            ' Files are opened directly under the registry data directory rather than searched in
            ' Datei.GetZusiDataDirs.
            fs = IO.File.OpenRead(valInst + "/" + stw)
            Dim zusiD As Zusi
            Try
                zusiD = Zusi.Deserialize(fs)
            Finally
                fs.Close()
                fs.Dispose()
            End Try

            Dim bookmarkList As New List(Of String)
            Dim CountSignalneIndusiohneMagnet As Integer = 0, CountSignaleIndusiMitMagnet As Integer = 0, CountSignaleIndusiMitErsatzMagnet As Integer = 0

            For Each streckeD In zusiD.Strecken
                Dim signallist As New List(Of KeyValuePair(Of Integer, Strecke.Signal))
                For Each element As Strecke.Element In streckeD.Streckenelemente
                    If element.BlueDirectionInfo IsNot Nothing AndAlso element.BlueDirectionInfo.Signale IsNot Nothing AndAlso element.BlueDirectionInfo.Signale.Length > 0 Then
                        For Each s As Strecke.Signal In element.BlueDirectionInfo.Signale
                            signallist.Add(New KeyValuePair(Of Integer, Strecke.Signal)(element.Nummer, s))
                            ' The events line is added once per signal in this direction. An
                            ' element with two signals therefore lists its events twice.
                            If element.BlueDirectionInfo.Ereignisse IsNot Nothing AndAlso element.BlueDirectionInfo.Ereignisse.Length > 0 Then
                                Dim ereignisse As New List(Of String)
                                For Each e As Strecke.Event In element.BlueDirectionInfo.Ereignisse
                                    ' Beschr and Wert are joined with no separator, so Er 500 with
                                    ' Beschr "a" and Wert 1 gives "500(a1)".
                                    ereignisse.Add(e.Er & "(" & e.Beschr & e.Wert & ")")
                                Next
                                bookmarkList.Add(element.Nummer & "b = " & String.Join(" ", ereignisse.ToArray))
                            End If
                        Next
                    End If
                    If element.GreenDirectionInfo IsNot Nothing AndAlso element.GreenDirectionInfo.Signale IsNot Nothing AndAlso element.GreenDirectionInfo.Signale.Length > 0 Then
                        For Each s As Strecke.Signal In element.GreenDirectionInfo.Signale
                            signallist.Add(New KeyValuePair(Of Integer, Strecke.Signal)(element.Nummer, s))
                            If element.GreenDirectionInfo.Ereignisse IsNot Nothing AndAlso element.GreenDirectionInfo.Ereignisse.Length > 0 Then
                                Dim ereignisse As New List(Of String)
                                For Each e As Strecke.Event In element.GreenDirectionInfo.Ereignisse
                                    ereignisse.Add(e.Er & "(" & e.Beschr & e.Wert & ")")
                                Next
                                bookmarkList.Add(element.Nummer & "g = " & String.Join(" ", ereignisse.ToArray))
                            End If
                        Next
                    End If
                Next

                For Each sigkvp In signallist
                    Dim sig = sigkvp.Value
                Next
            Next
            ' Any signal direction with events puts the file in the report, since no matrix check
            ' is done here.
            If bookmarkList.Count > 0 Then
                liste2.Add(stw)
                liste2.Add("Fehler " & CountSignaleIndusiMitErsatzMagnet & " bei " & CountSignaleIndusiMitMagnet & " Indusi und " & CountSignalneIndusiohneMagnet & " Nicht-Indusi Signalen.")
                liste2.AddRange(bookmarkList)
                liste2.Add("")
                liste2.Add("")
                If CheckBox1.Checked Then
                    ' Writes the model as loaded, into the data directory next to the input rather
                    ' than into outputDir.
                    Dim writer As New XmlTextWriter(valInst + "/" + stw + ".Indusikorrekturvorschlag.st3", Encoding.UTF8)
                    writer.Indentation = 1
                    writer.Formatting = Formatting.Indented
                    zusiD.Serialize(writer)
                    writer.Flush()
                    writer.Close()
                End If
            End If
        Next
        ' The output box is replaced, not appended to, on every run.
        txtOutput.Text = String.Join(Environment.NewLine, liste2.ToArray)
    End Sub

End Class
