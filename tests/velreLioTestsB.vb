' Tests of velreLio's jobs in the second half of its files whose path runs under Mono (no
' System.Windows type on it), through the client's own code.
Public Class velreLioTestsB

    ''' <summary>A record of the import source as the takeover builds it (ClassDatensatz is MustInherit).</summary>
    Private Class ImportDatensatz
        Inherits velreLio.ClassDatensatz

        Public Sub New(def As ClassObjektDefinition)
            MyBase.New(def)
        End Sub
    End Class
    
    Private Shared Function neuerDatensatz() As ImportDatensatz
        Dim def = DirectCast(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(ClassObjektDefinition)), ClassObjektDefinition)
        def.actIDObjekt = ModulObjTypConst.IDObjektStandardAdressen
        Return New ImportDatensatz(def)
    End Function

    ' Job 17 (import / takeover): an imported address is normalised. The OMDS salutation is taken from
    ' the sex, a missing or empty letter greeting is built from title and name, an existing one is kept.
    <Fact>
    Public Sub importAdresseAnpassen()
        Dim satz = neuerDatensatz()
        satz.setValue("Anrede", "OMDS_ANREDE")
        satz.setValue("Geschlecht", "weiblich")
        satz.setValue("Titel", "Dr.")
        satz.setValue("Name", "Berger")
        satz.setValue("Vorname", "Anna")
        satz.setValue("Briefanrede", "")
        velreLio.ModulAnpassungen.adresseAnpassen(satz, True, False, "A7", "Messe", True)
        Assert.Equal("Frau", satz.getValue("Anrede"))
        Assert.Equal("Sehr geehrte Frau Dr. Berger,", satz.getValue("Briefanrede"))
        Assert.Equal("A7", satz.getValue("IDAgentur"))
        Assert.Equal("Messe", satz.getValue("KontaktWoher"))

        Dim ohneGeschlecht = neuerDatensatz()
        ohneGeschlecht.setValue("Anrede", "OMDS_ANREDE")
        ohneGeschlecht.setValue("Name", "Berger")
        ohneGeschlecht.setValue("Briefanrede", "Liebe Anna,")
        velreLio.ModulAnpassungen.adresseAnpassen(ohneGeschlecht, True, False, "", "Messe", True)
        Assert.Equal("", ohneGeschlecht.getValue("Anrede"))
        Assert.Equal("Liebe Anna,", ohneGeschlecht.getValue("Briefanrede"))
        Assert.False(ohneGeschlecht.existFeld("IDAgentur"))
    End Sub

End Class
