' Builds the text of JavaScript .replace(...) calls that rename block stations, and copies it to
' the clipboard. The main routine starts from the collection returned by LoadSt3FromSL and loads
' every file reachable through route start and target points. From each route's first start and
' target point it builds a forward graph (start to targets) and a reversed graph (target to
' starts), keeps only block-station entries, and resolves them to station names through helper
' functions. IsBlockstelle decides by name prefix what counts as a block, and records rejected
' names in the shared keineBlockstellen list. Unique results become replace calls, while empty and
' ambiguous results are listed inside a comment block of the same text.
Imports ZusiCLIProject.FileLibrary
Imports ZusiCLIProject.FileLibrary.Zusi3

Partial Public Class Form1
    Inherits Form

    Private Sub ErmittleZwischenablageJSReplaceAnweisung()
        Dim vZusiDataDirs = Datei.GetZusiDataDirs

        Dim vStellwerkLib As Form1.StellwerksListe = Nothing
        ' dcZusi is passed to every Load call below, and the loop that follows treats growth of
        ' its Count as the sign that more files were reached.
        Dim dcZusi = LoadSt3FromSL(vStellwerkLib)

        Dim vMaxZCount As Integer
        ' Repeats until a whole pass adds no entry to dcZusi, so files reached only through files
        ' loaded in the previous pass get loaded too.
        Do
            vMaxZCount = dcZusi.Count
            ' Iterates a snapshot of the values because the Load calls can add to dcZusi, and
            ' changing a Dictionary while enumerating it throws.
            Dim lst_zusi = New List(Of Zusi3.Zusi)(dcZusi.Values)
            For Each vz In lst_zusi
                For Each vst In vz.Strecken
                    If vst.Fahrstrassen IsNot Nothing Then
                        For Each vfstr In vst.Fahrstrassen
                            ' Only the first start point and first target point of each route are
                            ' followed, and a failing load is swallowed, so an unreadable file
                            ' just adds nothing.
                            Try
                                vfstr.Startpunkte(0).Datei.Load(vZusiDataDirs, dcZusi)
                            Catch ex As Exception

                            End Try
                            Try
                                vfstr.Zielpunkte(0).Datei.Load(vZusiDataDirs, dcZusi)
                            Catch ex As Exception

                            End Try

                        Next
                    End If
                Next
            Next
        Loop While vMaxZCount <> dcZusi.Count

        ' Buffers are refreshed before references are resolved; if the refresh throws, the buffer
        ' is marked invalid and the references of that Strecke are still loaded.
        For Each vz In dcZusi.Values
            For Each vstr In vz.Strecken
                Try
                    vstr.UpdateBufferIfInvalidated()
                Catch ex As Exception
                    vstr.InvalidateBuffer()
                End Try

                For Each vref In vstr.Referenzen
                    vref.Load(vstr)
                Next
            Next
        Next

        ' AlleFahrstrassen maps each route's start element to its target elements, and
        ' AlleZielpfade is the same graph reversed. A pair met in several routes is added each
        ' time, so the lists can hold duplicates.
        Dim AlleFahrstrassen = New Dictionary(Of Strecke.ElementInfo, List(Of Strecke.ElementInfo))
        Dim AlleZielpfade = New Dictionary(Of Strecke.ElementInfo, List(Of Strecke.ElementInfo))
        For Each vz In dcZusi.Values
            For Each vstr In vz.Strecken
                If vstr.Fahrstrassen IsNot Nothing Then
                    For Each fstr In vstr.Fahrstrassen
                        ' A failure resolving the start point is not caught and ends the whole
                        ' run, whereas a failing target point only skips this route.
                        fstr.Startpunkte(0).Load(vstr)
                        Try
                            fstr.Zielpunkte(0).Load(vstr)
                        Catch ex As Exception
                            Continue For
                        End Try


                        ' Routes whose start or target resolves to no element are reported one
                        ' message box each and left out of both graphs.
                        If fstr.Startpunkte(0).Destination.Destination Is Nothing OrElse fstr.Zielpunkte(0).Destination.Destination Is Nothing Then
                            MessageBox.Show("Schwerwiegender Fehler: Ziel der Fahrstraße konnte nicht ermittelt werden: " & fstr.FahrstrName & " Zugehörige Landschaft: " & vstr.LandschaftsDatei.Dateiname, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Continue For
                        End If

                        If Not AlleFahrstrassen.ContainsKey(fstr.Startpunkte(0).Destination.Destination) Then
                            AlleFahrstrassen.Add(fstr.Startpunkte(0).Destination.Destination, New List(Of Strecke.ElementInfo))
                        End If
                        AlleFahrstrassen(fstr.Startpunkte(0).Destination.Destination).Add(fstr.Zielpunkte(0).Destination.Destination)

                        If Not AlleZielpfade.ContainsKey(fstr.Zielpunkte(0).Destination.Destination) Then
                            AlleZielpfade.Add(fstr.Zielpunkte(0).Destination.Destination, New List(Of Strecke.ElementInfo))
                        End If
                        AlleZielpfade(fstr.Zielpunkte(0).Destination.Destination).Add(fstr.Startpunkte(0).Destination.Destination)
                    Next
                End If

            Next
        Next
        ' From here on each step runs twice, once on the forward graph and once on the reversed
        ' graph.
        Dim StartFahrstrassen = SammleZugfolgestellen(AlleFahrstrassen)
        Dim ZielPfade = SammleZugfolgestellen(AlleZielpfade)

        ' Keeps only entries whose key has a named first signal that IsBlockstelle accepts, so
        ' later steps see block signals only; the input dictionaries are left untouched.
        Dim zmStartFahrstrassen = RemovedZugfolgestellen(Of List(Of Strecke.ElementInfo))(StartFahrstrassen)
        Dim zmZielPfade = RemovedZugfolgestellen(Of List(Of Strecke.ElementInfo))(ZielPfade)

        Dim zmStarts = SammleNamenOfDict(zmStartFahrstrassen)
        Dim zmZiels = SammleNamenOfDict(zmZielPfade)

        Dim SammelZmStart = SammleInNamen(zmStarts)
        Dim SammelZmZiel = SammleInNamen(zmZiels)

        Dim SammeleEindeutigZmStarts = ReduceToSingle(SammelZmStart)
        Dim SammeleEindeutigZmZiels = ReduceToSingle(SammelZmZiel)

        Dim SammeleNullZmStarts = SammleKeysOfZero(SammelZmStart)
        Dim SammeleNullZmZiels = SammleKeysOfZero(SammelZmZiel)

        Dim SammelMultZmStarts = ReduceToMultiple(SammelZmStart)
        Dim SammelMultZmZiels = ReduceToMultiple(SammelZmZiel)

        Dim StartFahrstrassenEnthalten = SammleEnthaltene(SammelMultZmStarts, zmStartFahrstrassen)
        Dim ZielPfadeEnthalten = SammleEnthaltene(SammelMultZmZiels, zmZielPfade)

        Dim StartNamenEnthalten = SammleEnthaltene(SammelMultZmStarts, zmStarts)
        Dim ZielNamenEnthalten = SammleEnthaltene(SammelMultZmZiels, zmZiels)

        ' Forward pass: each block signal gets labels of the form "block station - target
        ' station", e.g. key "Bk 12" with a route to "Adorf" gives "Bk 12 - Adorf". The key is
        ' entered with an empty list before the checks below, so a block without a usable name
        ' still appears, with no labels.
        Dim akStartNamen As New Dictionary(Of Strecke.ElementInfo, List(Of String))


        For Each vkvp In StartFahrstrassenEnthalten
            Dim akSignalList As List(Of String) = Nothing
            If akStartNamen.TryGetValue(vkvp.Key, akSignalList) = False Then
                akSignalList = New List(Of String)
                akStartNamen.Add(vkvp.Key, akSignalList)
            End If

            If vkvp.Key Is Nothing Then Continue For
            If vkvp.Key.Signale Is Nothing OrElse vkvp.Key.Signale.Length = 0 Then Continue For
            If vkvp.Key.Signale(0).NameBetriebsstelle = "" Then Continue For

            For Each vfahr In vkvp.Value
                ' Placeholder labels mark a missing target, a target without signals or an unnamed
                ' target station; each label is stored once per key.
                Dim akstr = "<Störung>"

                If vfahr Is Nothing Then
                    akstr = "<Ziellos>"
                ElseIf vfahr.Signale Is Nothing OrElse vfahr.Signale.Length = 0 Then
                    akstr = "<ohne Signal>"
                ElseIf vfahr.Signale(0).NameBetriebsstelle = "" Then
                    akstr = "<namenlos>"
                Else

                    akstr = vkvp.Key.Signale(0).NameBetriebsstelle & " - " & vfahr.Signale(0).NameBetriebsstelle

                End If

                If Not akSignalList.Contains(akstr) Then
                    akSignalList.Add(akstr)
                End If
            Next
        Next

        ' Backward pass with the order swapped to "start station - block station", so labels from
        ' both graphs read in running direction, e.g. "Adorf - Bk 12".
        Dim akZielnamenTmp As New Dictionary(Of Strecke.ElementInfo, List(Of String))
        For Each vkvp In ZielPfadeEnthalten
            Dim akSignalList As List(Of String) = Nothing
            If akZielnamenTmp.TryGetValue(vkvp.Key, akSignalList) = False Then
                akSignalList = New List(Of String)
                akZielnamenTmp.Add(vkvp.Key, akSignalList)
            End If

            If vkvp.Key Is Nothing Then Continue For
            If vkvp.Key.Signale Is Nothing OrElse vkvp.Key.Signale.Length = 0 Then Continue For
            If vkvp.Key.Signale(0).NameBetriebsstelle = "" Then Continue For

            For Each vfahr In vkvp.Value
                Dim akstr = "<Störung>"

                If vfahr Is Nothing Then
                    akstr = "<Ziellos>"
                ElseIf vfahr.Signale Is Nothing OrElse vfahr.Signale.Length = 0 Then
                    akstr = "<ohne Signal>"
                ElseIf vfahr.Signale(0).NameBetriebsstelle = "" Then
                    akstr = "<namenlos>"
                Else

                    akstr = vfahr.Signale(0).NameBetriebsstelle & " - " & vkvp.Key.Signale(0).NameBetriebsstelle

                End If

                If Not akSignalList.Contains(akstr) Then
                    akSignalList.Add(akstr)
                End If
            Next

        Next

        ' The inputs are crossed: the start side is paired with the labels built from the target
        ' paths, and the target side with those from the forward graph.
        Dim EindeutigStartLst = SammleByNamensdictionary(akZielnamenTmp, StartNamenEnthalten)
        Dim EindeutigZielLst = SammleByNamensdictionary(akStartNamen, ZielNamenEnthalten)

        Dim EindeutigStartDict = ReduceToSingle(EindeutigStartLst)
        Dim EindeutigZielDict = ReduceToSingle(EindeutigZielLst)

        Dim NullStartLst = SammleKeysOfZero(EindeutigStartLst)
        Dim NullZielLst = SammleKeysOfZero(EindeutigZielLst)

        Dim MultStartDict = ReduceToMultiple(EindeutigStartLst)
        Dim MultZielDict = ReduceToMultiple(EindeutigZielLst)

        ' Merges the two unique results into FinalEindeutigDict. Keys handled in the first loop
        ' are removed from this copy, so the second loop sees only target-only keys and Add never
        ' meets a duplicate key.
        Dim AlternativErsatzStartDict As New Dictionary(Of String, String)(EindeutigZielDict)
        Dim FinalEindeutigDict = New Dictionary(Of String, String)
        For Each vkvp In EindeutigStartDict
            Dim ersatzName As String = ""

            ' Key found on both sides: the target result goes in front and the start result
            ' replaces the second part, e.g. ersatzName "A - B" and value "C" give "A - B - C".
            If AlternativErsatzStartDict.TryGetValue(vkvp.Key, ersatzName) Then

                Dim ArrayName = ersatzName.Split(New String() {" - "}, StringSplitOptions.None)
                If ArrayName.Length <> 2 Then ArrayName = ArrayName

                ArrayName(0) = ersatzName
                ArrayName(1) = vkvp.Value
                FinalEindeutigDict.Add(vkvp.Key, String.Join(" - ", ArrayName))

                AlternativErsatzStartDict.Remove(vkvp.Key)
            Else
                ' Key found only on the start side: its second part is replaced, e.g. key "X - Y"
                ' with value "Z" gives "X - Z".
                Dim ArrayName = vkvp.Key.Split(New String() {" - "}, StringSplitOptions.None)
                If ArrayName.Length <> 2 Then ArrayName = ArrayName

                ArrayName(1) = vkvp.Value
                FinalEindeutigDict.Add(vkvp.Key, String.Join(" - ", ArrayName))


            End If

        Next

        ' Key found only on the target side: its first part is replaced, e.g. key "X - Y" with
        ' value "W" gives "W - Y".
        For Each vkvp In AlternativErsatzStartDict
            Dim ArrayName = vkvp.Key.Split(New String() {" - "}, StringSplitOptions.None)
            If ArrayName.Length <> 2 Then ArrayName = ArrayName

            ArrayName(0) = vkvp.Value
            FinalEindeutigDict.Add(vkvp.Key, String.Join(" - ", ArrayName))


        Next
        zmStarts = zmStarts

#Region " Liste der Replace Aufrufe "

        Dim vOutList = New List(Of String)

        ' The header names the application title, or the assembly name without extension when the
        ' title is empty, together with the application version.
        Dim assemblyName As String
        If (My.Application.Info.Title <> "") Then
            assemblyName = My.Application.Info.Title
        Else
            assemblyName = System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
        End If

        ' The header and section titles are closed JavaScript comments, so only the .replace lines
        ' between them are active code.
        vOutList.Add(String.Format(" /* Begin Automatik - {0} Version {1} */ ", assemblyName, My.Application.Info.Version.ToString))
        vOutList.Add(" /* Fehlerfrei als Start */ ")
        ' Unique results from the reversed graph are written with " - " after the name, and
        ' results from the forward graph with " # ", so each call only matches the name when it is
        ' followed by that separator.
        For Each vkvp In SammeleEindeutigZmZiels
            vOutList.Add("  .replace('" & vkvp.Key & " - ', '" & vkvp.Value & " - ')")
        Next
        vOutList.Add(" /* Fehlerfrei als Ziel */ ")
        For Each vkvp In SammeleEindeutigZmStarts
            vOutList.Add("  .replace('" & vkvp.Key & " # ', '" & vkvp.Value & " # ')")
        Next
        vOutList.Add(" /* Konflikt aufgelöst */ ")
        For Each vkvp In FinalEindeutigDict
            vOutList.Add("  .replace('" & vkvp.Key & " # ', '" & vkvp.Value & " # ')")
        Next
        vOutList.Add(" /* Keine Ergebnisse gefunden Ziel * ")
        For Each vk In SammeleNullZmStarts
            vOutList.Add(" " & vk)
        Next
        vOutList.Add(" * Keine Ergebnisse gefunden Start * ")
        For Each vk In SammeleNullZmZiels
            vOutList.Add(" " & vk)
        Next
        vOutList.Add(" * Keine Ergebnisse gefunden Auflöseversuch Ziel * ")
        For Each vk In NullStartLst
            vOutList.Add(" " & vk)
        Next
        vOutList.Add(" * Keine Ergebnisse gefunden Auflöseversuch Start * ")
        For Each vk In NullZielLst
            vOutList.Add(" " & vk)
        Next
        vOutList.Add(" * Mehrere Lösungen Ziel * ")
        For Each vkvp In SammelMultZmStarts
            vOutList.Add(vkvp.Key & ": " & String.Join(", ", vkvp.Value.ToArray))
        Next
        vOutList.Add(" * Mehrere Lösungen Start * ")
        For Each vkvp In SammelMultZmZiels
            vOutList.Add(vkvp.Key & ": " & String.Join(", ", vkvp.Value.ToArray))
        Next

        vOutList.Add(" * Mehrere Lösungen Auflöseversuch Ziel * ")
        For Each vkvp In MultStartDict
            vOutList.Add(vkvp.Key & ": " & String.Join(", ", vkvp.Value.ToArray))
        Next
        vOutList.Add(" * Mehrere Lösungen Auflöseversuch Start * ")
        For Each vkvp In MultZielDict
            vOutList.Add(vkvp.Key & ": " & String.Join(", ", vkvp.Value.ToArray))
        Next

        vOutList.Add(" * Ende Automatik */ ")
        Dim vOutStr = String.Join(Environment.NewLine, vOutList.ToArray)

        vOutStr = vOutStr

        ' The whole result replaces the current clipboard text in a single call.
        My.Computer.Clipboard.SetText(vOutStr)

        ' The error figure is the total count over all eight collections of empty and ambiguous
        ' results written above.
        MessageBox.Show(String.Format("Es wurden für {0}/{1} Blockstellen Zuordnungen gefunden, {2} gingen über Ersatzmaßnahmen, {3} Fehler in die Zwischenablage kopiert", SammeleEindeutigZmStarts.Count, SammeleEindeutigZmZiels.Count, FinalEindeutigDict.Count, SammeleNullZmStarts.Count + SammeleNullZmZiels.Count + NullStartLst.Count + NullZielLst.Count + SammelMultZmStarts.Count + SammelMultZmZiels.Count + MultStartDict.Count + MultZielDict.Count), "Zuordnungen erstellen")
#End Region
    End Sub

    ''' <summary>
    ''' This is a case-sensitive prefix test. "Bk " needs the trailing space, so a name like "Bkx"
    ''' is not a block. Every name rejected here is recorded once in keineBlockstellen as a side
    ''' effect.
    ''' </summary>
    Private Function IsBlockstelle(ByVal bstName As String) As Boolean
        ' An empty name returns before the recording below, so this function never adds an empty
        ' entry to keineBlockstellen.
        If bstName = "" Then Return False

        If bstName.StartsWith("LZB-Bk") Then Return True
        If bstName.StartsWith("Sbk") Then Return True
        If bstName.StartsWith("Bk ") Then Return True
        If bstName.StartsWith("Block") Then Return True

        ' keineBlockstellen is created on first use, so it can be Nothing until some name has been
        ' rejected.
        If keineBlockstellen Is Nothing Then keineBlockstellen = New List(Of String)
        If Not keineBlockstellen.Contains(bstName) Then
            keineBlockstellen.Add(bstName)
        End If
        Return False
    End Function

    ''' <summary>
    ''' This walks recursively through block signals until non-block station names are reached and
    ''' collects those names in namen. A block signal with no entry in alleFahrstrassen is listed
    ''' as outside the area.
    ''' </summary>
    Private Sub kvpObserver(ByVal namen As List(Of String), ByVal ziele As List(Of Zusi3.Strecke.ElementInfo), ByVal alleFahrstrassen As Dictionary(Of Zusi3.Strecke.ElementInfo, List(Of Zusi3.Strecke.ElementInfo)))
        For Each ziel In ziele
            If ziel.Signale Is Nothing OrElse ziel.Signale.Length = 0 Then Continue For
            If ziel.Signale(0).NameBetriebsstelle = "" Then Continue For

            ' Station names already collected are skipped, so each name appears once in namen.
            If namen.Contains(ziel.Signale(0).NameBetriebsstelle) Then Continue For

            ' IsBlockstelle has already recorded the rejected name, and the Contains check keeps
            ' the list free of duplicates.
            If Not IsBlockstelle(ziel.Signale(0).NameBetriebsstelle) Then
                If keineBlockstellen Is Nothing Then keineBlockstellen = New List(Of String)
                If Not keineBlockstellen.Contains(ziel.Signale(0).NameBetriebsstelle) Then
                    keineBlockstellen.Add(ziel.Signale(0).NameBetriebsstelle)
                End If
                namen.Add(ziel.Signale(0).NameBetriebsstelle)
                Continue For
            End If
            If Not alleFahrstrassen.ContainsKey(ziel) Then
                namen.Add("<Außerhalb des Bereiches> (" & ziel.Signale(0).NameBetriebsstelle & ")")
                Continue For
            End If

            ' Recursion continues from the successors of this block signal, and all found names
            ' accumulate in the same namen list.
            Dim weitereZiele = alleFahrstrassen(ziel)
            kvpObserver(namen, weitereZiele, alleFahrstrassen)
        Next
    End Sub

    ''' <summary>
    ''' Works like kvpObserver but collects the target elements themselves instead of names. A
    ''' target without signals, with an unnamed station, or a block signal with no routes is
    ''' represented by a single Nothing entry.
    ''' </summary>
    Private Sub kvpObserver2(ByVal zmstZiele As List(Of Zusi3.Strecke.ElementInfo), ByVal ziele As List(Of Zusi3.Strecke.ElementInfo), ByVal AlleFahrstrassen As Dictionary(Of Zusi3.Strecke.ElementInfo, List(Of Zusi3.Strecke.ElementInfo)))
        For Each ziel In ziele
            If ziel.Signale Is Nothing OrElse ziel.Signale.Length = 0 Then
                ' Nothing is added at most once, however many unusable targets are met.
                If zmstZiele.Contains(Nothing) Then Continue For
                zmstZiele.Add(Nothing)
                Continue For
            End If
            If ziel.Signale(0).NameBetriebsstelle = "" Then
                If zmstZiele.Contains(Nothing) Then Continue For
                zmstZiele.Add(Nothing)
                Continue For
            End If

            ' Only non-block elements are ever added, so this check skips targets already
            ' collected and never stops the descent into a block.
            If zmstZiele.Contains(ziel) Then
                Continue For
            End If

            If Not IsBlockstelle(ziel.Signale(0).NameBetriebsstelle) Then
                If keineBlockstellen Is Nothing Then keineBlockstellen = New List(Of String)
                If Not keineBlockstellen.Contains(ziel.Signale(0).NameBetriebsstelle) Then
                    keineBlockstellen.Add(ziel.Signale(0).NameBetriebsstelle)
                End If
                zmstZiele.Add(ziel)
                Continue For
            End If
            ' A block signal that has no routes of its own ends the walk and is counted as the
            ' shared Nothing entry.
            If Not AlleFahrstrassen.ContainsKey(ziel) Then
                If zmstZiele.Contains(Nothing) Then Continue For
                zmstZiele.Add(Nothing)
                Continue For
            End If

            Dim weitereZiele = AlleFahrstrassen(ziel)
            kvpObserver2(zmstZiele, weitereZiele, AlleFahrstrassen)
        Next
    End Sub

    ''' <summary>
    ''' Generic over the value type, so the same filter serves both graphs. Keys without a named
    ''' first signal are dropped, and names that IsBlockstelle rejects are recorded in
    ''' keineBlockstellen as a side effect.
    ''' </summary>
    Private Function RemovedZugfolgestellen(Of T)(ByVal AlleFahrstrassen As Dictionary(Of Zusi3.Strecke.ElementInfo, T)) As Dictionary(Of Zusi3.Strecke.ElementInfo, T)
        Dim rtDict As New Dictionary(Of Zusi3.Strecke.ElementInfo, T)
        For Each vkvp In AlleFahrstrassen
            If vkvp.Key.Signale Is Nothing OrElse vkvp.Key.Signale.Length = 0 Then Continue For
            If vkvp.Key.Signale(0).NameBetriebsstelle = "" Then Continue For


            If IsBlockstelle(vkvp.Key.Signale(0).NameBetriebsstelle) Then
                rtDict.Add(vkvp.Key, vkvp.Value)
            End If
        Next
        Return rtDict
    End Function
End Class
