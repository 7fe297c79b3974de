' Handles the form buttons that swap signal models in route modules listed in StellwerkList.xml.
' Button4_Click reads the list, builds old-to-new file maps from its replacement lists and calls
' LoadStellwerke, which deserializes each module used by a matching Stellwerk into gList and
' attaches those Stellwerke to it. For each module, getSignalsFor selects the signals of the
' attached Stellwerke and TauscheSignalmodelle swaps their models. A changed module gets a marker
' event and an svn status check, is written under the first data directory and is opened in the
' editor. The buff dictionary is shared across these calls as a cache of loaded files.
Imports System.IO
Imports ZusiCLIProject.FileLibrary.Zusi3
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills gList with one entry per module path that is used by a Stellwerk whose Bauform passes
    ''' cond, keyed by the module path from the list. Modules the user removes in the selection
    ''' dialog get a Nothing placeholder during loading and are taken out again at the end, so on
    ''' return gList holds only loaded modules. A Stellwerk whose Bauform is not found by name is
    ''' skipped entirely.
    ''' </summary>
    Private Sub LoadStellwerke(ZusiDataDirs() As String, ZusiExeDirs() As String, SL As StellwerksListe, ByRef buff As Dictionary(Of String, Zusi), ByRef gList As Dictionary(Of String, ZusiSt3AnalyseLoadStellwerke), cond As ConditionMatch)
        Dim filesListLoadedOnlyForReference As New List(Of String)()
        Dim warnungen As New List(Of String)()
        If CheckBox1.Checked Then
            ' Uses the comparer of buff, so keys match case-insensitively when called from
            ' Button4_Click.
            Dim listeDerStellwerksmodule As New Dictionary(Of String, ZusiSt3AnalyseLoadStellwerke)( buff.Comparer )
            For Each stw As StellwerksListe.Stellwerk In SL.Stellwerke
                For Each vorkommen As StellwerksListe.Stellwerk.StellwerkVorhanden In stw.Vorhanden
                    Dim bauform As StellwerksListe.BauformFeature = SL.GetBauformFeatureByName(stw.Bauform)
                    If Not bauform Is Nothing Then
                        ' cond filters by Bauform features: Gr0 keeps only Bauformen supporting
                        ' Gr0, Nebenrot only those supporting Hp0NebenrotZs1, and Both drops those
                        ' supporting neither.
                        If cond = ConditionMatch.Gr0 AndAlso Not bauform.SupportsGr0 Then Continue For
                        If cond = ConditionMatch.Nebenrot AndAlso Not bauform.SupportsHp0NebenrotZs1 Then Continue For
                        If cond = ConditionMatch.Both AndAlso Not bauform.SupportsGr0 And Not bauform.SupportsHp0NebenrotZs1 Then Continue For

                        If Not listeDerStellwerksmodule.ContainsKey(vorkommen.Modul) Then
                            listeDerStellwerksmodule.Add(vorkommen.Modul, nothing)
                        End If
                    End If
                Next
            Next
            Dim rohliste As List(Of String) = New List(Of String)( listeDerStellwerksmodule.Keys )
            ' Sorted so the dialog shows the proposed modules alphabetically, one per line.
            rohliste.Sort()

            Dim frm As New FormModulwahl()
            ' The user edits this text: deleting a line deselects that module.
            frm.TextBox1.Text = String.Join(Environment.NewLine, rohliste.ToArray)
            frm.ShowDialog()

            Dim rohlisteBestaetigung As New Dictionary(Of String, ZusiSt3AnalyseLoadStellwerke)( buff.Comparer )
            For Each eintrag As String In frm.TextBox1.Text.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
                ' A line that was never proposed only triggers this message; since the loop below
                ' walks rohliste alone, such a line has no further effect.
                If Not listeDerStellwerksmodule.ContainsKey(eintrag) Then MessageBox.Show(String.Format("Fehlerhafte Auswahl: Datei {0} nicht vorgeschlagen", eintrag), "Einzelabfrage")
                rohlisteBestaetigung.Add(eintrag, Nothing)
            Next
            ' Example: proposed A, B and C, user deletes B. B gets a Nothing entry in gList, so
            ' the loading loop finds the key and skips it, and B is removed from gList again at
            ' the end.
            For Each eintrag As String In rohliste
                If Not rohlisteBestaetigung.ContainsKey(eintrag) Then
                    gList.Add(eintrag, Nothing)
                    filesListLoadedOnlyForReference.Add(eintrag)
                End If
            Next
        End If

        ' Second pass with the same filter as above; each module is deserialized only once, since
        ' the first Stellwerk that needs it creates its gList entry.
        For Each stw As StellwerksListe.Stellwerk In SL.Stellwerke
            For Each vorkommen As StellwerksListe.Stellwerk.StellwerkVorhanden In stw.Vorhanden
                Dim bauform As StellwerksListe.BauformFeature = SL.GetBauformFeatureByName(stw.Bauform)
                If Not bauform Is Nothing Then
                    If cond = ConditionMatch.Gr0 AndAlso Not bauform.SupportsGr0 Then Continue For
                    If cond = ConditionMatch.Nebenrot AndAlso Not bauform.SupportsHp0NebenrotZs1 Then Continue For
                    If cond = ConditionMatch.Both AndAlso Not bauform.SupportsGr0 And Not bauform.SupportsHp0NebenrotZs1 Then Continue For

                    If gList.ContainsKey(vorkommen.Modul) Then
                        'OK
                    Else
                        ' The leading slash is passed together with the relative module path so it
                        ' is resolved against each data directory.
                        Dim modulpfad As String = Datei.TryFindFirstExistingFile(ZusiDataDirs, "/" & vorkommen.Modul)
                        Dim Str As Zusi
                        Dim StrStream As Stream = File.OpenRead(modulpfad)
                        Try
                            Str = Zusi.Deserialize(StrStream)
                        Finally
                            StrStream.Close()
                            StrStream.Dispose()
                        End Try

                        ' Both Stellwerk lists start empty and are filled below for every matching
                        ' Stellwerk that uses this module.
                        gList.Add(vorkommen.Modul, New ZusiSt3AnalyseLoadStellwerke(Str, New List(Of StellwerksListe.Stellwerk)(), New List(Of StellwerksListe.Stellwerk)()))

                        ' Animationen Speichern
                        For Each Strecke As Strecke In Str.Strecken
                            ' Signals of both directions are collected together with the number of
                            ' their track element, which is used only in warning text.
                            Dim signalListe As New List(Of KeyValuePair(Of Int32, Strecke.Signal))()
                            For Each Element As Strecke.Element In Strecke.Streckenelemente
                                If Not Element.BlueDirectionInfo Is Nothing AndAlso
                                    Not Element.BlueDirectionInfo.Signale Is Nothing AndAlso
                                    Element.BlueDirectionInfo.Signale.Length > 0 Then

                                    For Each Sig As Strecke.Signal In Element.BlueDirectionInfo.Signale
                                        signalListe.Add(New KeyValuePair(Of Int32, Strecke.Signal)(Element.Nummer, Sig))
                                    Next
                                End If
                                If Not Element.GreenDirectionInfo Is Nothing AndAlso
                                    Not Element.GreenDirectionInfo.Signale Is Nothing AndAlso
                                    Element.GreenDirectionInfo.Signale.Length > 0 Then

                                    For Each Sig As Strecke.Signal In Element.GreenDirectionInfo.Signale
                                        signalListe.Add(New KeyValuePair(Of Int32, Strecke.Signal)(Element.Nummer, Sig))
                                    Next
                                End If
                            Next
                            For Each KeyVal As KeyValuePair(Of Int32, Strecke.Signal) In signalListe
                                Dim SignalEnum As Strecke.Signal = KeyVal.Value
                                If Not SignalEnum.Dateilinks Is Nothing Then 'ignore null
                                    For Each Frame As Strecke.Signal.Frame In SignalEnum.Dateilinks
                                        ' A frame with an empty file name cannot be loaded, so it
                                        ' is reported and skipped instead of aborting the run.
                                        If Frame.Datei.Dateiname = "" Then
                                            warnungen.Add(String.Format("Leerer SignalFrame: Signal: {0} Gleis: {1} Modul: {2} Element: {3}", SignalEnum.NameBetriebsstelle, SignalEnum.Signalname, vorkommen.Modul, KeyVal.Key))
                                            Continue For
                                        End If
                                        ' Loads the linked signal file through the shared buff
                                        ' cache, so a file used by many frames is read once.
                                        Frame.Datei.Load(ZusiDataDirs, buff)
                                        Frame.SetAnimationen()

                                        Dim SigFiles As New List(Of String)(Frame.CalculateAnimationen())

                                        ' The computed animation list is cut down or padded with
                                        ' "<obsolett>" until its length equals AnimationenCount.
                                        ' Example: 5 computed names and a count of 3 leave the
                                        ' first 3; a count of 7 adds two placeholders.
                                        If Frame.AnimationenCount.HasValue Then
                                            While SigFiles.Count > Frame.AnimationenCount.Value
                                                SigFiles.RemoveAt(SigFiles.Count - 1)
                                            End While
                                            While SigFiles.Count < Frame.AnimationenCount.Value
                                                SigFiles.Add("<obsolett>")
                                            End While
                                        End If
                                        If SigFiles.Count = 0 Then SigFiles.Add(Frame.Datei.NameOnly)
                                    Next
                                End If
                            Next
                        Next
                    End If

                    ' A Stellwerk is added to each list whose feature its Bauform has, regardless
                    ' of cond. With cond Gr0, a Bauform that also supports Hp0NebenrotZs1
                    ' therefore lands in nerstw too. A Stellwerk listed twice for the same module
                    ' is added twice.
                    If Not gList(vorkommen.Modul).datei Is Nothing Then
                        If bauform.SupportsGr0 Then gList(vorkommen.Modul).gr0stw.Add(stw)
                        If bauform.SupportsHp0NebenrotZs1 Then gList(vorkommen.Modul).nerstw.Add(stw)
                    End If
                End If
            Next
        Next
        ' All warnings of the run are collected and shown in one box instead of one box per frame.
        If warnungen.Count > 0 Then
            MessageBox.Show("Folgende Warnungen sind aufgetreten: " + Environment.NewLine + String.Join(Environment.NewLine, warnungen.ToArray), "Warnungen")
        End If

        ' Removing the placeholders leaves only modules that were actually deserialized.
        For Each eintrag As String In filesListLoadedOnlyForReference
            gList.Remove(eintrag)
        Next
    End Sub
    ''' <summary>
    ''' Runs the whole replacement: load the list and modules, swap signal models, then back up,
    ''' write and open each changed module. Choosing Cancel in any backup prompt ends the handler at
    ''' once, so later modules stay unprocessed.
    ''' </summary>
    Private Sub Button4_Click(sender As System.Object, e As System.EventArgs) Handles Button4.Click
        Dim ZusiDataDirs() As String = Datei.GetZusiDataDirs()
        Dim ZusiExeDirs() As String = Datei.GetZusiExeDirs()
        ' Changed modules are always written below the first data directory, even if they were
        ' read from another one.
        Dim zusiDataDir As String = ZusiDataDirs(0)

        Dim SL As New StellwerksListe()
        Dim SLpath As String = Datei.TryFindFirstExistingFile(ZusiDataDirs, "/StellwerkList.xml")
        ' Without StellwerkList.xml the empty list stays in place, so no module is loaded and the
        ' run ends with "Fertig!".
        If File.Exists(SLpath) Then
            Dim SLstr As Stream = File.OpenRead(SLpath)
            Try
                SL = StellwerksListe.Deserialize(SLstr)
            Finally
                SLstr.Close()
                SLstr.Dispose()
            End Try
        End If

        Dim modiGr0 As Boolean = CheckBox2.Checked
        Dim modiRot As Boolean = CheckBox3.Checked
        Dim modiSignal As Boolean = CheckBox4.Checked
        If Not modiGr0 And Not modiRot Then
            Return
        End If

        ' Example: only CheckBox3 checked gives modiGr0 False and modiRot True, so the first test
        ' sets Nebenrot and the second does not fire; both checked keep Both.
        Dim cond As ConditionMatch = ConditionMatch.Both
        If Not modiGr0 Then cond = ConditionMatch.Nebenrot
        If Not modiRot Then cond = ConditionMatch.Gr0
        Dim buff As New Dictionary(Of String, Zusi)(System.StringComparer.InvariantCultureIgnoreCase)
        Dim gList As New Dictionary(Of String, ZusiSt3AnalyseLoadStellwerke)(System.StringComparer.InvariantCultureIgnoreCase)
        LoadStellwerke(ZusiDataDirs, ZusiExeDirs, SL, buff, gList, cond)

        Dim RotList As New Dictionary(Of String, String)(System.StringComparer.InvariantCultureIgnoreCase)
        Dim Gr0EinfList As New Dictionary(Of String, String)(System.StringComparer.InvariantCultureIgnoreCase)
        If modiGr0 Then
            For Each ProblemErsatzModul As StellwerksListe.Ersetzungseintrag In SL.Gr0Ersetzungsliste
                ' With modiSignal the key is the new file mapped to itself, so signals that
                ' already use the replacement are processed again; entries sharing a new file give
                ' one key. Otherwise OldFile is mapped to NewFile.
                If modiSignal Then
                    Gr0EinfList(ProblemErsatzModul.NewFile) = ProblemErsatzModul.NewFile
                Else
                    ' Add raises an exception if two entries have the same OldFile, compared
                    ' without case.
                    Gr0EinfList.Add(ProblemErsatzModul.OldFile, ProblemErsatzModul.NewFile)
                End If
            Next
        End If
        If modiRot Then
            For Each ProblemErsatzModul As StellwerksListe.Ersetzungseintrag In SL.NebenrotErsetzungsliste
                If modiSignal Then
                    ' Same scheme as the Gr0 map above, applied to the Nebenrot replacement list.
                    RotList(ProblemErsatzModul.NewFile) = ProblemErsatzModul.NewFile
                Else
                    RotList.Add(ProblemErsatzModul.OldFile, ProblemErsatzModul.NewFile)
                End If
            Next
        End If

        ' Probleme:
        For Each kvp As KeyValuePair(Of String, ZusiSt3AnalyseLoadStellwerke) In gList
            ' The key is the module path relative to a data directory, as given in the Stellwerk
            ' list.
            Dim modulPfad As String = kvp.Key
            Dim analysiertesStellwerksModul As ZusiSt3AnalyseLoadStellwerke = kvp.Value

            Dim res As Boolean = False
            If modiGr0 Then
                Dim signalliste As List(Of Strecke.Signal) = getSignalsFor(analysiertesStellwerksModul.datei, modulPfad, analysiertesStellwerksModul.gr0stw)
                ' Or evaluates both operands, so TauscheSignalmodelle always runs; res becomes
                ' True if any of the calls reports a change.
                res = res Or TauscheSignalmodelle(ZusiDataDirs, ZusiExeDirs, signalliste, buff, Gr0EinfList)
            End If
            If modiRot Then
                Dim signalliste As List(Of Strecke.Signal) = getSignalsFor(analysiertesStellwerksModul.datei, modulPfad, analysiertesStellwerksModul.nerstw)
                res = res Or TauscheSignalmodelle(ZusiDataDirs, ZusiExeDirs, signalliste, buff, RotList)
            End If
            If res Then
                ' The marker event goes only into the first element that has blue direction info;
                ' the GoTo leaves both loops after that single insertion. A module with no such
                ' element gets no event but is still written.
                For Each Strecke As Strecke In analysiertesStellwerksModul.datei.Strecken
                    For Each Element As Strecke.Element In Strecke.Streckenelemente
                        If Not Element.BlueDirectionInfo Is Nothing Then
                            Dim Ereignisse As New List(Of Strecke.[Event])()
                            If Not Element.BlueDirectionInfo.Ereignisse Is Nothing Then
                                Ereignisse = New List(Of Strecke.[Event])(Element.BlueDirectionInfo.Ereignisse)
                            End If
                            Dim Ereignis As New Strecke.[Event]()
                            ' Event type number 19 is used for the marker.
                            Ereignis.Er = 19
                            ' The description records the program name and version plus the name
                            ' and version of the library assembly, followed by the actions chosen.
                            Ereignis.Beschr = My.Application.Info.ProductName + ": " + String.Format("Version {0}, (DLLs: {1} {2})", My.Application.Info.Version.ToString(), GetType(Zusi).Assembly.GetName().Name, GetType(Zusi).Assembly.GetName().Version.ToString()) + " Durchgeführte Aktionen: "
                            If modiSignal Then
                                If modiGr0 Then Ereignis.Beschr += "Nachbearbeitung Zs2 etc gemäß Vorlage Gr0 "
                                If modiRot Then Ereignis.Beschr += "Nachbearbeitung Zs2 etc gemäß Vorlage Nebenrot "
                            Else
                                If modiGr0 Then Ereignis.Beschr += "Anpassung gemäß Vorlage Gr0 "
                                If modiRot Then Ereignis.Beschr += "Anpassung gemäß Vorlage Nebenrot "
                            End If
                            Ereignisse.Add(Ereignis)
                            Element.BlueDirectionInfo.Ereignisse = Ereignisse.ToArray()
                            GoTo EreignisEingefuegt
                        End If
                    Next
                Next
