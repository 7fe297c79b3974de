' These helpers reshape dictionaries keyed by track-element infos (Zusi3.Strecke.ElementInfo), and
' a button handler measures how far each signal stands from the nearest trackside hut. Several
' helpers turn an element key into a text label the same way: the first signal's
' NameBetriebsstelle, or a placeholder when there is no element, no signal or an empty name.
' Button5_Click loads every interlocking module through LoadStellwerke, sharing one file cache. It
' then calls CreateSchalthaeuschenAbstaende per module to fill one shared signal-to-distance
' dictionary. Last, it counts the type-10 signals by their 250 m distance threshold.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports ZusiCLIProject
Imports System.Math
Imports ZusiCLIProject.FileLibrary
Imports ZusiCLIProject.FileLibrary.Zusi3

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds a new dictionary with the same keys, in the same order. Each key gets a fresh list
    ''' filled by kvpObserver2 from the key's own list and the whole input dictionary. The input
    ''' lists are not reused.
    ''' </summary>
    Private Function SammleZugfolgestellen(ByVal AlleFahrstrassen As System.Collections.Generic.Dictionary(Of Zusi3.Strecke.ElementInfo, System.Collections.Generic.List(Of Zusi3.Strecke.ElementInfo))) _
        As System.Collections.Generic.Dictionary(Of Zusi3.Strecke.ElementInfo, System.Collections.Generic.List(Of Zusi3.Strecke.ElementInfo))
        Dim ReturnList As New System.Collections.Generic.Dictionary(Of Zusi3.Strecke.ElementInfo, System.Collections.Generic.List(Of Zusi3.Strecke.ElementInfo))
        For Each kvp As System.Collections.Generic.KeyValuePair(Of Zusi3.Strecke.ElementInfo, System.Collections.Generic.List(Of Zusi3.Strecke.ElementInfo)) In AlleFahrstrassen
            Dim FahrstraßenList As New System.Collections.Generic.List(Of Zusi3.Strecke.ElementInfo)
            kvpObserver2(FahrstraßenList, kvp.Value, AlleFahrstrassen)
            ReturnList.Add(kvp.Key, FahrstraßenList)
        Next
        Return ReturnList
    End Function
    ''' <summary>
    ''' Maps each key to the distinct labels of the elements in its list, kept in first-seen order.
    ''' Example: a list [element at station "X", Nothing, another element at "X"] gives ["X",
    ''' "&lt;Ziellos&gt;"].
    ''' </summary>
    Private Function SammleNamenOfDict(ByVal AlleFahrstrassen As System.Collections.Generic.Dictionary(Of Zusi3.Strecke.ElementInfo, System.Collections.Generic.List(Of Zusi3.Strecke.ElementInfo))) _
        As System.Collections.Generic.Dictionary(Of Zusi3.Strecke.ElementInfo, System.Collections.Generic.List(Of String))
        Dim ReturnList As New System.Collections.Generic.Dictionary(Of Zusi3.Strecke.ElementInfo, System.Collections.Generic.List(Of String))
        For Each kvp As System.Collections.Generic.KeyValuePair(Of Zusi3.Strecke.ElementInfo, System.Collections.Generic.List(Of Zusi3.Strecke.ElementInfo)) In AlleFahrstrassen
            Dim FahrstraßenList As New System.Collections.Generic.List(Of String)
            For Each fsi As Zusi3.Strecke.ElementInfo In kvp.Value
                ' This initial label is always overwritten, because the If chain below covers
                ' every case.
                Dim Name As String = "<Störung>"
                If fsi Is Nothing Then
                    Name = "<Ziellos>"
                ElseIf fsi.Signale Is Nothing OrElse fsi.Signale.Length = 0 Then
                    Name = "<ohne Signal>"
                ElseIf fsi.Signale(0).NameBetriebsstelle = "" Then
                    Name = "<namenlos>"
                Else
                    Name = fsi.Signale(0).NameBetriebsstelle
                End If
                ' List.Contains is a linear scan, so removing duplicates costs quadratic time for
                ' long lists.
                If Not FahrstraßenList.Contains(Name) Then
                    FahrstraßenList.Add(Name)
                End If
            Next
            ReturnList.Add(kvp.Key, FahrstraßenList)
        Next
        Return ReturnList
    End Function
    ''' <summary>
    ''' Groups entries by the label of their key, merging the lists of keys that share a label.
    ''' Example: two keys whose first signal is at station "X", with lists [a, b] and [b, c], give
    ''' "X" → [a, b, c]. Nothing keys and keys without signals fall into their placeholder groups.
    ''' </summary>
    Private Function SammleInNamen(Of T)(ByVal AlleFahrstrassen As System.Collections.Generic.Dictionary(Of Zusi3.Strecke.ElementInfo, System.Collections.Generic.List(Of T))) _
        As System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of T))

        Dim ReturnList As New System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of T))

        For Each kvp As System.Collections.Generic.KeyValuePair(Of Zusi3.Strecke.ElementInfo, System.Collections.Generic.List(Of T)) In AlleFahrstrassen

            If kvp.Key Is Nothing Then
                Name = "<Ziellos>"
            ElseIf kvp.Key.Signale Is Nothing OrElse kvp.Key.Signale.Length = 0 Then
                Name = "<ohne Signal>"
            ElseIf kvp.Key.Signale(0).NameBetriebsstelle = "" Then
                Name = "<namenlos>"
            Else
                Name = kvp.Key.Signale(0).NameBetriebsstelle
            End If

            Dim FahrstraßenList As System.Collections.Generic.List(Of T) = Nothing
            ' The first key with a given label creates its group list; later keys with the same
            ' label append to it.
            If Not ReturnList.TryGetValue(Name, FahrstraßenList) Then
                FahrstraßenList = New System.Collections.Generic.List(Of T)
                ReturnList.Add(Name, FahrstraßenList)
            End If

            For Each fsi As T In kvp.Value
                ' Duplicates are detected with the default equality of T.
                If Not FahrstraßenList.Contains(fsi) Then
                    FahrstraßenList.Add(fsi)
                End If
            Next
        Next

        Return ReturnList

    End Function

    ''' <summary>
    ''' Returns the keys whose list is empty, in dictionary order. A Nothing list value throws here.
    ''' </summary>
    Private Function SammleKeysOfZero(Of T1, T2)(ByVal AlleFahrstrassen As System.Collections.Generic.Dictionary(Of T1, System.Collections.Generic.List(Of T2))) _
            As System.Collections.Generic.List(Of T1)

        Dim Result As New System.Collections.Generic.List(Of T1)
        For Each kvp As System.Collections.Generic.KeyValuePair(Of T1, System.Collections.Generic.List(Of T2)) In AlleFahrstrassen
            If kvp.Value.Count = 0 Then Result.Add(kvp.Key)
        Next
        Return Result

    End Function

    ''' <summary>
    ''' Keeps the entries whose list has two or more items. The result holds the same list objects
    ''' as the input, so changing one changes the other.
    ''' </summary>
    Private Function ReduceToMultiple(Of T1, T2)(ByVal AlleFahrstrassen As System.Collections.Generic.Dictionary(Of T1, System.Collections.Generic.List(Of T2))) _
            As System.Collections.Generic.Dictionary(Of T1, System.Collections.Generic.List(Of T2))

        Dim Result As New System.Collections.Generic.Dictionary(Of T1, System.Collections.Generic.List(Of T2))
        For Each kvp As System.Collections.Generic.KeyValuePair(Of T1, System.Collections.Generic.List(Of T2)) In AlleFahrstrassen
            If kvp.Value.Count > 1 Then Result.Add(kvp.Key, kvp.Value)
        Next
        Return Result

    End Function
    ''' <summary>
    ''' Keeps the entries with exactly one item and unwraps that item. Example: key → [e] becomes
    ''' key → e, while key → [] and key → [e, f] are dropped.
    ''' </summary>
    Private Function ReduceToSingle(Of T1, T2)(ByVal AlleFahrstrassen As System.Collections.Generic.Dictionary(Of T1, System.Collections.Generic.List(Of T2))) _
            As System.Collections.Generic.Dictionary(Of T1, T2)

        Dim Result As New System.Collections.Generic.Dictionary(Of T1, T2)
        For Each kvp As System.Collections.Generic.KeyValuePair(Of T1, System.Collections.Generic.List(Of T2)) In AlleFahrstrassen
            If kvp.Value.Count = 1 Then Result.Add(kvp.Key, kvp.Value(0))
        Next
        Return Result

    End Function

    ''' <summary>
    ''' Filters Quelle down to the entries whose key label appears as a key of SucheIn. The values
    ''' of SucheIn are never read.
    ''' </summary>
    Private Function SammleEnthaltene(Of T1, T2)(ByVal SucheIn As System.Collections.Generic.Dictionary(Of String, T1), _
                                                 ByVal Quelle As System.Collections.Generic.Dictionary(Of Zusi3.Strecke.ElementInfo, T2)) _
                                                 As System.Collections.Generic.Dictionary(Of Zusi3.Strecke.ElementInfo, T2)

        Dim Returns As New System.Collections.Generic.Dictionary(Of Zusi3.Strecke.ElementInfo, T2)
        For Each K As System.Collections.Generic.KeyValuePair(Of Zusi3.Strecke.ElementInfo, T2) In Quelle

            If K.Key Is Nothing Then
                Name = "<Ziellos>"
            ElseIf K.Key.Signale Is Nothing OrElse K.Key.Signale.Length = 0 Then
                Name = "<ohne Signal>"
            ElseIf K.Key.Signale(0).NameBetriebsstelle = "" Then
                Name = "<namenlos>"
            Else
                Name = K.Key.Signale(0).NameBetriebsstelle
            End If

            ' The label is built with the same fallbacks as above, so a key of "<ziellos>" style
            ' in SucheIn can match Nothing keys or keys without signals.
            If SucheIn.ContainsKey(Name) Then Returns.Add(K.Key, K.Value)

        Next
        Return Returns

    End Function

    ''' <summary>
    ''' Regroups content by name: each content key is looked up in Namensdictionary, and its items
    ''' go to every name listed for it. Example: k → [a, b] with names ["X", "Y"] gives X → [a, b]
    ''' and Y → [a, b]. A key without names goes under "&lt;Unbekannt&gt;".
    ''' </summary>
    Private Function SammleByNamensdictionary(Of T1, T2)(ByVal Namensdictionary As System.Collections.Generic.Dictionary(Of T1, System.Collections.Generic.List(Of String)), _
                                                         ByVal ContentDictionary As System.Collections.Generic.Dictionary(Of T1, System.Collections.Generic.List(Of T2))) _
            As System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of T2))

        Dim ReturnDict As New System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of T2))

        For Each kvp As System.Collections.Generic.KeyValuePair(Of T1, System.Collections.Generic.List(Of T2)) In ContentDictionary
            Dim Namen As System.Collections.Generic.List(Of String) = Nothing
            If Not Namensdictionary.TryGetValue(kvp.Key, Namen) Then
                Namen = New System.Collections.Generic.List(Of String)
                Namen.Add("<Unbekannt>")
            End If

            For Each name As String In Namen
                Dim Content As System.Collections.Generic.List(Of T2) = Nothing
                If Not ReturnDict.TryGetValue(name, Content) Then
                    Content = New System.Collections.Generic.List(Of T2)
                    ReturnDict.Add(name, Content)
                End If

                For Each element As T2 In kvp.Value
                    ' Adding items only when absent gives each name the union of the lists of all
                    ' keys that map to it.
                    If Not Content.Contains(element) Then Content.Add(element)
                Next

            Next
        Next
        Return ReturnDict
    End Function

    ''' <summary>
    ''' Collects every hut position from the landscape files of all Strecken in Str. It then
    ''' records, for each signal, the straight-line distance to the nearest hut in
    ''' signalSchalthaeuschenAbstaende. Files are loaded through the buff cache that the caller
    ''' shares.
    ''' </summary>
    Private Sub CreateSchalthaeuschenAbstaende(ByVal Str As Zusi3.Zusi, _
                                               ByVal ZusiDataDirs() As String, _
                                               ByVal buff As Dictionary(Of String, Zusi), _
                                               signalSchalthaeuschenAbstaende As Dictionary(Of Strecke.Signal, Single))

        'Suche alle Schalthäuschen
        Dim sHaeuser As New System.Collections.Generic.List(Of Zusi3.Location)
        For Each Str3 As Zusi3.Strecke In Str.Strecken
            ' The landscape file must be loaded before its Content is read on the next line.
            Str3.LandschaftsDatei.Load(ZusiDataDirs, buff)
            ' Only the first Landschaft of each landscape file is searched.
            Dim Landschaft1 As Zusi3.Landschaft = Str3.LandschaftsDatei.Content.Landschaften(0)
            For Each v1 As Zusi3.Landschaft.Verknuepfung In Landschaft1.Verknuepfungen
                ' A link with a group name other than "Kachel" is not searched for huts, and so is
                ' a rotated link unless the first link's file lies in a listed route folder. The
                ' path check compares lower-cased text.
                If v1.GruppenName <> "" And v1.GruppenName <> "Kachel" Then
                    If Not Landschaft1.Verknuepfungen(0).Datei.Dateiname.ToLower.Contains("Routes\Deutschland\32U_0005_0057\000537_005690_Ihringshausen\".ToLower) Then
                        Continue For
                    End If
                Else
                    If Not ((v1.Rotaion.X = 0) And (v1.Rotaion.Y = 0) And (v1.Rotaion.Z = 0)) Then
                        If (Not (Landschaft1.Verknuepfungen(0).Datei.Dateiname.ToLower.Contains("Routes\Deutschland\32U_0005_0057\000471_005689_Brilon_Wald\".ToLower) Or _
                                      Landschaft1.Verknuepfungen(0).Datei.Dateiname.ToLower.Contains("Routes\Deutschland\32U_0005_0057\000531_005696_Immenhausen\".ToLower) Or _
                                      Landschaft1.Verknuepfungen(0).Datei.Dateiname.ToLower.Contains("Routes\Deutschland\32U_0005_0057\000531_005690_Obervellmar\".ToLower) Or _
                                      Landschaft1.Verknuepfungen(0).Datei.Dateiname.ToLower.Contains("Routes\Deutschland\32U_0005_0057\000530_005701_Grebenstein\".ToLower))) Then
                            Continue For
                        End If
                    End If

                    ' The linked file is loaded only for links that passed the filters above.
                    v1.Datei.Load(ZusiDataDirs, buff)

                    Dim Landschaft2 As Zusi3.Landschaft = v1.Datei.Content.Landschaften(0)

                    ' A linked file can have no links of its own, and then it contributes no huts.
                    If Landschaft2.Verknuepfungen IsNot Nothing Then
                        For Each v2 As Zusi3.Landschaft.Verknuepfung In Landschaft2.Verknuepfungen
                            ' A hut is recognised only by one of these two model file names,
                            ' compared ignoring case.
                            If v2.Datei.Dateiname.Equals("RAILWAYOBJECTS\DEUTSCHLAND\SCHALTHAEUSER\SH_FT8_F_INN.LOD.LS3", StringComparison.InvariantCultureIgnoreCase) OrElse _
                            v2.Datei.Dateiname.Equals("ROUTES\DEUTSCHLAND\32U_0005_0057\000498_005723_NEUENHEERSE\OBJEKTE\SCHALTHAUS\SCHALTHAUS.LOD.LS3", StringComparison.InvariantCultureIgnoreCase) Then
                                Dim sHaus As New Zusi3.Location
                                ' The hut position is the child link's location offset by the
                                ' parent link's location; no rotation is applied to the child's
                                ' offset.
                                sHaus.X = v2.Location.X + v1.Location.X
                                sHaus.Y = v2.Location.Y + v1.Location.Y
                                sHaus.Z = v2.Location.Z + v1.Location.Z
                                sHaeuser.Add(sHaus)

                            End If
                        Next
                    End If


                End If
            Next
        Next

        ' Maps each signal to the location of its element's end in the signal's direction: blue
        ' signals to BlueLocation, green signals to GreenLocation.
        Dim signalLocations As New System.Collections.Generic.Dictionary(Of Strecke.Signal, Zusi3.Location)
        For Each Str3 As Zusi3.Strecke In Str.Strecken
            For Each strElement As Zusi3.Strecke.Element In Str3.Streckenelemente
                If strElement.BlueDirectionInfo IsNot Nothing AndAlso _
                    strElement.BlueDirectionInfo.Signale IsNot Nothing AndAlso strElement.BlueDirectionInfo.Signale.Length > 0 Then
                    For Each sig As Strecke.Signal In strElement.BlueDirectionInfo.Signale
                        ' Dictionary.Add throws if the same signal object is listed twice.
                        signalLocations.Add(sig, strElement.BlueLocation)
                    Next
                End If
                If strElement.GreenDirectionInfo IsNot Nothing AndAlso _
                    strElement.GreenDirectionInfo.Signale IsNot Nothing AndAlso strElement.GreenDirectionInfo.Signale.Length > 0 Then
                    For Each sig As Strecke.Signal In strElement.GreenDirectionInfo.Signale
                        signalLocations.Add(sig, strElement.GreenLocation)
                    Next
                End If
            Next
        Next

        Dim m1 As New System.Collections.Generic.List(Of String)
        Dim m2 As New System.Collections.Generic.List(Of String)
        Dim m3 As New System.Collections.Generic.List(Of String)

        For Each kvp As System.Collections.Generic.KeyValuePair(Of Strecke.Signal, Zusi3.Location) In signalLocations
            Dim kvpLoc As System.Collections.Generic.KeyValuePair(Of Strecke.Signal, Zusi3.Location) = kvp
            ' If no hut was found, this value stays at Single.MaxValue, and the square root below
            ' gives about 1.84E+19 m.
            Dim Minimalabstand As Single = Single.MaxValue
            For Each Schalthaus As Zusi3.Location In sHaeuser
                ' Squared distances are compared, and the root is taken only once after the loop.
                ' Example: a hut at (3, 4, 0) and a signal at (0, 0, 0) give 25, then 5 m.
                Dim Abstand As Single = CSng((Schalthaus.X - kvpLoc.Value.X) ^ 2 + (Schalthaus.Y - kvpLoc.Value.Y) ^ 2 + (Schalthaus.Z - kvpLoc.Value.Z) ^ 2)
                Minimalabstand = System.Math.Min(Minimalabstand, Abstand)
            Next
            Minimalabstand = CSng(System.Math.Sqrt(Minimalabstand))

            m1.Add(kvpLoc.Key.NameBetriebsstelle & " (" & kvpLoc.Key.Signalname & ") (Typ " & kvpLoc.Key.SignalTyp & ") " & Minimalabstand & " m")
            If kvpLoc.Key.SignalTyp = 6 Then m3.Add(kvpLoc.Key.NameBetriebsstelle & " (" & kvpLoc.Key.Signalname & ") " & Minimalabstand & " m")
            If kvpLoc.Key.SignalTyp = 10 Then m2.Add(kvpLoc.Key.NameBetriebsstelle & " (" & kvpLoc.Key.Signalname & ") " & Minimalabstand & " m")

            ' The dictionary is shared across modules, so a signal object that is already present
            ' makes Add throw.
            signalSchalthaeuschenAbstaende.Add(kvpLoc.Key, Minimalabstand)

        Next
    End Sub

    ''' <summary>
    ''' Loads all interlocking modules and measures the hut distances for each one. It then shows a
    ''' count of the type-10 signals, split by name and by the 250 m threshold.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim datenVerzeichnisse As String() = Zusi3.Datei.GetZusiDataDirs
        Dim exeVerzeichnisse As String() = Zusi3.Datei.GetZusiExeDirs

        Dim ziel As String = datenVerzeichnisse(0)
        Dim liste As New StellwerksListe
        ' If no listed data directory holds the file, the path fails File.Exists, and liste keeps
        ' the empty list created above.
        Dim listenPfad As String = Zusi3.Datei.TryFindFirstExistingFile(datenVerzeichnisse, "/StellwerkList.xml")
        ' When the list file is missing, liste stays the empty list created above.
        If File.Exists(listenPfad) Then
            Dim s As Stream = File.OpenRead(listenPfad)
            ' The Finally closes the stream even when Deserialize throws.
            Try
                liste = StellwerksListe.Deserialize(s)
            Finally
                s.Close()
                s.Dispose()
            End Try
        End If
        ' Cache of loaded Zusi files keyed by path, ignoring case. It is shared by LoadStellwerke
        ' and by every Load call in CreateSchalthaeuschenAbstaende.
        Dim buff As New Dictionary(Of String, Zusi)(System.StringComparer.InvariantCultureIgnoreCase)

        Dim stellwerksModule As New Dictionary(Of String, ZusiSt3AnalyseLoadStellwerke)(System.StringComparer.InvariantCultureIgnoreCase)

        ' Fills stellwerksModule with one entry per module file, keyed by path and ignoring case.
        LoadStellwerke(datenVerzeichnisse, exeVerzeichnisse, liste, buff, stellwerksModule, ConditionMatch.Always)

        Dim signalSchalthaeuschenAbstaende As New System.Collections.Generic.Dictionary(Of Strecke.Signal, Single)

        For Each KVP As KeyValuePair(Of String, ZusiSt3AnalyseLoadStellwerke) In stellwerksModule
            Dim Key As String = KVP.Key
            Dim Value As ZusiSt3AnalyseLoadStellwerke = KVP.Value


            Dim result As Integer

            result = 0

            ' Each module's Strecken add to the same distance dictionary, so results from all
            ' modules are combined in it.
            CreateSchalthaeuschenAbstaende(Value.datei, datenVerzeichnisse, buff, signalSchalthaeuschenAbstaende)

            If result Then
                Directory.CreateDirectory(Path.GetDirectoryName(ziel & "\" & Key))

                Dim tvFormat As String = Key.Replace(".st3", "-V{0}.st3")
                Dim i As Integer = 1
                Dim filePath As String = ziel & "\" & Key
                While File.Exists(filePath)
                    i += 1
                    filePath = ziel & "\" & String.Format(tvFormat, i)
                End While


                Dim writer As XmlTextWriter
                writer = New XmlTextWriter(filePath, System.Text.Encoding.UTF8)
                writer.Indentation = 1
                writer.Formatting = Formatting.Indented
                Value.datei.Serialize(writer)

                writer.Flush()
                writer.Close()

                Dim Modify As New Generic.List(Of String)
                Modify.Add("Gr0")
                For Each s1 As StellwerksListe.Stellwerk In Value.gr0stw
                    Modify.Add(s1.Name & ", " & s1.Bauform)
                Next
                Modify.Add("Nebenrot")
                For Each s2 As StellwerksListe.Stellwerk In Value.nerstw
                    Modify.Add(s2.Name & ", " & s2.Bauform)
                Next
                Dim Pfadteile As String() = filePath.Split(New String() {"/", "\"}, StringSplitOptions.RemoveEmptyEntries)
                Dim msg As String = ""
                If Pfadteile.Length > 0 Then msg = Pfadteile(Pfadteile.Length - 1)
                MessageBox.Show("Im Modul " & msg & " wurde folgendes Angepasst:" & String.Join(";", Modify.ToArray), filePath, MessageBoxButtons.OK, MessageBoxIcon.Information)

                Dim editorPfad As String = Zusi3.Datei.TryFindFirstExistingFile(exeVerzeichnisse, "/Zusi3DEditor.exe")
                Dim proc As Process = Process.Start(editorPfad, """" & filePath & """")
                proc.WaitForExit()


            End If

        Next

        Dim Zbk As Integer = 0
        Dim Sbk As Integer = 0
        Dim Bl As Integer = 0
        Dim BlF As Integer = 0

        Dim Sonstige As New Generic.List(Of String)

        For Each kvp As KeyValuePair(Of Strecke.Signal, Single) In signalSchalthaeuschenAbstaende
            ' Only signals of type 10 are counted; the other types are measured but not tallied.
            If kvp.Key.SignalTyp = 10 Then
                ' The match is case-sensitive. A type-10 signal whose station name contains "Sbk"
                ' counts as zbk below 250 m and as sbk otherwise. Example: 180 m gives zbk, 250 m
                ' gives sbk.
                If kvp.Key.NameBetriebsstelle.Contains("Sbk") Then
                    If kvp.Value < 250 Then
                        Zbk = Zbk + 1
                    Else
                        Sbk = Sbk + 1
                    End If
                Else
                    ' Each distinct station name of the other type-10 signals is recorded once.
                    If Not Sonstige.Contains(kvp.Key.NameBetriebsstelle) Then
                        Sonstige.Add(kvp.Key.NameBetriebsstelle)
                    End If
                    ' Other type-10 signals go to the first or second "sonstige" number by the
                    ' same 250 m threshold. A signal with no hut found falls into the second
                    ' number.
                    If kvp.Value < 250 Then
                        Bl = Bl + 1
                    Else
                        BlF = BlF + 1
                    End If
                End If
            End If
        Next


        ' The four counters fill the placeholders in order: zbk, sbk, then the two "sonstige"
        ' counts written as near/far.
        MessageBox.Show(String.Format("Fertig! {0} zbk, {1} sbk, {2}/{3} sonnstige blocksignale", Zbk, Sbk, Bl, BlF))

    End Sub

End Class
