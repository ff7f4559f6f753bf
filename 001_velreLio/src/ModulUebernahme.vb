' Helpers for importing data from foreign products into the application's object database.
' getZielRecord is the common way to fetch or create a target record and mark it as imported;
' convertFeld and getSpartenZuordnung translate foreign codes through mapping tables, and
' getSpartenZuordnung can also create missing product records through getZielRecord.
' checkKommunikationsdaten places phone, fax, mail and web data either into address fields or into
' separate communication records, and dokumentEinfügen attaches files to archive records. The
' functions in the last region read file paths, key values and notes from the archive database
' passed as dbElo/eloDb. Every routine catches its own exceptions, reports them through
' ModulMeldung.showError and then returns its failure value (False, Nothing or ""); with Option
' Compare Text, string = and Select Case comparisons ignore case.
Option Compare Text

Imports elteTra
Imports dalteVio
Imports System.Windows

Public Module ModulÜbernahme
    ''' <summary>
    ''' Section name under which getClassImport reads the user option "pflichtObjekte".
    ''' </summary>
    Public Const actÜbernahmeRegAbschnitt As String = "Daten-Übernahme"

    Public Const actÜbernahmeUnterordner As String = "TempUebernahme"
    Public Const actÜbernahmeDbName As String = "TempDbUebernahme"

    ''' <summary>
    ''' Protocol text handed to update and updateProtokoll by checkKommunikationsdaten and
    ''' dokumentEinfügen.
    ''' </summary>
    Public Const actÜbernahmeProtokollInfo As String = "Datenübernahme"

    Public Const actÜbernahmeLogDatei As String = "uebernahme.log"

    ''' <summary>
    ''' A non-empty "kundennummer" option on the command line wins; only an empty result falls back
    ''' to the licence value of the application. If an exception occurs, the value read so far is
    ''' returned after the error is shown.
    ''' </summary>
    Public Function getLizenzKundennummer(ByVal applikation As ClassApplikation) As String
        Dim ergebnis As String = ""
        Try
            ergebnis = ModulOptions.getOption(ModulSystem.getCmdLine, "kundennummer")
            If ergebnis = "" Then ergebnis = applikation.actLizenzKundennummer
        Catch ex As Exception
            Call ModulMeldung.showError(ex)
        End Try
        Return ergebnis
    End Function

    ''' <summary>
    ''' Loads the record with IDInstanz from the main group of def, including deleted rows according
    ''' to delAuswahl, or creates it. Returns Nothing if loading fails, if nothing is found while
    ''' neuAnlegen is False or nurSuchen is True, or on an exception. A record found with nurSuchen
    ''' is returned unchanged; every other returned record is undeleted, import-marked and given an
    ''' owner.
    ''' </summary>
    Public Function getZielRecord(ByVal applikation As ClassApplikation, ByVal def As ClassObjektDefinition, ByVal IDInstanz As String, ByVal IDBesitzer As String, Optional ByVal neuAnlegen As Boolean = True, Optional ByVal nurSuchen As Boolean = False, Optional ByVal besitzerNurBeiNeuEintragen As Boolean = False, Optional ByVal standardwerteAusfüllen As Boolean = False, Optional ByVal delAuswahl As ModulObjTypConst.deleteAuswahl = ModulObjTypConst.deleteAuswahl.nurAktive) As ClassObjektRecord
        Dim recObjekt As ClassObjektRecord = Nothing
        getZielRecord = Nothing

        Try
            ' Without an ID a fresh GUID is used, so the lookup normally finds nothing and a new
            ' record with that GUID is created.
            If IDInstanz = "" Then IDInstanz = ModulSystem.newGUID

            If Not applikation.loadRecord(recObjekt, def.actHauptGruppe, "*,system_changes", IDInstanz, False, delAuswahl) Then Exit Function
            If recObjekt Is Nothing Then
                ' Parsed as (Not neuAnlegen) Or nurSuchen, so either flag suppresses creation.
                If Not neuAnlegen Or nurSuchen Then Exit Function

                ' The new record receives the caller's ID both as field system_ID and as
                ' actIDInstanz, so later lookups by that ID find it again.
                recObjekt = ModulObjektRecordset.newObjektRecord(applikation, def, "", ModulObjTypConst.deleteAuswahl.nurAktive, "*", True, True)
                recObjekt.setValue("system_ID", IDInstanz, True)
                recObjekt.actIDInstanz = IDInstanz
            Else
                If nurSuchen Then
                    getZielRecord = recObjekt
                    Exit Function
                End If
                ' Clearing the delete timestamp revives a soft-deleted record that a broader
                ' delAuswahl has returned.
                recObjekt.setValue("system_delete_at", Nothing, True)
                ' When def is a concrete object type and the stored record belongs to another
                ' definition, the record is switched over to def by writing its object ID.
                If Not def.actIsGroup AndAlso recObjekt.actDefinition IsNot def Then
                    recObjekt.setValue("system_idObject", def.actIDObjekt, True)
                    recObjekt.actDefinition = def
                End If
            End If

            ' Import status 1 is set on both new and existing records that pass through here.
            recObjekt.setValue("system_ImportStatus", 1, True)

            ' New records always get IDBesitzer; existing ones keep their owner only when
            ' besitzerNurBeiNeuEintragen is True.
            If recObjekt.isNew Or Not besitzerNurBeiNeuEintragen Then recObjekt.setValue("system_IDUserGroupOwner", IDBesitzer, True)

            ' Default values are filled only for newly created records, and only on request.
            If recObjekt.isNew And standardwerteAusfüllen Then recObjekt.setStandardwerte(Nothing)

            getZielRecord = recObjekt
        Catch ex As Exception
            Call ModulMeldung.showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Translates a foreign code into the own value stored in column brimeVexWert of table
    ''' FeldKodierungen. For example, fremdprodukt 3, feld anrede and wert "H" select rows with
    ''' FremdProdukt=3 AND Feld=4 AND FremdProduktCode equal to "H" as a text constant. wert is also
    ''' passed to dLookupSel as its last argument, and it is returned unchanged if the lookup fails
    ''' or throws.
    ''' </summary>
    Public Function convertFeld(ByVal dbZuordnungen As ClassDatenbank, ByVal fremdprodukt As Integer, ByVal feld As zuordnungsFeldID, ByVal wert As Object) As Object
        Dim result As Object = Nothing
        Dim selektion As String
        convertFeld = wert

        Try
            Dim sel As String

            ' Only exactly 0 means "no foreign product" here and matches rows whose FremdProdukt
            ' is NULL; any other number, even a negative one, is compared directly.
            If fremdprodukt = 0 Then
                sel = "FremdProdukt IS NULL"
            Else
                sel = "FremdProdukt=" & fremdprodukt
            End If

            ' A missing value looks for a mapping row whose code is NULL instead of comparing with
            ' an empty string.
            If isNullObj(wert) Then
                selektion = "FremdProduktCode IS NULL"
            Else
                selektion = "FremdProduktCode=" & objToSqlConst(wert, dbFeldTyp.typText, False, "'")
            End If

            ' The enum is concatenated as its number, so zuordnungsFeldID.land becomes "Feld=8".
            sel = sel & " AND Feld=" & feld & " AND " & selektion

            If Not dbZuordnungen.dLookupSel("FeldKodierungen", "brimeVexWert", sel, result, wert) Then Exit Function
            convertFeld = result
        Catch ex As Exception
            Call ModulMeldung.showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Maps a foreign product code to the own product number, main product number, product name and
    ''' tax via table SpartenZuordnungen. The outputs are reset first, so an empty code returns True
    ''' with empty IDs, an empty sparteText and tax 0. If no row matches, the result is still True
    ''' with sparteText equal to quellSparte. False is returned only when loading, a lookup or an
    ''' update fails.
    ''' </summary>
    Public Function getSpartenZuordnung(ByVal spartenZuordnungDb As ClassDatenbank, ByVal fremdprodukt As Integer, ByVal quellSparte As String, ByRef IDSparte As String, ByRef IDHauptsparte As String, ByRef sparteText As String, ByRef steuer As Double, Optional ByVal tempApplikation As ClassApplikation = Nothing, Optional ByVal produktNeuAnlegenFallsNichtVorhanden As Boolean = False, Optional ByVal protokoll_info As String = "", Optional ByVal kundennummer As String = "") As Boolean
        Dim rec As ClassDbRecord = Nothing
        Dim selection As String
        Dim selFremdProduktName As String
        Dim rec2 As ClassObjektRecord = Nothing
        Dim objDef As ClassObjektDefinition
        Dim steuerResult As Object = Nothing

        getSpartenZuordnung = False

        Try
            IDSparte = ""
            IDHauptsparte = ""
            sparteText = quellSparte
            steuer = 0

            If quellSparte = "" Then
                getSpartenZuordnung = True
                Exit Function
            End If

            Dim sel As String

            ' Unlike convertFeld, every value up to 0, including negatives, is treated as "no
            ' foreign product" here.
            If fremdprodukt > 0 Then
                sel = "FremdProdukt=" & fremdprodukt
            Else
                sel = "Fremdprodukt is NULL"
            End If

            ' Doubling apostrophes keeps codes such as "Kfz'A" inside the SQL string literal.
            selFremdProduktName = "FremdProduktCode='" & Replace(quellSparte, "'", "''") & "'"

            Dim selKundennummern As String
            If kundennummer <> "" Then
                ' Rows without a customer list apply to every customer; otherwise the list is
                ' wrapped in semicolons before matching. For example, kundennummern "100;205"
                ' becomes ";100;205;", which matches "%;205;%" for customer 205, but customer 20
                ' does not match, because ";20;" is not in it.
                selKundennummern = "(kundennummern IS NULL OR ';' & kundennummern & ';' LIKE '%;" & Replace(kundennummer, "'", "''") & ";%')"
            Else
                selKundennummern = ""
            End If

            selection = appendBedingung(sel, selFremdProduktName, "AND")
            selection = appendBedingung(selection, selKundennummern, "AND")

            ' Which row is used when several rows match is decided by loadRecordSel.
            If Not spartenZuordnungDb.loadRecordSel(rec, "SpartenZuordnungen", selection, "SpartenNr,HauptSpartenNr,FremdProduktName,Steuer,HauptspartenName") Then Exit Function
            If rec IsNot Nothing Then
                IDSparte = nzStr(rec.getValue("SpartenNr", True))
                IDHauptsparte = nzStr(rec.getValue("HauptSpartenNr", True))
                sparteText = nzStr(rec.getValue("FremdProduktName", True))
                steuer = nzDbl(rec.getValue("Steuer", True))
                Dim hauptsparteName As String = nzStr(rec.getValue("HauptspartenName", True))
                ' Without its own main product name, the main product is named like the product
                ' itself.
                If hauptsparteName = "" Then hauptsparteName = sparteText

                ' The steps that follow act only when a temporary application is supplied: they
                ' take the tax from there and may create missing product records.
                If tempApplikation IsNot Nothing Then
                    ' Product records are read and created under the object definition with this
                    ' fixed ID; its field "tax" holds the tax rate.
                    objDef = tempApplikation.getObjektDefinition("-274622228", True)
                    If objDef Is Nothing Then Exit Function

                    ' A tax of 0 in the mapping row is read as "not set" and replaced by the tax
                    ' field of product IDSparte in the temporary application.
                    If steuer = 0 Then
                        If Not tempApplikation.dlookup(objDef, "tax", IDSparte, steuerResult, Nothing) Then Exit Function
                        steuer = nzDbl(steuerResult)
                    End If


                    ' Creation happens only when the mapping supplied a product ID, the caller
                    ' asked for it and the product does not yet exist. The main product is created
                    ' first when it is also missing, so the child's IDparent refers to an existing
                    ' record.
                    If IDSparte <> "" And produktNeuAnlegenFallsNichtVorhanden Then
                        If Not tempApplikation.datenVorhanden(objDef, "system_ID='" & Replace(IDSparte, "'", "''") & "'", ModulObjTypConst.deleteAuswahl.nurAktive) Then
                            If Not tempApplikation.datenVorhanden(objDef, "system_ID='" & Replace(IDHauptsparte, "'", "''") & "'", ModulObjTypConst.deleteAuswahl.nurAktive) Then
                                ' An empty owner is passed, so the new product record gets an
                                ' empty system_IDUserGroupOwner.
                                rec2 = getZielRecord(tempApplikation, objDef, IDHauptsparte, "")
                                If rec2 Is Nothing Then Exit Function

                                rec2.setValue("IDApplication", tempApplikation.actApplIDApplikation(), True)
                                ' A main product has no parent and names itself as its main
                                ' product.
                                rec2.setValue("IDparent", Nothing, True)
                                rec2.setValue("IDmain_product", IDHauptsparte, True)
                                rec2.setValue("tax", steuer, True)
                                rec2.setValue("name", hauptsparteName, True)

                                If Not rec2.update(protokoll_info, True) Then Exit Function
                            End If

                            rec2 = getZielRecord(tempApplikation, objDef, IDSparte, "")
                            If rec2 Is Nothing Then Exit Function

                            rec2.setValue("IDApplication", tempApplikation.actApplIDApplikation(), True)
                            ' The child product points to the main product both as parent and as
                            ' main product, and it gets the same tax as the main product.
                            rec2.setValue("IDparent", IDHauptsparte, True)
                            rec2.setValue("IDmain_product", IDHauptsparte, True)
                            rec2.setValue("tax", steuer, True)
                            rec2.setValue("name", sparteText, True)

                            If Not rec2.update(protokoll_info, True) Then Exit Function

                        End If
                    End If
                End If

            End If

            ' Also reached when no mapping row was found or nothing needed creating; the outputs
            ' then hold the defaults set above.
            getSpartenZuordnung = True

        Catch ex As Exception
            Call ModulMeldung.showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds a selection for one key field from its name, data type and value, using the quote
    ''' characters that getQuote fills in, and hands it to the overload that takes a selection. An
    ''' empty key returns Nothing without querying.
    ''' </summary>
    Public Function getDbWert(ByVal db As ClassDatenbank, ByVal tabelle As String, ByVal IDInstanz As String, ByVal IDFeld As String, ByVal IDFelddatentyp As dbFeldTyp, ByVal ergFeld As String, Optional ByVal sortierung As String = "") As Object
        Dim sel As String
        Dim qz1 As String = ""
        Dim qz2 As String = ""
        getDbWert = Nothing

        Try
            If IDInstanz = "" Then Exit Function

            getQuote(qz1, qz2)

            sel = getFeldSelektion(IDFeld, IDFelddatentyp, IDInstanz, False, dbFeldTyp.typUnbekannt, qz1, qz2)

            getDbWert = getDbWert(db, tabelle, sel, ergFeld, sortierung)

        Catch ex As Exception
            Call ModulMeldung.showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the value of ergFeld from the first row selected by sel, in the order given by
    ''' sortierung if the caller supplies one. Nothing is returned on lookup failure. A
    ''' FormatException is swallowed silently, while other exceptions are shown.
    ''' </summary>
    Public Function getDbWert(ByVal db As ClassDatenbank, ByVal tabelle As String, ByVal sel As String, ByVal ergFeld As String, Optional ByVal sortierung As String = "") As Object
        Dim result As Object = Nothing
        getDbWert = Nothing
        Try

            If Not db.dLookupSel(tabelle, ergFeld, sel, result, Nothing, sortierung) Then Exit Function
            getDbWert = result

        Catch ex As FormatException
        Catch ex As Exception
            Call ModulMeldung.showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Prefixes a source ID according to the main group: "-61" with "VU_", "-62" with "MA_" and
    ''' "-6" with "SA_". For example, ("-62", "815") gives "MA_815". Any other group, and a source
    ''' ID of "" or "0", gives "".
    ''' </summary>
    Public Function getAgentaÜbernahmeID(ByVal IDHauptgruppe As String, ByVal quellIDInstanz As String) As String
        getAgentaÜbernahmeID = ""

        Try
            If quellIDInstanz = "" Or quellIDInstanz = "0" Then Exit Function

            Select Case IDHauptgruppe
                Case "-61"
                    getAgentaÜbernahmeID = "VU_" & quellIDInstanz
                Case "-62"
                    getAgentaÜbernahmeID = "MA_" & quellIDInstanz
                Case "-6"
                    getAgentaÜbernahmeID = "SA_" & quellIDInstanz
            End Select
        Catch ex As Exception
            Call ModulMeldung.showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Appends one entry "label:" + bezeichnungTrennzeichen + value to the notes text, putting
    ''' trennzeichenEinträge before it when the notes already hold text. For example, notes "A: 1"
    ''' plus label "Beruf" give "A: 1", a line break, then "Beruf: " followed by the dataToString
    ''' form of the value.
    ''' </summary>
    Public Sub addNotizen(ByRef notizen As String, ByVal bezeichnung As String, ByVal wert As Object, ByVal datentyp As dbFeldTyp, Optional ByVal nurEintragenWennWertVorhanden As Boolean = False, Optional ByVal bezeichnungTrennzeichen As String = " ", Optional ByVal trennzeichenEinträge As String = vbCrLf)
        Try
            ' An entry without a label and with a null value is dropped entirely, unless the value
            ' is a bare vbCrLf, which is kept as a blank line.
            If bezeichnung = "" AndAlso isNull(wert, datentyp) AndAlso nzStr(wert) <> vbCrLf Then Exit Sub
            ' By default a labelled entry is written even when its value is null, which leaves a
            ' label without a value; the flag suppresses such entries.
            If nurEintragenWennWertVorhanden And isNull(wert, datentyp) Then Exit Sub

            If notizen <> "" Then notizen = notizen & trennzeichenEinträge

            If bezeichnung <> "" Then notizen = notizen & bezeichnung & ":" & bezeichnungTrennzeichen

            ' The value is formatted only when its text is non-empty, so an empty value adds
            ' nothing after the label.
            If nzStr(wert) <> "" Then
                notizen = notizen & dataToString(wert, datentyp, True)
            End If
        Catch ex As Exception
            Call ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Decides how an import starts and returns a ClassImport that links the temporary and the
    ''' current application, or Nothing if the user cancels or a step fails. "Yes" swaps in the
    ''' temporary database and reloads the temporary application, then sets datenbankGetauscht. "No"
    ''' keeps the database but first shows every object listed in the "pflichtObjekte" option and
    ''' asks for confirmation.
    ''' </summary>
    Public Function getClassImport(ByVal vaterFrm As Window, ByVal applikation As ClassApplikation, ByVal tempApplikation As ClassApplikation, ByVal übernahmeUnterordner As String, ByVal standardPflichtObjekte As String, ByVal fortschritt As ClassFortschritt, ByRef datenbankGetauscht As Boolean) As ClassImport
        Dim iObj As String
        Dim iObjekte As Collection
        Dim objDef As ClassObjektDefinition

        getClassImport = Nothing
        Dim fehlendeObjekte As String = ""

        Try
            ' The default button is No, so merely confirming the prompt does not replace the
            ' database.
            If ModulMeldung.aBMsgBoxX("Soll die aktuelle Datenbank durch die temporäre Datenbank ersetzt werden?", MessageBoxButton.YesNo, MessageBoxResult.No, "", "", "", "", True, MessageBoxImage.None, False) = MessageBoxResult.Yes Then
                If Not datenbankTauschen(applikation, tempApplikation, fortschritt) Then Exit Function
                ' Reloading must follow the swap; if either step fails, the function returns
                ' Nothing before datenbankGetauscht is set.
                If Not loadTempApplikation(tempApplikation, vaterFrm, applikation, übernahmeUnterordner, fortschritt) Then Exit Function

                datenbankGetauscht = True
            Else
                ' The option holds a semicolon-separated list of object IDs;
                ' standardPflichtObjekte applies when the user has not set one.
                iObjekte = listeToCollection(nzStr(applikation.getGlobalUserOption(ModulÜbernahme.actÜbernahmeRegAbschnitt, "pflichtObjekte", dbFeldTyp.typText, standardPflichtObjekte)), ";", False, dbFeldTyp.typText, True)

                If iObjekte.Count > 0 Then
                    ' Every object in the list is reported by its display name; the loop does not
                    ' check whether its matching was actually done.
                    For Each iObj In iObjekte
                        objDef = applikation.getObjektDefinition(iObj, True)

                        If fehlendeObjekte <> "" Then fehlendeObjekte = fehlendeObjekte & ", " & vbCrLf
                        fehlendeObjekte = fehlendeObjekte & objDef.actBezeichnung

                    Next

                    ' The name list, framed by line breaks, is passed together with the {Info1}
                    ' placeholder. The default button is Yes here, and answering No aborts with
                    ' Nothing.
                    If aBMsgBoxX("Für folgende Objekte wurde der manuelle Abgleich nicht durchgeführt:{Info1}Dennoch fortfahren?", MessageBoxButton.YesNo, MessageBoxResult.Yes, "", vbCrLf & fehlendeObjekte & vbCrLf & vbCrLf, "", "", False, MessageBoxImage.None, False) = MessageBoxResult.No Then Exit Function

                End If

                datenbankGetauscht = False
            End If

            getClassImport = New ClassImport(tempApplikation, applikation)
        Catch ex As Exception
            Call ModulMeldung.showError(ex)
        End Try

    End Function


    ''' <summary>
    ''' Returns False and leaves the outputs untouched when the file does not exist. Otherwise it
    ''' returns the creation time and the size in binary megabytes; for example, 5,242,880 bytes
    ''' give 5.0.
    ''' </summary>
    Public Function getDateiDatumGröße(ByVal datei As String, ByRef erstelltAm As Date?, ByRef größeInMB As Double) As Boolean
        getDateiDatumGröße = False
        Try
            If Not existDatei(datei) Then Exit Function

            erstelltAm = Nothing
            größeInMB = 0

            Dim fi As New System.IO.FileInfo(datei)
            erstelltAm = fi.CreationTime
            größeInMB = fi.Length / 1024 / 1024

            getDateiDatumGröße = True
        Catch ex As Exception
            Call ModulMeldung.showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' The returned texts are exactly the type names that the string overload of
    ''' checkKommunikationsdaten recognises; any value not listed becomes "Sonstiges".
    ''' </summary>
    Public Function getKommTypString(ByVal typ As KommdatenTyp) As String
        Select Case typ
            Case KommdatenTyp.Telefon : Return "Telefon"
            Case KommdatenTyp.Telefax : Return "Telefax"
            Case KommdatenTyp.Mobiltelefon : Return "Mobiltelefon"
            Case KommdatenTyp.Internet : Return "Internet"
            Case KommdatenTyp.EMail : Return "E-Mail"
            Case KommdatenTyp.EMailFirma : Return "E-Mail Firma"
            Case KommdatenTyp.EMailPrivat : Return "E-Mail privat"
            Case KommdatenTyp.InternetFirma : Return "Internet Firma"
            Case KommdatenTyp.InternetPrivat : Return "Internet privat"
            Case KommdatenTyp.MobiltelefonFirma : Return "Mobiltelefon Firma"
            Case KommdatenTyp.MobiltelefonPrivat : Return "Mobiltelefon privat"
            Case KommdatenTyp.TelefaxFirma : Return "Telefax Firma"
            Case KommdatenTyp.TelefaxPrivat : Return "Telefax privat"
            Case KommdatenTyp.TelefonFirma : Return "Telefon Firma"
            Case KommdatenTyp.TelefonPrivat : Return "Telefon privat"
            Case Else : Return "Sonstiges"
        End Select
    End Function

    ''' <summary>
    ''' Converts the enum to its type text and delegates to the string overload.
    ''' </summary>
    Public Function checkKommunikationsdaten(ByVal recordAdresse As ClassObjektRecord, ByVal IDKommDaten As String, ByVal kommDaten As String, ByVal typ As KommdatenTyp, Optional ByVal recordAdresseSpeichern As Boolean = False, Optional ByVal protokollUpdateHistorie As Integer = 0, Optional ByVal weitereKommFelder As Dictionary(Of String, Object) = Nothing) As Boolean
        Return checkKommunikationsdaten(recordAdresse, IDKommDaten, kommDaten, getKommTypString(typ), recordAdresseSpeichern, protokollUpdateHistorie, weitereKommFelder)
    End Function

    ''' <summary>
    ''' Stores a communication value for an address without duplicating it. General types have two
    ''' address fields (for example Telefon1 and Telefon2), specific types have one, and "Sonstiges"
    ''' or an unknown text has none. Values that are already present return True; otherwise the
    ''' value fills the first free field, or a separate communication record is created when no
    ''' field is free.
    ''' </summary>
    Public Function checkKommunikationsdaten(ByVal recordAdresse As ClassObjektRecord, ByVal IDKommDaten As String, ByVal kommDaten As String, ByVal typ As String, Optional ByVal recordAdresseSpeichern As Boolean = False, Optional ByVal protokollUpdateHistorie As Integer = 0, Optional ByVal weitereKommFelder As Dictionary(Of String, Object) = Nothing) As Boolean
        Dim titel As String = ""
        Dim titel2 As String = ""
        Dim amWert As String = ""
        Dim am2Wert As String = ""
        checkKommunikationsdaten = False

        Try
            ' Nothing to store: the call counts as a success and changes nothing.
            If String.IsNullOrEmpty(kommDaten) Then
                checkKommunikationsdaten = True
                Exit Function
            End If

            Dim app As ClassApplikation = recordAdresse.actApplikation
            Dim objDef As ClassObjektDefinition
            Dim recordKomm As ClassObjektRecord

            ' Under Option Compare Text, "telefon" selects the same fields as "Telefon".
            Select Case typ
                Case "Telefon" : titel = "Telefon1" : titel2 = "Telefon2"
                Case "Telefax" : titel = "Telefax" : titel2 = "TelefaxFirma"
                Case "Mobiltelefon" : titel = "Mobiltelefon" : titel2 = "MobiltelefonFirma"
                Case "Internet" : titel = "Internet" : titel2 = "InternetFirma"
                Case "E-Mail" : titel = "eMail" : titel2 = "eMailFirma"
                Case "E-Mail Firma" : titel = "eMailFirma"
                Case "E-Mail privat" : titel = "email"
                Case "Internet Firma" : titel = "InternetFirma"
                Case "Internet privat" : titel = "Internet"
                Case "Mobiltelefon Firma" : titel = "MobiltelefonFirma"
                Case "Mobiltelefon privat" : titel = "Mobiltelefon"
                Case "Telefax Firma" : titel = "TelefaxFirma"
                Case "Telefax privat" : titel = "Telefax"
                Case "Telefon Firma" : titel = "Telefon2"
                Case "Telefon privat" : titel = "Telefon1"
                Case "Sonstiges"
            End Select

            objDef = app.getObjektDefinition(ModulObjTypConst.IDObjektKommunikationsdaten, True)
            If objDef Is Nothing Then Exit Function

            If titel <> "" Then
                amWert = nzStr(recordAdresse.getValue(titel))
                am2Wert = If(titel2 <> "", nzStr(recordAdresse.getValue(titel2)), "")

                ' The value counts as present when it is in one of the two fields (compared
                ' without regard to case) or in an active communication record of this address
                ' with the same data.
                If amWert = kommDaten OrElse am2Wert = kommDaten OrElse app.datenVorhanden(objDef, "IDAdresse='" & recordAdresse.actIDInstanz & "' AND Daten=" & objToSqlConst(kommDaten, dbFeldTyp.typText, True), ModulObjTypConst.deleteAuswahl.nurAktive) Then
                    Return True
                End If

            End If

            ' A separate record is created when the type has no field, or when the first field is
            ' filled and there is either no second field or it is also filled. For example,
            ' "Telefon" with Telefon1 and Telefon2 both filled creates a record with Typ
            ' "Telefon".
            If titel = "" OrElse (amWert <> "" AndAlso (am2Wert <> "" OrElse titel2 = "")) Then
                ' An empty IDKommDaten makes getZielRecord generate a GUID, and the new record
                ' inherits the address owner.
                recordKomm = getZielRecord(app, objDef, IDKommDaten, nzStr(recordAdresse.getValue("system_IDUserGroupOwner")))
                If recordKomm Is Nothing Then Exit Function
                recordKomm.setValue("IDAdresse", recordAdresse.actIDInstanz, True)
                recordKomm.setValue("Typ", typ, True)
                recordKomm.setValue("Daten", kommDaten, True)

                If weitereKommFelder IsNot Nothing Then
                    For Each feld As String In weitereKommFelder.Keys
                        ' Extra fields are written last, so they can overwrite IDAdresse, Typ or
                        ' Daten.
                        recordKomm.setValue(feld, weitereKommFelder(feld), True)
                    Next
                End If

                If protokollUpdateHistorie > 0 Then recordKomm.updateProtokoll(protokollUpdateHistorie, actÜbernahmeProtokollInfo)

                If Not recordKomm.update(actÜbernahmeProtokollInfo, True) Then Exit Function
            Else
                ' The value fills the first empty field: for example, "Telefon" with Telefon1
                ' filled and Telefon2 empty writes to Telefon2.
                If amWert <> "" Then
                    recordAdresse.setValue(titel2, kommDaten, True)
                Else
                    recordAdresse.setValue(titel, kommDaten, True)
                End If

                ' Unless the caller requests saving, the address change stays in memory and must
                ' be saved by the caller.
                If recordAdresseSpeichern Then
                    If protokollUpdateHistorie > 0 Then recordAdresse.updateProtokoll(protokollUpdateHistorie, actÜbernahmeProtokollInfo)
                    If Not recordAdresse.update(actÜbernahmeProtokollInfo, True) Then Exit Function
                End If
            End If

            checkKommunikationsdaten = True

        Catch ex As Exception
            Call ModulMeldung.showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Attaches a file to an archive record through insertUpdateArchivDokument. If the file is
    ''' missing, the record is only saved, still with a True result.
    ''' </summary>
    Public Function dokumentEinfügen(ByVal dateiPfad As String, ByVal zielRecord As ClassObjektRecord, ByVal applikation As ClassApplikation, ByVal datum As Date?, Optional ByVal zippen As Boolean = True, Optional ByVal internalFilename As String = "") As Boolean
        dokumentEinfügen = False

        Try
            If existDatei(dateiPfad) Then
                ' Only existing records get a password and a storage path here; for new records
                ' the fields are left as they are before the archive insert.
                If Not zielRecord.isNew Then
                    ' Without an explicit date, the file's modification date decides the archive
                    ' folder.
                    Dim dateiDatum As Date = If(datum, getFileInfo(dateiPfad).actÄnderungsDatum)
                    Dim dateninfo As String

                    ' Zipped storage uses a new GUID as password; a password that is already set
                    ' is kept.
                    If zippen AndAlso nzStr(zielRecord.getValue("password")) = "" Then zielRecord.setValue("password", newGUID, True)
                    If nzStr(zielRecord.getValue("Dateninfo")) = "" Then
                        ' An existing path is never replaced; a new one is the archive folder of
                        ' the date plus a GUID, ending in ".zip" when zipping, or otherwise in the
                        ' source file's extension.
                        dateninfo = getArchivOrdner(dateiDatum) & "\" & newGUID & "." & If(zippen, "zip", getExtension(dateiPfad))
                        zielRecord.setValue("Dateninfo", dateninfo, True)
                    End If
                End If

                If Not applikation.insertUpdateArchivDokument(zielRecord, dateiPfad, Nothing, actÜbernahmeProtokollInfo, internalFilename) Then Exit Function
            Else
                If Not zielRecord.update(actÜbernahmeProtokollInfo, True) Then Exit Function
            End If

            dokumentEinfügen = True
        Catch ex As Exception
            Call ModulMeldung.showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Members carry the implicit values 0 to 15 in declaration order; the texts are taken from
    ''' getKommTypString.
    ''' </summary>
    Public Enum KommdatenTyp
        Telefon
        Telefax
        Mobiltelefon
        Internet
        EMail
        EMailFirma
        EMailPrivat
        InternetFirma
        InternetPrivat
        MobiltelefonFirma
        MobiltelefonPrivat
        TelefaxFirma
        TelefaxPrivat
        TelefonFirma
        TelefonPrivat
        Sonstiges
    End Enum

    ''' <summary>
    ''' These numbers go straight into the Feld condition of convertFeld, so changing a value
    ''' changes which mapping rows match.
    ''' </summary>
    Public Enum zuordnungsFeldID
        vertragsstatus = 1
        zahlungsweise = 2
        zahlungsart = 3
        anrede = 4
        adreßKennzeichen = 5
        familienstand = 7
        land = 8
        tätigkeitsStatus = 9
        verweistyp = 10
        kommunikationstyp = 11
        komZielfeld = 12
        terminArt = 13
        dokumentenTyp = 14
        geschlecht = 15
        aufgabenPriorität = 16
        rechtsform = 18
        notiztyp = 19
        gesprächsnotizenTyp = 20
        betreuerVermittler = 21
        beruf = 22
        Titel = 40
        Nationalität = 41
        Berufsstatus = 42
        Dienstleistungsvereinbarung = 43
        Maklervertrag = 44
        BeratungsStatus = 45
        aufgabenTyp = 47
        kontoart = 48
        gesellschaft = 49
        objekttyp = 50
        kontaktTyp = 51
        aufgabenStatus = 52
        stornogrund = 53
    End Enum


