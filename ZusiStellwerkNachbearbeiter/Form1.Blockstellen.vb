' Builds route graphs for signal boxes from Zusi 3 data and assigns block posts to running
' directions, and adds two buttons that open other forms. Button5b_Click first keeps loading every
' file that a route start or target refers to until no new files appear. It then refreshes each
' track's buffer and resolves its references. Next it records every route in a forward map (start
' to targets) and an inverse map (target to starts), checking that each block post gets one
' consistent RglGgl value. Both maps then go through SammleZugfolgestellen and
' RemovedZugfolgestellen.
Imports ZusiCLIProject.FileLibrary

Partial Public Class Form1
    ''' <summary>
    ''' Bundles one loaded Zusi file with two lists of Stellwerk entries.
    ''' </summary>
    Private Structure ZusiSt3AnalyseLoadStellwerke
        Public datei As Zusi3.Zusi
        Public gr0stw As List(Of StellwerksListe.Stellwerk)
        Public nerstw As List(Of StellwerksListe.Stellwerk)
        Public Sub New(datei As Zusi3.Zusi, gr0stw As List(Of StellwerksListe.Stellwerk), nerstw As List(Of StellwerksListe.Stellwerk))
            Me.datei = datei
            Me.gr0stw = gr0stw
            Me.nerstw = nerstw
        End Sub
    End Structure

    Partial Public Class StellwerksListe
        ''' <summary>
        ''' XmlAnyAttribute and XmlAnyElement collect any attributes and elements that have no
        ''' matching member during XML deserialization, so they are kept rather than dropped.
        ''' </summary>
        <Xml.Serialization.XmlAnyAttribute()> Public attrs() As Xml.XmlAttribute
        <Xml.Serialization.XmlAnyElement()> Public eles() As Xml.XmlElement
        ''' <summary>
        ''' Shared by every instance of the class and starts out as Nothing.
        ''' </summary>
        Private Shared Serializer As Xml.Serialization.XmlSerializer = Nothing
    End Class

    Private Sub Button5b_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        Dim dirs As String() = Zusi3.Datei.GetZusiDataDirs
        Dim zusis As Dictionary(Of String, Zusi3.Zusi) = LoadSt3FromSL(Nothing)
        'Zusi Loaden und Aufbereitung
        Do
            Dim alterCount As Integer = zusis.Count
            ' Load receives the dictionary and may add files to it, so the values are copied to a
            ' list first; enumerating the dictionary while entries are added would throw.
            Dim zusiListe As New List(Of Zusi3.Zusi)(zusis.Values)
            For Each zusi As Zusi3.Zusi In zusiListe
                For Each strecke As Zusi3.Strecke In zusi.Strecken
                    If strecke.Fahrstrassen Is Nothing Then Continue For
                    For Each fstr As Zusi3.Strecke.Fahrstrasse In strecke.Fahrstrassen
                        Try
                            ' A start or target that fails to load is ignored so the remaining
                            ' routes are still processed.
                            fstr.Startpunkte(0).Datei.Load(dirs, zusis)
                        Catch ex As Exception
                        End Try
                        Try
                            fstr.Zielpunkte(0).Datei.Load(dirs, zusis)
                        Catch ex As Exception
                        End Try
                    Next
                Next
            Next
            ' Repeats until a full pass adds nothing. For example, if pass one grows the set from
            ' 3 to 5 files, pass two scans all 5, and a count that stays at 5 ends the loop.
            If alterCount = zusis.Count Then
                Exit Do
            End If
        Loop

        'Prüfliste für existierende Referenzen
        For Each zusi As Zusi3.Zusi In zusis.Values
            For Each strecke As Zusi3.Strecke In zusi.Strecken
                Try
                    ' If refreshing the buffer throws, the buffer is marked invalid instead, so
                    ' one bad track does not stop the pass.
                    strecke.UpdateBufferIfInvalidated()
                Catch ex As Exception
                    strecke.InvalidateBuffer()
                End Try
                For Each referenzen As Zusi3.Strecke.Referenz In strecke.Referenzen
                    referenzen.Load(strecke)
                Next
            Next
        Next

        'Fahrstraßenliste generieren
        Dim StellwerksFahrliste As New Dictionary(Of Zusi3.Strecke.ElementInfo, List(Of Zusi3.Strecke.ElementInfo))
        Dim StellwerksFahrlisteinv As New Dictionary(Of Zusi3.Strecke.ElementInfo, List(Of Zusi3.Strecke.ElementInfo))
        Dim Blockstellen As New Dictionary(Of Zusi3.Strecke.ElementInfo, Integer)
        For Each zusi As Zusi3.Zusi In zusis.Values
            For Each strecke As Zusi3.Strecke In zusi.Strecken
                If strecke.Fahrstrassen Is Nothing Then Continue For
                For Each fstr As Zusi3.Strecke.Fahrstrasse In strecke.Fahrstrassen
                    'Stellwerk suchen und pushen
                    fstr.Startpunkte(0).Load(strecke)
                    ' Only the target load is guarded; if it fails, the route is skipped. An
                    ' exception from the start load leaves the handler.
                    Try
                        fstr.Zielpunkte(0).Load(strecke)
                    Catch ex As Exception
                        Continue For
                    End Try
                    ' A route without a resolved start or target element can't be used as a key in
                    ' either map, so it is reported and skipped.
                    If fstr.Startpunkte(0).Destination.Destination Is Nothing OrElse fstr.Zielpunkte(0).Destination.Destination Is Nothing Then
                        MessageBox.Show("Schwerwiegender Fehler: Ziel der Fahrstraße konnte nicht ermittelt werden: " & fstr.FahrstrName & " Zugehörige Landschaft: " & strecke.LandschaftsDatei.Dateiname, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Continue For
                    End If
                    ' Each route appends its target even when that target is already listed, so a
                    ' start reached by two routes lists the same target twice.
                    If Not StellwerksFahrliste.ContainsKey(fstr.Startpunkte(0).Destination.Destination) Then
                        StellwerksFahrliste.Add(fstr.Startpunkte(0).Destination.Destination, New List(Of Zusi3.Strecke.ElementInfo))
                    End If
                    StellwerksFahrliste(fstr.Startpunkte(0).Destination.Destination).Add(fstr.Zielpunkte(0).Destination.Destination)
                    If Not StellwerksFahrlisteinv.ContainsKey(fstr.Zielpunkte(0).Destination.Destination) Then
                        StellwerksFahrlisteinv.Add(fstr.Zielpunkte(0).Destination.Destination, New List(Of Zusi3.Strecke.ElementInfo))
                    End If
                    StellwerksFahrlisteinv(fstr.Zielpunkte(0).Destination.Destination).Add(fstr.Startpunkte(0).Destination.Destination)

                    ' Routes with RglGgl 0 are left out of the block post assignment.
                    If fstr.RglGgl <> 0 Then
                        Dim blockstellenzuweisungen As New List(Of Zusi3.Strecke.ElementInfo)
                        ' Only the first signal's NameBetriebsstelle decides whether an element
                        ' counts as a block post. Elements without signals are never counted.
                        If fstr.Startpunkte(0).Destination.Destination.Signale IsNot Nothing AndAlso fstr.Startpunkte(0).Destination.Destination.Signale.Length > 0 AndAlso IsBlockstelle(fstr.Startpunkte(0).Destination.Destination.Signale(0).NameBetriebsstelle) Then
                            blockstellenzuweisungen.Add(fstr.Startpunkte(0).Destination.Destination)
                        End If
                        If fstr.Zielpunkte(0).Destination.Destination.Signale IsNot Nothing AndAlso fstr.Zielpunkte(0).Destination.Destination.Signale.Length > 0 AndAlso IsBlockstelle(fstr.Zielpunkte(0).Destination.Destination.Signale(0).NameBetriebsstelle) Then
                            blockstellenzuweisungen.Add(fstr.Zielpunkte(0).Destination.Destination)
                        End If
                        For Each blockstelle As Zusi3.Strecke.ElementInfo In blockstellenzuweisungen
                            If Blockstellen.ContainsKey(blockstelle) Then
                                If Blockstellen(blockstelle) <> fstr.RglGgl Then
                                    ' A block post must carry the same RglGgl in every route. If
                                    ' one route records 1 and a later route through the same
                                    ' element has 2, the whole handler aborts. An element added
                                    ' twice by the same route matches itself and does not throw.
                                    Throw New ArgumentException()
                                End If
                            Else
                                Blockstellen.Add(blockstelle, fstr.RglGgl)
                            End If
                        Next
                    End If
                    fstr = fstr
                Next
            Next
        Next
        ' The forward and inverse maps go through the same two steps, once for each direction.
        Dim res1 As Dictionary(Of Zusi3.Strecke.ElementInfo, List(Of Zusi3.Strecke.ElementInfo)) = SammleZugfolgestellen(StellwerksFahrliste)
        Dim res2 As Dictionary(Of Zusi3.Strecke.ElementInfo, List(Of Zusi3.Strecke.ElementInfo)) = SammleZugfolgestellen(StellwerksFahrlisteinv)
        RemovedZugfolgestellen(res1)
        RemovedZugfolgestellen(res2)
        zusis = zusis
    End Sub

    Private Sub Button11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button11.Click
        ' Show opens the form without blocking, so the handler returns at once.
        FormConditionalSigReplace.Show()
    End Sub

    Private Sub Button12_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button12.Click
        FormIndusiDiagnose.Show()
    End Sub


End Class
