Option Compare Text

Imports System.ServiceModel
Imports System.Windows

Imports elteTra

''' <summary>
''' The service runs calls off any UI synchronization context and lets several calls run at once on
''' the same instance. Every helper these methods reach, such as the session list in
''' actServiceGlobal, can therefore be entered by several threads together.
''' </summary>
<ServiceBehavior(UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)> _
Public Class ClassServerInterfaceWebEx
    Inherits ClassServerInterfaceWeb
    Implements IServerInterfaceWebEx


    ''' <summary>
    ''' Returns 0 on failure, 1 for a known contact that needs no new mail, and 2 after a new mail
    ''' was sent. Both non-zero results save the contact row in DemoUsers. For example, a returning
    ''' contact who is not in the online demo gets 1 without any mail. An online-demo contact whose
    ''' folder is missing gets a new unlock code and 2.
    ''' </summary>
    Function registerDemoUser(kontaktRecord As ClassDbRecord) As Integer Implements IServerInterfaceWebEx.registerDemoUser
        ' The demo database is opened once here and is closed in Finally on every path, including
        ' the early returns through the OK label.
        Dim db As ClassDatenbank = Nothing

        Dim freischaltCode, freischaltCodeTextHTML, freischaltCodeTextPlain As String
        Dim htmlText As String = ""
        Dim plainText As String = ""
        Dim demoKennwort As String
        ' Stays 0 unless a branch below sets it. An Exit Try therefore ends at the final Return 0.
        Dim result As Integer = 0
        Dim bodyText As String
        Dim istOnlineDemo As Boolean
        Dim downloadID As String
        Dim briefanrede As String
        Dim datenOrdner As String
        Dim IDApplikation As String
        Dim mailAdr As String = ""
        Dim ccAdr As String = ""

        Try
            ' If the demo database cannot be opened, the method leaves the Try block and returns 0
            ' without touching the record.
            db = getSpezialDb(typSpezialDb.demoDb)
            If db Is Nothing Then Exit Try

            ' The download time is stamped before any branch. That way both the early-out path and
            ' the full path save it, and getKontaktdatenString can print it in the second mail.
            kontaktRecord.setValue("downloadAm", Now, True)
            datenOrdner = nzStr(kontaktRecord.getValue("Datenordner", True))
            ' CBool of Nothing gives False, so a record without an OnlineDemo value is treated as
            ' a download demo.
            istOnlineDemo = CBool(kontaktRecord.getValue("OnlineDemo", True))
            IDApplikation = nzStr(kontaktRecord.getValue("IDApplication", True))

            ' For a record that already exists, no mail is sent when it is not an online demo or
            ' when its data folder is already there. The jump to OK still saves the refreshed
            ' downloadAm.
            If Not kontaktRecord.actIstNeu Then
                If Not istOnlineDemo OrElse ModulVerzeichnis.existOrdner(datenOrdner) Then
                    result = 1
                    GoTo OK
                End If
            End If

            ' Despite its name, this variable holds the contact's e-mail address. It is used as an
            ' address argument to both sendMail calls below.
            demoKennwort = nzStr(kontaktRecord.getValue("EMail", True))

            If istOnlineDemo Then
                ' The unlock code is the hash code of newGUID's value, written as lowercase hex
                ' without leading zeros. A hash of 255 gives "ff" and a hash of -1 gives
                ' "ffffffff", so codes are 1 to 8 characters long.
                freischaltCode = newGUID.GetHashCode.ToString("x")
                ' Stored on the contact record so that initDemoUserOrdner can later compare the
                ' code the user types against this value.
                kontaktRecord.setValue("freischaltCode", freischaltCode, True)

                ' This text goes into the fifth sendMail argument. The letter's greeting line is
                ' built separately in bodyText.
                briefanrede = "Freischaltcode brimeVex Demo"

                freischaltCodeTextHTML = "Nachfolgend erhalten Sie den gewünschten Code zur Freischaltung der Demo-Version von <strong>brimeVex</strong>. " &
                                         "Kopieren Sie den Freischaltcode und fügen ihn im entsprechenden Eingabefenster ein. " &
                                         "Nach einer erfolgreichen Verifizierung des Codes erhalten Sie Zugriff auf Ihren Demo-Bestand." &
                                         "<br /><br /><p style=""font-size: 20px;font-weight: bold;"">Freischaltcode: " & freischaltCode & "</p><br /><br />"

                freischaltCodeTextPlain = "Nachfolgend erhalten Sie den gewünschten Code zur Freischaltung der Demo-Version von brimeVex. " &
                                          "Kopieren Sie den Freischaltcode und fügen ihn im entsprechenden Eingabefenster ein. " &
                                          "Nach einer erfolgreichen Verifizierung des Codes erhalten Sie Zugriff auf Ihren Demo-Bestand." & vbCrLf & vbCrLf &
                                          "Freischaltcode: " & freischaltCode & vbCrLf & vbCrLf

            Else
                ' A download demo has no unlock code, so both code paragraphs are empty and the
                ' mail body skips that section.
                briefanrede = "brimeVex Demo"
                freischaltCodeTextHTML = ""
                freischaltCodeTextPlain = ""
            End If

            Dim anrede As String = nzStr(kontaktRecord.getValue("Anrede", True))
            Dim Name As String = nzStr(kontaktRecord.getValue("Name", True))

            ' Under Option Compare Text the match ignores case, so "herr" also selects the male
            ' greeting. Any other value, including an empty one, gives the neutral plural
            ' greeting.
            Select Case anrede
                Case "Herr" : bodyText = "Sehr geehrter Herr " + Name + ","
                Case "Frau" : bodyText = "Sehr geehrte Frau " + Name + ","
                Case Else : bodyText = "Sehr geehrte Damen und Herren,"
            End Select

            ' Fills mailAdr, ccAdr, htmlText and plainText by reference. If that helper fails
            ' internally, it reports the error itself and the four values stay at the empty
            ' strings they were declared with.
            Call getMailTextAdresse(IDApplikation, bodyText, freischaltCodeTextHTML, freischaltCodeTextPlain, mailAdr, ccAdr, htmlText, plainText)
            ' A failed first mail ends the method before the record is saved. The new unlock code
            ' is then not persisted and the result is 0.
            If Not sendMail(mailAdr, demoKennwort, "", "", briefanrede, htmlText, plainText, "smtp.1und1.de", "info@vertrieb.example", "<SMTP_PASSWORD>", Nothing, Nothing) Then Exit Try

            ' The contact data goes out as the plain-text body of a second mail. That mail passes
            ' the contact address and the fixed address in swapped positions and adds ccAdr.
            downloadID = getKontaktdatenString(kontaktRecord)
            ' The result of this second send is not checked. A failure here still leads to result
            ' 2 and a saved record.
            sendMail(demoKennwort, mailAdr, ccAdr, "", "brimeVex Demo-Download", "", downloadID, "smtp.1und1.de", "info@vertrieb.example", "<SMTP_PASSWORD>", Nothing, Nothing)

            result = 2

' Shared save point for result 1 and result 2. The record is written keyed on its text ID column.
OK:
            ' If the save fails, the method returns 0, even though the mails may already have gone
            ' out.
            If Not db.update("DemoUsers", "ID", kontaktRecord, dbFeldTyp.typText, False) Then Exit Try

            Return result

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            If db IsNot Nothing Then db.close()
        End Try

        ' Reached after any Exit Try or a caught exception; Finally has already closed the
        ' database by then.
        Return 0
    End Function

    ''' <summary>
    ''' Builds the HTML and plain-text bodies from a fixed letter and sets the recipient addresses
    ''' by reference. The caller's greeting arrives as briefanrede and the optional unlock-code
    ''' paragraph as the two freischaltCode texts. Exceptions are reported and swallowed, which
    ''' leaves the ByRef outputs as the caller passed them.
    ''' </summary>
    Private Sub getMailTextAdresse(IDApplikation As String, briefanrede As String, freischaltCodeTextHTML As String, freischaltCodeTextPlain As String, ByRef mailAdresse As String, ByRef ccMailAdresse As String, ByRef htmlText As String, ByRef plainText As String)
        Try
            ' The closing phrase is shared by both bodies and placed directly before the signature
            ' block.
            Dim unterschriftGruß As String = "Freundliche Grüße aus der Eifel"
            ' The HTML signature spells some umlauts as HTML entities and embeds images by
            ' absolute URL. It has to be kept in step with unterschriftPlain by hand.
            Dim unterschrift As String = "Max Mustermann<br /><b>Vertrieb</b><br /><br />" &
                                         "<b>Telefon Deutschland: +49 0000 000 00-20</b><br />" &
                                         "<b>Telefon &Oumlsterreich: +43 0 000 0000-20</b><br />" &
                                         "-----------------------------------------------------------------------------<br /><br />" & vbCrLf &
                               "                           <img src=""http://www.vertrieb.example/images/mail_signatur/firmen_logo_klein.gif"" alt=""Logo Muster AG"" /><br /><br />" &
                               "<b>Muster AG</b><br />" &
                               "Musterstraße 1<br />" &
                               "12345 Musterstadt<br />" &
                               "Telefon: +49 0000 000 00-0<br />" &
                               "Telefax: +49 0000 000 00-90<br />" &
                               "E-Mail: info@vertrieb.example | http://www.vertrieb.example<br /><br />" &
                               "Gesch&auml;ftsf&uumlhrer: Dipl.-Informatiker Erika Musterfrau<br/>" &
                               "Amtsgericht Musterstadt HRB 0000<br />" &
                               "-----------------------------------------------------------------------------<br /><br />" &
                               "<img src=""http://www.vertrieb.example/images/mail_signatur/logo_dorbenex_2006_rgb_klein.gif"" alt=""Logo Muster AG"" /><br /><br />" &
                               "<b>Support/Hotline:</b><br />" &
                               "Tel. Deutschland: +49 0000 000 00-30<br />" &
                               "Fax Deutschland: +49 0000 000 00-90<br />" &
                               "Tel. Österreich: +43 0 000 0000-30<br />" &
                               "Fax Österreich: +43 0 000 0000-90<br />" &
                               "E-Mail: support@vertrieb.example"

            ' The plain-text counterpart of the signature, with one line per CRLF and no markup.
            Dim unterschriftPlain As String = "Max Mustermann" & vbCrLf &
                                                 "Vertrieb" & vbCrLf &
                                                 "Telefon Deutschland: +49 0000 000 00-20" & vbCrLf &
                                                 "Telefon Österreich: +43 0 000 0000-20" & vbCrLf &
                                                 "-----------------------------------------------------------------------------" & vbCrLf &
                          "Muster AG" & vbCrLf &
                          "Musterstraße 1" & vbCrLf &
                          "12345 Musterstadt" & vbCrLf &
                          "Telefon: +49 0000 000 00-0" & vbCrLf &
                          "Telefax: +49 0000 000 00-90" & vbCrLf &
                          "E-Mail: info@vertrieb.example | http://www.vertrieb.example" & vbCrLf &
                          "Geschäftsführer: Dipl.-Informatiker Erika Musterfrau" & vbCrLf &
                          "Amtsgericht Musterstadt HRB 0000" & vbCrLf &
                          "-----------------------------------------------------------------------------" & vbCrLf &
                              "Support/Hotline:" & vbCrLf &
                              "Tel. Deutschland: +49 0000 000 00-30" & vbCrLf &
                              "Fax Deutschland: +49 0000 000 00-90" & vbCrLf &
                              "Tel. Österreich: +43 0 000 0000-20" & vbCrLf &
                              "Fax Österreich: +43 0 000 0000-90" & vbCrLf &
                              "E-Mail: support@vertrieb.example"

            ' The recipient is a fixed address regardless of the arguments, and the copy address
            ' is always empty.
            mailAdresse = "max.mustermann@vertrieb.example"
            ccMailAdresse = ""

            ' HTML body order: heading, demo label, greeting, product text, the optional
            ' unlock-code paragraph, the closing question, then the greeting phrase and the
            ' signature. With an empty freischaltCodeTextHTML the closing question directly
            ' follows the licence paragraph.
            htmlText = "<html>" &
                            "<body style=""font-family:Verdana, Verdana, Geneva, sans-serif; font-size:11px; color:#000;"">" &
                               "<span style=""color:#6799E3; font-weight:bold; line-height:25px; font-size:15px;"">" &
                                   "Faszination brimeVex - Die effizientere Verwaltung" &
                               "</span><br /><br />" &
                               "<span style=""color:#df6e1f; font-weight:bold; font-size:15px;"">" &
                               "Demo-Version" & "</span><br /><br /><br />" &
                               briefanrede & "<br /><br />" &
                               "schön, dass Sie auf die Kompetenz der Firma Muster AG im Bereich der Verwaltungssoftware für Versicherungsvermittler " &
                               "setzen. Die Demo-Version bietet Ihnen die Möglichkeit, unsere Software <strong>brimeVex</strong> n&auml;her kennen zu lernen und " &
                               "sich von der beispiellosen und benutzerfreundlichen Bedienung überzeugen zu lassen." &
                               "<br /><br />" &
                               "<strong>So viel vorab: Sie haben eine sehr gute Wahl getroffen.</strong>" &
                               "<br /><br />" &
                               "Wir sind seit 1985, einer der führenden Hersteller, auf dem Gebiet der Verwaltungssoftware für Versicherungsvermittler. Über 1500 Kunden mit über 3900 Installationen vertrauen uns bereits. Wir würden uns freuen auch Sie bald zu unseren zufriedenen Kunden z&auml;hlen zu dürfen!" &
                               "<br /><br/>" &
                               "Bei dieser Version handelt es sich um eine Vollversion mit Datensatz-Beschr&auml;nkung (max. 50 Datens&auml;tze) und zum Teil deaktivierten Funktionen. " &
                               "Die Demo ist nicht Laufzeit beschr&auml;nkt. " &
                               "Noch nicht lizenzierte Anwender (Interessenten) erhalten nach dem Kauf die entsprechende Lizenzdatei und können diese Version durch eine Lizenzierung zu einer " &
                               "unbeschr&auml;nkten Version freischalten. <b>Alle eingetragenen Daten können nach der Lizenzierung übernommen werden.</b>" &
                               "<br /><br />" &
                               freischaltCodeTextHTML &
                               "Sollten Sie noch Fragen haben, stehe ich Ihnen gerne zur Verfügung." & "<br /><br /><br />" &
                               unterschriftGruß & "<br /><br />" &
                               unterschrift &
                           "</body>" &
                         "</html>"

            ' Plain-text body in the same order as the HTML one. Paragraphs are separated by a
            ' blank line (two CRLFs), and freischaltCodeTextPlain already ends in its own blank
            ' line.
            plainText = "Faszination brimeVex - Die effizientere Verwaltung" & vbCrLf & vbCrLf &
                       "Demo-Version" & vbCrLf & vbCrLf &
                       briefanrede & vbCrLf & vbCrLf &
                       "schön, dass Sie auf die Kompetenz der Firma Muster AG im Bereich der Verwaltungssoftware für Versicherungsvermittler " &
                       "setzen. Die Demo-Version bietet Ihnen die Möglichkeit, unsere Software brimeVex n" & "ä" &
                       "her kennen zu lernen und sich von der beispiellosen und benutzerfreundlichen Bedienung überzeugen zu lassen." &
                       vbCrLf & vbCrLf &
                       "So viel vorab: Sie haben eine sehr gute Wahl getroffen." & vbCrLf &
                       "Wir sind seit 1985, einer der führenden Hersteller, auf dem Gebiet der Verwaltungssoftware für Versicherungsvermittler. " &
                       "Über 1500 Kunden mit über 3900 Installationen vertrauen uns bereits. Wir würden uns freuen auch Sie bald zu unseren zufriedenen Kunden z" & "ä" & "hlen zu dürfen!" &
                       vbCrLf & vbCrLf &
                       "Bei dieser Version handelt es sich um eine Vollversion mit Datensatz-Beschr" & "ä" & "nkung (max. 50 Datens" & "ä" & "tze) " &
                       "und zum Teil deaktivierten Funktionen. " &
                       "Die Demo ist nicht Laufzeit beschr" & "ä" & "nkt. " &
                       "Noch nicht lizenzierte Anwender (Interessenten) erhalten nach dem Kauf die entsprechende Lizenzdatei und k" & "ö" & "nnen diese " &
                       "Version durch eine Lizenzierung zu einer unbeschr" & "ä" & "nkten Version freischalten. Alle eingetragenen Daten können nach der Lizenzierung übernommen werden." &
                       vbCrLf & vbCrLf &
                       freischaltCodeTextPlain &
                       "Sollten Sie noch Fragen haben, stehe ich Ihnen gerne zur Verf" & "ü" & "gung." & vbCrLf & vbCrLf &
                       unterschriftGruß & vbCrLf & unterschriftPlain
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Makes sure kontaktRecord carries every column of the DemoUsers table. It reads the table's
    ''' column list from the database schema and adds any missing field with a Nothing value. Fields
    ''' that already exist keep their values.
    ''' </summary>
    Private Sub updateKontaktRecordFelder(db As ClassDatenbank, kontaktRecord As ClassDbRecord)
        Dim dbCol As ClassDbRecordList
        Dim fName As String
        Try
            ' The restriction array follows the ADO.NET COLUMNS schema order (catalog, schema,
            ' table, column). Only the table name is fixed, so all columns of DemoUsers are
            ' returned.
            dbCol = db.getSchemaTable("COLUMNS", {Nothing, Nothing, "DemoUsers", Nothing}, "", "")

            For Each dbRecord As ClassDbRecord In dbCol
                fName = nzStr(dbRecord.getValue("COLUMN_NAME", True))
                ' Fields are only added, never overwritten, so values already set on the record
                ' survive.
                If Not kontaktRecord.existFeld(fName) Then kontaktRecord.add(fName, Nothing)
            Next

            dbCol = Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Turns the contact record into a tab-separated "label: value" text with one line per field.
    ''' For example, the first line could read "Anrede:" followed by a tab, "Herr" and a line break.
    ''' Dates and yes/no fields are formatted through dataToString with their field type. The result
    ''' is built only at the end, so any failure returns "" rather than a partial text.
    ''' </summary>
    Public Function getKontaktdatenString(kontaktRecord As ClassDbRecord) As String
        Dim kontaktInfo As String = ""

        Try
            Dim anrede As String = "Anrede: " & vbTab &
                              dataToString(kontaktRecord.getValue("Anrede", False), dbFeldTyp.typText, True, False) & vbCrLf
            Dim vorname As String = "Vorname: " & vbTab &
                               dataToString(kontaktRecord.getValue("Vorname", False), dbFeldTyp.typText, True, False) & vbCrLf
            Dim name As String = "Name: " & vbTab &
                            dataToString(kontaktRecord.getValue("Name", False), dbFeldTyp.typText, True, False) & vbCrLf
            Dim ansprechpartner As String = "Ansprechpartner: " & vbTab &
                                       dataToString(kontaktRecord.getValue("Ansprechpartner", False), dbFeldTyp.typText, True, False) & vbCrLf
            Dim strasse As String = "Straße: " & vbTab &
                               dataToString(kontaktRecord.getValue("Straße", False), dbFeldTyp.typText, True, False) & vbCrLf
            Dim plz As String = "PLZ: " & vbTab &
                           dataToString(kontaktRecord.getValue("PLZ", False), dbFeldTyp.typText, True, False) & vbCrLf
            Dim ort As String = "Ort: " & vbTab &
                           dataToString(kontaktRecord.getValue("Ort", False), dbFeldTyp.typText, True, False) & vbCrLf
            Dim telefon As String = "Telefon: " & vbTab &
                               dataToString(kontaktRecord.getValue("Telefon", False), dbFeldTyp.typText, True, False) & vbCrLf
            Dim eMail As String = "E-Mail: " & vbTab &
                              dataToString(kontaktRecord.getValue("EMail", False), dbFeldTyp.typText, True, False) & vbCrLf
            ' downloadAm is printed with the date type. registerDemoUser stamps it just before
            ' calling this method, so the mail shows the current registration time.
            Dim downloadInfo As String = "download am: " & vbTab &
                           dataToString(kontaktRecord.getValue("downloadAm", False), dbFeldTyp.typDatum, True, False) & vbCrLf
            Dim aufmerksamDurch As String = "aufmerksam durch: " & vbTab &
                               dataToString(kontaktRecord.getValue("AufmerksamDurch", False), dbFeldTyp.typText, True, False) & vbCrLf
            Dim mvp As String = "MVP: " & vbTab &
                           dataToString(kontaktRecord.getValue("MVP", False), dbFeldTyp.typText, True, False) & vbCrLf
            Dim nachricht As String = "Nachricht: " & vbTab &
                                dataToString(kontaktRecord.getValue("Nachricht", False), dbFeldTyp.typText, True, False) & vbCrLf
            Dim newsLetters As String = "Newsletter: " & vbTab &
                                   dataToString(kontaktRecord.getValue("Newsletter", False), dbFeldTyp.typJaNein, True, False) & vbCrLf
            Dim istOnlineDemo As String = "Online-Demo: " & vbTab &
                                      dataToString(kontaktRecord.getValue("onlineDemo", False), dbFeldTyp.typJaNein, True, False) & vbCrLf
            ' The last line has no trailing CRLF, so the text ends without a line break.
            Dim is_freischaltCode As String = "Freischalt-Code: " & vbTab &
                                          dataToString(kontaktRecord.getValue("freischaltCode", False), dbFeldTyp.typJaNein, True, False)

            kontaktInfo = anrede & vorname & name & ansprechpartner & strasse & plz & ort & telefon & eMail & downloadInfo &
                          aufmerksamDurch & mvp & nachricht & newsLetters & istOnlineDemo & is_freischaltCode

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return kontaktInfo
    End Function

    ''' <summary>
    ''' Second step of an online-demo registration. It checks the code the user entered against the
    ''' one stored by registerDemoUser, and only on a match creates the demo data folder for the
    ''' application. Every failure returns False, including an exception, since the function then
    ''' ends without an explicit value.
    ''' </summary>
    Public Function initDemoUserOrdner(demoMailadresse As String, datenordner As String, IDApplikation As String, freischaltcode As String) As Boolean Implements IServerInterfaceWebEx.initDemoUserOrdner
        Dim db As ClassDatenbank = Nothing
        ' Receives the stored unlock code from dLookup; the variable name does not reflect that
        ' content.
        Dim demoKennwort As Object = Nothing

        Try
            db = getSpezialDb(typSpezialDb.demoDb)
            If db Is Nothing Then Return False

            ' DemoUsers rows are keyed by the e-mail address. Single quotes are doubled for the
            ' SQL literal, so an address containing O'Neil is searched as O''Neil.
            If Not dLookup(db, "DemoUsers", "freischaltcode", "ID='" & Replace(demoMailadresse, "'", "''") & "'", demoKennwort, "") Then Return False

            ' Under Option Compare Text the comparison ignores letter case, which matters for the
            ' lowercase hex codes.
            If nzStr(demoKennwort) <> freischaltcode Then
                aBMsgBox("Ungültiger Freischaltcode", "", "", "", False, MessageBoxImage.None, False)
                Return False
            End If

            ' The folder is only created after a successful code check, so a wrong code never
            ' creates a folder.
            If Not ModulApplikationExt.createNewDemoDatenordner(datenordner, IDApplikation) Then Return False

            Return True

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            If db IsNot Nothing Then db.close()
        End Try
    End Function

    ''' <summary>
    ''' Logs one update run in three linked tables. A product row is keyed by customer and serial
    ''' number, a machine row by product and machine name, and one Updates row is added per call
    ''' with time and IP address. Product and machine rows are created on first contact and then
    ''' reused. Returns False as soon as any load or save fails.
    ''' </summary>
    Public Function saveUpdateLog(kundennummer As String, seriennummer As String, IDApplikation As String, produktArt As Integer,
                                  programmRechner As String) As Boolean Implements IServerInterfaceWebEx.saveUpdateLog
        Dim db As ClassDatenbank = Nothing
        Dim idProdukt, idUpdateRechner As String
        Dim rProdukt As ClassDbRecord = Nothing
        Dim rUpdateRechner As ClassDbRecord = Nothing

        Try
            db = getSpezialDb(typSpezialDb.updateLogDb)
            If db Is Nothing Then Return False

            ' Loads only ID and ProduktArt of the matching product. When no row matches, rProdukt
            ' stays Nothing and is created below.
            If Not db.loadRecordSel(rProdukt, "Produkte",
                            "Kundennummer='" & Replace(kundennummer, "'", "''") & "' AND Seriennummer='" & Replace(seriennummer, "'", "''") & "'", "ID, ProduktArt", True, "") Then Return False

            ' First report for this customer and serial number: a new product row with a fresh
            ' GUID as its key.
            If rProdukt Is Nothing Then
                rProdukt = New ClassDbRecord(True)
                rProdukt.setValue("ID", newGUID, True)
                rProdukt.setValue("Kundennummer", kundennummer, True)
                rProdukt.setValue("Seriennummer", seriennummer, True)
            End If

            ' ProduktArt is set on every call, so an existing product always carries the type from
            ' the latest report.
            rProdukt.setValue("ProduktArt", produktArt, True)

            ' The product is saved before the machine lookup so that the machine row's IDProdukt
            ' points to a stored product.
            If Not db.update("Produkte", "ID", rProdukt, dbFeldTyp.typText, False) Then Return False
            idProdukt = nzStr(rProdukt.getValue("ID", True))

            ' The machine row is looked up by the product key and the machine name. The same
            ' machine name under another product gives a separate row.
            If Not db.loadRecordSel(rUpdateRechner, "UpdateRechner",
                                 "IDProdukt='" & idProdukt & "' AND ProgrammRechner='" & Replace(programmRechner, "'", "''") & "'", "ID", True, "") Then Return False

            ' Only a new machine row is written; an existing one is reused unchanged.
            If rUpdateRechner Is Nothing Then
                rUpdateRechner = New ClassDbRecord(True)

                rUpdateRechner.setValue("ID", newGUID, True)
                rUpdateRechner.setValue("IDProdukt", idProdukt, True)
                rUpdateRechner.setValue("ProgrammRechner", programmRechner, True)

                If Not db.update("UpdateRechner", "ID", rUpdateRechner, dbFeldTyp.typText, False) Then Return False
            End If

            idUpdateRechner = nzStr(rUpdateRechner.getValue("ID", True))

            ' Each call adds exactly one Updates row with its own GUID, linked to the machine row.
            Dim updateRecord As New ClassDbRecord(True)

            updateRecord.setValue("ID", newGUID, True)
            updateRecord.setValue("IDUpdateRechner", idUpdateRechner, True)
            updateRecord.setValue("IDApplikation", IDApplikation, True)
            ' The address comes from getIPAddress and the time from the server clock via Now.
            updateRecord.setValue("IPAdresse", getIPAddress, True)
            updateRecord.setValue("Zeitpunkt", Now, True)

            If Not db.update("Updates", "ID", updateRecord, dbFeldTyp.typText, False) Then Return False

            Return True
        Catch ex As Exception
            showError(ex, 0, "")

        Finally
            If db IsNot Nothing Then db.close()
        End Try
    End Function