#Region "ELO Import"
    ''' <summary>
    ''' Builds the relative storage path of an archive document from its record. The field objid is
    ''' used to look up the original name (key "ELO_FNAME"), and objdoc gives the document number,
    ''' written as 8 hex digits. The folder is "UP" plus 6 hex digits of floor(objdoc/1024)*4; for
    ''' example, 5000 gives 0x1388, then 4*4 = 16, so the path is "UP000010\00001388.pdf" for a
    ''' stored name ending in ".pdf". Returns Nothing on exception.
    ''' </summary>
    Public Function getEloDateipfad(ByVal dbElo As ClassDatenbank, ByVal eloObjekt As ClassDbRecord, ByRef orgfilename As String, Optional ByRef info As String = Nothing, Optional ByRef erstellungsDatumDatei As Date? = Nothing, Optional ByRef erstellungsDatumDatensatz As Date? = Nothing) As String
        ' Base of the OLE automation date scale; objxdate and objidate count minutes from it, so a
        ' value of 60 is one hour after the base.
        Dim urZeitDatei As New Date(1899, 12, 30)
        Dim idparent As Integer
        Dim idobj As Integer
        Dim idobjHex As String
        Dim id4096 As String
        Dim extension As String
        Dim pfad As String

        getEloDateipfad = Nothing

        Try
            idparent = nzInt(eloObjekt.getValue("objid", True))
            idobj = nzInt(eloObjekt.getValue("objdoc", True))

            idobjHex = idobj.ToString("X8")
            orgfilename = nzStr(getEloKeyWert(dbElo, idparent, "ELO_FNAME"))
            If orgfilename = "" Then
                ' Without a stored name, no extension is appended to the path.
                orgfilename = getName(idobjHex, "\")
                extension = ""
            Else
                extension = getExtension(orgfilename)
            End If

            id4096 = "UP" & (CInt(Math.Floor(idobj / 1024)) * 4).ToString("X6")

            pfad = id4096 & "\" & idobjHex
            If extension <> "" Then pfad = pfad & "." & extension

            ' The optional ByRef outputs are filled as well: the short text and the two timestamps
            ' converted from minutes.
            info = nzStr(eloObjekt.getValue("ObjShort", True))
            erstellungsDatumDatei = urZeitDatei.AddMinutes(nzInt(eloObjekt.getValue("objxdate", True)))
            erstellungsDatumDatensatz = urZeitDatei.AddMinutes(nzInt(eloObjekt.getValue("objidate", True)))

            getEloDateipfad = pfad

        Catch ex As Exception
            Call ModulMeldung.showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Reads okeydata from objkeys for the given parent and key name, with apostrophes in the name
    ''' doubled. Returns Nothing when the lookup fails.
    ''' </summary>
    Public Function getEloKeyWert(ByVal eloDb As ClassDatenbank, ByVal IDParent As Integer, ByVal keyName As String) As Object
        Dim ergebnis As Object = Nothing
        getEloKeyWert = Nothing

        Try
            If Not eloDb.dLookupSel("objkeys", "okeydata", "parentid=" & IDParent & " AND okeyname='" & Replace(keyName, "'", "''") & "'", ergebnis, Nothing) Then Exit Function
            getEloKeyWert = ergebnis

        Catch ex As Exception
            Call ModulMeldung.showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the pidesc note of the given parent from table haftnotiz, or "" when the lookup
    ''' fails or the value is null.
    ''' </summary>
    Public Function getEloNotizen(ByVal eloDb As ClassDatenbank, ByVal IDParent As Integer) As String
        Dim ergebnis As Object = Nothing
        getEloNotizen = ""

        Try
            If Not eloDb.dLookupSel("haftnotiz", "pidesc", "parentid=" & IDParent, ergebnis, "") Then Exit Function
            getEloNotizen = nzStr(ergebnis)
        Catch ex As Exception
            Call ModulMeldung.showError(ex)
        End Try
    End Function
#End Region
End Module
