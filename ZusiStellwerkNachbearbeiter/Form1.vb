' Collects the names of signal-box (Stellwerk) entries from Zusi 3 route modules and keeps them in
' StellwerkList.xml, which each of the three button handlers loads, extends and writes again, so
' the handlers share data only through that file. Button1 gathers relative .st3 module paths and
' hands them to SammleStellwerke, which records every new Stellwerk and module occurrence and
' seeds default signal replacement entries. Button2 derives placeholder BauformFeature entries
' from the Bauform values on the Stellwerke. Button3 reopens each recorded module, attaches the
' numbers of the track elements whose signals name that Stellwerk, and writes the result to a
' separate StellwerkList-MitEle.xml.
Imports ZusiCLIProject.FileLibrary.Zusi3
Imports System.Xml.Serialization
Imports System.IO
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Dim keineBlockstellen As List(Of String)

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Builds the list of module paths relative to the data directories, either from the lines of
    ''' content_Routes.txt or, if that file is missing, by scanning each directory's Routes subtree
    ''' for .st3 files.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim inhalt As String
        Dim contentRoutesPfad As String
        Dim DirList As String() = Datei.GetZusiDataDirs()
        contentRoutesPfad = Datei.TryFindFirstExistingFile(DirList, "/content_Routes.txt")
        If File.Exists(contentRoutesPfad) Then
            inhalt = File.ReadAllText(contentRoutesPfad)
            For Each verzeichnis As String In DirList
                ' Deletes every data directory prefix wherever it occurs, e.g.
                ' "C:\Zusi\Routes\A\B.st3" with directory "C:\Zusi" becomes "\Routes\A\B.st3";
                ' SammleStellwerke later strips the leading separator.
                inhalt = inhalt.Replace(verzeichnis, "")
            Next
            ' Lines are split on Environment.NewLine only, and blank lines are dropped.
            SammleStellwerke(inhalt.Split({System.Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries))
        Else
            Dim l As New List(Of String)

            For Each verzeichnis As String In DirList
                Try
                    For Each istr As String In IO.Directory.GetFiles(verzeichnis + "\Routes", "*.st3", IO.SearchOption.AllDirectories)
                        istr = istr.Replace(verzeichnis, "")
                        ' The same module found under several data directories has the same
                        ' relative path after the prefix is removed, so it is listed once.
                        If Not l.Contains(istr) Then
                            l.Add(istr)
                        End If
                    Next
                Catch ex As IO.DirectoryNotFoundException

                End Try

            Next

            SammleStellwerke(l.ToArray)
        End If

    End Sub

    ''' <summary>
    ''' Loads the existing list, or starts empty if it cannot be found, merges the Stellwerk names
    ''' of each module's signals into it, saves it to the first data directory and reports how much
    ''' was added.
    ''' </summary>
    Private Sub SammleStellwerke(ByVal modulPfade As String())
        Dim datenVerzeichnis As String
        Dim DirList As String() = Datei.GetZusiDataDirs()
        datenVerzeichnis = DirList(0)
        Dim sl As New StellwerksListe
        Dim fssl As String = Datei.TryFindFirstExistingFile(DirList, "/StellwerkList.xml")
        If File.Exists(fssl) Then
            Using fs As Stream = File.OpenRead(fssl)
                Try
                    sl = StellwerksListe.Deserialize(fs)
                Finally
                    fs.Close()
                    fs.Dispose()
                End Try
            End Using
        End If

        ' Defaults are added only while a list is empty, so entries already in the file are kept
        ' as they are.
        If sl.NebenrotErsetzungsliste.Count = 0 Then
            sl.NebenrotErsetzungsliste.Add(New StellwerksListe.Ersetzungseintrag("Signals\Deutschland\Signalordnung_1959_DB\Lichtsignale_Einheitsbauform_51\Esig51.lod.ls3", "Signals\Deutschland\Signalordnung_1959_DB\Lichtsignale_Einheitsbauform_51\Esig51-V2.lod.ls3"))
            sl.NebenrotErsetzungsliste.Add(New StellwerksListe.Ersetzungseintrag("Signals\Deutschland\Signalordnung_1959_DB\Lichtsignale_Einheitsbauform_69\Esig69.lod.ls3", "Signals\Deutschland\Signalordnung_1959_DB\Lichtsignale_Einheitsbauform_69\Esig69-V2.lod.ls3"))
        End If

        If sl.Gr0Ersetzungsliste.Count = 0 Then
            sl.Gr0Ersetzungsliste.Add(New StellwerksListe.Ersetzungseintrag("Signals\Deutschland\Signalordnung_1959_DB\Lichtsignale_Einheitsbauform_69\Asig69.lod.ls3", "Signals\Deutschland\Signalordnung_1959_DB\Lichtsignale_Einheitsbauform_69\Asig69-V2.lod.ls3"))
            sl.Gr0Ersetzungsliste.Add(New StellwerksListe.Ersetzungseintrag("Signals\Deutschland\Signalordnung_1959_DB\Lichtsignale_Einheitsbauform_51\Asig51.lod.ls3", "Signals\Deutschland\Signalordnung_1959_DB\Lichtsignale_Einheitsbauform_51\Asig51-V2.lod.ls3"))
        End If

        ' Counts taken before merging; e.g. 10 Stellwerke with 25 occurrences before and 12 with
        ' 31 after give "2 neue Stellwerke, 6 neue Vorkommen".
        Dim ic As Integer = sl.Stellwerke.Count
        Dim iv As Integer = 0
        For Each s As StellwerksListe.Stellwerk In sl.Stellwerke
            iv += s.Vorhanden.Count
        Next
        For Each istr As String In modulPfade
            ' Removes leading separators so that "/" + istr below yields a single separator, e.g.
            ' "\Routes\X.st3" becomes "Routes\X.st3".
            While istr.StartsWith(Path.DirectorySeparatorChar) Or istr.StartsWith(Path.AltDirectorySeparatorChar)
                istr = istr.Substring(1)
            End While
            ' Lines that are not .st3 modules are ignored.
            If istr.EndsWith(".st3") Then
                Dim z As Zusi
                ' A module that cannot be opened throws here and ends the run before anything is
                ' saved.
                Using fs As Stream = File.OpenRead(Datei.TryFindFirstExistingFile(DirList, "/" + istr))
                    Try
                        z = Zusi.Deserialize(fs)
                    Finally
                        fs.Close()
                        fs.Dispose()
                    End Try
                End Using
                ' Distinct Stellwerk names over both directions of every element of every Strecke
                ' in this module.
                Dim stw As New List(Of String)
                For Each s As Strecke In z.Strecken
                    If s.Streckenelemente IsNot Nothing Then
                        For Each sg As Strecke.Element In s.Streckenelemente


                            If sg.BlueDirectionInfo IsNot Nothing AndAlso sg.BlueDirectionInfo.Signale IsNot Nothing Then
                                For Each sigl As Strecke.Signal In sg.BlueDirectionInfo.Signale
                                    If Not stw.Contains(sigl.Stellwerk) Then
                                        stw.Add(sigl.Stellwerk)
                                    End If
                                Next
                            End If

                            If sg.GreenDirectionInfo IsNot Nothing AndAlso sg.GreenDirectionInfo.Signale IsNot Nothing Then
                                For Each sigl As Strecke.Signal In sg.GreenDirectionInfo.Signale
                                    If Not stw.Contains(sigl.Stellwerk) Then
                                        stw.Add(sigl.Stellwerk)
                                    End If
                                Next
                            End If

                        Next
                    End If
                Next

                ' Empty names and names starting with these prefixes are never recorded.
                For Each sname As String In stw
                    If Not sname = "" Then
                        If Not sname.StartsWith("BÜ") Then
                            If Not sname.StartsWith("Bue") Then
                                If Not sname.StartsWith("Posten") Then
                                    If Not sname.StartsWith("Anst") Then
                                        If Not sname.StartsWith("Awnst") Then
                                            If Not sname.StartsWith("nach ") Then
                                                If Not sname.StartsWith("Sbk") Then
                                                    If Not sname.StartsWith("LZB-Bk") Then
                                                        ' Skipped when this name already has an occurrence
                                                        ' for this module; otherwise an existing Stellwerk
                                                        ' matched by actual or occurrence name is reused, or
                                                        ' a new one with "???" is appended.
                                                        If sl.GetStellwerkByVorkommenName(sname, istr) Is Nothing Then
                                                            Dim s As StellwerksListe.Stellwerk = sl.GetStellwerkByTatsaechlOrVorkommenName(sname)
                                                            If s Is Nothing Then
                                                                s = New StellwerksListe.Stellwerk(sname, "???")
                                                                sl.Stellwerke.Add(s)
                                                            End If
                                                            ' Guards against adding the same name and module
                                                            ' pair twice to the chosen Stellwerk.
                                                            If Not s.MatchsModule(sname, istr) Then
                                                                s.Vorhanden.Add(New StellwerksListe.Stellwerk.StellwerkVorhanden(sname, istr))
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Next


        ' The file is rewritten in the first data directory, even if it was loaded from a
        ' different one; the Finally block flushes and closes the writer even when Serialize
        ' throws.
        Dim st As New System.Xml.XmlTextWriter(datenVerzeichnis + "/StellwerkList.xml", System.Text.Encoding.UTF8)
        st.Formatting = System.Xml.Formatting.Indented
        st.Indentation = 2
        Try
            sl.Serialize(st)
        Finally
            st.Flush()
            st.Close()

        End Try
        Dim iv2 As Integer = 0
        For Each s As StellwerksListe.Stellwerk In sl.Stellwerke
            iv2 += s.Vorhanden.Count
        Next
        MessageBox.Show(String.Format("{0} neue Stellwerke, {1} neue Vorkommen aufgesammelt", sl.Stellwerke.Count - ic, iv2 - iv), "Fertig!", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

    End Sub


    ''' <summary>
    ''' Adds a BauformFeature with "???" and flags False, False, True for each distinct Bauform that
    ''' appears on a Stellwerk and has no feature yet, then saves and reports the number added.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button2.Click

        Dim datenVerzeichnis As String
        Dim DirList As String() = Datei.GetZusiDataDirs()
        datenVerzeichnis = DirList(0)
        Dim sl As New StellwerksListe
        Dim fssl As String = Datei.TryFindFirstExistingFile(DirList, "/StellwerkList.xml")
        If File.Exists(fssl) Then
            Using fs As Stream = File.OpenRead(fssl)
                Try
                    sl = StellwerksListe.Deserialize(fs)
                Finally
                    fs.Close()
                    fs.Dispose()
                End Try
            End Using
        End If
        Dim ic As Integer = sl.BauformFeatures.Count
        For Each s As StellwerksListe.Stellwerk In sl.Stellwerke
            ' Empty and "???" Bauform values are skipped.
            If Not s.Bauform = "" AndAlso Not s.Bauform = "???" Then
                ' Checking by name keeps one feature per Bauform when several Stellwerke share it.
                If sl.GetBauformFeatureByName(s.Bauform) Is Nothing Then
                    sl.BauformFeatures.Add(New StellwerksListe.BauformFeature(s.Bauform, "???", False, False, True))
                End If
            End If
        Next


        Dim st As New System.Xml.XmlTextWriter(datenVerzeichnis + "/StellwerkList.xml", System.Text.Encoding.UTF8)
        st.Formatting = System.Xml.Formatting.Indented
        st.Indentation = 2
        Try
            sl.Serialize(st)
        Finally
            st.Flush()
            st.Close()
        End Try
        MessageBox.Show(String.Format("{0} neue Bauformen aufgesammelt", sl.BauformFeatures.Count - ic), "Fertig!", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

    End Sub



    ''' <summary>
    ''' Prefers StellwerkList-EleCalc.xml and falls back to StellwerkList.xml; the output goes to
    ''' StellwerkList-MitEle.xml, so neither input file is overwritten.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim datenVerzeichnis As String
        Dim DirList As String() = Datei.GetZusiDataDirs()
        datenVerzeichnis = DirList(0)
        Dim sl As New StellwerksListe
        Dim fsslt As String = Datei.TryFindFirstExistingFile(DirList, "/StellwerkList-EleCalc.xml")
        Dim fssl As String = Datei.TryFindFirstExistingFile(DirList, "/StellwerkList.xml")
        If File.Exists(fsslt) Then
            Using fs As Stream = File.OpenRead(fsslt)
                Try
                    sl = StellwerksListe.Deserialize(fs)
                Finally
                    fs.Close()
                    fs.Dispose()
                End Try
            End Using
        ElseIf File.Exists(fssl) Then
            Using fs As Stream = File.OpenRead(fssl)
                Try
                    sl = StellwerksListe.Deserialize(fs)
                Finally
                    fs.Close()
                    fs.Dispose()
                End Try
            End Using
        End If

        ' Each occurrence reopens and parses its module, so a module with several occurrences is
        ' read several times.
        For Each s As StellwerksListe.Stellwerk In sl.Stellwerke
            For Each vorkommen As StellwerksListe.Stellwerk.StellwerkVorhanden In s.Vorhanden
                Dim z As Zusi
                ' A missing module makes OpenRead throw and stops the run before anything is
                ' written.
                Using fs As Stream = File.OpenRead(Datei.TryFindFirstExistingFile(DirList, "/" + vorkommen.Modul))
                    Try
                        z = Zusi.Deserialize(fs)
                    Finally
                        fs.Close()
                        fs.Dispose()
                    End Try
                End Using
                ' Element numbers are added once per matching signal, so an element with matching
                ' signals in both directions, or several of them, appears more than once.
                Dim el As New List(Of String)
                For Each strk As Strecke In z.Strecken
                    If strk.Streckenelemente IsNot Nothing Then
                        For Each se As Strecke.Element In strk.Streckenelemente

                            If se.BlueDirectionInfo IsNot Nothing Then
                                If se.BlueDirectionInfo.Signale IsNot Nothing Then
                                    For Each si As Strecke.Signal In se.BlueDirectionInfo.Signale
                                        If si.Stellwerk = vorkommen.Name Then
                                            el.Add(se.Nummer.ToString)
                                        End If
                                    Next
                                End If
                            End If

                            If se.GreenDirectionInfo IsNot Nothing Then
                                If se.GreenDirectionInfo.Signale IsNot Nothing Then
                                    For Each si As Strecke.Signal In se.GreenDirectionInfo.Signale
                                        If si.Stellwerk = vorkommen.Name Then
                                            el.Add(se.Nummer.ToString)
                                        End If
                                    Next
                                End If
                            End If

                        Next
                    End If
                Next
                ' Keeps any existing attributes of the occurrence and appends the new Elemente
                ' attribute after them.
                Dim l As New List(Of System.Xml.XmlAttribute)
                If vorkommen.attrs IsNot Nothing Then
                    l = New List(Of System.Xml.XmlAttribute)(vorkommen.attrs)
                End If
                ' The XmlDocument only serves to create the attribute, which belongs to that
                ' document.
                Dim doc As New Xml.XmlDocument
                Dim xat As Xml.XmlAttribute = doc.CreateAttribute("Elemente")
                ' E.g. matches on elements 12, 15 and 15 give "12,15,15"; with no matches the
                ' value is empty.
                xat.Value = String.Join(",", el.ToArray)
                l.Add(xat)
                vorkommen.attrs = l.ToArray
            Next
        Next

        Dim st As New System.Xml.XmlTextWriter(datenVerzeichnis + "/StellwerkList-MitEle.xml", System.Text.Encoding.UTF8)
        st.Formatting = System.Xml.Formatting.Indented
        st.Indentation = 2
        Try
            sl.Serialize(st)
        Finally
            st.Flush()
            st.Close()
        End Try
        ' The count is the total number of Stellwerke in the list, whether or not elements were
        ' found for them.
        MessageBox.Show(String.Format("Zu {0} Stellwerken Elemente aufgesammelt.", sl.Stellwerke.Count), "Fertig!", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
    End Sub

End Class