#Region "Online-demo"

    ''' <summary>
    ''' Saves a record in the session user's data folder. It passes the two optional flags through
    ''' and fixes the last two arguments of saveRecordEx to False and True. Returns False when no
    ''' session is found.
    ''' </summary>
    Public Function saveRecord(IDSitzung As String, record As ClassDbRecord, IDObjekt As String,
                               Optional updateChangeBenutzer As Boolean = True, Optional updateLernfähigeListen As Boolean = False) As Boolean Implements IServerInterfaceWebEx.saveRecord
        Dim sitzung As ClassSitzung = Nothing
        ' Default result for a missing session or an exception, since both paths leave the Try
        ' block without assigning again.
        saveRecord = False

        Try
            ' Here, as in all members below, the first argument names the operation for beginProc.
            ' The two strings after the session ID carry file paths for the file operations and
            ' stay empty otherwise.
            sitzung = beginProc("saveRecord", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            saveRecord = sitzung.actDatenordnerBenutzer.saveRecordEx(record, IDObjekt, updateChangeBenutzer, updateLernfähigeListen, False, True)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            ' endProc runs on every path, so it also receives Nothing whenever beginProc failed or
            ' threw.
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Syncs one record into the session's data folder through syncRecordEx and returns what that
    ''' routine returns. It returns Nothing for a missing session or an error.
    ''' </summary>
    Public Function syncRecord(IDSitzung As String, vonRecord As ClassDbRecord, IDObjekt As String, löschungÜbertragen As Boolean, änderungsDatumBeibehalten As Boolean,
                               newIDAbgleich As String, returnChangedRecord As Boolean, abDatum As Date?, recordVollständig As Boolean) As ClassDbRecord Implements IServerInterfaceWebEx.syncRecord
        Dim sitzung As ClassSitzung = Nothing
        syncRecord = Nothing

        Try
            sitzung = beginProc("syncRecord", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            syncRecord = syncRecordEx(sitzung.actDatenordnerBenutzer, vonRecord, IDObjekt, löschungÜbertragen, änderungsDatumBeibehalten, newIDAbgleich, returnChangedRecord, abDatum, recordVollständig)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a document row through insertDokumentEx and returns its string result. It returns ""
    ''' when no session is found or an error occurs.
    ''' </summary>
    Public Function insertDokument(IDSitzung As String, dokuZeile As ClassDbRecord, orgEndung As String, zipKennwort As String) As String Implements IServerInterfaceWebEx.insertDokument
        Dim sitzung As ClassSitzung = Nothing
        insertDokument = ""

        Try
            sitzung = beginProc("insertDokument", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            insertDokument = insertDokumentEx(sitzung.actDatenordnerBenutzer, dokuZeile, orgEndung, zipKennwort)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function


    ''' <summary>
    ''' Prepares a file transfer to the client. The server path in the request is also passed to
    ''' beginProc, and the returned RemoteCopyFile comes from getRemoteFileInfo.
    ''' </summary>
    Public Function startDownload(downloadFileInfo As DownloadRequest) As RemoteCopyFile Implements IServerInterfaceWebEx.startDownload
        Dim sitzung As ClassSitzung = Nothing
        startDownload = Nothing

        Try
            sitzung = beginProc("startDownloadX", downloadFileInfo.actIDSitzung, downloadFileInfo.actVonServer, "", False)
            If sitzung Is Nothing Then Exit Try

            ' The Return inside Try still runs the Finally block, so the session is ended before
            ' the caller gets the file info.
            Return getRemoteFileInfo(downloadFileInfo.actVonServer, downloadFileInfo.actNachLokal)

        Catch ex As Exception
            showError(ex, 0, "")

        Finally
            endProc(sitzung)

        End Try
    End Function

    ''' <summary>
    ''' Stores an uploaded file through saveRemoteFileInfo. The target path from the request is
    ''' passed to beginProc before anything is written. This Sub has no result, so failures show
    ''' only through showError.
    ''' </summary>
    Public Sub uploadFileEx(copyFileInfo As RemoteCopyFile) Implements IServerInterfaceWebEx.uploadFileEx
        Dim sitzung As ClassSitzung = Nothing

        Try
            sitzung = beginProc("uploadFileX", copyFileInfo.actIDSitzung, copyFileInfo.actNachDatei, "", True)
            If sitzung Is Nothing Then Exit Try

            Call saveRemoteFileInfo(copyFileInfo, Nothing)

        Catch ex As Exception
            showError(ex, 0, "")

        Finally
            endProc(sitzung)

        End Try
    End Sub

    ''' <summary>
    ''' Like startDownload, but the requested name is taken relative to the program's install
    ''' folder. A path that resolves outside that folder is refused with a message and the method
    ''' returns Nothing.
    ''' </summary>
    Public Function startDownloadAusProgrammOrdner(downloadFileInfo As DownloadRequest) As RemoteCopyFile Implements IServerInterfaceWebEx.startDownloadAusProgrammOrdner
        Dim sitzung As ClassSitzung = Nothing
        startDownloadAusProgrammOrdner = Nothing

        Try
            sitzung = beginProc("startDownloadX", downloadFileInfo.actIDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            ' The client's name is appended to the install folder as given, so it may contain
            ' subfolders or ".." segments.
            Dim datei As String = InstallPfad(False) & "\" & downloadFileInfo.actVonServer
            ' Both sides are expanded with GetFullPath, which resolves ".." segments. For example,
            ' with install folder C:\Prg, the name ..\x.dll expands to C:\x.dll, which is not
            ' below C:\Prg and is rejected. The root is trimmed of its trailing backslash before
            ' the comparison.
            If Not istUnterordner(IO.Path.GetFullPath(datei), IO.Path.GetFullPath(InstallPfad(False) & "\").TrimEnd("\"c)) Then
                ' The placeholder {Info1} is filled with the name the client sent, not with the
                ' expanded path.
                aBMsgBox("Unzulässiger Pfad '{Info1}'", downloadFileInfo.actVonServer)
                Exit Try
            End If

            Return getRemoteFileInfo(datei, downloadFileInfo.actNachLokal)

        Catch ex As Exception
            showError(ex, 0, "")

        Finally
            endProc(sitzung)

        End Try
    End Function


    ''' <summary>
    ''' Creates a new database for the session's data folder through initNewDatabaseEx. It passes
    ''' the session's progress object along so that the long run can report progress.
    ''' </summary>
    Public Function initNewDatabase(IDSitzung As String, newDatenbankZusatz As String, unterOrdner As String,
                                    saveAnmeldung As Boolean, resetBackup As Boolean, zielOrdnerLöschen As Boolean, inklMasken As Boolean,
                                    Optional copyObjectsData As String = "") As Boolean Implements IServerInterfaceWebEx.initNewDatabase
        Dim sitzung As ClassSitzung = Nothing

        initNewDatabase = False

        Try
            sitzung = beginProc("initNewDatabase", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Dim doAnfrage As ClassDatenordnerBenutzerServer = sitzung.actDatenordnerBenutzer
            ' The object list arrives as one semicolon-separated string, so "A;B" becomes a
            ' collection with the two entries A and B.
            Dim copyObjects As Collection = listeToCollection(copyObjectsData, ";", False, dbFeldTyp.typText, True)
            Return initNewDatabaseEx(doAnfrage, newDatenbankZusatz, unterOrdner, saveAnmeldung, resetBackup, zielOrdnerLöschen, sitzung.newFortschritt, inklMasken, copyObjects)

        Catch ex As Exception
            showError(ex, 0, "")

        Finally
            endProc(sitzung)

        End Try
    End Function

    ''' <summary>
    ''' Sets the master data ID on the session user through setIDMasterbestandEx. It returns False
    ''' when no session is found.
    ''' </summary>
    Public Function setIDMasterbestand(IDSitzung As String, IDMasterBestand As String) As Boolean Implements IServerInterfaceWebEx.setIDMasterbestand
        Dim sitzung As ClassSitzung = Nothing
        setIDMasterbestand = False

        Try
            sitzung = beginProc("setIDMasterbestand", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return setIDMasterbestandEx(sitzung.actDatenordnerBenutzer, IDMasterBestand)

        Catch ex As Exception
            showError(ex, 0, "")

        Finally
            endProc(sitzung)

        End Try
    End Function


#End Region

#Region "DatenOrdenerBenutzer-Interface-Funktionen"
    ''' <summary>
    ''' Loads one record by object and instance ID through getRecordOhneRechtePrüfungEx for the
    ''' session user.
    ''' </summary>
    Public Function getRecordOhneRechtePrüfung(IDSitzung As String, IDObjekt As String, IDInstanz As String) As ClassDbRecord Implements IServerInterfaceWebEx.getRecordOhneRechtePrüfung
        Dim sitzung As ClassSitzung = Nothing
        getRecordOhneRechtePrüfung = Nothing

        Try
            sitzung = beginProc("getRecordOhneRechtePrüfung", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return getRecordOhneRechtePrüfungEx(sitzung.actDatenordnerBenutzer, IDObjekt, IDInstanz)

        Catch ex As Exception
            showError(ex, 0, "")

        Finally
            endProc(sitzung)

        End Try
    End Function

    ''' <summary>
    ''' Returns the next automatic value for a field from getNextAutoValueEx, or "" when no session
    ''' is found.
    ''' </summary>
    Public Function getNextAutoValue(IDSitzung As String, IDObjekt As String, IDAutoValue As String, gebundenAn As String, datentypDb As Integer) As String Implements IServerInterfaceWebEx.getNextAutoValue
        Dim sitzung As ClassSitzung = Nothing

        getNextAutoValue = ""

        Try
            sitzung = beginProc("getNextAutoValue", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return getNextAutoValueEx(sitzung.actDatenordnerBenutzer, IDObjekt, IDAutoValue, gebundenAn, datentypDb)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Loads short-info records for an object. The defaults (maxRecords 0, no list columns,
    ''' delAuswahl 1) are passed on to loadKurzinfosEx unchanged.
    ''' </summary>
    Public Function loadKurzinfos(IDSitzung As String, IDObjekt As String, selektion As String,
                                  Optional maxRecords As Integer = 0, Optional inclListenSpalten As Boolean = False,
                                  Optional delAuswahl As Integer = 1) As ClassDbRecordList Implements IServerInterfaceWebEx.loadKurzinfos
        Dim sitzung As ClassSitzung = Nothing
        loadKurzinfos = Nothing

        Try
            sitzung = beginProc("loadKurzinfos", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return loadKurzinfosEx(sitzung.actDatenordnerBenutzer, IDObjekt, selektion, maxRecords, inclListenSpalten, delAuswahl)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Loads short-info records grouped by gruppenFeld with the given filter and sort order. The
    ''' optional values are passed on unchanged.
    ''' </summary>
    Public Function loadRecordsKurzinfo(IDSitzung As String, IDObjekt As String, gruppenFeld As String, selektion As String, sortierung As String,
                                        Optional maxRecords As Integer = 0, Optional inclKlartext As Boolean = False,
                                        Optional delAuswahl As Integer = 1) As ClassDbRecordList Implements IServerInterfaceWebEx.loadRecordsKurzinfo
        Dim sitzung As ClassSitzung = Nothing
        loadRecordsKurzinfo = Nothing

        Try
            sitzung = beginProc("loadRecordsKurzinfo", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return loadRecordsKurzinfoEx(sitzung.actDatenordnerBenutzer, IDObjekt, gruppenFeld,
                                         selektion, sortierung, maxRecords, inclKlartext, delAuswahl)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Loads a single record by calling the session user's own loadRecordSel method rather than a
    ''' module-level worker.
    ''' </summary>
    Public Function loadRecordSel(IDSitzung As String, IDObjekt As String, felder As String, selektion As String,
                                  Optional sortierung As String = "", Optional inclKlartext As Boolean = False,
                                  Optional delAuswahl As Integer = 1, Optional checkExist As Boolean = False) As ClassDbRecord Implements IServerInterfaceWebEx.loadRecordSel
        Dim sitzung As ClassSitzung = Nothing
        loadRecordSel = Nothing

        Try
            sitzung = beginProc("loadRecordSel", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return sitzung.actDatenordnerBenutzer.loadRecordSel(IDObjekt, felder, selektion, sortierung, inclKlartext, delAuswahl, checkExist)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Returns the result of getAuswandererEx for the object from abDatum on, or Nothing when no
    ''' session is found.
    ''' </summary>
    Public Function getAuswanderer(IDSitzung As String, IDObjekt As String, abDatum As Object) As ClassDbRecordList Implements IServerInterfaceWebEx.getAuswanderer
        Dim sitzung As ClassSitzung = Nothing
        getAuswanderer = Nothing

        Try
            sitzung = beginProc("getAuswanderer", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return getAuswandererEx(sitzung.actDatenordnerBenutzer, IDObjekt, abDatum)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function


    ''' <summary>
    ''' Deletes all records matching the filter. It passes False as the fourth argument and makes
    ''' deleteRecordsEx2 both check and filter by the user's rights (checkAndFilter).
    ''' </summary>
    Public Function deleteRecordsX(IDSitzung As String, IDObjekt As String, selektion As String,
                                   Optional nichtInPapierkorb As Boolean = False,
                                   Optional maxDatensätze As Integer = 0) As Boolean Implements IServerInterfaceWebEx.deleteRecordsX
        Dim sitzung As ClassSitzung = Nothing
        deleteRecordsX = False

        Try
            sitzung = beginProc("deleteRecordsx", IDSitzung, "", "", True)
            If sitzung Is Nothing Then Exit Try

            Return sitzung.actDatenordnerBenutzer.deleteRecordsEx2(IDObjekt, selektion, nichtInPapierkorb, False, maxDatensätze, typCheckRecht.checkAndFilter)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Full-text search: suchWerte is split at semicolons into a list of search values. That list
    ''' is passed on with the session's progress object.
    ''' </summary>
    Public Function loadRecordsVolltextSuche(IDSitzung As String, suchWerte As String, IDObjekt As String, felder As String, selektion As String, sortierung As String,
                                             Optional maxRecords As Integer = 0, Optional inclKlartext As Boolean = False, Optional delAuswahl As Integer = 1) As ClassDbRecordList Implements IServerInterfaceWebEx.loadRecordsVolltextSuche
        Dim sitzung As ClassSitzung = Nothing
        loadRecordsVolltextSuche = Nothing

        Try
            sitzung = beginProc("loadRecordsVolltextSuche", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Dim doAnfrage As ClassDatenordnerBenutzerServer = sitzung.actDatenordnerBenutzer
            Dim suchListe As Collection = listeToCollection(suchWerte, ";", False, dbFeldTyp.typText, True)
            Return loadRecordsVolltextSucheEx(doAnfrage, suchListe, IDObjekt, felder, selektion, sortierung,
                                              maxRecords, inclKlartext, delAuswahl, sitzung.newFortschritt)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function


    ''' <summary>
    ''' Resolves which object an instance belongs to through the server-side data folder access of
    ''' the session user.
    ''' </summary>
    Public Function getRecordIDObjekt(IDSitzung As String, IDObjekt As String, IDInstanz As String) As String Implements IServerInterfaceWebEx.getRecordIDObjekt
        Dim sitzung As ClassSitzung = Nothing
        getRecordIDObjekt = ""

        Try
            sitzung = beginProc("getRecordIDObjekt", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return sitzung.actDatenordnerBenutzer.actDatenordnerZugriffServer.getRecordIDObjekt(IDObjekt, IDInstanz)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Returns the values of a selection list. When maxValues is above zero, only the first
    ''' maxValues entries are returned. With 0 or a negative value, the full list is returned.
    ''' </summary>
    Public Function getAuswahllisteWerte(IDSitzung As String, IDListe As String, Optional maxValues As Integer = 0) As ClassDbRecordList Implements IServerInterfaceWebEx.getAuswahllisteWerte
        Dim sitzung As ClassSitzung = Nothing
        getAuswahllisteWerte = Nothing

        Try
            Dim werte, gekürzteWerte As ClassDbRecordList
            Dim wert As ClassDbRecord

            sitzung = beginProc("getAuswahllisteWerte", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            werte = getAuswahllisteWerteEx(sitzung.actDatenordnerBenutzer, IDListe)

            ' If getAuswahllisteWerteEx returns Nothing here, the For Each throws and the catch
            ' makes the method return Nothing.
            If maxValues > 0 Then
                gekürzteWerte = New ClassDbRecordList
                For Each wert In werte
                    ' The counter is checked before each add. For example, with maxValues 2 and
                    ' five values, entries one and two are copied and the third pass exits.
                    If maxValues = 0 Then Exit For
                    maxValues -= 1
                    gekürzteWerte.Add(wert)
                Next
                werte = gekürzteWerte
            End If

            Return werte

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Returns the list definition record itself rather than its values, through
    ''' getAuswahllisteRecordEx.
    ''' </summary>
    Public Function getAuswahlliste(IDSitzung As String, IDListe As String) As ClassDbRecord Implements IServerInterfaceWebEx.getAuswahlliste
        Dim sitzung As ClassSitzung = Nothing
        getAuswahlliste = Nothing

        Try
            sitzung = beginProc("getAuswahlliste", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return getAuswahllisteRecordEx(sitzung.actDatenordnerBenutzer, IDListe)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Counts matching records through getCountEx. countFeld is passed as given, empty by default.
    ''' Returns 0 when no session is found.
    ''' </summary>
    Public Function getCount(IDSitzung As String, IDObjekt As String, selektion As String, Optional delAuswahl As Integer = 1, Optional countFeld As String = "") As Integer Implements IServerInterfaceWebEx.getCount
        Dim sitzung As ClassSitzung = Nothing
        getCount = 0

        Try
            sitzung = beginProc("getCount", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return sitzung.actDatenordnerBenutzer.getCountEx(IDObjekt, selektion, delAuswahl, countFeld)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Sums the field named by gebundenAn over the matching records through getSummeEx. Returns 0
    ''' when no session is found.
    ''' </summary>
    Public Function getSumme(IDSitzung As String, IDObjekt As String, gebundenAn As String, selektion As String, Optional delAuswahl As Integer = 1) As Double Implements IServerInterfaceWebEx.getSumme
        Dim sitzung As ClassSitzung = Nothing
        getSumme = 0

        Try
            sitzung = beginProc("getSumme", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return getSummeEx(sitzung.actDatenordnerBenutzer, IDObjekt, gebundenAn, selektion, delAuswahl)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Returns whether datenVorhandenEx finds matching records for the session user. Returns False
    ''' when no session is found.
    ''' </summary>
    Public Function datenVorhanden(IDSitzung As String, IDObjekt As String, selektion As String, Optional delAuswahl As Integer = 1) As Boolean Implements IServerInterfaceWebEx.datenVorhanden
        Dim sitzung As ClassSitzung = Nothing
        datenVorhanden = False

        Try
            sitzung = beginProc("datenVorhanden", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return datenVorhandenEx(sitzung.actDatenordnerBenutzer, IDObjekt, selektion, delAuswahl)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Reads from the program database, not from the session's data folder. The session is only
    ''' required to exist. Note that the call passes selektion before felder, unlike this method's
    ''' own parameter order.
    ''' </summary>
    Public Function loadSystemRecords(IDSitzung As String, tabelle As String, felder As String, selektion As String, sortierung As String, Optional maxRecords As Integer = 0) As ClassDbRecordList Implements IServerInterfaceWebEx.loadSystemRecords
        Dim sitzung As ClassSitzung = Nothing
        loadSystemRecords = Nothing

        Try
            sitzung = beginProc("loadSystemRecords", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return actProgrammDatenbank.actPrgDbInterface.loadRecords(tabelle, selektion, felder, sortierung, maxRecords)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' The operation name given to beginProc is "getObjektRecht", not this method's name.
    ''' </summary>
    Public Function getDefRechtAbwBenutzer(IDSitzung As String, IDObjekt As String, IDBenutzer As String) As ClassDbRecord Implements IServerInterfaceWebEx.getDefRechtAbwBenutzer
        Dim sitzung As ClassSitzung = Nothing
        getDefRechtAbwBenutzer = Nothing

        Try
            sitzung = beginProc("getObjektRecht", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return getDefRechtAbwBenutzerEx(sitzung.actDatenordnerBenutzer, IDObjekt, IDBenutzer)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Resolves the rights of a user or group on an object step by step: the object definition,
    ''' then the user for IDBenutzerGruppe, then that user's rights on the object. If any step
    ''' yields Nothing, the result is Nothing.
    ''' </summary>
    Public Function getEigenschaftenRechte(IDSitzung As String, IDBenutzerGruppe As String, IDObjekt As String) As ClassDbRecordList Implements IServerInterfaceWebEx.getEigenschaftenRechte
        Dim sitzung As ClassSitzung = Nothing
        getEigenschaftenRechte = Nothing

        Try
            sitzung = beginProc("getEigenschaftenRechte", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            With sitzung.actDatenordnerBenutzer
                Dim objektDef As ClassObjektDefinition = .actDatenordnerZugriff.getObjektDefinition(IDObjekt, True)
                If objektDef Is Nothing Then Exit Try

                Dim benutzer As ClassBenutzerServer = .actDatenordnerZugriffServer.getBenutzer(IDBenutzerGruppe)
                If benutzer Is Nothing Then Exit Try

                Dim recht As ClassRechte = benutzer.getRecht(objektDef)
                If recht Is Nothing Then Exit Try

                Return recht.getEigenschaftenListe

            End With

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

#End Region

#Region "DatenbankTransaktion-Interface-Funktionen"
    ''' <summary>
    ''' The operation name is "getModulRechtEx". The check uses the session user's database
    ''' interface and user object.
    ''' </summary>
    Public Function getModulRecht(IDSitzung As String, IDModul As Integer) As Boolean Implements IServerInterfaceWebEx.getModulRecht
        Dim sitzung As ClassSitzung = Nothing
        getModulRecht = False

        Try
            sitzung = beginProc("getModulRechtEx", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            With sitzung.actDatenordnerBenutzer
                Return doGetModulRecht(.actDbInterface, .actBenutzer, IDModul)
            End With

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Returns the properties of an object through getEigenschaftenEx, or Nothing when no session
    ''' is found.
    ''' </summary>
    Public Function getEigenschaften(IDSitzung As String, IDObjekt As String) As ClassDbRecordList Implements IServerInterfaceWebEx.getEigenschaften
        Dim sitzung As ClassSitzung = Nothing
        getEigenschaften = Nothing

        Try
            sitzung = beginProc("getEigenschaften", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return getEigenschaftenEx(sitzung.actDatenordnerBenutzer, IDObjekt)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Releases record locks through the database interface of the session user. The session's
    ''' progress object is passed along.
    ''' </summary>
    Public Function datensatzSperrungenAufheben(IDSitzung As String) As Boolean Implements IServerInterfaceWebEx.datensatzSperrungenAufheben
        Dim sitzung As ClassSitzung = Nothing

        Try
            datensatzSperrungenAufheben = False

            sitzung = beginProc("datensatzSperrungenAufheben", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return serverDatensatzSperrungenAufheben(sitzung.actDatenordnerBenutzer.actDbInterface, sitzung.newFortschritt)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Compacts the archive of the session's data folder. The three counters start at 0 and are
    ''' passed to serverArchivKomprimieren. The caller receives only the Boolean result.
    ''' </summary>
    Public Function archivKomprimieren(IDSitzung As String) As Boolean Implements IServerInterfaceWebEx.archivKomprimieren
        Dim sitzung As ClassSitzung = Nothing
        Dim altRecordAnzahl As Integer = 0
        Dim altRecordsGelöscht As Integer = 0
        Dim altDateienGelöscht As Integer = 0
        archivKomprimieren = False

        Try
            sitzung = beginProc("archivKomprimieren", IDSitzung, "", "", True)
            If sitzung Is Nothing Then Exit Try

            With sitzung.actDatenordnerBenutzer
                Return serverArchivKomprimieren(.actDbInterface, .actDatenordnerZugriff.getArchivOrdnerx,
                                                altRecordAnzahl, altRecordsGelöscht, altDateienGelöscht, sitzung.newFortschritt)
            End With

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Empties the recycle bin up to bisDatum. It uses the server-side data folder access for the
    ''' database interface, the application list and the archive folder.
    ''' </summary>
    Public Function papierkorbLoeschen(IDSitzung As String, bisDatum As Date) As Boolean Implements IServerInterfaceWebEx.papierkorbLoeschen
        Dim sitzung As ClassSitzung = Nothing
        papierkorbLoeschen = False

        Try
            sitzung = beginProc("papierkorbLoeschen", IDSitzung, "", "", True)
            If sitzung Is Nothing Then Exit Try

            With sitzung.actDatenordnerBenutzer.actDatenordnerZugriffServer
                Return serverPapierkorbLoeschen(.actDbInterface, .actApplDef.actApplListe, .getArchivOrdnerx, bisDatum, sitzung.newFortschritt)
            End With

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Reads a database option through doGetOption. standard is the fallback value passed along
    ''' with the key and data type. Returns Nothing when no session is found.
    ''' </summary>
    Public Function getDbOption(IDSitzung As String, key As String, datentyp As Integer, standard As Object) As Object Implements IServerInterfaceWebEx.getDbOption
        Dim sitzung As ClassSitzung = Nothing
        getDbOption = Nothing

        Try
            sitzung = beginProc("getGlobalDbOption", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return sitzung.actDatenordnerBenutzer.actDatenordnerZugriffServer.doGetOption(key, datentyp, standard)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Writes a database option through doSetOption for the session's data folder.
    ''' </summary>
    Public Function setDbOption(IDSitzung As String, key As String, datentyp As Integer, daten As Object) As Boolean Implements IServerInterfaceWebEx.setDbOption
        Dim sitzung As ClassSitzung = Nothing
        setDbOption = False

        Try
            sitzung = beginProc("setGlobalDbOption", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return sitzung.actDatenordnerBenutzer.actDatenordnerZugriffServer.doSetOption(key, datentyp, daten)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function
    ''' <summary>
    ''' Deletes the option stored under key through doDelOption. Returns False when no session is
    ''' found.
    ''' </summary>
    Public Function delDbOption(IDSitzung As String, key As String) As Boolean Implements IServerInterfaceWebEx.delDbOption
        Dim sitzung As ClassSitzung = Nothing
        delDbOption = False

        Try
            sitzung = beginProc("delGlobalDbOption", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return sitzung.actDatenordnerBenutzer.actDatenordnerZugriffServer.doDelOption(key)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Copies a record, optionally with its relations, and returns what copyRecordEx returns.
    ''' </summary>
    Public Function copyRecord(IDSitzung As String, IDObjekt As String, IDInstanz As String, inclRelationen As Boolean) As String Implements IServerInterfaceWebEx.copyRecord
        Dim sitzung As ClassSitzung = Nothing

        copyRecord = ""

        Try
            ' An empty instance ID ends the call before any session is opened. Finally then calls
            ' endProc with Nothing and the result stays "".
            If IDInstanz = "" Then Exit Try

            sitzung = beginProc("copyRecord", IDSitzung, "", "", True)
            If sitzung Is Nothing Then Exit Try

            copyRecord = copyRecordEx(sitzung.actDatenordnerBenutzer, IDObjekt, IDInstanz, inclRelationen)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' The user-management calls open the session with beginProcX and use actDatenordnerZugriff.
    ''' loginBenutzer shows that such a session may still have no actDatenordnerBenutzer before a
    ''' login.
    ''' </summary>
    Public Function benutzerVorhanden(IDSitzung As String) As Boolean Implements IServerInterfaceWebEx.benutzerVorhanden
        Dim sitzung As ClassSitzung = Nothing
        benutzerVorhanden = False

        Try
            sitzung = beginProcX(IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return istBenutzerVorhanden(sitzung.actDatenordnerZugriff.actDbInterface)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a user into the data folder's database and returns the string from
    ''' doBenutzerEinfügen. The application list of the folder is passed along.
    ''' </summary>
    Public Function benutzerEinfuegen(IDSitzung As String, benutzerName As String, kennwort As String, isAdmin As Boolean, kundennummer As String) As String Implements IServerInterfaceWebEx.benutzerEinfuegen
        Dim sitzung As ClassSitzung = Nothing
        benutzerEinfuegen = ""

        Try
            sitzung = beginProcX(IDSitzung, "", "", True)
            If sitzung Is Nothing Then Exit Try

            Return doBenutzerEinfügen(sitzung.actDatenordnerZugriff.actDbInterface, benutzerName, kennwort, isAdmin, kundennummer, sitzung.actDatenordnerZugriff.actApplDef.actApplListe)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Returns the user list from doGetBenutzerListe over the data folder's database interface, or
    ''' Nothing when no session is found.
    ''' </summary>
    Public Function getBenutzerListe(IDSitzung As String) As ClassDbRecordList Implements IServerInterfaceWebEx.getBenutzerListe
        Dim sitzung As ClassSitzung = Nothing
        getBenutzerListe = Nothing

        Try
            sitzung = beginProcX(IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return doGetBenutzerListe(sitzung.actDatenordnerZugriff.actDbInterface)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function


    Public Function getFreieDbFelder(IDSitzung As String, IDObjekt As String, inklNotUserDefineableFields As Boolean) As ClassDbRecordList Implements IServerInterfaceWebEx.getFreieDbFelder
        Dim sitzung As ClassSitzung = Nothing
        getFreieDbFelder = Nothing

        Try
            ' The empty list is set before the session is opened. A missing session or an
            ' exception therefore returns an empty list, not Nothing.
            getFreieDbFelder = New ClassDbRecordList
            sitzung = beginProc("getFreieDbFelder", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Return getFreieDbFelderEx(sitzung.actDatenordnerBenutzer, IDObjekt, inklNotUserDefineableFields)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

#End Region

#Region "Datei-Interface-Funktionen"

    ''' <summary>
    ''' Deletes a file after passing its path to beginProc. The second path slot is an empty local
    ''' string.
    ''' </summary>
    Public Function deleteFile(IDSitzung As String, datei As String, Optional inclMeldung As Boolean = True, Optional inclSchreibschutz As Boolean = False) As Boolean Implements IServerInterfaceWebEx.deleteFile
        Dim sitzung As ClassSitzung = Nothing
        Dim dummy As String = ""
        deleteFile = False

        Try
            sitzung = beginProc("deleteFileX", IDSitzung, datei, dummy, True)
            If sitzung Is Nothing Then Exit Try

            Return ModulDatei.deleteFile(datei, inclMeldung, inclSchreibschutz)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Renames a file. Both the old and the new path are passed to beginProc before
    ''' ModulDatei.renameFile runs.
    ''' </summary>
    Public Function renameFile(IDSitzung As String, von As String, nach As String, Optional inclMeldung As Boolean = True) As Boolean Implements IServerInterfaceWebEx.renameFile
        Dim sitzung As ClassSitzung = Nothing
        renameFile = False

        Try
            sitzung = beginProc("renameFileX", IDSitzung, von, nach, True)
            If sitzung Is Nothing Then Exit Try

            Return ModulDatei.renameFile(von, nach, inclMeldung)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Writes text to a file, optionally encoded when kodieren is set. The path is passed to
    ''' beginProc first.
    ''' </summary>
    Public Function saveText(IDSitzung As String, datei As String, text As String, Optional kodieren As Boolean = False) As Boolean Implements IServerInterfaceWebEx.saveText
        Dim sitzung As ClassSitzung = Nothing
        Dim dummy As String = ""
        saveText = False

        Try
            sitzung = beginProc("saveTextX", IDSitzung, datei, dummy, True)
            If sitzung Is Nothing Then Exit Try

            Return ModulDatei.saveText(datei, text, kodieren)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Reports whether the file exists, through ModulDatei.existDatei. Returns False when no
    ''' session is found.
    ''' </summary>
    Public Function existDatei(IDSitzung As String, datei As String) As Boolean Implements IServerInterfaceWebEx.existDatei
        Dim sitzung As ClassSitzung = Nothing
        Dim dummy As String = ""
        existDatei = False

        Try
            sitzung = beginProc("existDateiX", IDSitzung, datei, dummy, False)
            If sitzung Is Nothing Then Exit Try

            Return ModulDatei.existDatei(datei)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' On a missing session or an error this returns Nothing, not an empty string.
    ''' </summary>
    Public Function loadText(IDSitzung As String, datei As String, Optional dekodieren As Boolean = False) As String Implements IServerInterfaceWebEx.loadText
        Dim sitzung As ClassSitzung = Nothing
        Dim dummy As String = ""
        loadText = Nothing

        Try
            sitzung = beginProc("loadTextX", IDSitzung, datei, dummy, False)
            If sitzung Is Nothing Then Exit Try

            Return ModulDatei.loadText(datei, dekodieren)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Copies a file, overwriting an existing target only when überschreiben is set. Both paths are
    ''' passed to beginProc.
    ''' </summary>
    Public Function copyFile(IDSitzung As String, von As String, nach As String, überschreiben As Boolean) As Boolean Implements IServerInterfaceWebEx.copyFile
        Dim sitzung As ClassSitzung = Nothing
        copyFile = False

        Try
            sitzung = beginProc("copyFileX", IDSitzung, von, nach, True)
            If sitzung Is Nothing Then Exit Try

            Return ModulDatei.copyFile(von, nach, überschreiben)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Returns file details as a record through getFileInfoEx, or Nothing when no session is found.
    ''' </summary>
    Public Function getFileInfo(IDSitzung As String, datei As String) As ClassDbRecord Implements IServerInterfaceWebEx.getFileInfo
        Dim sitzung As ClassSitzung = Nothing
        Dim dummy As String = ""
        getFileInfo = Nothing

        Try
            sitzung = beginProc("getFileInfoX", IDSitzung, datei, dummy, False)
            If sitzung Is Nothing Then Exit Try

            Return getFileInfoEx(datei)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Sets or clears the read-only state of a file. The path is passed to beginProc first.
    ''' </summary>
    Public Function setSchreibschutz(IDSitzung As String, datei As String, schreibschutz As Boolean) As Boolean Implements IServerInterfaceWebEx.setSchreibschutz
        Dim sitzung As ClassSitzung = Nothing
        Dim dummy As String = ""
        setSchreibschutz = False

        Try
            sitzung = beginProc("setSchreibschutzX", IDSitzung, datei, dummy, True)
            If sitzung Is Nothing Then Exit Try

            Return ModulDatei.setSchreibschutz(datei, schreibschutz)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Subfolder names are joined with "|", so two subfolders A and B come back as "A|B". The
    ''' result is Nothing when no session is found.
    ''' </summary>
    Public Function getSubdirList(IDSitzung As String, verzeichnis As String, Optional ausschlussDateiEndungen As String = "") As String Implements IServerInterfaceWebEx.getSubdirList
        Dim sitzung As ClassSitzung = Nothing
        Dim dummy As String = ""
        getSubdirList = Nothing

        Try
            sitzung = beginProc("getSubdirListX", IDSitzung, verzeichnis, dummy, False)
            If sitzung Is Nothing Then Exit Try

            Return collectionToListe(getSubdirListX(verzeichnis, ausschlussDateiEndungen, False), "|", dbFeldTyp.typText)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' The search path is split into its folder part and its name pattern. Only the folder part is
    ''' passed to beginProc.
    ''' </summary>
    Public Function getDateiList(IDSitzung As String, suchPfad As String, Optional ausschlussDateiEndungen As String = "") As String Implements IServerInterfaceWebEx.getDateiList
        Dim sitzung As ClassSitzung = Nothing
        Dim verzeichnis As String
        getDateiList = Nothing

        Try
            verzeichnis = cutName(suchPfad, "\")
            sitzung = beginProc("getDateiListX", IDSitzung, verzeichnis, "", False)
            If sitzung Is Nothing Then Exit Try

            ' Rebuilt from the two parts. The search then lists files of that folder only, without
            ' subfolders, and joins the names with "|".
            suchPfad = verzeichnis & "\" & getName(suchPfad, "\")
            Return collectionToListe(ModulVerzeichnis.getDateiList(suchPfad, ausschlussDateiEndungen, False, False, FileIO.SearchOption.SearchTopLevelOnly, False), "|", dbFeldTyp.typText)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Reports whether the folder exists, through ModulVerzeichnis.existOrdner.
    ''' </summary>
    Public Function existOrdner(IDSitzung As String, ordner As String) As Boolean Implements IServerInterfaceWebEx.existOrdner
        Dim sitzung As ClassSitzung = Nothing
        Dim dummy As String = ""
        existOrdner = False

        Try
            sitzung = beginProc("existOrdnerX", IDSitzung, ordner, dummy, False)
            If sitzung Is Nothing Then Exit Try

            Return ModulVerzeichnis.existOrdner(ordner)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Creates a folder, and its missing parent folders when inclVäter is set.
    ''' </summary>
    Public Function createOrdner(IDSitzung As String, ordner As String, Optional inclVäter As Boolean = False) As Boolean Implements IServerInterfaceWebEx.createOrdner
        Dim sitzung As ClassSitzung = Nothing
        Dim dummy As String = ""
        createOrdner = False

        Try
            sitzung = beginProc("createOrdnerX", IDSitzung, ordner, dummy, True)
            If sitzung Is Nothing Then Exit Try

            Return ModulVerzeichnis.createOrdner(ordner, inclVäter)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a folder through ModulVerzeichnis.deleteOrdner. inclMeldung is passed on unchanged.
    ''' </summary>
    Public Function deleteOrdner(IDSitzung As String, ordner As String, Optional inclMeldung As Boolean = True) As Boolean Implements IServerInterfaceWebEx.deleteOrdner
        Dim sitzung As ClassSitzung = Nothing
        Dim dummy As String = ""
        deleteOrdner = False

        Try
            sitzung = beginProc("deleteOrdnerX", IDSitzung, ordner, dummy, True)
            If sitzung Is Nothing Then Exit Try

            Return ModulVerzeichnis.deleteOrdner(ordner, inclMeldung)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

#End Region

#Region "aBAbrechnung"

    ''' <summary>
    ''' Creates the target bookings for the contracts matching vertragsfilter in the range from von
    ''' to bis. The demo and limit flags and the progress object are passed along.
    ''' </summary>
    Public Function sollBuchungenAnlegen(IDSitzung As String, vertragsfilter As String, von As Date, bis As Date, isDemo As Boolean, isLimited As Boolean) As Boolean Implements IServerInterfaceWebEx.sollBuchungenAnlegen
        Dim sitzung As ClassSitzung = Nothing
        sollBuchungenAnlegen = False

        Try
            sitzung = beginProc("sollBuchungenAnlegenX", IDSitzung, "", "", True)
            If sitzung Is Nothing Then Exit Try

            Return sollBuchungenAnlegenEx(sitzung.actDatenordnerBenutzer, vertragsfilter, von, bis, isDemo, isLimited, sitzung.newFortschritt)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Backs up the data folder to the backup path on the server taken from the folder's SQL login
    ''' settings.
    ''' </summary>
    Public Function datenSicherung(IDSitzung As String) As Boolean Implements IServerInterfaceWebEx.datenSicherung
        Dim sitzung As ClassSitzung = Nothing
        datenSicherung = False

        Try
            sitzung = beginProc("datenSicherungX", IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            Dim doAnfrage As ClassDatenordnerBenutzerServer = sitzung.actDatenordnerBenutzer
            Return datenSicherungEx(doAnfrage, doAnfrage.actDatenordnerZugriff.actSqlAnmeldung.actBackupPfadServer, sitzung.newFortschritt)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Initialises the sync fields of the session's data folder through initAbgleichFelderEx.
    ''' </summary>
    Public Function initAbgleichFelder(IDSitzung As String) As Boolean Implements IServerInterfaceWebEx.initAbgleichFelder
        Dim sitzung As ClassSitzung = Nothing
        initAbgleichFelder = False

        Try
            sitzung = beginProc("initAbgleichFelder", IDSitzung, "", "", True)
            If sitzung Is Nothing Then Exit Try

            Return initAbgleichFelderEx(sitzung.actDatenordnerBenutzer)

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Needs no session. It passes all arguments to checkExistDemoUserOrdnerEx, including the ByRef
    ''' contact record, so the caller sees any record that routine returns.
    ''' </summary>
    Public Function checkExistDemoUserOrdner(demoMailadresse As String, datenordner As String, setLogin As Boolean, ByRef kontaktRecord As ClassDbRecord,
                                             Optional nurOnlineDemo As Boolean = False) As Boolean Implements IServerInterfaceWebEx.checkExistDemoUserOrdner
        checkExistDemoUserOrdner = False

        Try
            checkExistDemoUserOrdner = checkExistDemoUserOrdnerEx(demoMailadresse, datenordner, setLogin, kontaktRecord, nurOnlineDemo)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Logs a user into an existing session opened by loginEx. It refuses when a user is already
    ''' logged in or when checkAnmeldung finds a clash for the customer and serial number, and
    ''' otherwise delegates to loginUser.
    ''' </summary>
    Public Function loginBenutzer(IDSitzung As String, programmID As String, benutzer As String, kennwort As String, kundennummer As String, seriennummer As String,
                                  lizenzLimitedReadOnly As Boolean, Optional spezialOption As String = "") As Boolean Implements IServerInterfaceWebEx.loginBenutzer
        Dim sitzung As ClassSitzung = Nothing
        loginBenutzer = False

        Try
            sitzung = beginProcX(IDSitzung, "", "", False)
            If sitzung Is Nothing Then Exit Try

            ' A session holds at most one logged-in user, so a second login attempt on the same
            ' session is refused.
            If sitzung.actDatenordnerBenutzer IsNot Nothing Then
                aBMsgBox("Es ist bereits ein Benutzer angemeldet", "", "", "", False, MessageBoxImage.None, False)
                Exit Try
            End If

            ' The program ID, customer number and serial number are set before checkAnmeldung,
            ' which receives the session with these values in place.
            sitzung.actProgrammID = programmID
            sitzung.actKundennummer = kundennummer
            sitzung.actSeriennummer = seriennummer

            If Not checkAnmeldung(sitzung) Then
                ' The placeholders {Info1} and {Info2} are filled with the customer and serial
                ' numbers.
                aBMsgBox("Es ist bereits eine Anmeldung für die Kundennummer '{Info1}' mit der Seriennummer '{Info2}' vorhanden!", kundennummer, seriennummer, "", False, MessageBoxImage.None, False)
                Exit Try
            End If

            If Not sitzung.loginUser(benutzer, kennwort, lizenzLimitedReadOnly, spezialOption, False) Then Exit Try

            Return True

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Opens a new remote session on a data folder and returns its ID, or "" on failure. The caller
    ''' passes that ID as IDSitzung in later calls, starting with loginBenutzer. Folder access is
    ''' checked before the module password, so a bad folder reports the path message first.
    ''' </summary>
    Public Function loginEx(serverModulKennwort As String, datenordner As String, arbeitsplatzID As String, Optional wartungErforderlich As Boolean = True) As String Implements IServerInterfaceWebEx.loginEx
        Dim sitzung As ClassSitzung = Nothing
        Dim meldung As String
        ' This instance is replaced by loadAnmeldung's result before it is used.
        Dim anmeldung As New ClassAnmeldung
        loginEx = ""

        Try
            ' The error goes back to the client through the callback channel, because there is no
            ' session yet to carry a message.
            If Not checkDatenordnerZugriff(actServiceGlobal.actServiceEinstellungen, datenordner) Then
                showCallbackMeldung("Pfad '" & datenordner & "' nicht vorhanden oder Zugriff verweigert")
                Exit Try
            End If

            ' Under Option Compare Text, this password comparison ignores letter case.
            If serverModulKennwort <> actServiceGlobal.actServiceEinstellungen.actServerModulKennwort Then
                meldung = "Ungültiges Modul-Kennwort"
                aBMsgBox(meldung, "", "", "", False, MessageBoxImage.None, False)
                showCallbackMeldung(meldung)
                Exit Try
            End If

            ' The login settings are read for this data folder and the server's PC name.
            anmeldung = loadAnmeldung(datenordner, getPcName(), "aBOptions.ini", True)
            If anmeldung Is Nothing Then Exit Try

            ' The session is created as a remote access for the workstation, with the address from
            ' getIPAddress.
            sitzung = New ClassSitzung(actServiceGlobal, arbeitsplatzID, True, getIPAddress, ClassSitzung.typSitzung.remoteZugriff, "", False)
            If Not sitzung.open(datenordner, anmeldung, wartungErforderlich) Then Exit Try

            ' endProc in Finally also runs after a successful open, before the ID is returned.
            loginEx = sitzung.actID

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            endProc(sitzung)
        End Try
    End Function

    ''' <summary>
    ''' Lists one info record for each open session. A wrong module password returns Nothing without
    ''' any message.
    ''' </summary>
    Public Function getAktiveAnmeldungen(serverModulKennwort As String) As ClassDbRecordList Implements IServerInterfaceWebEx.getAktiveAnmeldungen
        Dim sitzung As ClassSitzung = Nothing
        Dim anmeldungen As ClassDbRecordList
        getAktiveAnmeldungen = Nothing

        Try
            If serverModulKennwort <> actServiceGlobal.actServiceEinstellungen.actServerModulKennwort Then Exit Try
            anmeldungen = New ClassDbRecordList

            ' The loop reuses the sitzung variable, so it stops at the last session; no endProc
            ' follows here.
            For Each sitzung In actServiceGlobal.actSitzungen
                anmeldungen.Add(sitzung.getInfoRecord)
            Next

            getAktiveAnmeldungen = anmeldungen

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Closes all sessions, or only the one whose ID is in nurIDSitzung. A wrong password gives
    ''' False. A matching password gives True even when no session matched.
    ''' </summary>
    Public Function aktiveAnmeldungenSchließen(serverModulKennwort As String, Optional nurIDSitzung As String = "") As Boolean Implements IServerInterfaceWebEx.aktiveAnmeldungenSchließen
        Dim sitzung As ClassSitzung = Nothing
        aktiveAnmeldungenSchließen = False

        Try
            If serverModulKennwort <> actServiceGlobal.actServiceEinstellungen.actServerModulKennwort Then Exit Try
            ' The loop counts down over the 1-based list. This keeps the remaining indices valid
            ' if closing a session removes it from the list.
            For i As Integer = actServiceGlobal.actSitzungen.Count To 1 Step -1
                sitzung = actServiceGlobal.actSitzungen(i)

                ' An empty nurIDSitzung selects every session.
                If nurIDSitzung = "" Or sitzung.actID = nurIDSitzung Then
                    sitzung.close(True)
                End If
            Next

            aktiveAnmeldungenSchließen = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Sends a message to the client through the callback contract of the current WCF call. It only
    ''' works while an operation with a callback channel is running, and any failure is reported
    ''' through showError.
    ''' </summary>
    Private Sub showCallbackMeldung(info As String)
        Try
            OperationContext.Current.GetCallbackChannel(Of IServerInterfaceWebCallbacks)().callbackError(info)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

End Class
