''' <summary>
''' Opens the about box through Button7_Click and records its caption, labels and description while
''' answering it. Name and version must match the Form1 assembly, and the description must begin
''' with a fixed text.
''' </summary>
Public Class InfoTests
    <Fact>
    Public Sub Button7_ZeigtNameVersionUndBeschreibung()
        Dim angezeigt As String() = Nothing
        Using form As New Form1()
            Installation.Klicke(form, "Button7_Click",
                Function(f, text)
                    angezeigt = {f.Text, f.Controls("LabelProductName").Text, f.Controls("LabelVersion").Text, f.Controls("TextBoxDescription").Text}
                    Return DialogResult.OK
                End Function)
        End Using
        Assert.Equal({"Info ZusiStellwerkNachbearbeiter", "ZusiStellwerkNachbearbeiter", "Version " & GetType(Form1).Assembly.GetName().Version.ToString()}, angezeigt.Take(3))
        Assert.StartsWith("Nachbearbeitung der Stellwerke", angezeigt(3))
    End Sub
End Class