EreignisEingefuegt:
                ' Output path: first data directory plus the relative module path, which may
                ' contain subfolders created on the next line.
                Dim Dateiname As String = zusiDataDir + "\" + modulPfad
                Directory.CreateDirectory(Path.GetDirectoryName(Dateiname))

                Dim svnprozess As New Process()
                svnprozess.StartInfo = New ProcessStartInfo()
                svnprozess.StartInfo.UseShellExecute = False
                svnprozess.StartInfo.WorkingDirectory = zusiDataDir
                svnprozess.StartInfo.RedirectStandardOutput = True
                svnprozess.StartInfo.RedirectStandardError = True
                svnprozess.StartInfo.FileName = "svn"
                ' svn expects forward slashes; the path is quoted so spaces survive, and svn runs
                ' inside the data directory so the relative path resolves.
                svnprozess.StartInfo.Arguments = "--xml status """ + modulPfad.Replace("\", "/") + """"
                svnprozess.StartInfo.CreateNoWindow = True
                Try
                    svnprozess.Start()
                    ' Waits at most 10 seconds; a process still running is killed and treated like
                    ' an unversioned file.
                    Dim exit1 As Boolean = svnprozess.WaitForExit(10000)
                    If Not exit1 Then svnprozess.Kill()

                    Dim errors As String = svnprozess.StandardError.ReadToEnd
                    Dim stoutp As String = svnprozess.StandardOutput.ReadToEnd
                    ' Output without a status element, any error text or a timeout means the file
                    ' is not seen as versioned; the user can go on or cancel the whole run.
                    If errors <> "" Or Not exit1 Or Not If(stoutp, "").Contains("<status>") Then
                        If MessageBox.Show(String.Format("Datei {0} nicht SVN-Versioniert. Bitte Sicherungskopie von Hand sicherstellen.", Dateiname), "Sicherungskopie", MessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.Cancel Then Return
                    End If
                    ' svn status lists only files with local changes or an unusual state, so an
                    ' item attribute in the XML means the file differs from its last commit.
                    If Not (stoutp Is Nothing) AndAlso stoutp.Contains("item=") Then
                        If MessageBox.Show(String.Format("SVN-Commit von Datei {0} nicht aktuell.", Dateiname), "Sicherungskopie", MessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.Cancel Then Return
                    End If
                Catch ex As Exception
                    ' svn could not be asked, e.g. because it is not installed.
                    If MessageBox.Show(String.Format("Datei {0} nicht SVN-Versioniert. Bitte Sicherungskopie von Hand sicherstellen.", Dateiname), "Sicherungskopie", MessageBoxButtons.OKCancel) = Windows.Forms.DialogResult.Cancel Then Return
                End Try

                Dim xmlAusgabe As New Xml.XmlTextWriter(Dateiname, System.Text.Encoding.UTF8)
                ' One indent character per nesting level, with Indented formatting.
                xmlAusgabe.Indentation = 1
                xmlAusgabe.Formatting = Xml.Formatting.Indented
                analysiertesStellwerksModul.datei.Serialize(xmlAusgabe)
                xmlAusgabe.Flush()
                xmlAusgabe.Close()

                Dim msgboxMessage As New List(Of String)()
                msgboxMessage.Add("Gr0")
                For Each eintr As StellwerksListe.Stellwerk In analysiertesStellwerksModul.gr0stw
                    msgboxMessage.Add(eintr.Name & ", " & eintr.Bauform)
                Next
                msgboxMessage.Add("Nebenrot")
                For Each eintr As StellwerksListe.Stellwerk In analysiertesStellwerksModul.nerstw
                    msgboxMessage.Add(eintr.Name & ", " & eintr.Bauform)
                Next

                ' The file name for the message is the last part of the path, split at both kinds
                ' of slash.
                Dim pfadteile As String() = Dateiname.Split(New String() {"/", "\"}, StringSplitOptions.RemoveEmptyEntries)
                Dim fname As String = ""
                If pfadteile.Length > 0 Then fname = pfadteile(pfadteile.Length - 1)

                MessageBox.Show("Im Modul " + fname + " wurde folgendes Angepasst:" & String.Join(";", msgboxMessage.ToArray()), Dateiname, MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' The editor is looked up in the program directories and waited for, so modules
                ' open one after another and the next one is processed only after the editor
                ' closes.
                Dim Prozess As Process = Process.Start(Datei.TryFindFirstExistingFile(ZusiExeDirs, "/Zusi3DEditor.exe"), """" & Dateiname & """")
                Prozess.WaitForExit()
            End If
        Next

        MessageBox.Show("Fertig!")
    End Sub

    ''' <summary>
    ''' Returns the signals of all Strecken in both directions; when stwListe is given, keeps only
    ''' signals whose Stellwerk name is among the names that StellwerksListe.GetAllStwNamesByModule
    ''' returns for strPfad.
    ''' </summary>
    Private Function getSignalsFor(Str As Zusi, strPfad As String, stwListe As List(Of StellwerksListe.Stellwerk)) As List(Of Strecke.Signal)
        Dim alleSignale As New List(Of Strecke.Signal)()
        For Each Strecke As Strecke In Str.Strecken
            For Each Element As Strecke.Element In Strecke.Streckenelemente
                If Not Element.BlueDirectionInfo Is Nothing AndAlso
                    Not Element.BlueDirectionInfo.Signale Is Nothing AndAlso
                    Element.BlueDirectionInfo.Signale.Length > 0 Then
                    alleSignale.AddRange(Element.BlueDirectionInfo.Signale)
                End If
                If Not Element.GreenDirectionInfo Is Nothing AndAlso
                    Not Element.GreenDirectionInfo.Signale Is Nothing AndAlso
                    Element.GreenDirectionInfo.Signale.Length > 0 Then
                    alleSignale.AddRange(Element.GreenDirectionInfo.Signale)
                End If
            Next
        Next

        If stwListe Is Nothing Then Return alleSignale

        ' A temporary list holding only the given Stellwerke limits the name lookup to them.
        Dim teilListe As New StellwerksListe()
        teilListe.Stellwerke = stwListe
        Dim stwNamen As List(Of String) = teilListe.GetAllStwNamesByModule(strPfad)
        Dim gefiltert As New List(Of Strecke.Signal)()
        For Each Sig As Strecke.Signal In alleSignale
            ' List.Contains compares strings with default equality, so the name must match
            ' exactly, case included.
            If stwNamen.Contains(Sig.Stellwerk) Then gefiltert.Add(Sig)
        Next
        Return gefiltert
    End Function

    Private Sub Button7_Click(sender As System.Object, e As System.EventArgs) Handles Button7.Click
        AboutBox1.ShowDialog()
    End Sub

    Private Sub Button8_Click(sender As System.Object, e As System.EventArgs) Handles Button8.Click
        ' Paths picked in the dialog are made relative by removing every data directory string.
        ' Example: with "C:\Daten" as a data directory, "C:\Daten\Routes\a.st3" becomes
        ' "\Routes\a.st3", with a leading backslash.
        Dim dd() As String = Datei.GetZusiDataDirs()
        Dim ofd As New OpenFileDialog()
        ofd.InitialDirectory = dd(0)
        ofd.Multiselect = True
        If ofd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim dateinamen As New List(Of String)()
            For Each path As String In ofd.FileNames
                For Each verz As String In dd
                    path = path.Replace(verz, "")
                Next
                dateinamen.Add(path)
            Next
            SammleStellwerke(dateinamen.ToArray())
        End If
    End Sub

    Private Sub Button6_Click(sender As System.Object, e As System.EventArgs) Handles Button6.Click
        ErmittleZwischenablageJSReplaceAnweisung()
    End Sub

    Private Sub Button9_Click(sender As System.Object, e As System.EventArgs) Handles Button9.Click
        KontrolliereSignalbeschriftung()
    End Sub

    ''' <summary>
    ''' Loads every module named in StellwerkList.xml once and returns them keyed by module path,
    ''' without filtering by Bauform. SLout receives the deserialized list, or an empty one if the
    ''' file is missing. With CheckBox1 checked, the user is asked once per module.
    ''' </summary>
    Private Function LoadSt3FromSL(Optional ByRef SLout As StellwerksListe = Nothing) As Dictionary(Of String, Zusi)
        Dim ZusiDataDirs() As String = Datei.GetZusiDataDirs()

        Dim SLx As New StellwerksListe()
        Dim SLpath As String = Datei.TryFindFirstExistingFile(ZusiDataDirs, "/StellwerkList.xml")
        If File.Exists(SLpath) Then
            Dim SLstr As Stream = File.OpenRead(SLpath)
            Try
                SLx = StellwerksListe.Deserialize(SLstr)
            Finally
                SLstr.Close()
                SLstr.Dispose()
            End Try
        End If

        Dim geladeneModule As New Dictionary(Of String, Zusi)(System.StringComparer.InvariantCultureIgnoreCase)
        Dim abgewaehlteModule As New List(Of String)()
        For Each stw As StellwerksListe.Stellwerk In SLx.Stellwerke
            For Each vorkommen As StellwerksListe.Stellwerk.StellwerkVorhanden In stw.Vorhanden
                If geladeneModule.ContainsKey(vorkommen.Modul) Then Continue For
                If CheckBox1.Checked AndAlso MessageBox.Show(String.Format("Soll {0} ausgewertet werden?", vorkommen.Modul), "Einzelabfrage", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.No Then
                    ' A declined module gets a Nothing entry so later Stellwerke using it are
                    ' neither asked about nor loaded. It is removed from the result after the
                    ' loop.
                    geladeneModule.Add(vorkommen.Modul, Nothing)
                    abgewaehlteModule.Add(vorkommen.Modul)
                Else
                    Dim Str As Zusi
                    Dim fpath As String = Datei.TryFindFirstExistingFile(ZusiDataDirs, "/" + vorkommen.Modul)
                    Dim StrStream As Stream = File.OpenRead(fpath)
                    Try
                        Str = Zusi.Deserialize(StrStream)
                    Finally
                        StrStream.Close()
                        StrStream.Dispose()
                    End Try
                    geladeneModule.Add(vorkommen.Modul, Str)
                End If
            Next
        Next
        For Each modul As String In abgewaehlteModule
            ' The result keeps only modules that were actually deserialized.
            geladeneModule.Remove(modul)
        Next
        SLout = SLx
        Return geladeneModule
    End Function

End Class
