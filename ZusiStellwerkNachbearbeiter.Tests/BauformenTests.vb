''' <summary>
''' Runs Button2_Click on a Stellwerk list whose Bauformen are "Sp Dr S60" twice, "???" and "E43".
''' E43 already has a BauformFeature, so only "Sp Dr S60" is new. One entry is reported and
''' appended, and the "???" Bauform gets no entry of its own.
''' </summary>
Public Class BauformenTests
    <Fact>
    Public Sub Button2_SammeltJedeBauformEinmal()
        Dim inst As New Installation()
        inst.Schreibe("StellwerkList.xml",
            "<StellwerksListe>" &
            "<Stellwerk Name=""Af"" Bauform=""Sp Dr S60""><Vorhanden Name=""Af"" Modul=""a.st3""/></Stellwerk>" &
            "<Stellwerk Name=""Bf"" Bauform=""Sp Dr S60""/>" &
            "<Stellwerk Name=""Cf"" Bauform=""???""/>" &
            "<Stellwerk Name=""Df"" Bauform=""E43""/>" &
            "<BauformFeature Name=""E43"" Kategorie=""Mech"" SupportsGr0=""true""/>" &
            "</StellwerksListe>")
        Using form As New Form1()
            Dim texte = Installation.Klicke(form, "Button2_Click")
            Assert.Equal({"1 neue Bauformen aufgesammelt"}, texte)
        End Using
        Dim features = inst.Lies("StellwerkList.xml").SelectNodes("/StellwerksListe/BauformFeature")
        ' Two entries remain: the existing E43 keeps its Kategorie, and the new "Sp Dr S60" entry
        ' after it gets "???" as Kategorie.
        Assert.Equal(2, features.Count)
        Assert.Equal("E43", features(0).Attributes("Name").Value)
        Assert.Equal("Mech", features(0).Attributes("Kategorie").Value)
        Assert.Equal("Sp Dr S60", features(1).Attributes("Name").Value)
        Assert.Equal("???", features(1).Attributes("Kategorie").Value)
    End Sub
End Class
