' Tests of velreLio's jobs whose path runs under Mono (no System.Windows type on it), through
' the client's own code.
Public Class velreLioTests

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

    ' Import / takeover: an imported address is normalised. The OMDS salutation is taken from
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

    ' Import / takeover: a claim's done flag and completion date are matched. A completion
    ' date already there is kept, and a claim marked not done that has one is switched to done.
    <Fact>
    Public Sub importSchadenAnpassen()
        Dim erledigt = neuerDatensatz()
        erledigt.setValue("Erledigter Schaden", "ja")
        erledigt.setValue("ErledigtAm", #3/15/2020#)
        velreLio.ModulAnpassungen.schadenAnpassen(erledigt)
        Assert.Equal(#3/15/2020#, CDate(erledigt.getValue("ErledigtAm")))

        Dim offen = neuerDatensatz()
        offen.setValue("Erledigter Schaden", "nein")
        offen.setValue("ErledigtAm", #3/15/2020#)
        velreLio.ModulAnpassungen.schadenAnpassen(offen)
        Assert.Equal("ja", offen.getValue("Erledigter Schaden"))
    End Sub

    ' Import / matching: two fields flagged for matching share a name and the first is a
    ' reference field. The second is skipped like any repeated name, and the fields after it still
    ' count for matching.
    <Fact>
    Public Sub importZielAbgleichFelder()
        Dim felder As New Collection
        felder.Add(New velreLio.ClassFeldZuordnung(Nothing, "Name", "Text", Nothing, Nothing, True, velreLio.ClassFeldZuordnung.feldTyp.verweis, Nothing))
        felder.Add(New velreLio.ClassFeldZuordnung(Nothing, "Name", "Text", Nothing, Nothing, True, velreLio.ClassFeldZuordnung.feldTyp.standard, Nothing))
        felder.Add(New velreLio.ClassFeldZuordnung(Nothing, "Ort", "Text", Nothing, Nothing, True, velreLio.ClassFeldZuordnung.feldTyp.standard, Nothing))
        Dim ziel As New velreLio.ClassImportZiel(Nothing, felder)
        Assert.Equal(2, ziel.getAbgleichFelder(True).Count)
        Assert.True(ziel.getAbgleichFelder(True).Contains("Ort"))
        Assert.Equal(1, ziel.getAbgleichFelder(False).Count)
        Assert.True(ziel.getAbgleichFelder(False).Contains("Ort"))
    End Sub

    ' Import schema copy: a copied field mapping keeps the source data type.
    <Fact>
    Public Sub feldZuordnungKopie()
        Dim zuordnung As New velreLio.ClassFeldZuordnung(Nothing, "PLZ", "Zahl")
        Assert.Equal("Zahl", zuordnung.kopie(Nothing).actQuellDatentyp)
    End Sub

    ''' <summary>Word's column collection of a table: 1-based, as in Word.</summary>
    Public Class WordSpalten
        Private ReadOnly actBreiten As Single()
        Public Sub New(ParamArray breiten As Single())
            actBreiten = breiten
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return actBreiten.Length
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As Microsoft.Office.Interop.Word.Column
            Get
                Return New WordSpalte With {.Width = actBreiten(index - 1)}
            End Get
        End Property
    End Class

    Public Class WordSpalte
        Implements Microsoft.Office.Interop.Word.Column
        Public Property Width As Single Implements Microsoft.Office.Interop.Word.Column.Width
        Public Sub SetWidth(ColumnWidth As Single, RulerStyle As Microsoft.Office.Interop.Word.WdRulerStyle) Implements Microsoft.Office.Interop.Word.Column.SetWidth
        End Sub
        Public ReadOnly Property Cells As Object Implements Microsoft.Office.Interop.Word.Column.Cells
        Public Sub [Select]() Implements Microsoft.Office.Interop.Word.Column.Select
        End Sub
    End Class

    Public Class WordTabelle
        Implements Microsoft.Office.Interop.Word.Table
        Public Property Spalten As Object
        Public ReadOnly Property Application As Microsoft.Office.Interop.Word.Application Implements Microsoft.Office.Interop.Word.Table.Application
        Public ReadOnly Property Rows As Object Implements Microsoft.Office.Interop.Word.Table.Rows
        Public ReadOnly Property Columns As Object Implements Microsoft.Office.Interop.Word.Table.Columns
            Get
                Return Spalten
            End Get
        End Property
        Public ReadOnly Property Range As Microsoft.Office.Interop.Word.Range Implements Microsoft.Office.Interop.Word.Table.Range
        Public ReadOnly Property Borders As Object Implements Microsoft.Office.Interop.Word.Table.Borders
        Public Function Cell(Row As Integer, Column As Integer) As Microsoft.Office.Interop.Word.Cell Implements Microsoft.Office.Interop.Word.Table.Cell
            Return Nothing
        End Function
        Public Sub [Select]() Implements Microsoft.Office.Interop.Word.Table.Select
        End Sub
    End Class

    ' Word reports: the width of a report table is the sum of its column widths; Word counts
    ' the columns from 1.
    <Fact>
    Public Sub wordTabellenBreite()
        Dim tabelle As New WordTabelle With {.Spalten = New WordSpalten(120, 80.5F, 50)}
        Assert.Equal(250.5F, velreLio.ModulWordBericht.getTabellenBreite(tabelle))
    End Sub

End Class
