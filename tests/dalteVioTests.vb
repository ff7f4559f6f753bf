''' <summary>
''' dalteVio jobs that compute their result without database, COM or WPF.
''' </summary>
Public Class dalteVioTests

    ' --- Commercial 30/360 dates

    <Fact>
    Public Sub DatumKfm_RechnetMitDreißigTagenJeMonat()
        Dim januar As New ClassDatumKfm(#1/31/2020#)
        Dim februar As New ClassDatumKfm(#2/28/2021#)
        ' 31.01. counts as day 30, 28.02. as day 30 as well: 13 months of 30 days
        Assert.Equal(390, januar.getDifferenzInGanzenTagen(februar))
        ' The 390 days are exactly 13 months of 30 days, so the month difference comes out as the
        ' whole number 13.
        Assert.Equal(13.0, januar.getDifferenzInMonaten(februar))
        ' The comparison operators order by date as well, and the February 2021 value is the later
        ' one.
        Assert.True(februar > januar)
        ' 29.02. is day 30 of February, so 01.03. follows one day later
        Assert.Equal(1, New ClassDatumKfm(#2/29/2020#).getDifferenzInGanzenTagen(New ClassDatumKfm(#3/1/2020#)))
    End Sub

    <Fact>
    Public Sub DatumKfm_VergleichMitNothingIstFalsch()
        Dim d As New ClassDatumKfm(#5/5/2020#)
        ' Nothing is neither greater nor smaller, so both operators answer False and do not treat
        ' a missing date as the earliest one.
        Assert.False(d > Nothing)
        Assert.False(d < Nothing)
    End Sub

    ' --- Calculation with audit log

    <Fact>
    Public Sub Berechnung_FuehrtProtokollMitFussnoten()
        ' The constructor opens the log with the line "200=Beitrag"; the second argument is left
        ' empty here.
        Dim unter As New ClassBerechnung(200, "", "Beitrag")
        ' 15 percent of 200 is 30, and the step is logged with its formula and the note after a
        ' semicolon.
        unter.calcProzente(15, "Satz")
        Assert.Equal(30.0, unter.getBetrag())
        Assert.Equal("200=Beitrag" & vbCrLf & "30=200*15/100; Satz", unter.actInfo)

        ' The main calculation starts at 100 and keeps its own log, plus footnotes for the
        ' sub-calculations it takes in.
        Dim haupt As New ClassHauptberechnung(100, "", "Grundbetrag")
        ' Adding the sub-result gives 100 + 30 = 130; the main log gets only the label with
        ' footnote number (1), and the whole sub-log is appended after a blank line under that
        ' number.
        haupt.addUnterberechnung(unter, "Provision")
        Assert.Equal(130.0, haupt.getBetrag())
        Assert.Equal("100=Grundbetrag" & vbCrLf & "Provision (1)" & vbCrLf & "130=100+30" & vbCrLf & vbCrLf &
                     "(1) 200=Beitrag" & vbCrLf & "30=200*15/100; Satz" & vbCrLf, haupt.getInfo())
        ' One footnote has been used, and the counter stands at 2.
        Assert.Equal(2, haupt.actFussnoteNr)
    End Sub

    <Fact>
    Public Sub Berechnung_DivisionDurchNullGibtNullUndFehlerzeile()
        Dim b As New ClassBerechnung(200, "", "x")
        ' Dividing by 0 does not throw: the amount becomes 0 and an error line is appended to the
        ' log.
        b.mulDiv(3, 0, "")
        Assert.Equal(0.0, b.getBetrag())
        Assert.EndsWith("FEHLER: Division durch 0", b.actInfo)
        Dim r As New ClassBerechnung(2.345, "", "y")
        ' Rounding keeps two decimals; the test expects 2.345 to come out as 2.34, not 2.35.
        r.runden()
        Assert.Equal(2.34, r.getBetrag())
    End Sub

    ' --- IBAN

    <Fact>
    Public Sub IBAN_PruefungUndTeile()
        ' A German IBAN whose check digits fit; the same number with its last digit changed must
        ' be rejected.
        Assert.True(ModulIBAN_BIC.checkIBAN("DE89370400440532013000"))
        Assert.False(ModulIBAN_BIC.checkIBAN("DE89370400440532013001"))
        ' For a German IBAN the bank code is characters 5 to 12 (37040044) and the account number
        ' the last ten characters (0532013000), with the leading zero kept.
        Assert.Equal("37040044", ModulIBAN_BIC.getBLZFromIBAN("DE89370400440532013000"))
        Assert.Equal("0532013000", ModulIBAN_BIC.getKontoFromIBAN("DE89370400440532013000"))
        ' A French IBAN gives an empty bank code.
        Assert.Equal("", ModulIBAN_BIC.getBLZFromIBAN("FR7630006000011234567890189"))
    End Sub

    <Fact>
    Public Sub IBAN_LaendercodeVorrang()
        ' BIC before IBAN before bank code length before application
        Assert.Equal(ModulIBAN_BIC.IBANLändercode.schweiz, ModulIBAN_BIC.getLändercode("12345678", "UBSWCHZH80A", "", "DE89370400440532013000"))
        ' With no BIC, the AT prefix of the IBAN settles Austria even though an eight-digit bank
        ' code is given.
        Assert.Equal(ModulIBAN_BIC.IBANLändercode.österreich, ModulIBAN_BIC.getLändercode("12345678", "", "", "AT611904300234573201"))
        ' A five-digit code alone leaves the country open, so the third argument decides: here 1
        ' gives Austria, and in the next case 600 gives Switzerland.
        Assert.Equal(ModulIBAN_BIC.IBANLändercode.österreich, ModulIBAN_BIC.getLändercode("12345", "", "1"))
        Assert.Equal(ModulIBAN_BIC.IBANLändercode.schweiz, ModulIBAN_BIC.getLändercode("12345", "", "600"))
        ' With no bank code, BIC or IBAN, the third argument on its own still gives Austria.
        Assert.Equal(ModulIBAN_BIC.IBANLändercode.österreich, ModulIBAN_BIC.getLändercode("", "", "16"))
    End Sub

    ' --- German account check-digit methods (Friend module, reached by reflection)

    Private Shared Function kontoPrüfen(methode As String, kto As String) As String
        ' The module is Friend, so it is looked up by its full name in the assembly that holds
        ' ClassBerechnung; a wrong name leaves modul as Nothing and the next line fails with a
        ' NullReferenceException.
        Dim modul As Type = GetType(ClassBerechnung).Assembly.GetType("dalteVio.ModulKontonummerPrüfen")
        ' Asking for exactly two String parameters picks the public shared overload with that
        ' signature, whatever other overloads share the name.
        Dim m As Reflection.MethodInfo = modul.GetMethod(methode, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static, Nothing, {GetType(String), GetType(String)}, Nothing)
        ' Every method is called with the same bank code 10000000 as first argument and the
        ' account number as second, and its String result is returned.
        Return CStr(m.Invoke(Nothing, New Object() {"10000000", kto}))
    End Function

    <Fact>
    Public Sub Kontonummer_PruefzifferMethoden()
        ' A valid account comes back padded with zeros to ten digits; changing the check digit
        ' gives an empty string.
        Assert.Equal("0001234560", kontoPrüfen("methode06", "1234560"))
        Assert.Equal("", kontoPrüfen("methode06", "1234561"))
        ' The same contract holds for method 60 with an eight-digit account.
        Assert.Equal("0012345674", kontoPrüfen("methode60", "12345674"))
        Assert.Equal("", kontoPrüfen("methode60", "12345678"))
    End Sub

    <Fact>
    Public Sub Kontonummer_KurzeNummernZehnstellig()
        ' seven digits without subaccount: check digit at position 10, weights from the right
        Assert.Equal("0001234566", kontoPrüfen("methode63", "1234566"))
        ' An empty account number gives an empty string rather than an exception.
        Assert.Equal("", kontoPrüfen("methode76", ""))
        ' Method 99 accepts this nine-digit number and pads it to ten digits.
        Assert.Equal("0396000000", kontoPrüfen("methode99", "396000000"))
    End Sub

    ' --- XML namespaces

    <Fact>
    Public Sub XML_NamespaceManagerMitStandardNamespace()
        Dim doc As New Xml.XmlDocument
        ' The prefix p is declared on the inner element, not on the root, while the root sets a
        ' default namespace.
        doc.LoadXml("<a xmlns=""urn:a""><b xmlns:p=""urn:p""/></a>")
        Dim nsm As Xml.XmlNamespaceManager = ModulXML.getNamespaceManager(doc)
        ' The manager must pick up declarations below the root too, so p resolves to urn:p.
        Assert.Equal("urn:p", nsm.LookupNamespace("p"))
    End Sub

    <Fact>
    Public Sub SEPA_ElementeImPainNamespace()
        Dim sepa As New ClassSEPADatei()
        ' The first argument becomes the creditor name and the date the requested collection date,
        ' and the last Boolean picks CORE (False) or B2B (True), as the later tests check.
        sepa.init("A", "COBADEFFXXX", "DE89370400440532013000", "DE98ZZZ09999999999", False, #1/1/2021#, "RCUR", False)
        ' Elements built by the class carry the pain.008.002.02 namespace of the document.
        Assert.Equal("urn:iso:std:iso:20022:tech:xsd:pain.008.002.02", sepa.getXMLKnoten("GrpHdr")(0).NamespaceURI)
        ' XmlDocument writes xmlns="" on an element created without a namespace under a parent
        ' with a default namespace, so the absence of that text shows the elements were created in
        ' the pain namespace.
        Assert.DoesNotContain("xmlns=""""", sepa.getXML())
    End Sub

    ' --- Selection

    <Fact>
    Public Sub Selektion_PlatzhalterInDerMitte()
        Dim wert As String = "Mü%er"
        ' The value is passed by reference: a % in the middle stays in place and still gives
        ' prefix.
        Assert.Equal(ClassBedingung.selektionsArt.prefix, ModulSelektion.getSelektionsartFromWert(wert))
        Assert.Equal("Mü%er", wert)
        wert = "Mü%"
        ' A trailing % is cut off, and the shortened value lands in the caller's variable.
        Assert.Equal(ClassBedingung.selektionsArt.prefix, ModulSelektion.getSelektionsartFromWert(wert))
        Assert.Equal("Mü", wert)
    End Sub

    <Fact>
    Public Sub Bedingungen_FeldauswahlUebernehmenSetztSelektion()
        ' CType gives Nothing a type, so overload resolution binds the constructor taking a
        ' ClassBedingung.
        Dim von As New ClassBedingungen(CType(Nothing, ClassBedingung))
        ' Conditions are kept in a Collection keyed by field name.
        von.actBedingungen.Add(New ClassBedingung("name"), "name")
        Dim nach As New ClassBedingungen(CType(Nothing, ClassBedingung))
        ' The test expects the copied condition to point back to the receiving collection, not to
        ' the one it came from.
        nach.feldauswahlÜbernehmen(von)
        Assert.Same(nach, nach.findBedingung("name").actSelektion)
    End Sub

    ' --- SEPA direct debit

    <Fact>
    Public Sub SEPA_LastschriftDatei()
        Dim sepa As New ClassSEPADatei()
        ' init answers True for these values, and the file starts with no bookings.
        Assert.True(sepa.init("Firma Müller", "COBADEFFXXX", "DE89370400440532013000", "DE98ZZZ09999999999", True, #3/15/2021#, "FRST", False))
        Assert.False(sepa.hatBuchungen())
        ' werteEinfügen reads the booking from this Collection by key; the second purpose line is
        ' empty.
        Dim werte As New Collection
        werte.Add("Jörg Weiß", "Name")
        werte.Add("DE02120300000000202051", "IBAN")
        werte.Add("BYLADEM1001", "BIC")
        werte.Add(12.5, "Betrag")
        werte.Add("M 01", "Mandatsreferenz")
        werte.Add(#1/2/2020#, "Mandatsdatum")
        werte.Add("Beitrag", "Verwendungszweck")
        werte.Add("", "Verwendungszweck2")
        werte.Add("März", "Verwendungszweck3")
        Assert.True(sepa.werteEinfügen(werte))
        ' The control nodes are refreshed after inserting, so the count and control sum read below
        ' include the new booking.
        sepa.updateKontrollKnoten()

        ' The output starts with an XML declaration naming utf-8, and Document carries the pain
        ' namespace as its default.
        Assert.StartsWith("<?xml version=""1.0"" encoding=""utf-8""?><Document xmlns=""urn:iso:std:iso:20022:tech:xsd:pain.008.002.02""", sepa.getXML())
        ' Reads the text of the first element with the given name.
        Dim wert = Function(tag As String) sepa.getXMLKnoten(tag)(0).InnerText
        Assert.Equal("1", wert("NbOfTxs"))
        ' 12.5 is written with two decimals and a dot as separator.
        Assert.Equal("12.50", wert("CtrlSum"))
        Assert.Equal("2021-03-15", wert("ReqdColltnDt"))
        Assert.Equal("CORE", wert("LclInstrm"))
        ' Umlauts are transliterated, so Müller becomes Mueller.
        Assert.Equal("Firma Mueller", wert("Cdtr"))
        ' The space in the mandate reference "M 01" is removed, and the result serves as both
        ' end-to-end ID and mandate ID.
        Assert.Equal("M01", wert("EndToEndId"))
        Assert.Equal("M01", wert("MndtId"))
        Assert.Equal("12.50", wert("InstdAmt"))
        Assert.Equal("2020-01-02", wert("DtOfSgntr"))
        ' ö becomes oe and ß becomes ss.
        Assert.Equal("Joerg Weiss", wert("Dbtr"))
        ' The purpose lines are joined with ", ", the empty second line is left out, and März
        ' becomes Maerz.
        Assert.Equal("Beitrag, Maerz", wert("Ustrd"))
        Assert.True(sepa.hatBuchungen())
    End Sub

    <Fact>
    Public Sub SEPA_KnotenNurBeiGenauEinemVater()
        Dim sepa As New ClassSEPADatei()
        ' init is given single letters here; its result is not checked, and True as the last
        ' argument gives B2B.
        sepa.init("A", "B", "C", "D", False, #1/1/2021#, "RCUR", True)
        Dim fremd As New Xml.XmlDocument
        ' The node belongs to a different XmlDocument, and System.Xml throws when such a node is
        ' appended directly, so insertKnoten has to bring it into the SEPA document for the True
        ' result below.
        Dim knoten As Xml.XmlNode = fremd.CreateElement("X")
        ' No element of that name exists, so nothing is inserted.
        Assert.False(sepa.insertKnoten("Gibtsnicht", knoten))
        ' Id occurs more than once in the file, so there is no single parent and nothing is
        ' inserted.
        Assert.False(sepa.insertKnoten("Id", knoten))
        ' GrpHdr is unique, so X is appended there and is found exactly once afterwards.
        Assert.True(sepa.insertKnoten("GrpHdr", knoten))
        Assert.Equal(1, sepa.getXMLKnoten("X").Count)
        Assert.Equal("B2B", sepa.getXMLKnoten("LclInstrm")(0).InnerText)
    End Sub

    ' --- XML reader

    <Fact>
    Public Sub XMLReader_KnotenUeberVater()
        Dim xml As New ClassXMLReader("<a><b>1</b><c><b x=""y"">2</b></c></a>")
        ' The second argument names the parent element: under c the value is 2, under a it is 1.
        Assert.Equal("2", xml.getNodeValue("b", "c"))
        Assert.Equal("1", xml.getNodeValue("b", "a"))
        ' two b elements and no parent given: no match
        Assert.Null(xml.getNode("b", ""))
        ' Matching on an attribute value finds the nested b regardless of its parent.
        Assert.Equal("2", xml.getNodeByAttribute("b", "x", "y").InnerText)
    End Sub

    ' --- HTML writer

    <Fact>
    Public Sub Html_SchreibtTabelle()
        Dim datei As String = IO.Path.Combine(IO.Path.GetTempPath(), "dalteVioTest.html")
        Dim html As New ClassHtml
        ' create opens the file and writes the head with the title.
        Assert.True(html.create("Liste", datei))
        ' The argument becomes the table width in percent.
        html.startTabelle(50)
        html.startZeile()
        ' insertCode writes its text unchanged between the row tags.
        html.insertCode("x")
        html.endZeile()
        html.endTabelle()
        html.close()
        Dim text As String = IO.File.ReadAllText(datei)
        ' The file is deleted before the asserts run, so a failing assertion leaves no temp file
        ' behind.
        IO.File.Delete(datei)
        Assert.StartsWith("<html><head><title>Liste</title>", text)
        Assert.Contains("<body bgcolor=""#FFFFFF""><table class=""standardKlasse"" width=""50%""><tr>x</tr>" & vbCrLf & "</table>", text)
        Assert.EndsWith("</body>" & vbCrLf & "</html>" & vbCrLf, text)
    End Sub

    ' --- String/value parsing

    <Fact>
    Public Sub Werte_AusTextLesen()
        Dim text As String = """a""""b"" 12 -3.5 #01/31/2020# true wort)"
        Dim pos As Integer = 1
        Dim unbekannt As Boolean
        ' pos is 1-based like Mid and passed by reference; each call returns one value and moves
        ' pos past it, and a doubled quote inside a quoted string gives one quote.
        Assert.Equal("a""b", ModulSonstiges2.getNextObj(text, pos))
        Assert.Equal(12, ModulSonstiges2.getNextObj(text, pos))
        Assert.Equal(-3.5, ModulSonstiges2.getNextObj(text, pos))
        ' A value between # signs is read as a date.
        Assert.Equal(#1/31/2020#, ModulSonstiges2.getNextObj(text, pos))
        Assert.Equal(True, ModulSonstiges2.getNextObj(text, pos))
        Assert.False(unbekannt)
        ' A bare word is returned as text and sets unbekannt through the ByRef argument.
        Assert.Equal("wort", ModulSonstiges2.getNextObj(text, pos, unbekannt))
        Assert.True(unbekannt)
        ' pos stops at the closing parenthesis, which is not consumed.
        Assert.Equal(")", Mid(text, pos, 1))
        ' written back in the same form
        Assert.Equal("""a""""b""", ModulSonstiges2.objToString("a""b"))
        Assert.Equal("-3.5", ModulSonstiges2.objToString(-3.5))
        Assert.Equal("null", ModulSonstiges2.objToString(Nothing))
        ' whole doubles and times after midnight survive the round trip
        pos = 1
        ' A whole double such as 2.0 must read back as Double, not as an integer type.
        Assert.IsType(Of Double)(ModulSonstiges2.getNextObj(ModulSonstiges2.objToString(2.0), pos))
        pos = 1
        ' Half past midnight must keep its time part through writing and reading.
        Assert.Equal(#1/31/2020 12:30:00 AM#, ModulSonstiges2.getNextObj(ModulSonstiges2.objToString(#1/31/2020 12:30:00 AM#), pos))
    End Sub

    <Fact>
    Public Sub Werte_Hilfsfunktionen()
        ' 1536 bytes are 1.5 KB, shown rounded as 2 KB.
        Assert.Equal("2 KB", ModulSonstiges2.getWertAlsString(1536))
        Assert.Equal("49301234", ModulSonstiges2.getZahlen("+49 (30) 12-34"))
        ' At 1440 twips per inch 2.5 cm are about 1417.3 twips, yet 1418 is expected, so the
        ' result is not simply that exact value rounded to the nearest integer.
        Assert.Equal(1418, ModulSonstiges2.cmToTwips(2.5))
        ' Counting ignores case, so both a and A count.
        Assert.Equal(2, ModulSonstiges2.countZeichen("aAb", "a"))
    End Sub

    ' --- Commission helpers

    <Fact>
    Public Sub Provision_Hilfsfunktionen()
        ' The due string is day/month: 15/3 gives day 15 and month 3.
        Assert.Equal(15, ModulProvision.getFälligTag("15/3"))
        Assert.Equal(3, ModulProvision.getFälligMonat("15/3"))
        ' A string with three parts gives month 0, and an empty day part gives day 0.
        Assert.Equal(0, ModulProvision.getFälligMonat("1/2/3"))
        Assert.Equal(0, ModulProvision.getFälligTag("/3"))
        ' Quarterly payment means 3 months between payments; a one-off payment has 0.
        Assert.Equal(3, ModulProvision.getZWMonate(ModulProvision.typZahlungsweise.vierteljährlich))
        Assert.Equal(0, ModulProvision.getZWMonate(ModulProvision.typZahlungsweise.Einmalbetrag))
        ' Only calendar months count: (2020 − 2019) × 12 + 2 − 11 = 3, though the dates lie barely
        ' two months apart.
        Assert.Equal(3, ModulProvision.getDateMonthDiff(#11/30/2019#, #2/1/2020#))
        ' The Boolean picks the wording: True names the agency formula, False the intermediary
        ' formula.
        Assert.Equal("Keine passende Agentur-Formel gefunden", ModulProvision.getFormelError(ModulProvision.typFormelSuche.KeinePassendeFormel, True))
        Assert.Equal("Keine Vermittler-Formel hinterlegt", ModulProvision.getFormelError(ModulProvision.typFormelSuche.KeineFormelnHinterlegt, False))
    End Sub

    <Fact>
    Public Sub Provision_SollBetragToleranz()
        ' GetUninitializedObject skips every constructor, so only the two fields set below carry
        ' values.
        Dim abrechnung As ClassProvisionsabrechnung = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(ClassProvisionsabrechnung)), ClassProvisionsabrechnung)
        abrechnung.actAbweichungsTyp = ModulProvision.abweichungsTyp.prozent
        abrechnung.actAbweichung = 2
        Dim soll As Double = 101.5
        ' 2 percent of 100 allows 98 to 102; 101.5 lies inside, so soll is set to 100 and True is
        ' returned.
        Assert.True(ModulBuchungen.checkSollBetrag(abrechnung, 100, soll))
        Assert.Equal(100.0, soll)
        soll = 103
        ' 103 lies outside the 2 percent band and stays as it is.
        ModulBuchungen.checkSollBetrag(abrechnung, 100, soll)
        Assert.Equal(103.0, soll)
        soll = 5
        ' 2 percent of 0 leaves no tolerance, and 5 stays.
        ModulBuchungen.checkSollBetrag(abrechnung, 0, soll)
        Assert.Equal(5.0, soll)
        abrechnung.actAbweichungsTyp = ModulProvision.abweichungsTyp.betrag
        abrechnung.actAbweichung = 0.5
        soll = 100.3
        ' With a fixed tolerance of 0.5, 100.3 is within reach and becomes 100.
        ModulBuchungen.checkSollBetrag(abrechnung, 100, soll)
        Assert.Equal(100.0, soll)
    End Sub

    ' --- Query text

    <Fact>
    Public Sub Abfrage_AlsParameterText()
        ' The query ID -62 and the group become entries of the parameter text, and type Selektion
        ' is written as typ=1.
        Dim abfrage As New ClassAbfrage("-62", "Gruppe", "Name", "Info", ClassAbfrage.abfrageTyp.Selektion)
        abfrage.actKennwort = "k"
        Dim para As ClassParameter = Nothing
        ' para starts as Nothing and is filled through the ByRef argument.
        Assert.True(ModulSelektion.saveAbfragePara(abfrage, para))
        Dim text As String = para.getParaString
        Assert.StartsWith("[General]", text)
        Assert.Contains("kennung=" & ClassAbfrage.abfrageKennung, text)
        Assert.Contains("typ=1", text)
        Assert.Contains("sortierung=Name", text)
        Assert.Contains("gruppe=Gruppe", text)
        Assert.Contains("IDObjekt=-62", text)
        Assert.Contains("kennwort=k", text)
        ' Without any setting in the test, DeleteAuswahl comes out as alle.
        Assert.Contains("DeleteAuswahl=" & CInt(ModulObjTypConst.deleteAuswahl.alle), text)
    End Sub

    ' --- Server web interface

    ''' <summary>
    ''' Stand-in for the server: existDatei answers False, uploadFileEx reads the stream and keeps the upload.
    ''' </summary>
    Private Class ServerInterfaceAttrappe
        Inherits System.Runtime.Remoting.Proxies.RealProxy
        Public actUpload As RemoteCopyFile
        Public Sub New()
            ' Passing the interface type lets GetTransparentProxy be cast to
            ' IServerInterfaceWebEx, and every call on that proxy reaches Invoke.
            MyBase.New(GetType(IServerInterfaceWebEx))
        End Sub
        Public Overrides Function Invoke(msg As System.Runtime.Remoting.Messaging.IMessage) As System.Runtime.Remoting.Messaging.IMessage
            Dim aufruf = DirectCast(msg, System.Runtime.Remoting.Messaging.IMethodCallMessage)
            Dim ergebnis As Object = Nothing
            ' Calls other than these two get Nothing as their result.
            If aufruf.MethodName = "existDatei" Then ergebnis = False
            If aufruf.MethodName = "uploadFileEx" Then
                actUpload = DirectCast(aufruf.Args(0), RemoteCopyFile)
                ' The stream is read to its end, as a real transfer would read it, so the progress
                ' count in the second part reaches the full length.
                actUpload.actFileByteStream.CopyTo(IO.Stream.Null)
            End If
            ' The reply carries the result, no out arguments and the original call context back to
            ' the caller.
            Return New System.Runtime.Remoting.Messaging.ReturnMessage(ergebnis, Nothing, 0, aufruf.LogicalCallContext, aufruf)
        End Function
    End Class

    <Fact>
    Public Sub UploadFileSync_LaedtEinmalMitSitzungHoch()
        Dim lokal As String = IO.Path.GetTempFileName()
        Try
            IO.File.WriteAllBytes(lokal, New Byte() {1, 2, 3})
            Dim server As New ServerInterfaceAttrappe
            ' A three-byte file is uploaded with session S1, and the proxy keeps the
            ' RemoteCopyFile so both fields can be checked.
            Assert.True(ModulUpDownload.uploadFileSync(DirectCast(server.GetTransparentProxy(), IServerInterfaceWebEx), "S1", lokal, "D:\Daten\a.txt"))
            Assert.Equal("S1", server.actUpload.actIDSitzung)
            Assert.Equal("D:\Daten\a.txt", server.actUpload.actNachDatei)

            ' Over 2 GB with a progress display (a sparse file)
            Using datei As New IO.FileStream(lokal, IO.FileMode.Create)
                ' 2,147,483,648 bytes is one more than the largest Integer, so a byte count kept
                ' in an Integer would overflow.
                datei.SetLength(Integer.MaxValue + 1L)
            End Using
            Dim fortschritt As New FortschrittAttrappe
            ' The class variant takes a progress object, and the upload must still succeed at this
            ' size.
            Assert.True(New ClassUploadSync().uploadFileSync(DirectCast(server.GetTransparentProxy(), IServerInterfaceWebEx), "S1", lokal, "D:\Daten\b.txt", fortschritt))
            ' The progress count equals the full length as a Double.
            Assert.Equal(Integer.MaxValue + 1.0, fortschritt.actAnzahl)
        Finally
            IO.File.Delete(lokal)
        End Try
    End Sub

    ''' <summary>
    ''' Empty overrides keep the progress object silent; actAnzahl is inherited unchanged from
    ''' ClassFortschritt.
    ''' </summary>
    Private Class FortschrittAttrappe
        Inherits ClassFortschritt
        Public Overrides Property actOffset As Double
        Public Overrides Sub updateBasis(nr As Double, info As String, ByRef abbruch As Boolean)
        End Sub
        Public Overrides Sub updateCount()
        End Sub
        Public Overrides Sub ende()
        End Sub
        Public Overrides Sub reset()
        End Sub
    End Class

    ' --- Day password

    <Fact>
    Public Sub Tageskennwort_JeTagEines()
        ' The password depends only on the date: ten characters, the same for the same day and
        ' different for the next.
        Dim heute As String = ModulPasswords.getTagesKennwort(#6/1/2021#)
        Assert.Equal(10, heute.Length)
        Assert.Equal(heute, ModulPasswords.getTagesKennwort(#6/1/2021#))
        Assert.NotEqual(heute, ModulPasswords.getTagesKennwort(#6/2/2021#))
    End Sub

End Class
