''' <summary>
''' Rewrites signals in a Zusi 3 route file that use one signal model but not a second, condition
''' model. The open and save paths come from text boxes prefilled with the data directory read from
''' the registry. The three model paths are picked through file dialogs and shortened to start at
''' Signals\. btnStrEl_Click scans the route and lists element numbers with direction letters.
''' btnSave_Click reads that list back from the text box, so the user can edit it first, then
''' reloads the route, changes the model frames, columns and event values of matching signals, and
''' writes the result. The two handlers share only the form's controls, so the list must be built or
''' typed before saving.
''' </summary>
Public Class FormConditionalSigReplace

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' The data directory is read from the Zusi3 key under Wow6432Node. The result is converted
        ' with ToString without a Nothing check, so the value has to exist for the form to open.
        Dim zusiData As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Zusi3", "DatenVerzeichnis", Nothing).ToString
        Dim zusiExe As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Zusi3", "ZusiVerzeichnis", Nothing).ToString

        ' Any .... in the prefilled text becomes the data directory. Collapsing \\ afterwards
        ' covers a directory that ends in a backslash, so D:\Daten\ plus ....\x.st3 gives
        ' D:\Daten\x.st3 rather than D:\Daten\\x.st3.
        txtSt3Open.Text = txtSt3Open.Text.Replace("....", zusiData).Replace("\\", "\")
        txtSt3Save.Text = txtSt3Save.Text.Replace("....", zusiData).Replace("\\", "\")
    End Sub

    Private Sub btnSt3Open_Click(sender As Object, e As EventArgs) Handles btnSt3Open.Click
        ' Cancel leaves the current path untouched; any other result takes the chosen file as the
        ' route to read.
        If OpenFileDialogStr.ShowDialog <> Windows.Forms.DialogResult.Cancel Then
            txtSt3Open.Text = OpenFileDialogStr.FileName
        End If
    End Sub

    Private Sub btnSigSuch_Click(sender As Object, e As EventArgs) Handles btnSigSuch.Click
        If OpenFileDialogLs3.ShowDialog <> Windows.Forms.DialogResult.Cancel Then
            ' Splitting at \Signals\ keeps the part below the Signals folder. With exactly one
            ' occurrence, C:\Daten\Signals\Ks\Hp.ls3 gives Signals\Ks\Hp.ls3, the form in which
            ' both scan and save compare frame file names. With none or several, the full path set
            ' below stays. The split is case-sensitive, so a path containing \signals\ also keeps
            ' its full form.
            Dim spl = OpenFileDialogLs3.FileName.Split(New String() {"\Signals\"}, StringSplitOptions.None)
            txtSigSuch.Text = OpenFileDialogLs3.FileName
            If spl.Length = 2 Then
                txtSigSuch.Text = "Signals\" & spl(1)
            End If
        End If
    End Sub

    Private Sub btnCond_Click(sender As Object, e As EventArgs) Handles btnCond.Click
        If OpenFileDialogLs3.ShowDialog <> Windows.Forms.DialogResult.Cancel Then
            ' This uses the same shortening as for the searched model. Here it applies to the
            ' condition model, whose presence in any frame keeps a signal out of the list.
            Dim spl = OpenFileDialogLs3.FileName.Split(New String() {"\Signals\"}, StringSplitOptions.None)
            txtCond.Text = OpenFileDialogLs3.FileName
            If spl.Length = 2 Then
                txtCond.Text = "Signals\" & spl(1)
            End If
        End If
    End Sub

    Private Sub btnSigNeu_Click(sender As Object, e As EventArgs) Handles btnSigNeu.Click
        If OpenFileDialogLs3.ShowDialog <> Windows.Forms.DialogResult.Cancel Then
            ' This uses the same shortening. btnSave_Click writes this text as given into the
            ' matched frame, or into a new frame, as its file name.
            Dim spl = OpenFileDialogLs3.FileName.Split(New String() {"\Signals\"}, StringSplitOptions.None)
            txtSigNeu.Text = OpenFileDialogLs3.FileName
            If spl.Length = 2 Then
                txtSigNeu.Text = "Signals\" & spl(1)
            End If
        End If
    End Sub

    Private Sub btnStr3Save_Click(sender As Object, e As EventArgs) Handles btnStr3Save.Click
        ' Cancel keeps the previous save path.
        If SaveFileDialogStr.ShowDialog <> Windows.Forms.DialogResult.Cancel Then
            txtSt3Save.Text = SaveFileDialogStr.FileName
        End If
    End Sub

    Private Sub btnStrEl_Click(sender As Object, e As EventArgs) Handles btnStrEl.Click
        ' The stream is closed in the Finally block whether or not Deserialize succeeds. A failed
        ' parse still leaves the handler with its exception.
        Dim str3f = System.IO.File.OpenRead(txtSt3Open.Text)

        Dim str3 As ZusiCLIProject.FileLibrary.Zusi3.Zusi
        Dim zlRows = New List(Of String)
        Try
            str3 = ZusiCLIProject.FileLibrary.Zusi3.Zusi.Deserialize(str3f)
        Finally
            str3f.Close()
            str3f.Dispose()
        End Try
        For Each str As ZusiCLIProject.FileLibrary.Zusi3.Strecke In str3.Strecken
            If str IsNot Nothing AndAlso str.Streckenelemente IsNot Nothing Then
                For Each el As ZusiCLIProject.FileLibrary.Zusi3.Strecke.Element In str.Streckenelemente
                    If el IsNot Nothing Then
                        'Signalverwendung
                        Dim dirIsGreen As Integer = 0 'Für 0 andersrum
                        ' The loop runs twice per element. Pass 0 reads the blue direction and is
                        ' tagged b, and pass 1 reads the green direction and is tagged g.
                        ' btnSave_Click maps the letters back to these same passes.
                        Do
                            Dim elDirInfo As ZusiCLIProject.FileLibrary.Zusi3.Strecke.ElementInfo
                            If dirIsGreen = 0 Then
                                elDirInfo = el.BlueDirectionInfo
                            Else
                                elDirInfo = el.GreenDirectionInfo
                            End If
                            If elDirInfo IsNot Nothing AndAlso elDirInfo.Signale IsNot Nothing Then
                                For Each sig As ZusiCLIProject.FileLibrary.Zusi3.Strecke.Signal In elDirInfo.Signale
                                    If sig IsNot Nothing AndAlso sig.Dateilinks IsNot Nothing Then
                                        Dim hassig As Boolean = False
                                        Dim hascond As Boolean = False
                                        ' A signal can carry several model frames, and the flags
                                        ' OR over all of them. The signal qualifies when any frame
                                        ' names the searched model and no frame names the
                                        ' condition model. Names compare case-insensitively with
                                        ' the text boxes, and a frame without a file name compares
                                        ' as an empty string.
                                        For Each df As ZusiCLIProject.FileLibrary.Zusi3.Strecke.Signal.Frame In sig.Dateilinks
                                            hassig = hassig Or If(df.Datei.Dateiname, "").ToLower = txtSigSuch.Text.ToLower
                                            hascond = hascond Or If(df.Datei.Dateiname, "").ToLower = txtCond.Text.ToLower
                                        Next
                                        If hassig And Not hascond Then
                                            Dim durchAD As String
                                            If dirIsGreen = 0 Then
                                                durchAD = "b"
                                            Else
                                                durchAD = "g"
                                            End If
                                            ' A row is the element number padded to four digits,
                                            ' the direction letter, then a // comment with station
                                            ' and signal name, for example 0012 b  //Hbf A. Save
                                            ' ignores everything after //, so two qualifying
                                            ' signals on one element and direction give two rows
                                            ' that act the same.
                                            zlRows.Add(el.Nummer.ToString("0000") & " " & durchAD & "  //" & sig.NameBetriebsstelle & " " & sig.Signalname)
                                        End If
                                    End If
                                Next
                            End If
                            dirIsGreen += 1
                        Loop While dirIsGreen <= 1
                    End If
                Next
            End If
        Next
        ' Rows are joined with Environment.NewLine because btnSave_Click splits on that same
        ' separator.
        txtStrEl.Text = String.Join(Environment.NewLine, zlRows.ToArray)
    End Sub

    ''' <summary>
    ''' The route is deserialized afresh rather than reusing the object from the scan. The selection
    ''' is taken only from the row text, so rows the user typed or deleted count.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim str3 As ZusiCLIProject.FileLibrary.Zusi3.Zusi
        Dim elementenLinks As New List(Of Integer)
        Dim elementenRechts As New List(Of Integer)
        ' The same dictionary is handed to each Datei.Load call during this click and is discarded
        ' afterwards.
        Dim newFileContents As New Dictionary(Of String, ZusiCLIProject.FileLibrary.Zusi3.Zusi)
        Dim zusiData As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Zusi3", "DatenVerzeichnis", Nothing).ToString
        Dim zusiExe As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\Zusi3", "ZusiVerzeichnis", Nothing).ToString
        For Each elStr In txtStrEl.Text.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
            Dim elStrSpl = elStr.Split(New String() {"//"}, StringSplitOptions.None)
            ' The text before // decides the direction. A g adds the element to elementenLinks for
            ' the green pass, otherwise a b adds it to elementenRechts for the blue pass, and a
            ' row with neither throws. For example, 0012 b  becomes 0012 plus spaces once b is
            ' removed, which Integer.Parse reads as 12 because it accepts surrounding white space.
            If elStrSpl(0).Contains("g") Then
                elementenLinks.Add(Integer.Parse(elStrSpl(0).Replace("g", "")))
            ElseIf elStrSpl(0).Contains("b") Then
                elementenRechts.Add(Integer.Parse(elStrSpl(0).Replace("b", "")))
            Else
                Throw New ArgumentOutOfRangeException("txtStrEl.Text")
            End If
        Next
        Dim animReplaceDictOld As New Dictionary(Of Integer, Integer)
        ' Remap pairs are typed like 1->3;0->2, with ; or , between them. Parsing stops at the
        ' first item that does not split into exactly two parts, so later pairs are dropped. A key
        ' given twice makes Dictionary.Add throw.
        For Each animReplace In txtAniReplace.Text.Split(New String() {";", ","}, StringSplitOptions.RemoveEmptyEntries)
            Dim animReplaceSpl = animReplace.Split(New String() {"->"}, StringSplitOptions.RemoveEmptyEntries)
            If animReplaceSpl.Length = 2 Then
                animReplaceDictOld.Add(Integer.Parse(animReplaceSpl(0).Trim), Integer.Parse(animReplaceSpl(1).Trim))
            Else
                Exit For
            End If
        Next

        ' Opened only after the rows are read, so a row that throws leaves no file open.
        Dim str3f = System.IO.File.OpenRead(txtSt3Open.Text)
        Try
            str3 = ZusiCLIProject.FileLibrary.Zusi3.Zusi.Deserialize(str3f)
        Finally
            str3f.Close()
            str3f.Dispose()
        End Try
        'Nachbearbeitungsschritt (zwei getrennte: 1. Animationen einsetzen / verändern, 2. Signale tauschen)
        For Each str As ZusiCLIProject.FileLibrary.Zusi3.Strecke In str3.Strecken
            If str IsNot Nothing AndAlso str.Streckenelemente IsNot Nothing Then
                For Each el As ZusiCLIProject.FileLibrary.Zusi3.Strecke.Element In str.Streckenelemente
                    If el IsNot Nothing Then
                        'Signalverwendung
                        Dim dirIsGreen As Integer = 0 'Für 0 andersrum
                        Do
                            ' The blue pass runs only for elements listed with b, and the green
                            ' pass only for elements listed with g. An element listed with both
                            ' letters gets both passes. Within a listed pass every signal is
                            ' visited; the searched-model match below decides which ones change,
                            ' and the condition model is not checked again.
                            If Not (dirIsGreen = 0 And Not elementenRechts.Contains(el.Nummer)) AndAlso Not (dirIsGreen = 1 And Not elementenLinks.Contains(el.Nummer)) Then
                                Dim elDirInfo As ZusiCLIProject.FileLibrary.Zusi3.Strecke.ElementInfo
                                If dirIsGreen = 0 Then
                                    elDirInfo = el.BlueDirectionInfo
                                Else
                                    elDirInfo = el.GreenDirectionInfo
                                End If
                                If elDirInfo IsNot Nothing AndAlso elDirInfo.Signale IsNot Nothing Then
                                    For Each sig As ZusiCLIProject.FileLibrary.Zusi3.Strecke.Signal In elDirInfo.Signale
                                        If sig IsNot Nothing AndAlso sig.Dateilinks IsNot Nothing Then
                                            '1. Animationen einsetzen / verändern
                                            Dim animFrameSum As Integer = 0
                                            Dim lastAnimCount As Integer = 0
                                            ' Only a signal with the searched model has its cells changed.
                                            Dim gefunden As Boolean = False
                                            For Each df In sig.Dateilinks
                                                ' Column counting is skipped when neither a shift
                                                ' nor a remap is asked for, since only those steps
                                                ' use animFrameSum.
                                                If numAni.Value <> 0 OrElse animReplaceDictOld.Count > 0 Then
                                                    ' A missing count needs the model's content. The
                                                    ' content is loaded from the data directory if not
                                                    ' yet present, then RefreshAnimationen fills
                                                    ' AnimationenCount.
                                                    If Not df.AnimationenCount.HasValue Then
                                                        If df.Datei.Content Is Nothing Then
                                                            df.Datei.Load(New String() {zusiData}, newFileContents)
                                                        End If
                                                        df.RefreshAnimationen()
                                                    End If
                                                    ' A model without animations still takes one column,
                                                    ' hence the minimum of 1. Frames with 2, 0 and 3
                                                    ' animations, matching on the third, give
                                                    ' lastAnimCount 3 and animFrameSum 2+1+3 = 6. The
                                                    ' matched block therefore spans indices 3 to 5.
                                                    lastAnimCount = Math.Max(df.AnimationenCount.Value, 1)
                                                    animFrameSum += lastAnimCount
                                                End If
                                                '2. Signale tauschen
                                                If If(df.Datei.Dateiname, "").ToLower = txtSigSuch.Text.ToLower Then
                                                    gefunden = True
                                                    ' Replace renames only the first matching frame and
                                                    ' drops the old model's count, so the next reader
                                                    ' counts the new model. Add
                                                    ' inserts the new frame directly after the match
                                                    ' with the same angle and location. Exit For keeps
                                                    ' it to one change per signal and ends the counting,
                                                    ' so animFrameSum stops at the matched frame.
                                                    If radioReplace.Checked Then
                                                        df.Datei.Dateiname = txtSigNeu.Text
                                                        df.AnimationenCount = Nothing
                                                        Exit For
                                                    Else
                                                        ' Dateilinks is replaced by a new array rather than
                                                        ' changed in place. The Exit For right after ends
                                                        ' the enumeration of the old array, so the loop
                                                        ' never visits the inserted frame.
                                                        Dim newDfList = New List(Of ZusiCLIProject.FileLibrary.Zusi3.Strecke.Signal.Frame)(sig.Dateilinks)
                                                        Dim newDf = New ZusiCLIProject.FileLibrary.Zusi3.Strecke.Signal.Frame
                                                        newDf.Angle = df.Angle
                                                        newDf.Location = df.Location
                                                        newDf.Datei = New ZusiCLIProject.FileLibrary.Zusi3.Datei
                                                        newDf.Datei.Dateiname = txtSigNeu.Text
                                                        newDfList.Insert(newDfList.IndexOf(df) + 1, newDf)
                                                        sig.Dateilinks = newDfList.ToArray
                                                        Exit For
                                                    End If
                                                End If
                                            Next
                                            '1. Animationen einsetzen / verändern
                                            If gefunden AndAlso (numAni.Value <> 0 OrElse animReplaceDictOld.Count > 0) Then
                                                ' The signal's own cells and the cells of every
                                                ' entry in sig.Ersatzsignale get the same column
                                                ' edits. sig.Matrixzellen is copied without a
                                                ' Nothing check, so a matched signal is expected to
                                                ' have cells.
                                                Dim matrixList = New List(Of ZusiCLIProject.FileLibrary.Zusi3.Strecke.Signal.Matrix)(sig.Matrixzellen)
                                                If sig.Ersatzsignale IsNot Nothing Then
                                                    For Each ersSig As ZusiCLIProject.FileLibrary.Zusi3.Strecke.Signal.Ersatzsignal In sig.Ersatzsignale
                                                        matrixList.AddRange(ersSig.Matrixzellen)
                                                    Next
                                                End If
                                                For Each mat In matrixList
                                                    Dim sbList = New List(Of Boolean)(mat.Signalbild)
                                                    ' A cell shorter than animFrameSum is filled up with
                                                    ' the false entries that the file leaves out.
                                                    Do While sbList.Count < animFrameSum
                                                        sbList.Add(False)
                                                    Loop
                                                    ' The snapshot is taken after padding but before
                                                    ' insertion or removal, so remap sources read the
                                                    ' column layout the file had.
                                                    Dim oldSbList = New List(Of Boolean)(sbList)
                                                    ' numAni new false entries go in at animFrameSum,
                                                    ' right after the matched frame's block. Example:
                                                    ' sum 5, numAni 2: indices 5 and 6 are new, old
                                                    ' index 5 moves to 7.
                                                    If numAni.Value > 0 Then
                                                        For i As Integer = 0 To numAni.Value - 1
                                                            sbList.Insert(animFrameSum, False)
                                                        Next
                                                        mat.Signalbild = sbList.ToArray
                                                    ElseIf numAni.Value < 0 Then
                                                        ' A negative numAni removes that many columns from
                                                        ' the end of the matched block, each at index
                                                        ' animFrameSum + numAni. With sum 5 and numAni -2,
                                                        ' index 3 is removed twice, dropping old indices 3
                                                        ' and 4. A magnitude above animFrameSum gives
                                                        ' RemoveAt a negative index, which throws.
                                                        For i As Integer = 0 To -numAni.Value - 1
                                                            If sbList.Count < animFrameSum + numAni.Value Then
                                                                mat.Signalbild = sbList.ToArray
                                                                'nicht weiter behandeln
                                                                Continue For
                                                            End If
                                                            sbList.RemoveAt(animFrameSum + numAni.Value)
                                                        Next
                                                        mat.Signalbild = sbList.ToArray
                                                    End If
                                                    'Animationswerteänderung
                                                    If animReplaceDictOld.Count > 0 Then
                                                        For Each kvp As KeyValuePair(Of Integer, Integer) In animReplaceDictOld
                                                            If kvp.Key = 0 Then
                                                                ' Key and value are 1-based positions inside the
                                                                ' matched block, which starts at animFrameSum -
                                                                ' lastAnimCount. With sum 6, last 3 and pair 1->3,
                                                                ' old index 3 is copied to new index 5; a key of 0
                                                                ' instead clears the target. Insertion goes after
                                                                ' the block and removal only trims its end, so the
                                                                ' block start is the same before and after.
                                                                sbList(kvp.Value + animFrameSum - lastAnimCount - 1) = False
                                                            Else
                                                                sbList(kvp.Value + animFrameSum - lastAnimCount - 1) = oldSbList(kvp.Key + animFrameSum - lastAnimCount - 1)
                                                            End If
                                                        Next
                                                        mat.Signalbild = sbList.ToArray
                                                    End If
                                                Next
                                                For Each mat In matrixList
                                                    If mat.Ereignisse IsNot Nothing Then
                                                        Dim newEvList As List(Of ZusiCLIProject.FileLibrary.Zusi3.Strecke.Event) = Nothing
                                                        ' Only events with Er 28, 38 or 29 and a nonzero
                                                        ' Wert are considered, and a Wert above animFrameSum
                                                        ' is shifted by numAni. With sum 5 and numAni 2,
                                                        ' Wert 6 becomes 8 while Wert 5 stays.
                                                        Dim animSbAufAbEvErs As New List(Of Integer)({28, 38, 29})
                                                        For Each mev In mat.Ereignisse
                                                            If mev.Er = 39 Or mev.Er = 40 Then
                                                                'Animationswerte-Benutzer-Events gefunden. Was tun?
                                                                mev.Er = mev.Er
                                                            End If
                                                            If animSbAufAbEvErs.Contains(mev.Er) And mev.Wert <> 0 Then
                                                                If mev.Wert > animFrameSum Then
                                                                    Dim altWert = CInt(mev.Wert)
                                                                    mev.Wert += numAni.Value
                                                                    ' The event array is copied once per cell, on the
                                                                    ' first shifted event. Each shift appends an Er 19
                                                                    ' event whose Beschr records the Er, the description
                                                                    ' and the old Wert. This happens even when numAni is
                                                                    ' 0 and Wert did not change.
                                                                    If newEvList Is Nothing Then newEvList = New List(Of ZusiCLIProject.FileLibrary.Zusi3.Strecke.Event)(mat.Ereignisse)
                                                                    Dim logEv = New ZusiCLIProject.FileLibrary.Zusi3.Strecke.Event
                                                                    logEv.Er = 19
                                                                    logEv.Beschr = My.Application.Info.ProductName & ": SignalbildWertErhöht: " & mev.Er & ", Beschr: " & mev.Beschr & ", Alter Wert: " & altWert
                                                                    newEvList.Add(logEv)
                                                                End If
                                                            End If
                                                        Next
                                                        ' The array is replaced only when a log event was
                                                        ' added, so cells without shifts keep their original
                                                        ' array.
                                                        If newEvList IsNot Nothing Then mat.Ereignisse = newEvList.ToArray
                                                    End If
                                                Next
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                            dirIsGreen += 1
                        Loop While dirIsGreen <= 1
                    End If
                Next
            End If
        Next

        'Speichern
        Dim wri As New Xml.XmlTextWriter(txtSt3Save.Text, System.Text.Encoding.UTF8)
        ' The output is indented UTF-8 XML, one indent character per level. The save path may
        ' equal the opened path, since the input stream was closed right after deserializing.
        wri.Indentation = 1
        wri.Formatting = Xml.Formatting.Indented
        str3.Serialize(wri)
        wri.Flush()
        wri.Close()
    End Sub
End Class
