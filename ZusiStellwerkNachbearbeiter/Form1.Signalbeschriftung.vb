' Checks whether the label models attached to each signal spell out that signal's name, and
' reports the results through the clipboard. It collects the signals from both directions of every
' track element in the data returned by LoadSt3FromSL, keeping each one with its element number.
' It then reduces the names of linked files containing "Beschriftungen" to label tokens. The
' signal name, after optional four-digit Ls handling and removal of spaces, is compared with the
' joined tokens in stages: exact, reordered or prefixed with Hs or Ls, slash forms, and finally a
' test of the leftover characters. The first stage that matches decides the category, and the
' categories are written as a text report to the clipboard and summarised in a message box.
Imports ZusiCLIProject
Imports ZusiCLIProject.FileLibrary


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "4. Automatische Anpassungen"


    Private Sub KontrolliereSignalbeschriftung()
        Dim sl As StellwerksListe = Nothing
        Dim St3 = LoadSt3FromSL(sl)
        ' Tri-state flag: 0 means not yet asked, 1 means on and -1 means off. The question is
        ' asked at the first signal that has at least one label file, so the dialog appears at
        ' most once per run and never appears if no signal has labels.
        Dim isKasselQuirksIsOn As Integer = 0

        ' Pairs each track element number (Key) with the signal. The number is printed after "@"
        ' in the report. Signals from the green and blue direction lists are both added.
        Dim sigs As New List(Of KeyValuePair(Of Integer, FileLibrary.Zusi3.Strecke.Signal))
        For Each zusi In St3
            ' Missing Strecken, elements or direction data are skipped rather than raising an
            ' error.
            If zusi.Value Is Nothing OrElse zusi.Value.Strecken Is Nothing Then Continue For
            For Each strecke In zusi.Value.Strecken
                If strecke Is Nothing OrElse strecke.Streckenelemente Is Nothing Then Continue For
                For Each streckenelement In strecke.Streckenelemente
                    If streckenelement Is Nothing Then Continue For
                    If streckenelement.GreenDirectionInfo IsNot Nothing AndAlso _
                        streckenelement.GreenDirectionInfo.Signale IsNot Nothing Then
                        For Each sig In streckenelement.GreenDirectionInfo.Signale
                            sigs.Add(New KeyValuePair(Of Integer, FileLibrary.Zusi3.Strecke.Signal)(streckenelement.Nummer, sig))
                        Next
                    End If

                    If streckenelement.BlueDirectionInfo IsNot Nothing AndAlso _
                        streckenelement.BlueDirectionInfo.Signale IsNot Nothing Then
                        For Each sig In streckenelement.BlueDirectionInfo.Signale
                            sigs.Add(New KeyValuePair(Of Integer, FileLibrary.Zusi3.Strecke.Signal)(streckenelement.Nummer, sig))
                        Next
                    End If
                Next
            Next
        Next

        ' Result buckets. labelmissing holds signals with no label file, and exactlabel holds
        ' exact matches. The String() lists also keep the original label file names so the report
        ' can print them next to the signal.
        Dim labelmissing As New List(Of KeyValuePair(Of Integer, FileLibrary.Zusi3.Strecke.Signal))
        Dim exactlabel As New List(Of KeyValuePair(Of Integer, FileLibrary.Zusi3.Strecke.Signal))
        Dim missinglabel As New List(Of KeyValuePair(Of String(), KeyValuePair(Of Integer, FileLibrary.Zusi3.Strecke.Signal)))
        Dim similarLabel As New List(Of KeyValuePair(Of String(), KeyValuePair(Of Integer, FileLibrary.Zusi3.Strecke.Signal)))
        Dim precarious As New List(Of KeyValuePair(Of String(), KeyValuePair(Of Integer, FileLibrary.Zusi3.Strecke.Signal)))
        ' Collects signals that carry negative labels alongside normal ones. Classification of
        ' these signals still continues.
        Dim stupid As New List(Of KeyValuePair(Of String(), KeyValuePair(Of Integer, FileLibrary.Zusi3.Strecke.Signal)))

        For Each sig In sigs
            Dim signal = sig.Value

            ' Signals without any Dateilinks land in no bucket and are not counted anywhere in the
            ' report.
            If signal.Dateilinks IsNot Nothing Then
                Dim labels As New List(Of String)

                For Each label In signal.Dateilinks
                    If label Is Nothing Then Continue For
                    With label.Datei
                        ' A null file name is replaced with an empty string on the link object
                        ' itself. Without this, ToLower would fail. Because ToLower is applied to
                        ' both sides, the "Beschriftungen" test ignores case.
                        .Dateiname = If(.Dateiname, "")
                        If label.Datei.Dateiname.ToLower.Contains("Beschriftungen".ToLower) Then
                            labels.Add(label.Datei.NameOnly)
                        End If
                    End With
                Next

                ' The signal has links but none of them is a label file.
                If labels.Count = 0 Then
                    labelmissing.Add(sig) : Continue For
                End If

                Dim sigName As String = If(signal.Signalname, "")
                ' Kasseler Ls-Anlagen Quirk

                If isKasselQuirksIsOn = 0 Then
                    If MessageBox.Show("Quirksmodus Kassel Vierstellige Ls?", "Quirks-Modus", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                        isKasselQuirksIsOn = 1
                    Else
                        isKasselQuirksIsOn = -1
                    End If
                End If

                If isKasselQuirksIsOn > 0 Then
                    ' Only the second space-separated part is inspected. For example, "Ls 1234"
                    ' gives 1234, which is over 999, so the name becomes "Ls 234" (1234 Mod 1000).
                    Dim strparts = sigName.Split(New String() {" "}, StringSplitOptions.None)
                    If strparts.Length >= 2 Then
                        Dim ziffer As Integer = 0
                        If Integer.TryParse(strparts(1), ziffer) Then
                            If ziffer > 999 Then
                                ' Das wird wohl ein vierstelliges Ls werden, was nach Kassler Art so geschrieben wird
                                strparts(1) = (ziffer Mod 1000).ToString
                                sigName = String.Join(" ", strparts)
                            End If
                        End If
                    End If
                End If

                Dim corrected_label As New List(Of String)
                Dim corrected_label_INVERSE As New List(Of String)
                For Each llbl As String In labels
                    ' Alles auf Grundform bringen
                    llbl = "##Start##?" & llbl
                    llbl = llbl.Replace(".lod.ls3", "")
                    llbl = llbl.Replace("##Start##?Sigbeschr_", "")

                    ' Negative (inverse) label files are reduced to their token and kept in a
                    ' separate list, so they do not mix with the normal label order.
                    If llbl.StartsWith("##Start##?negativ_Sigbeschr_") Then
                        ' REVERSE-Signalschrift
                        Dim inv = llbl.Replace("##Start##?negativ_Sigbeschr_", "")
                        If inv.Length = 1 Then
                            inv = inv
                        ElseIf inv = "Hs" Then
                            inv = inv
                        Else
                            inv = inv
                        End If
                        corrected_label_INVERSE.Add(inv)
                    Else
                        ' Appending an end marker limits the suffix removal to the end of the
                        ' token. For example, "1-klein" becomes "1-klein?##End##" and then "1".
                        If llbl.EndsWith("-klein") Then
                            llbl = (llbl & "?##End##").Replace("-klein?##End##", "")
                        End If

                        If llbl.EndsWith("-mittel") Then
                            llbl = (llbl & "?##End##").Replace("-mittel?##End##", "")
                        End If

                        If llbl.Length = 1 Then
                            llbl = llbl
                        Else
                            ' Multi-character file tokens that stand for a single character are
                            ' mapped to that character. "I_Abteil_negativ" goes to the inverse
                            ' list instead.
                            If llbl = "I_Abteil_negativ" Then
                                corrected_label_INVERSE.Add("I") : Continue For
                            ElseIf llbl = "I_Abteil" Then
                                corrected_label.Add("I") : Continue For
                            ElseIf llbl = "V_Abteil" Then
                                corrected_label.Add("V") : Continue For
                            ElseIf llbl = "X_Abteil" Then
                                corrected_label.Add("X") : Continue For
                            ElseIf llbl = "n_k" Then
                                corrected_label.Add("n") : Continue For
                            ElseIf llbl = "-_klein.lod1.ls3" Then
                                corrected_label.Add("-") : Continue For
                            ElseIf llbl = "S-kleiner" Then
                                corrected_label.Add("s") : Continue For
                            Else
                                llbl = llbl
                            End If
                        End If

                        corrected_label.Add(llbl)
                    End If
                Next

                ' With spaces removed, "Hs 12" can be compared directly with the tokens "Hs" and
                ' "1" and "2", which join to "Hs12".
                sigName = sigName.Replace(" ", "")

                If sigName.StartsWith("Sbk ") Then
                    sigName = sigName.Replace("Sbk ", "")
                End If

                If sigName.StartsWith("Sbk") Then
                    sigName = sigName.Replace("Sbk", "")
                End If

                ' If a signal has only negative labels, those are used as its normal label list,
                ' so it is compared like any other signal.
                If corrected_label_INVERSE.Count > 0 AndAlso corrected_label.Count = 0 Then
                    corrected_label = corrected_label_INVERSE
                    corrected_label_INVERSE = New List(Of String)
                End If

                ' Negative labels remain only when the signal also has normal ones. The signal is
                ' recorded, and comparison continues with the normal tokens only.
                If corrected_label_INVERSE.Count > 0 Then
                    stupid.Add(New KeyValuePair(Of String(), KeyValuePair(Of Integer, FileLibrary.Zusi3.Strecke.Signal))(labels.ToArray, sig))
                End If

                ' Token order matters here. The tokens are joined in the order the file links
                ' appear.
                If sigName = String.Join("", corrected_label.ToArray) Then
                    exactlabel.Add(sig) : Continue For
                End If

                ' Moves the first "Hs" token to the front. For example, the tokens "1", "2", "Hs"
                ' match the name "Hs12".
                Dim similar_label As New List(Of String)(corrected_label)
                If similar_label.Contains("Hs") Then
                    similar_label.Remove("Hs")
                    similar_label.Insert(0, "Hs")
                End If

                If sigName = String.Join("", similar_label.ToArray) Then
                    ' Leicht unterschiedliche Reihenfolge
                    similarLabel.Add(New KeyValuePair(Of String(), KeyValuePair(Of Integer, FileLibrary.Zusi3.Strecke.Signal))(labels.ToArray, sig)) : Continue For
                End If

                ' Accepts names that carry an Hs prefix with no matching label. For example, the
                ' name "Hs12" with the tokens "1" and "2" matches.
                Dim similar_label_2 As New List(Of String)(corrected_label)
                If Not similar_label_2.Contains("Hs") Then
                    ' Leicht unterschiedliche Reihenfolge
                    similar_label_2.Insert(0, "Hs")
                End If

                If sigName = String.Join("", similar_label_2.ToArray) Then
                    ' Leicht unterschiedliche Reihenfolge
                    similarLabel.Add(New KeyValuePair(Of String(), KeyValuePair(Of Integer, FileLibrary.Zusi3.Strecke.Signal))(labels.ToArray, sig)) : Continue For
                End If

                ' The same idea as the Hs check, but with an Ls prefix that has no label.
                Dim similar_label_3 As New List(Of String)(corrected_label)
                If Not similar_label_3.Contains("Ls") Then
                    ' Leicht unterschiedliche Reihenfolge
                    similar_label_3.Insert(0, "Ls")
                End If

                If sigName = String.Join("", similar_label_3.ToArray) Then
                    ' Leicht unterschiedliche Reihenfolge
                    similarLabel.Add(New KeyValuePair(Of String(), KeyValuePair(Of Integer, FileLibrary.Zusi3.Strecke.Signal))(labels.ToArray, sig)) : Continue For
                End If

                ' Accepts names whose part before the first slash matches the tokens. For example,
                ' "A1/B" matches the tokens "A" and "1".
                If sigName.Contains("/") AndAlso sigName.Split(New Char() {"/"c})(0) = String.Join("", corrected_label.ToArray) Then
                    ' Mit "/ Befi" beschriftete Signale
                    precarious.Add(New KeyValuePair(Of String(), KeyValuePair(Of Integer, FileLibrary.Zusi3.Strecke.Signal))(labels.ToArray, sig)) : Continue For
                End If

                If sigName.Contains("/") Then
                    ' Joins every slash part with "-". For example, the name "12/3" matches the
                    ' tokens "12", "-", "3".
                    Dim befiler = sigName.Split(New Char() {"/"c})
                    If String.Join("-", befiler) = String.Join("", corrected_label.ToArray) Then
                        ' Mit "/ Befi" beschriftete Signale
                        precarious.Add(New KeyValuePair(Of String(), KeyValuePair(Of Integer, FileLibrary.Zusi3.Strecke.Signal))(labels.ToArray, sig)) : Continue For
                    End If
                End If

                ' Removes each token from the name, in token order, one occurrence at a time. The
                ' loop stops at the first token that is not found, except "I", which is skipped.
                ' For example, "Hs12" with the tokens "Hs" and "1" leaves "2".
                Dim sigName_nichts As String = sigName

                For Each lable As String In corrected_label
                    If Not sigName_nichts.Contains(lable) Then
                        If lable = "I" Then
                            lable = lable
                            Continue For
                        End If
                        Exit For
                    Else
                        ' Replace wraps every occurrence of the token, but blanking only element 1
                        ' of the split removes just the first one. For example, "11" with the
                        ' token "1" gives "", "1", "", "1", "", and joining leaves "1".
                        Dim splitted__ = sigName_nichts.Replace(lable, "??" & lable & "??").Split(New String() {"??"}, StringSplitOptions.None)
                        splitted__(1) = ""
                        sigName_nichts = String.Join("", splitted__)
                    End If
                Next

                ' The leftover counts as harmless if it contains no digits and no letters other
                ' than "I" and "W". For example, a leftover "-" goes to precarious, while a
                ' leftover "2" goes to missinglabel.
                Dim allCrap As Boolean = True
                For Each scharteCode As Char In sigName_nichts
                    If Char.IsLetter(scharteCode) AndAlso CStr(scharteCode) <> "I" _
                        AndAlso CStr(scharteCode) <> "W" Then
                        allCrap = False : Exit For
                    End If
                    If Char.IsNumber(scharteCode) Then
                        allCrap = False : Exit For
                    End If
                Next

                If allCrap Then
                    precarious.Add(New KeyValuePair(Of String(), KeyValuePair(Of Integer, FileLibrary.Zusi3.Strecke.Signal))(labels.ToArray, sig)) : Continue For
                End If


                If signal.Stellwerk <> "Kassel Rbf Krf" Then
                    sigName_nichts = sigName_nichts ' !!!! FOR BREAKPOINT
                End If
                signal = signal
                ' Every signal with labels that passed none of the stages ends up here, in report
                ' category 1.
                missinglabel.Add(New KeyValuePair(Of String(), KeyValuePair(Of Integer, FileLibrary.Zusi3.Strecke.Signal))(labels.ToArray, sig)) : Continue For
            End If
        Next

        ' Categories 1 and 2 list each signal as Stellwerk::Signalname::@element number, followed
        ' by its original label file names. The other buckets are reported as counts only. The
        ' quirk line appears only if the question was asked.
        Dim report As New List(Of String)
        report.Add("########## Kategorie 1 ##########")
        report.Add("Programm konnte keine Ähnlichkeit ermitteln: " & missinglabel.Count)

        report.Add("")
        For Each miss In missinglabel
            report.Add(miss.Value.Value.Stellwerk & "::" & miss.Value.Value.Signalname & "::@" & miss.Value.Key & "  ( " & String.Join(" , ", miss.Key) & " )")
        Next

        report.Add("")
        report.Add("")
        report.Add("")

        report.Add("########## Kategorie 2 ##########")
        report.Add("Programm konnte nur leichte Ähnlichkeiten ermitteln (i.d.R. Ähnliche Zahlen): " & precarious.Count)
        report.Add("")
        For Each miss In precarious
            report.Add(miss.Value.Value.Stellwerk & "::" & miss.Value.Value.Signalname & "::@" & miss.Value.Key & "  ( " & String.Join(" , ", miss.Key) & " )")
        Next
        report.Add("")
        report.Add("")
        report.Add("")

        report.Add("########## Weitere Kategorien ##########")
        report.Add("Keine Beschriftung erkannt: " & labelmissing.Count)
        report.Add("100%ige Übereinstimmung: " & exactlabel.Count)
        report.Add("Präfixe Hs, Ls oder ähnlich mussten hinzugedichtet oder umsortiert werden: " & similarLabel.Count)
        If isKasselQuirksIsOn > 0 Then
            report.Add("Quirksmodus für vierstellige Ls-Signalnummern (z.B. Kassel Rbf): Ein")
        ElseIf isKasselQuirksIsOn < 0 Then
            report.Add("Quirksmodus für vierstellige Ls-Signalnummern (z.B. Kassel Rbf): Aus")
        End If
        report.Add("")

        ' Overwrites the current clipboard text with the whole report, one entry per line.
        My.Computer.Clipboard.SetText(String.Join(Environment.NewLine, report.ToArray))

        ' "Fehler" counts the unmatched signals (category 1) and "Zweifel" counts the weak matches
        ' (category 2).
        MessageBox.Show(String.Format("Es wurden für {0} Fehler und, {1} Zweifel ermittelt und in die Zwischenablage kopiert.", missinglabel.Count, precarious.Count), "Beschiftungen geprüft")
        missinglabel = missinglabel
    End Sub

#End Region

End Class
