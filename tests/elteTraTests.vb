' Tests of elteTra's jobs whose path runs under Mono (no System.Windows type on it), through the
' library's own entry points.
Public Class elteTraTests

    Private Shared Function neuerOrdner() As String
        Dim ordner As String = IO.Path.Combine(IO.Path.GetTempPath(), newGUID())
        IO.Directory.CreateDirectory(ordner)
        Return ordner
    End Function

    ' A password-zipped archive document (ZipCrypto, as the archive stores them) is read back
    ' through ModulZip/ClassZIP. Zipping goes through ClassZIP.save, which calls aBMsgBox and so
    ' does not run under Mono; the document is made here with the zip package itself.
    <Fact>
    Public Sub archivDokumentMitKennwortEntpacken()
        Dim ordner As String = neuerOrdner()
        Try
            Dim zip As String = IO.Path.Combine(ordner, "dokument.zip")
            Using z As New Ionic.Zip.ZipFile
                z.Password = "geheim"
                z.Encryption = Ionic.Zip.EncryptionAlgorithm.PkzipWeak
                z.AddEntry("brief.txt", "Sehr geehrte Damen und Herren")
                z.Save(zip)
            End Using
            Assert.Equal(1, getZipDateiAnzahl(zip))
            Assert.True(ModulZip.unzipAll(zip, IO.Path.Combine(ordner, "aus"), "geheim"))
            Assert.Equal("Sehr geehrte Damen und Herren", IO.File.ReadAllText(IO.Path.Combine(ordner, "aus", "brief.txt")))
        Finally
            IO.Directory.Delete(ordner, True)
        End Try
    End Sub

    ' XOR coding of ini files and passwords, message texts, text helpers
    <Fact>
    Public Sub stringHelfer()
        ' Each byte XOR its 1-based position
        Assert.Equal("@CB", konvertString("AAA"))
        Assert.Equal("Kennwort 123", konvertString(konvertString("Kennwort 123")))
        Assert.Equal("Datei 'a' nach 'b'", getBezeichnungPara("Datei '{Info1}' nach '{INFO2}'", "a", "b"))
        Assert.Equal("x-y-x", textErsetzen("a-y-A", "a", "x"))

        Dim text As String = "Zeile1" & vbCrLf & "Zeile2" & vbTab
        returnsAndTabsKodieren(text, False)
        Assert.Equal("Zeile1¶Zeile2</t>", text)
        returnsAndTabsKodieren(text, True)
        Assert.Equal("Zeile1" & vbCrLf & "Zeile2" & vbTab, text)

        Assert.True(istGanzeZahl("-42"))
        Assert.False(istGanzeZahl("-42", False))
        Assert.False(istGanzeZahl("4,2"))
        Assert.False(istGanzeZahl("-"))
    End Sub

    ' Date comparison at a precision, validity ranges, time input
    <Fact>
    Public Sub datumHelfer()
        Dim a As New Date(2024, 3, 5, 10, 15, 59)
        Dim b As New Date(2024, 3, 5, 10, 15, 2)
        Assert.Equal(0, doCompareDatum(a, b, typRückgabeDatum.ohneSekunden))
        Assert.Equal(1, doCompareDatum(a, b, typRückgabeDatum.komplett))
        Assert.Equal(-1, doCompareDatum(Nothing, b, typRückgabeDatum.komplett))
        Assert.Equal(New Date(2024, 3, 5), getDatum(a, typRückgabeDatum.ohneUhrzeit))

        ' Half-open: from beginn inclusive to ablauf exclusive, open bounds allowed
        Assert.True(isActivDate(New Date(2024, 1, 1), New Date(2024, 1, 1), New Date(2024, 2, 1)))
        Assert.False(isActivDate(New Date(2024, 2, 1), New Date(2024, 1, 1), New Date(2024, 2, 1)))
        Assert.True(isActivDate(New Date(2030, 1, 1), Nothing, Nothing))

        Assert.Equal("09:30", formatUhrzeit("930"))
        Assert.Equal("13:00", formatUhrzeit("130"))
        Assert.Equal("2560", formatUhrzeit("2560"))
    End Sub

    ' Coded text files (aBOptions.ini, licences) are written and read back
    <Fact>
    Public Sub kodierteTextdatei()
        Dim ordner As String = neuerOrdner()
        Try
            Dim datei As String = IO.Path.Combine(ordner, "aBOptions.ini")
            Dim inhalt As String = "[anmeldung]" & vbCrLf & "user=sa"
            Assert.True(saveText(datei, inhalt, True))
            Assert.NotEqual(inhalt, IO.File.ReadAllText(datei))
            Assert.Equal(inhalt, loadText(datei, True))

            Assert.True(istUnterordner("C:\daten\archiv", "C:\daten"))
            Assert.False(istUnterordner("C:\datenalt", "C:\daten"))
            Assert.Equal("b.txt", getName("C:\a\b.txt"))
            Assert.Equal("C:\a", cutName("C:\a\b.txt"))
        Finally
            IO.Directory.Delete(ordner, True)
        End Try
    End Sub

    ' Neutral texts (ini values, change log) keep the time of day and the type
    <Fact>
    Public Sub neutraleTexte()
        Dim halbEins As New Date(2024, 3, 5, 0, 30, 15)
        Assert.Equal("05.03.2024 00:30:15", dataToStringNeutral(halbEins, dbFeldTyp.typDatumUhrzeit))
        Assert.Equal("05.03.2024 00:30:15", dataToStringNeutralSystem(halbEins))
        Assert.True(compare(10L, 9L, dbFeldTyp.typLong) > 0)

        Dim g As Guid = Guid.NewGuid
        Dim erg As Object = Nothing
        Assert.True(stringToDataNeutral(dataToStringNeutral(g, dbFeldTyp.typGuid), dbFeldTyp.typGuid, erg))
        Assert.Equal(g, erg)
    End Sub

    ' Lines before the first header form the unnamed section of an ini text
    <Fact>
    Public Sub iniOhneAbschnitt()
        Dim text As String = "user=sa" & vbCrLf & "[anmeldung]" & vbCrLf & "server=srv" & vbCrLf
        Dim para As New ClassParameter(text)
        Assert.Equal("sa", para.getPara("", "user", dbFeldTyp.typText, ""))
        Assert.Equal("", para.getPara("", "server", dbFeldTyp.typText, ""))
        Assert.Equal(text, para.getParaString)

        Assert.True(para.setPara("", "server", dbFeldTyp.typText, "lokal"))
        Assert.True(para.setPara("", "user", dbFeldTyp.typText, "admin"))
        Assert.Equal("srv", para.getPara("anmeldung", "server", dbFeldTyp.typText, ""))
        Assert.Equal("lokal", para.getPara("", "server", dbFeldTyp.typText, ""))
        Assert.Equal("admin", para.getPara("", "user", dbFeldTyp.typText, ""))
    End Sub

    ' Command-line options such as /program_path= and /IDApplication=
    <Fact>
    Public Sub kommandozeilenOptionen()
        Dim cmd As String = "/program_path=C:\Programme\x y /IDApplication=5"
        Assert.Equal("C:\Programme\x y", getOption(cmd, "program_path"))
        Assert.Equal("5", getOption(cmd, "idapplication"))
        Assert.Equal("", getOption(cmd, "webAppOrdner"))
    End Sub

    ' A JSON object becomes the dictionary of ClassJson
    <Fact>
    Public Sub jsonObjekt()
        Dim j As New ClassJson("{""ID"":""4711"",""anzahl"":3}")
        Assert.Equal(2, j.Count)
        Assert.Equal("4711", j("ID"))
        Assert.Equal(3, j("anzahl"))
    End Sub

    ' Rows loaded into a recordset take binary field values and are exported to XML, twice
    ' from the same recordset. The table stands in for the rows that open loads from SQL Server.
    <Fact>
    Public Sub recordsetWerteUndXmlExport()
        Dim ordner As String = neuerOrdner()
        Try
            Dim rst As New ClassMSSQLRecordset(Nothing, "SELECT * FROM dokumente")
            rst.actDt = New DataTable
            rst.actDt.Columns.Add("inhalt", GetType(Byte()))
            rst.actDt.Rows.Add(DBNull.Value)
            Dim zeile As ClassRow = rst.getRow(1)
            zeile.setValue("inhalt", New Byte() {1, 2, 3})
            Assert.Equal(New Byte() {1, 2, 3}, CType(zeile.getValue("inhalt"), Byte()))

            Dim datei As String = IO.Path.Combine(ordner, "dokumente.xml")
            Assert.True(rst.xmlExport(datei, "dokumente"))
            Assert.True(rst.xmlExport(datei, "dokumente"))
            Assert.Contains("<inhalt>AQID</inhalt>", IO.File.ReadAllText(datei))
        Finally
            IO.Directory.Delete(ordner, True)
        End Try
    End Sub

End Class
