Option Compare Text

Imports dalteVio
Imports elteTra
Imports dalteVio.ModulAllgemein
Imports dalteVio.ModulZeit
Imports dalteVio.ModulDateiDiagnostics
Imports dalteVio.ModulTelefon
Imports <xmlns:ns="brimeVex.xsd">

Imports System.Security.Permissions
Imports elteTra.ModulMeldung
Imports elteTra.ModulDatei
Imports elteTra.ModulObjTypConst
Imports elteTra.ModulString
Imports elteTra.ModulSql
Imports elteTra.ModulFormulare
Imports elteTra.ModulDokumente
Imports elteTra.ModulDatentypenSystem
Imports dalteVio.ModulZusatzModule
Imports elteTra.ClassObjektCache

Imports Outlook = Microsoft.Office.Interop.Outlook
Imports dalteVio.aBLogFX
Imports elteTra.ModulDatentypen
Imports dalteVio.ClassObjektRecord
Imports dalteVio.ClassDokument
Imports dalteVio.ClassKontakaten
Imports elteTra.ClassFortschritt
Imports elteTra.ClassObjektDefinition
Imports elteTra.ClassObjektEigenschaft
Imports elteTra.ClassApplikation
Imports elteTra.ModulAssemblyHandling

Public Module ModulOutlookAbgleich
    Public Const brimeVexIDFeld As String = "BillingInformation"
    ''' <summary>
    ''' Lower-case spelling used inside DASL queries: getDorbenexIDFilterOutlook places it after the
    ''' urn:schemas:contacts: prefix to match items by record ID.
    ''' </summary>
    Public Const brimeVexIDFeldDASL As String = "billinginformation"
    ''' <summary>
    ''' Earlier ID property name; getDorbenexIDFilterOutlook still searches it under the http schema
    ''' path it passes, so items tagged under this name are found as well.
    ''' </summary>
    Public Const oldbrimeVexIDFeld As String = "brimeVexID"

    Public Enum typUmfang
        unbekannt = -1
        import = 0
        export = 1
        imExport = 2
    End Enum

    ''' <summary>
    ''' Result type of getAbgleichStatus; exportTermin acts only on aktualisierenOutlook, and
    ''' outlookKontaktDatenEintragen stores the value in the ClassOutlookInfo entries of the mapping
    ''' list.
    ''' </summary>
    Public Enum abgleichStatusx
        keineAktion = -1
        unbekannt = 0
        aktualisierenbrimeVex = 1
        neuEinfügenbrimeVex = 2
        aktualisierenOutlook = 3
        neuEinfügenOutlook = 4
    End Enum

    ''' <summary>
    ''' Module-wide cache of e-mail property names, created on the first getMailFelder call; no code
    ''' in this module resets it, so it is not reloaded for the rest of the process.
    ''' </summary>
    Private actEMailFelder As Collection

    ''' <summary>
    ''' Brings one record into Outlook as an appointment and returns True unless an exception occurs
    ''' or the user declines to continue after a failed field transfer. OAItem is ByRef: the caller
    ''' gets back the newly created item, the same item, or Nothing after a deletion. A missing item
    ''' for a live record is created and filled; an existing item is touched only when
    ''' getAbgleichStatus reports aktualisierenOutlook, and is then either deleted (record flagged
    ''' deleted) or refilled.
    ''' </summary>
    Public Function exportTermin(ByVal outlookClass As ClassOutlook, outlookFolder As Outlook.MAPIFolder, ByRef OAItem As Outlook.AppointmentItem, zeile As ClassObjektRecord, optionen As ClassOutlookImExportOptions) As Boolean
        Dim erg As Boolean = False

        Try
            ' Set when the Outlook item must be written or removed; it stays False when the item
            ' exists and getAbgleichStatus reports anything else, so only the final close runs.
            Dim suchen As Boolean = False

            '--> Termin in Outlook erstellen?
            If (OAItem Is Nothing) And Not zeile.getDeleted Then
                '--> ja: Termin in Outlook anlegen:
                suchen = True
                ' The new item comes from outlookFolder via createItem and is assigned to the
                ' ByRef OAItem at once, so the caller holds it even if later steps fail.
                OAItem = outlookClass.createItem(outlookFolder)
            Else
                '--> nein: ClassOutlook-Objekt ist bereits vorhanden:
                If getAbgleichStatus(zeile, OAItem) = abgleichStatusx.aktualisierenOutlook Then
                    suchen = True
                End If
            End If

            '--> Ist ein Update auf den Termin in Outlook durchzuführen?
            If suchen Then
                '--> ja:
                '--> Termin in Outlook löschen?
                If zeile.getDeleted Then
                    '--> ja: Termin in Outlook löschen:
                    closeOutlookItem(OAItem, Outlook.OlInspectorClose.olDiscard)
                    OAItem.Delete()
                    ' Clearing the ByRef parameter after closeOutlookItem and Delete tells the
                    ' caller that the appointment no longer exists in Outlook.
                    OAItem = Nothing
                Else
                    '--> nein: Daten des brimeVex-Termins in Outlook eintragen:
                    If Not outlookTerminWerteEintragen(OAItem, outlookClass, zeile, optionen) Then
                        ' A failed transfer asks the user; answering No leaves through Exit Try
                        ' with erg still False, while answering Yes falls through and the function
                        ' returns True despite the failure.
                        If aBMsgBoxX("Fehler beim Anlegen eines Outlook-Termins! Fortfahren?", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxResult.Yes, "", "", "", "", False, System.Windows.MessageBoxImage.None, False) = System.Windows.MessageBoxResult.No Then
                            Exit Try
                        End If
                    End If
                End If
            End If

            '--> Outlook Termin speichern:
            closeOutlookItem(OAItem, Outlook.OlInspectorClose.olDiscard)

            '--> abgleichen OK:
            erg = True

        Catch ex As Exception
            ' Any exception is reported through showError and the function returns False.
            showError(ex, 0, "")
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Copies date, time, reminder, location, privacy, categories, contact link, subject and notes
    ''' from the record onto an Outlook appointment, then calls setIDAndSave with the record's
    ''' actIDInstanz. Returns True also when the record has no Datum, in which case the item is left
    ''' untouched; returns False only if an exception is caught.
    ''' </summary>
    Public Function outlookTerminWerteEintragen(ByVal OAItem As Outlook.AppointmentItem, outlookClass As ClassOutlook, zeile As ClassObjektRecord, optionen As ClassOutlookImExportOptions) As Boolean
        Dim erg As Boolean = False
        Dim allDayEvent As Boolean = False
        Dim bemerkung As String = ""
        Dim kontaktZeile As ClassObjektRecord = Nothing
        Dim kurzinfo As String = ""
        Dim beschreibung As String = ""

        Try
            ' Datum is the only required value; end date, start time and end time are optional and
            ' are derived from it as below.
            Dim startDatum As Nullable(Of Date) = zeile.getValue("Datum")
            If Not startDatum.HasValue Then
                '--> kein Termindatum:
                erg = True
                Exit Try
            End If

            ' A missing end_date falls back to the start date, so a one-day appointment needs only
            ' Datum.
            Dim endeDatum As Nullable(Of Date) = zeile.getValue("end_date")
            If Not endeDatum.HasValue Then
                '--> kein Endedatum: Endedatum = Startdatum:
                endeDatum = startDatum
            End If

            ' Only the TimeOfDay of Uhrzeit and end_time is used; their date parts are ignored
            ' when they are merged into the start and end date.
            Dim startZeit As Nullable(Of Date) = zeile.getValue("Uhrzeit")
            Dim endeZeit As Nullable(Of Date) = zeile.getValue("end_time")

            '--> Uhrzeit von Ende leer, dann Uhrzeit von Start + 30 Minuten:
            If Not endeZeit.HasValue And startZeit.HasValue Then
                ' Example: Uhrzeit 14:00 with no end_time gives an end time of 14:30.
                endeZeit = startZeit.Value.AddMinutes(30)
            End If

            '--> Startdatum und Startzeit sowie Endedatum und Endezeit zusammenführen:
            If startZeit.HasValue Then
                ' Example: Datum day D with Uhrzeit 09:15 gives Start D 09:15; a record without
                ' Uhrzeit becomes all-day, and any end_time is then ignored because the merge
                ' happens only inside this branch.
                startDatum = startDatum.Value.Add(startZeit.Value.TimeOfDay)

                '--> Endezeit vorhanden?
                If endeZeit.HasValue Then
                    '--> ja: Datum und Uhrzeit das Ende zusammenführen:
                    endeDatum = endeDatum.Value.Add(endeZeit.Value.TimeOfDay)
                End If
            Else
                '--> nein: leere Uhrzeit, ganztägiger Termin:
                allDayEvent = True
            End If

            '--> allgemeine Termindaten eintragen:             
            OAItem.AllDayEvent = allDayEvent
            ' Start must be assigned before the reminder block, which computes
            ' ReminderMinutesBeforeStart from OAItem.Start.
            OAItem.Start = startDatum
            If endeDatum.HasValue Then
                If allDayEvent Then
                    ' All-day items end at midnight after the last day: Datum D and end_date D+2
                    ' without times give End D+3 00:00, spanning three days.
                    OAItem.End = endeDatum.Value.Date.AddDays(1)
                Else
                    ' For timed items endeZeit always has a value here, because a missing end_time
                    ' was already replaced by start plus 30 minutes.
                    OAItem.End = endeDatum
                End If
            End If
            ' Records of definition IDObjektTermineErledigt always get a reminder, whatever
            ' reminder_activated holds.
            OAItem.ReminderSet = (CBool(zeile.getValue("reminder_activated")) Or zeile.actDefinition.actIDObjekt = ModulObjTypConst.IDObjektTermineErledigt)

            '--> Erinnerungszeit in Minuten berechnen:
            If OAItem.ReminderSet Then
                ' The reminder instant is rebuilt from the date part of reminder_date and the
                ' hour, minute and second of reminder_time.
                Dim erinnerungsZeitpunkt As Date
                Dim erinnerungsDatum As Date = CDate(zeile.getValue("reminder_date"))
                Dim erinnerungsUhrzeit As Date = CDate(zeile.getValue("reminder_time"))
                Dim minutenDavor As Integer

                erinnerungsZeitpunkt = New Date(erinnerungsDatum.Year,
                                                erinnerungsDatum.Month,
                                                erinnerungsDatum.Day,
                                                erinnerungsUhrzeit.Hour,
                                                erinnerungsUhrzeit.Minute,
                                                erinnerungsUhrzeit.Second)

                ' Ticks is 0 only when both parts are at Date.MinValue midnight; that case is
                ' treated as no reminder time and yields the 15-minute fallback.
                If erinnerungsZeitpunkt.Ticks > 0 Then
                    ' Example: Start D 10:00 and reminder D 09:45 give 15 minutes; a reminder
                    ' after the start gives a negative value that is raised to 0.
                    minutenDavor = CInt(OAItem.Start.Subtract(erinnerungsZeitpunkt).TotalMinutes)
                    If minutenDavor < 0 Then
                        minutenDavor = 0
                    End If
                Else
                    minutenDavor = 15
                End If

                '--> setze Erinnerung:
                OAItem.ReminderMinutesBeforeStart = minutenDavor
            End If

            OAItem.Location = nzStr(zeile.getValue("Besprechungsort"))

            '--> Ist der Termin privat?
            If CBool(zeile.getValue("Privat")) Then
                '--> ja
                OAItem.Sensitivity = Outlook.OlSensitivity.olPrivate
            Else
                ' Non-private records reset Sensitivity to olNormal, so a private flag set earlier
                ' in Outlook is overwritten on every export.
                OAItem.Sensitivity = Outlook.OlSensitivity.olNormal
            End If

            '--> Kategorien setzen:
            OAItem.Categories = nzStr(zeile.getText("Kategorie", False))

            '--> Link zum Kontaktdatensatz herstellen:
            kontaktZeile = zeile.getObjektZeile("IDAdresse", True, False, deleteAuswahl.nurAktive)

            ' The link is attempted only when the item exposes a Links collection and IDAdresse
            ' resolves to an active record; kontaktZeile itself is used further down for subject
            ' and notes in any case.
            If Not OAItem.Links Is Nothing And Not kontaktZeile Is Nothing Then
                '--> Kontakt-Outlook-Datensatz suchen:
                Dim OCItem As Outlook.ContactItem

                ' No mapping list or folder is passed, so getKontaktLink resolves the definition's
                ' actAdressFeld, picks the contact folder from the options, and may create a new
                ' contact when actOutlookAdresseEinfügen is set.
                OCItem = getKontaktLink(outlookClass, zeile, optionen, Nothing, Nothing, "", Nothing)
                '--> Outlook-Kontakt-Datensatz finden?
                If Not OCItem Is Nothing Then
                    '--> ja: Kontakt anhängen:
                    OAItem.Links.Add(OCItem)
                End If
            End If

            '--> Termininformationen zusammensuchen:
            kurzinfo = nzStr(zeile.getValue("Kurzinfo"))
            If kurzinfo = "" Then
                ' Termintyp serves as the short text when Kurzinfo is empty; it is also written
                ' again as the Art line of the body below.
                kurzinfo = nzStr(zeile.getValue("Termintyp"))
            End If

            '--> Kontaktinformationen vorhanden?
            If Not kontaktZeile Is Nothing Then
                '--> ja: Termin-Kurzinfo dem Kontakt-Kurzinfo anhängen:
                beschreibung = kontaktZeile.getKurzinfo
            End If

            '--> Gibt es eine terminartbezogene Kurzinfo?
            If kurzinfo <> "" Then
                ' Example: contact Kurzinfo "A" and appointment text "B" give the subject "A; B";
                ' with no contact it is just "B", and with neither text the subject becomes empty.
                If beschreibung <> "" Then
                    '--> die terminartbezogene Kurzinfo wird dem Kontakt-Kurzinfo angehängt:
                    beschreibung &= "; "
                End If

                beschreibung &= kurzinfo
            End If

            OAItem.Subject = beschreibung

            '--> Notizen:
            bemerkung = Trim(nzStr(zeile.getValue("Termintyp")))
            If bemerkung <> "" Then
                ' The Art prefix is added only when Termintyp has text, so an empty type adds
                ' nothing to the body.
                bemerkung = "Art: " & bemerkung
            End If

            ' The contact block from getDatensatzInfoNotizen is added only with
            ' actKontaktInfosInOutlookNotizen set, and is separated from the Art line by one blank
            ' line.
            If Not kontaktZeile Is Nothing And optionen.actKontaktInfosInOutlookNotizen Then
                If bemerkung <> "" Then
                    bemerkung &= vbCrLf & vbCrLf
                End If
                bemerkung &= getDatensatzInfoNotizen(kontaktZeile)
            End If

            '--> sonstige Notizen:
            Dim notiz As String

            notiz = Trim(nzStr(zeile.getText("Notizen", False)))
            If notiz <> "" Then
                If bemerkung <> "" Then
                    ' The Notizen heading with its extra line breaks appears only when something
                    ' precedes the notes; a body holding notes alone carries no heading.
                    bemerkung &= vbCrLf & vbCrLf & vbCrLf & "Notizen:" & vbCrLf & vbCrLf
                End If
                bemerkung &= notiz
            End If

            ' Body is replaced as a whole, so text typed directly into the Outlook item is lost on
            ' each export.
            OAItem.Body = bemerkung

            '--> OID in benutzerdefiniertem Feld eintragen:
            setIDAndSave(OAItem, zeile.actIDInstanz)

            '--> abgleichen OK:
            erg = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Builds a labelled, line-per-field text block from the address record's name, address, phone
    ''' and e-mail fields for an appointment body. Empty fields are skipped without leaving blank
    ''' lines, and the block gets the Kontakt-Informationen heading only when at least one field has
    ''' text; otherwise it returns an empty string, as it also does after an exception.
    ''' </summary>
    Private Function getDatensatzInfoNotizen(zeile As ClassObjektRecord) As String
        Dim erg As String = ""
        Dim anrede As String
        Dim name As String
        Dim vorname As String
        Dim strasse As String
        Dim plz As String
        Dim ort As String
        Dim telefon1 As String
        Dim telefon2 As String
        Dim mobil As String
        Dim mobilFirma As String
        Dim eMail As String
        Dim eMailFirma As String

        '--> Initialisierung:
        getDatensatzInfoNotizen = ""

        Try
            '--> generelle Adressdaten auslesen:
            anrede = nzStr(zeile.getValue("Anrede"))
            name = nzStr(zeile.getValue("Name"))
            vorname = nzStr(zeile.getValue("Vorname"))
            strasse = nzStr(zeile.getValue("Straße"))
            plz = nzStr(zeile.getValue("PLZ"))
            ort = nzStr(zeile.getValue("Ort"))

            telefon1 = nzStr(zeile.getValue("Telefon1"))
            telefon2 = nzStr(zeile.getValue("Telefon2"))
            mobil = nzStr(zeile.getValue("Mobiltelefon"))
            mobilFirma = nzStr(zeile.getValue("MobiltelefonFirma"))

            eMail = nzStr(zeile.getValue("email"))
            eMailFirma = nzStr(zeile.getValue("emailFirma"))

            '--> anhängen-Datum eintragen:
            If anrede <> "" Then
                ' Each following field adds vbCrLf only when erg already holds text, so whichever
                ' field comes first starts the block without a leading break.
                erg = "Anrede: " & anrede
            End If

            If name <> "" Then
                If erg <> "" Then
                    erg &= vbCrLf
                End If
                erg &= "Name: " & name
            End If

            If vorname <> "" Then
                If erg <> "" Then
                    erg &= vbCrLf
                End If
                erg &= "Vorname: " & vorname
            End If

            If strasse <> "" Then
                If erg <> "" Then
                    erg &= vbCrLf
                End If
                erg &= "Straße: " & strasse
            End If

            If plz <> "" Then
                If erg <> "" Then
                    erg &= vbCrLf
                End If
                erg &= "PLZ: " & plz
            End If

            If ort <> "" Then
                If erg <> "" Then
                    erg &= vbCrLf
                End If
                erg &= "Ort: " & ort
            End If

            If telefon1 <> "" Then
                If erg <> "" Then
                    erg &= vbCrLf
                End If
                erg &= "Telefon: " & telefon1
            End If

            If telefon2 <> "" Then
                If erg <> "" Then
                    erg &= vbCrLf
                End If
                ' Telefon2 is labelled as the company phone, matching
                ' outlookKontaktDatenEintragen, which maps Telefon2 to BusinessTelephoneNumber.
                erg &= "Telefon Firma: " & telefon2
            End If

            If mobil <> "" Then
                If erg <> "" Then
                    erg &= vbCrLf
                End If
                erg &= "Mobiltelefon: " & mobil
            End If

            If mobilFirma <> "" Then
                If erg <> "" Then
                    erg &= vbCrLf
                End If
                erg &= "Mobiltelefon Firma: " & mobilFirma
            End If

            If eMail <> "" Then
                If erg <> "" Then
                    erg &= vbCrLf
                End If
                erg &= "E-Mail: " & eMail
            End If

            If eMailFirma <> "" Then
                If erg <> "" Then
                    erg &= vbCrLf
                End If
                erg &= "E-Mail Firma: " & eMailFirma
            End If

            If erg <> "" Then
                ' Example: only Name and Ort set gives the heading, a blank line, then the Name
                ' line and the Ort line.
                erg = "Kontakt-Informationen:" & vbCrLf & vbCrLf & erg
            End If

            getDatensatzInfoNotizen = erg

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Looks for an Outlook item that matches the record and returns it through ergItem. The return
    ''' value and the result are separate: True with ergItem Nothing means the search ran and found
    ''' nothing, while False means no folders were available or an exception occurred. Callers may
    ''' pass folders and mailFelder so that the folder lookup and the e-mail property query are not
    ''' repeated for each record.
    ''' </summary>
    Public Function findOutlookDatensatz(outlookClass As ClassOutlook, zeile As ClassObjektRecord, ByRef ergItem As Object,
                                         Optional folders As Collection = Nothing, Optional mailFelder As Collection = Nothing) As Boolean

        findOutlookDatensatz = False
        Dim rootIdentifier As String
        Dim mainIdentifier As String
        Dim outlookItemType As Outlook.OlItemType
        Dim filter As String = ""

        Try
            '--> Initialisierung:
            ergItem = Nothing

            '--> welcher Objekttyp ist für den Kontakt zuständig?
            rootIdentifier = zeile.actDefinition.actIDRootObjekt

            ' The item type follows the definition's root object, and for the appointments/tasks
            ' root also its main group; a definition matching none of these cases leaves
            ' outlookItemType at its default value 0, and the search then uses only the ID filter.
            Select Case rootIdentifier
                Case ModulObjTypConst.IDObjektAdressen
                    '--> ClassKontakte ist zuständig:
                    outlookItemType = Outlook.OlItemType.olContactItem
                Case ModulObjTypConst.IDObjektAufgabenTermine
                    '--> ClassTermine ist zuständig:
                    mainIdentifier = zeile.actDefinition.actIDHauptGruppe
                    Select Case mainIdentifier
                        Case ModulObjTypConst.IDObjektTermine
                            '--> Termine:
                            outlookItemType = Outlook.OlItemType.olAppointmentItem
                        Case ModulObjTypConst.IDObjektAufgaben
                            '--> Aufgabe ist zuständig:
                            outlookItemType = Outlook.OlItemType.olTaskItem
                    End Select
            End Select

            '--> Suche beginnen:
            '--> ist ein Kontakt zuständig, dann nach E-Mail-Adressen, brimeVexID
            '    und Adressdaten suchen:
            If outlookItemType = Outlook.OlItemType.olContactItem Then
                Dim eigenschaft As String
                Dim eMailAdresse As String
                Dim abgleichSelektion As String

                '--> E-Mail-Felder des Objektes durchlaufen und daraus den Suchfilter aufbauen:
                If mailFelder Is Nothing Then
                    ' getMailFelder returns the cached property names; for each one that the
                    ' record's definition also has, the cleaned address becomes three conditions,
                    ' one per Outlook e-mail slot.
                    mailFelder = getMailFelder(zeile.actApplikation)
                End If

                For Each eigenschaft In mailFelder
                    '--> existiert die Eigenschaft?
                    If Not zeile.actDefinition.findEigenschaft(eigenschaft, False) Is Nothing Then
                        '--> ja: E-Mail-Adresse feststellen:
                        eMailAdresse = checkMailAdresse(nzStr(zeile.getValue(eigenschaft)))

                        '--> Suchfilter erstellen:
                        If eMailAdresse <> "" Then
                            If filter <> "" Then
                                filter &= " OR "
                            End If

                            ' Example: two filled mail properties yield six conditions joined by
                            ' OR, so a contact matches if any of its three slots holds either
                            ' address.
                            filter &=
                                getDASLFilterOutlook("contacts", "email1", eMailAdresse, dbFeldTyp.typText, "=", "urn:schemas:") & " OR " &
                                getDASLFilterOutlook("contacts", "email2", eMailAdresse, dbFeldTyp.typText, "=", "urn:schemas:") & " OR " &
                                getDASLFilterOutlook("contacts", "email3", eMailAdresse, dbFeldTyp.typText, "=", "urn:schemas:")
                        End If
                    End If
                Next

                '--> Filter vervollständigen:
                filter = appendBedingung(filter, getDorbenexIDFilterOutlook(zeile.actIDInstanz), "OR")

                '--> Adressdatenfelder auf eine Abgleichs-Selektion überprüfen:
                abgleichSelektion = getAbgleichSelektionOutlookAdressen(zeile)

                ' The ID conditions and the address-data group are joined to the e-mail conditions
                ' with OR, so a contact is found by e-mail, by stored ID or by matching name and
                ' address data.
                If abgleichSelektion <> "" Then
                    filter = appendBedingung(filter, abgleichSelektion, "OR")
                End If

            Else
                '--> ist kein Kontakt-Objekt:
                '--> nur nach der brimeVexID suchen:
                filter = getDorbenexIDFilterOutlook(zeile.actIDInstanz)
            End If

            '--> wurden bereits die aktuellen Outlook-Ordner übergeben?
            If folders Is Nothing Then
                '--> nein: Ordner ermitteln:
                folders = outlookClass.getFolders(outlookItemType)
                ' Without folders for this item type the method leaves with False and ergItem
                ' Nothing.
                If folders Is Nothing Then
                    '--> es gibt keine passenden Ordner:
                    Exit Try
                End If
            End If

            ' The Deleted Items folder is fetched once before the loop, so that matches lying
            ' there can be rejected by comparing EntryIDs.
            Dim folder As Outlook.MAPIFolder
            Dim OItems As Outlook.Items
            Dim item As Object
            Dim dorbenexID As String
            Dim ElternFolder As Outlook.MAPIFolder
            Dim defaultFolder As Outlook.MAPIFolder

            '--> Papierkorb-Ordner ermitteln:
            defaultFolder = outlookClass.getNamespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderDeletedItems)

            '--> in allen Ordnern suchen, ob es den Datensatz schon gibt:
            For Each folder In folders
                '--> Outlook-Ordner überprüfen auf Datensatzvorhandensein:
                If folder.Items.Count > 0 Then
                    '--> Outlook-Ordner enthält Termine/Adressen. Suche nach dem passenden Datensatz:
                    OItems = outlookClass.getItems(folder, "@SQL=" & filter, "", False)

                    ' Only the first item returned per folder is examined; if it belongs to
                    ' another record, the folder is passed over even if a later item would fit.
                    If OItems.Count > 0 Then
                        item = OItems.GetFirst
                        dorbenexID = getDorbenexID(zeile.actApplikation, item, zeile.actDefinition)

                        ' An item that carries no ID or this record's ID is accepted; Option
                        ' Compare Text makes the ID comparison case-insensitive.
                        If dorbenexID = "" Or dorbenexID = zeile.actIDInstanz Then
                            '--> es wurde ein Datensatz mit gleicher brimeVexID oder ohne brimeVexID gefunden.

                            '--> welcher Outlook-Ordner gehört zu dem Datensatz?
                            ElternFolder = getOutlookParent(item)
                            '--> Datensatz darf nicht im Papierkorb liegen:
                            If ElternFolder Is Nothing OrElse (checkFolderZugriff(ElternFolder) AndAlso ElternFolder.EntryID <> defaultFolder.EntryID) Then
                                ' An item without a parent folder is accepted; otherwise its
                                ' folder must have a readable EntryID according to
                                ' checkFolderZugriff and must not be Deleted Items. The first
                                ' accepted item ends the search across all folders.
                                ergItem = item
                                Exit For
                            End If

                        End If
                        '--> anderenfalls kein Handlungsbedarf:
                    End If
                End If
            Next

            ' Reached also when nothing matched, so True does not imply that ergItem was set.
            findOutlookDatensatz = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns the Outlook contact for the address referenced by adressFeld, or Nothing. The
    ''' address comes from adressFeld or, when that is empty, from the definition's actAdressFeld;
    ''' the loaded record is handed back through the ByRef adressZeile. Lookup order: the
    ''' zuordnungsListe entry keyed by the address record's actIDInstanz, then a folder search via
    ''' findOutlookDatensatz, then creation of a new contact when actOutlookAdresseEinfügen is set
    ''' and a contact folder is known.
    ''' </summary>
    Public Function getKontaktLink(outlookclass As ClassOutlook, zeile As ClassObjektRecord, optionen As ClassOutlookImExportOptions,
                                    zuordnungsListe As Collection, Optional ByRef adressZeile As ClassObjektRecord = Nothing,
                                    Optional adressFeld As String = "", Optional outlookContactFolder As Outlook.MAPIFolder = Nothing) As Outlook.ContactItem
        Dim OCItem As Outlook.ContactItem
        Dim folder As Collection = Nothing
        Dim info As ClassOutlookInfo
        Dim kontaktItem As Object = Nothing

        getKontaktLink = Nothing

        Try
            '--> Überprüfung:
            If adressFeld = "" Then
                '--> Standardmäßig ist ein einziges Adressfeld vorhanden: idHaupadresse
                adressFeld = zeile.actDefinition.actAdressFeld
            End If

            ' Definitions without an address field produce no link.
            If adressFeld = "" Then
                '--> kein Adressfeld => kein Kontakt-Item-Objekt:
                Exit Try
            End If

            '--> Kontakt-Datenzeile laden:
            adressZeile = zeile.getObjektZeile(adressFeld, True, False, deleteAuswahl.nurAktive)
            If Not adressZeile Is Nothing Then
                If Not adressZeile Is Nothing Then
                    ' Only an active, not deleted address record gets a link; the circular check
                    ' that follows examines zeile, the referencing record, not the address record.
                    If Not adressZeile.getDeleted Then
                        '--> prüfen auf Zirkelbezug bei Hauptadress-Link:
                        If Not checkHauptadresseZirkelBezugVorhanden(zeile) Then
                            '--> Link zum Kontaktdatensatz in Outlook herstellen:

                            OCItem = Nothing
                            '--> im Array schauen, ob es schon einen passenden Kontakt gibt:
                            If Not zuordnungsListe Is Nothing Then
                                ' zuordnungsListe maps address IDs to ClassOutlookInfo entries; a
                                ' hit resolves the contact directly from its stored actEntryID
                                ' without a folder search.
                                If zuordnungsListe.Contains(adressZeile.actIDInstanz) Then
                                    info = zuordnungsListe.Item(adressZeile.actIDInstanz)
                                    OCItem = outlookclass.getItemFromID(info.actEntryID)
                                End If
                            End If

                            ' A folder passed in by the caller wins; otherwise
                            ' actOutlookAdresseEinfügenIn selects a folder by ID, and an empty
                            ' option falls back to the default contacts folder.
                            If outlookContactFolder Is Nothing Then
                                If optionen.actOutlookAdresseEinfügenIn = "" Then
                                    outlookContactFolder = outlookclass.getDefaultFolder(Outlook.OlDefaultFolders.olFolderContacts)
                                Else
                                    outlookContactFolder = outlookclass.getFolderFromID(optionen.actOutlookAdresseEinfügenIn)
                                End If
                            End If

                            '--> Kontakt-Outlook-Datensatz suchen:
                            If OCItem Is Nothing Then
                                '--> wenn kein Outlook-Kontakt-Ordner angegeben, dann keine Suche nach dem Adressordner!
                                folder = getFoldersByType(outlookContactFolder, outlookclass, Outlook.OlItemType.olContactItem, optionen)
                                ' A failed search (False) ends the method with Nothing, and no new
                                ' contact is created; a search that simply found nothing continues
                                ' to the creation step.
                                If Not findOutlookDatensatz(outlookclass, adressZeile, kontaktItem, folder, Nothing) Then
                                    Exit Try
                                End If
                                OCItem = kontaktItem
                            End If

                            '--> ggfs. neuen Kontakt schaffen:
                            If OCItem Is Nothing And optionen.actOutlookAdresseEinfügen And Not outlookContactFolder Is Nothing Then
                                ' The new contact is filled by outlookKontaktDatenEintragen with
                                ' the same mapping list, which in turn calls getKontaktLink for
                                ' that contact's own main address; the getVater-based circular
                                ' check above runs before each such step.
                                OCItem = outlookclass.createItem(outlookContactFolder)
                                outlookKontaktDatenEintragen(adressZeile, OCItem, outlookclass, outlookContactFolder, optionen, zuordnungsListe)
                            End If

                            '--> kein Outlook-Datensatz zu der brimeVex-Adresse vorhanden, deshalb
                            '    kein Link einfügen:
                            getKontaktLink = OCItem
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Writes the address record's fields onto an Outlook contact, links the contact to its
    ''' main-address contact, records that link in zuordnungsListe, and finally calls setIDAndSave
    ''' with the record's actIDInstanz. Returns True only if every step ran without exception.
    ''' Postfach, Beruf, Arbeitgeber, Geschlecht, Geburtsdatum and Foto are first checked with
    ''' findEigenschaft because the definition may lack them; the other fields are read directly.
    ''' </summary>
    Public Function outlookKontaktDatenEintragen(zeile As ClassObjektRecord, OCItem As Outlook.ContactItem, outlookClass As ClassOutlook, outlookContactFolder As Outlook.MAPIFolder,
                                                 optionen As ClassOutlookImExportOptions, zuordnungsListe As Collection) As Boolean
        Dim eMail As String
        Dim eMailFirma As String
        Dim gebDatum As Nullable(Of Date)
        Dim geschlecht As Outlook.OlGender = Outlook.OlGender.olUnspecified
        Dim privates As String
        Dim mobil As String
        Dim dienst As String
        Dim mobilFirma As String
        Dim faxPrivat As String
        Dim faxDienst As String
        Dim adressZeile As ClassObjektRecord
        Dim optFeldname As String
        Dim kontaktLink As Outlook.ContactItem
        Dim kontaktInfo As ClassOutlookInfo = Nothing

        outlookKontaktDatenEintragen = False

        Try
            '--> generelle Adressdaten auslesen:
            OCItem.Title = nzStr(zeile.getValue("Anrede"))
            OCItem.LastName = nzStr(zeile.getValue("Name"))
            OCItem.FirstName = nzStr(zeile.getValue("Vorname"))
            OCItem.Suffix = nzStr(zeile.getValue("Zusatz1"))

            OCItem.MailingAddressStreet = nzStr(zeile.getValue("Straße"))
            OCItem.MailingAddressPostalCode = nzStr(zeile.getValue("PLZ"))
            OCItem.MailingAddressCity = nzStr(zeile.getValue("Ort"))

            '--> Kommentare als Notiz:
            OCItem.Body = nzStr(zeile.getText("Notizen", False))

            '--> Telefonnummern bereinigen?
            If optionen.actTelNrOhneSonderzeichen Then
                '--> ja:
                privates = telefonNummerBereinigen(nzStr(zeile.getValue("Telefon1")), False, False)
                ' With actTelNrOhneSonderzeichen set, all six phone and fax values pass through
                ' telefonNummerBereinigen; otherwise they are copied as stored.
                mobil = telefonNummerBereinigen(nzStr(zeile.getValue("Mobiltelefon")), False, False)
                faxPrivat = telefonNummerBereinigen(nzStr(zeile.getValue("Telefax")), False, False)
                dienst = telefonNummerBereinigen(nzStr(zeile.getValue("Telefon2")), False, False)
                mobilFirma = telefonNummerBereinigen(nzStr(zeile.getValue("MobiltelefonFirma")), False, False)
                faxDienst = telefonNummerBereinigen(nzStr(zeile.getValue("TelefaxFirma")), False, False)
            Else
                '--> nein:
                privates = nzStr(zeile.getValue("Telefon1"))
                mobil = nzStr(zeile.getValue("Mobiltelefon"))
                faxPrivat = nzStr(zeile.getValue("Telefax"))
                dienst = nzStr(zeile.getValue("Telefon2"))
                mobilFirma = nzStr(zeile.getValue("MobiltelefonFirma"))
                faxDienst = nzStr(zeile.getValue("TelefaxFirma"))
            End If

            ' Telefon1 and Telefax go to the home fields, Telefon2 and TelefaxFirma to the
            ' business fields, and MobiltelefonFirma goes to Business2TelephoneNumber.
            OCItem.HomeTelephoneNumber = privates

            OCItem.MobileTelephoneNumber = mobil
            OCItem.HomeFaxNumber = faxPrivat

            OCItem.BusinessTelephoneNumber = dienst
            OCItem.Business2TelephoneNumber = mobilFirma
            OCItem.BusinessFaxNumber = faxDienst

            OCItem.PersonalHomePage = nzStr(zeile.getValue("Internet"))
            OCItem.BusinessHomePage = nzStr(zeile.getValue("InternetFirma"))

            '--> optionale Daten übertragen?
            optFeldname = "Postfach"
            ' Optional properties are written only when the definition has them, so an existing
            ' Outlook value is left as it is for definitions without that property.
            If Not zeile.actDefinition.findEigenschaft(optFeldname, False) Is Nothing Then
                OCItem.MailingAddressPostOfficeBox = nzStr(zeile.getValue(optFeldname))
            End If

            optFeldname = "Beruf"
            If Not zeile.actDefinition.findEigenschaft(optFeldname, False) Is Nothing Then
                OCItem.Profession = nzStr(zeile.getValue(optFeldname))
            End If

            optFeldname = "Arbeitgeber"
            If Not zeile.actDefinition.findEigenschaft(optFeldname, False) Is Nothing Then
                OCItem.CompanyName = nzStr(zeile.getValue(optFeldname))
            End If

            optFeldname = "Geschlecht"
            If Not zeile.actDefinition.findEigenschaft(optFeldname, False) Is Nothing Then
                ' Under Option Compare Text these comparisons ignore case; any other text,
                ' including empty, yields olUnspecified.
                Dim sex As String = nzStr(zeile.getValue(optFeldname))
                If sex = "weiblich" Then
                    geschlecht = Outlook.OlGender.olFemale
                ElseIf sex = "männlich" Then
                    geschlecht = Outlook.OlGender.olMale
                Else
                    geschlecht = Outlook.OlGender.olUnspecified
                End If
            End If
            ' Gender is assigned even when the definition has no Geschlecht property, so such
            ' exports set it to olUnspecified.
            OCItem.Gender = geschlecht

            '--> E-Mail-Feld überprüfen, ob ein gültiges Format vorliegt:
            eMail = checkMailAdresse(nzStr(zeile.getValue("eMail")))

            ' An address is added only when it is not already in one of the three slots (compared
            ' without case); it goes into the first empty slot and is dropped when all three are
            ' filled, and existing addresses are not removed. Example: Email1 holds x and Email2
            ' is empty, so eMail y goes to Email2, and an eMailFirma of x is then skipped as a
            ' duplicate.
            If eMail <> "" And eMail <> OCItem.Email1Address And eMail <> OCItem.Email2Address And eMail <> OCItem.Email3Address Then
                If OCItem.Email1Address = "" Then
                    OCItem.Email1Address = eMail
                ElseIf OCItem.Email2Address = "" Then
                    OCItem.Email2Address = eMail
                ElseIf OCItem.Email3Address = "" Then
                    OCItem.Email3Address = eMail
                End If
            End If

            ' The company address is handled after the private one, so it takes the next free slot
            ' after eMail has been placed.
            eMailFirma = checkMailAdresse(nzStr(zeile.getValue("eMailFirma")))

            If eMailFirma <> "" And eMailFirma <> OCItem.Email1Address And eMailFirma <> OCItem.Email2Address And eMailFirma <> OCItem.Email3Address Then
                If OCItem.Email1Address = "" Then
                    OCItem.Email1Address = eMailFirma
                ElseIf OCItem.Email2Address = "" Then
                    OCItem.Email2Address = eMailFirma
                ElseIf OCItem.Email3Address = "" Then
                    OCItem.Email3Address = eMailFirma
                End If
            End If

            '--> optionale (per Voreinstellung abzuholende) Daten übertragen?
            If optionen.actGeburtsdatumÜbertragen Then
                optFeldname = "Geburtsdatum"
                If Not zeile.actDefinition.findEigenschaft(optFeldname, False) Is Nothing Then
                    ' Birthday is touched only with actGeburtsdatumÜbertragen set and a non-empty
                    ' value; an empty Geburtsdatum leaves the Outlook birthday as it was.
                    gebDatum = zeile.getValue(optFeldname)
                    If gebDatum.HasValue Then
                        OCItem.Birthday = gebDatum
                    End If
                End If
            End If

            optFeldname = "Foto"
            If Not zeile.actDefinition.findEigenschaft(optFeldname, False) Is Nothing Then
                Dim fotoGuid As String = nzStr(zeile.getValue(optFeldname))
                Dim dokument As ClassDokument

                If fotoGuid <> "" Then
                    ' The Foto value is passed to getDokument of the application's document
                    ' manager; the picture is added only when that document's file exists.
                    dokument = optionen.getApplikation.actDokumentenVerwaltung.getDokument(fotoGuid)

                    If Not dokument Is Nothing Then
                        If existDatei(dokument.getDatei(Nothing)) Then
                            OCItem.AddPicture(dokument.getDatei(Nothing))
                        End If
                    End If
                End If
            End If

            '--> Link zum Kontaktdatensatz in Outlook herstellen:
            '--> im Array schauen, ob es schon einen passenden Kontakt gibt:
            If Not OCItem.Links Is Nothing Then
                ' adressZeile is reset because getKontaktLink fills it ByRef with the main-address
                ' record, which serves below as the key into zuordnungsListe.
                adressZeile = Nothing

                ' IDHauptadresse is passed explicitly, and outlookContactFolder is forwarded so
                ' that getKontaktLink does not resolve the folder from the options again.
                kontaktLink = getKontaktLink(outlookClass, zeile, optionen, zuordnungsListe, adressZeile, "IDHauptadresse", outlookContactFolder)
                '--> Outlook-Kontakt-Datensatz finden?
                If Not kontaktLink Is Nothing Then
                    '--> ja: Kontakt anhängen:
                    If Not zuordnungsListe Is Nothing Then
                        ' An entry that already exists for the main address is refreshed in place;
                        ' otherwise a new ClassOutlookInfo is added under the main address's
                        ' actIDInstanz, so later getKontaktLink calls find the contact by EntryID.
                        If zuordnungsListe.Contains(adressZeile.actIDInstanz) Then
                            kontaktInfo = zuordnungsListe.Item(adressZeile.actIDInstanz)
                        End If
                    End If

                    Dim info As String = getInfoOutlook(kontaktLink)
                    Dim abgleichStatus As abgleichStatusx = getAbgleichStatus(adressZeile, kontaktLink)

                    If Not zuordnungsListe Is Nothing Then
                        If kontaktInfo Is Nothing Then
                            kontaktInfo = New ClassOutlookInfo(info, kontaktLink.EntryID, abgleichStatus)
                            zuordnungsListe.Add(kontaktInfo, adressZeile.actIDInstanz)
                        Else
                            kontaktInfo.setValues(info, kontaktLink.EntryID, abgleichStatus)
                        End If
                    End If

                    ' The linked contact's inspector is closed with olDiscard before the contact
                    ' is added to Links.
                    closeOutlookItem(kontaktLink, Outlook.OlInspectorClose.olDiscard)

                    OCItem.Links.Add(kontaktLink)
                End If
            End If

            '--> OID in benutzerdefiniertem Feld eintragen:
            setIDAndSave(OCItem, zeile.actIDInstanz)

            '--> abgleichen OK:
            outlookKontaktDatenEintragen = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Returns the names of the address properties flagged with the e-mail command; they are read
    ''' once from the database and then served from actEMailFelder. The applikation argument is used
    ''' only on the first call; later calls return the cached collection whatever is passed.
    ''' </summary>
    Public Function getMailFelder(applikation As dalteVio.ClassApplikation) As Collection
        Dim erg As Collection = Nothing
        Dim kontaktListe As ClassObjektRecordset
        Dim objektDefinition As ClassObjektDefinition
        Dim bedingung As String
        Dim zeile As ClassObjektRecord
        Dim feldname As String

        getMailFelder = Nothing

        Try
            If actEMailFelder Is Nothing Then
                actEMailFelder = New Collection
                objektDefinition = applikation.getObjektDefinition(ModulObjTypConst.IDObjektEigenschaften, True)
                ' Selects non-deleted property records whose IDcommand equals
                ' typBefehl.befehlEMail and whose owning object maps to the Data_Adressen table;
                ' CInt turns the enum into its number, which is then quoted as text.
                bedingung = "system_delete_at IS NULL AND IDcommand='" & CInt(typBefehl.befehlEMail) & "' AND (SELECT table_name FROM Objects WHERE Properties.IDObject=Objects.system_ID)='Data_Adressen'"
                kontaktListe = applikation.loadRecords(objektDefinition, "bound_on", bedingung, "bound_on", 0, True, deleteAuswahl.nurAktive, Nothing, Nothing)

                '--> Liste durchgehen und prüfen, ob der Eigenschaftsname schon im Cache-Array ist:
                If kontaktListe Is Nothing Then
                    ' The cache object already exists at this point, so when loadRecords returns
                    ' Nothing this call returns Nothing, while later calls get the empty cached
                    ' collection without a new query.
                    Exit Try
                End If

                For Each zeile In kontaktListe
                    '--> gibt es die Eigenschaft bereits im Array?
                    feldname = nzStr(zeile.getValue("bound_on"))

                    ' Each name is stored under itself as key, so a property name bound by several
                    ' records appears once; Collection keys compare without regard to case.
                    If Not actEMailFelder.Contains(feldname) Then
                        actEMailFelder.Add(feldname, feldname)
                    End If
                Next
            End If

            '--> Cache-Eigenschafteninformationen errechnet:
            erg = actEMailFelder
            getMailFelder = erg

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Builds a DASL condition that finds an Outlook contact by personal data. It returns an empty
    ''' string unless Name, PLZ and Ort are all filled, or Vorname, Anrede and Geburtsdatum are all
    ''' filled; Anrede and Geburtsdatum are read only if the definition has them.
    ''' </summary>
    Public Function getAbgleichSelektionOutlookAdressen(zeile As ClassObjektRecord) As String
        Dim anrede As String
        Dim familienName As String
        Dim name As String
        Dim plz As String
        Dim ort As String
        Dim geburtsdatum As Object = Nothing
        Dim filter As String = ""

        '--> Initialisierung:
        getAbgleichSelektionOutlookAdressen = ""
        anrede = ""

        Try
            '--> Daten extrahieren:
            familienName = nzStr(zeile.getValue("Name"))
            name = nzStr(zeile.getValue("Vorname"))
            plz = nzStr(zeile.getValue("PLZ"))
            ort = nzStr(zeile.getValue("Ort"))
            If Not zeile.actDefinition.findEigenschaft("Anrede", False) Is Nothing Then
                anrede = nzStr(zeile.getValue("Anrede"))
            End If
            If Not zeile.actDefinition.findEigenschaft("Geburtsdatum", False) Is Nothing Then
                geburtsdatum = zeile.getValue("Geburtsdatum")
            End If

            '--> überprüfen, ob Name, PLZ und Ort oder Vorname, Anrede und Geburtsdatum vorhanden sind:
            If Not (familienName <> "" And plz <> "" And ort <> "") And Not (name <> "" And anrede <> "" And Not isNullObj(geburtsdatum)) Then
                ' Example: Name and PLZ without Ort, and no birthday, satisfy neither set, so no
                ' address selection is built.
                Exit Try
            End If

            '--> Filter aufbauen:
            If anrede <> "" Then
                ' The title condition also accepts an empty Outlook title, so contacts stored
                ' without a salutation still match.
                filter &= "(" & getDASLFilterOutlook("contacts", "title", anrede, dbFeldTyp.typText, "=", "urn:schemas:") & " OR " & getDASLFilterOutlook("contacts", "title", "", dbFeldTyp.typText, "=", "urn:schemas:") & ")"
            End If

            If familienName <> "" Then
                If filter <> "" Then
                    filter &= " AND "
                End If
                ' All present fields are joined with AND, including those the check above does not
                ' require. Example: Anrede, Name, PLZ and Ort give (title equals Anrede OR title
                ' empty) AND sn AND mailingpostalcode AND mailingcity.
                filter &= getDASLFilterOutlook("contacts", "sn", familienName, dbFeldTyp.typText, "=", "urn:schemas:")
            End If

            If name <> "" Then
                If filter <> "" Then
                    filter &= " AND "
                End If
                filter &= getDASLFilterOutlook("contacts", "givenname", name, dbFeldTyp.typText, "=", "urn:schemas:")
            End If
            If plz <> "" Then
                If filter <> "" Then
                    filter &= " AND "
                End If
                filter &= getDASLFilterOutlook("contacts", "mailingpostalcode", plz, dbFeldTyp.typText, "=", "urn:schemas:")
            End If
            If ort <> "" Then
                If filter <> "" Then
                    filter &= " AND "
                End If
                filter &= getDASLFilterOutlook("contacts", "mailingcity", ort, dbFeldTyp.typText, "=", "urn:schemas:")
            End If
            If Not isNullObj(geburtsdatum) Then
                If filter <> "" Then
                    filter &= " AND "
                End If
                ' The birthday is passed as typDatum, so getDASLFilterOutlook formats it without a
                ' time and without UTC conversion.
                filter &= getDASLFilterOutlook("contacts", "bday", geburtsdatum, dbFeldTyp.typDatum, "=", "urn:schemas:")
            End If

            getAbgleichSelektionOutlookAdressen = filter

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns one DASL comparison made of a quoted property path, the operator and a literal. The
    ''' path is schemaVorsatz plus schema plus a colon plus feld, unless schema starts with http:,
    ''' in which case schema is used as given and feld is appended directly. Example: schema
    ''' contacts and feld sn with the default prefix give "urn:schemas:contacts:sn" followed by =
    ''' and the quoted value. An empty feld yields an empty string.
    ''' </summary>
    Public Function getDASLFilterOutlook(schema As String,
                                                feld As String, wert As Object, datentyp As dbFeldTyp, Optional vergleichsOperator As String = "=",
                                                Optional schemaVorsatz As String = "urn:schemas:") As String
        Dim bedingung As String = ""
        Dim datumWert As DateTime

        getDASLFilterOutlook = ""

        Try
            If feld = "" Then
                '--> kein Feld => kein Filter:
                Exit Try
            End If

            '--> Wert für DAV
            Select Case datentyp
                Case dbFeldTyp.typDatum
                    If isNull(wert, dbFeldTyp.typDatum) Then
                        bedingung = "''"
                    Else
                        ' Plain dates are written as month name, day and year in quotes; an empty
                        ' date compares against ''.
                        bedingung = "'" & Format(wert, "MMMM d, yyyy") & "'"
                    End If
                Case dbFeldTyp.typDatumUhrzeit
                    If isNull(wert, dbFeldTyp.typDatumUhrzeit) Then
                        bedingung = "''"
                    Else
                        datumWert = CDate(wert)
                        ' Date-time values are converted to UTC before being formatted to minute
                        ' precision; plain typDatum values are not converted.
                        datumWert = datumWert.ToUniversalTime
                        bedingung = "'" & Format(datumWert, "MMMM d, yyyy HH:mm") & "'"
                    End If
                Case Else
                    ' All other types are rendered by objToSqlConst with a single quote as
                    ' delimiter.
                    bedingung = objToSqlConst(wert, datentyp, False, "'")
            End Select

            '--> Schema-Property-Message richtig eintragen (s. auch unter https://msdn.microsoft.com/en-us/library/bb147485.aspx):
            If Not schema.StartsWith("http:") Then
                schema = schemaVorsatz & schema
                ' With an empty prefix the schema alone gets the colon, as in
                ' getFilterÄnderungsdatum, where DAV and getlastmodified become
                ' "DAV:getlastmodified".
                If schema <> "" Then
                    schema &= ":"
                End If
            End If

            getDASLFilterOutlook = """" & schema & feld & """" & vergleichsOperator & bedingung

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Builds two OR-joined conditions on one ID: the current property under the
    ''' urn:schemas:contacts: path and the older property under the http schema path passed below.
    ''' An empty ID gives an empty string.
    ''' </summary>
    Public Function getDorbenexIDFilterOutlook(IDInstanz As String) As String
        getDorbenexIDFilterOutlook = ""

        Try
            If IDInstanz = "" Then
                Exit Try
            End If

            getDorbenexIDFilterOutlook =
                getDASLFilterOutlook("contacts", brimeVexIDFeldDASL, IDInstanz, dbFeldTyp.typText, "=", "urn:schemas:") & " OR " &
                getDASLFilterOutlook("http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/", oldbrimeVexIDFeld, IDInstanz, dbFeldTyp.typText, "=", "urn:schemas:")

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns a condition that matches items modified after datum, on DAV:getlastmodified with the
    ''' value converted to UTC; no value gives an empty string.
    ''' </summary>
    Public Function getFilterÄnderungsdatum(datum As Nullable(Of DateTime)) As String
        getFilterÄnderungsdatum = ""

        Try
            If Not datum.HasValue Then
                Exit Try
            End If

            getFilterÄnderungsdatum = getDASLFilterOutlook("DAV", "getlastmodified", datum.Value, dbFeldTyp.typDatumUhrzeit, ">", "")

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns the EntryID as text via getOutlookValue, or an empty string for Nothing.
    ''' </summary>
    Public Function getEntryID(outlookItem As Object) As String
        getEntryID = ""

        Try
            '--> Kein Item:
            If outlookItem Is Nothing Then
                Exit Try
            End If

            getEntryID = nzStr(getOutlookValue(outlookItem, "EntryID"))

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Produces a short multi-line description of an appointment, contact or task for display,
    ''' ending with a Letzte Änderung line. For Nothing, or on an exception, it returns the preset
    ''' error text instead.
    ''' </summary>
    Public Function getInfoOutlook(item As Object) As String
        Dim erg As String = ""
        Dim appItem As Outlook.AppointmentItem
        Dim kontaktItem As Outlook.ContactItem
        Dim aufgabeItem As Outlook.TaskItem
        Dim letzteÄnderung As Date

        '--> Initialisierung:
        getInfoOutlook = "Fehler beim Herauslesen der Outlook-Infodaten"

        Try
            If item Is Nothing Then
                Exit Try
            End If

            '--> welches Item ist es:
            Select Case TypeName(item)
                ' TypeName yields the COM class name, so only these three item kinds get details;
                ' any other object returns just the Letzte Änderung line with an unset date.
                Case "AppointmentItem"
                    appItem = item

                    ' Dates with Ticks 0 or equal to #1/1/4501#, the value Outlook reports for no
                    ' date, are skipped.
                    If appItem.Start.Ticks > 0 AndAlso appItem.Start <> #1/1/4501# Then
                        erg = "Datum: " & Format(appItem.Start, getAnzeigeFormat(dbFeldTyp.typDatum)) & vbCrLf & "Uhrzeit: "
                        ' A start at exactly midnight is shown as ganztägig, whether or not
                        ' AllDayEvent is set.
                        If appItem.Start.TimeOfDay.Ticks > 0 Then
                            erg &= Format(appItem.Start, getAnzeigeFormat(dbFeldTyp.typUhrzeit))
                        Else
                            erg &= "ganztägig"
                        End If
                    End If

                    If appItem.Subject <> "" Then
                        If erg <> "" Then
                            erg &= vbCrLf
                        End If
                        erg &= "Betreff: " & appItem.Subject
                    End If

                    letzteÄnderung = appItem.LastModificationTime

                Case "ContactItem"
                    kontaktItem = item

                    If kontaktItem.Title <> "" Then
                        erg = "Anrede: " & kontaktItem.Title
                    End If

                    If kontaktItem.LastName <> "" Then
                        If erg <> "" Then
                            erg &= vbCrLf
                        End If
                        erg &= "Name: " & kontaktItem.LastName
                    End If

                    If kontaktItem.FirstName <> "" Then
                        If erg <> "" Then
                            erg &= vbCrLf
                        End If
                        erg &= "Vorname: " & kontaktItem.FirstName
                    End If

                    ' The street, PLZ and Ort lines are printed together whenever the composite
                    ' MailingAddress has text, even if some of these parts are empty.
                    If kontaktItem.MailingAddress <> "" Then
                        If erg <> "" Then
                            erg &= vbCrLf
                        End If
                        erg &= "Straße: " & kontaktItem.MailingAddressStreet & vbCrLf & _
                            "PLZ: " & kontaktItem.MailingAddressPostalCode & vbCrLf & _
                            "Ort: " & kontaktItem.MailingAddressCity
                    End If

                    If kontaktItem.Birthday.Ticks > 0 And kontaktItem.Birthday <> #1/1/4501# Then
                        If erg <> "" Then
                            erg &= vbCrLf
                        End If
                        erg &= "Geburtsdatum: " & Format(kontaktItem.Birthday, getAnzeigeFormat(dbFeldTyp.typDatum))
                    End If

                    letzteÄnderung = kontaktItem.LastModificationTime

                Case "TaskItem"
                    aufgabeItem = item

                    If aufgabeItem.DueDate.Ticks > 0 And aufgabeItem.DueDate <> #1/1/4501# Then
                        erg = "Fällig am: " & Format(aufgabeItem.DueDate, getAnzeigeFormat(dbFeldTyp.typDatum))
                    End If

                    If aufgabeItem.Subject <> "" Then
                        If erg <> "" Then
                            erg &= vbCrLf
                        End If
                        erg &= "Betreff: " & aufgabeItem.Subject
                    End If

                    letzteÄnderung = aufgabeItem.LastModificationTime

            End Select

            '--> Letzte Änderung:
            If erg <> "" Then
                erg &= vbCrLf
            End If
            ' Placed after the Select, so every kind of item, including unknown ones, gets the
            ' modification time.
            erg &= "Letzte Änderung: " & Format(letzteÄnderung, getAnzeigeFormat(dbFeldTyp.typDatumUhrzeit))

            getInfoOutlook = erg

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Returns the folders to search for the given item type. When the matching global option is
    ''' off and actualFolder is given, the result holds only actualFolder; otherwise, and for other
    ''' item types, it holds all folders of the type from getFolders, or Nothing if there are none.
    ''' </summary>
    Public Function getFoldersByType(actualFolder As Outlook.MAPIFolder, outlookClass As ClassOutlook, outlookItemType As Outlook.OlItemType, optionen As ClassOutlookImExportOptions) As Collection
        Dim folders As Collection = Nothing

        getFoldersByType = Nothing

        Try
            '--> in allen Kontakt- oder Termin-Ordnern suchen, ob es einen passenden Termin gibt?
            '    Der Anwender kann entscheiden, ob er nur bestimmte Termin- oder Kontakt-Ordner
            '    durchsuchen lassen will:
            Select Case outlookItemType
                Case Outlook.OlItemType.olContactItem
                    '--> Adressordner durchsuchen:
                    If Not optionen.actOutlookAdressAbgleichGlobal And Not actualFolder Is Nothing Then
                        '--> Nur aktuellen Ordner durchsuchen:
                        folders = New Collection
                        folders.Add(actualFolder)
                    End If
                Case Outlook.OlItemType.olTaskItem, Outlook.OlItemType.olAppointmentItem
                    '--> Aufgaben/Termin-Ordner durchsuchen:
                    If Not optionen.actOutlookAufgabenTerminAbgleichGlobal And Not actualFolder Is Nothing Then
                        '--> Nur aktuellen Ordner durchsuchen:
                        folders = New Collection
                        folders.Add(actualFolder)
                    End If
            End Select

            If folders Is Nothing Then
                '--> entweder alle Terminordner oder alle Kontaktordner:
                folders = outlookClass.getFolders(outlookItemType)
                If folders Is Nothing Then
                    Exit Try
                End If
            End If

            getFoldersByType = folders

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns True when following getVater from startzeile leads back to startzeile. Only records
    ''' whose root is the address object are checked; all others return False. liste records the IDs
    ''' already visited, so a loop that does not include startzeile ends the walk with False instead
    ''' of running forever.
    ''' </summary>
    Private Function checkHauptadresseZirkelBezugVorhanden(startzeile As ClassObjektRecord) As Boolean
        Dim liste As New Collection
        Dim zeile As ClassObjektRecord

        '--> Initialisierung:
        checkHauptadresseZirkelBezugVorhanden = False

        Try
            '--> Überprüfung:
            If startzeile.actDefinition.actIDRootObjekt <> ModulObjTypConst.IDObjektAdressen Then
                '--> kein Kontaktobjekt, deshalb ist kein Feld idHauptadresse vorhanden und es kann keinen Zirkelbezug geben:
                Exit Try
            End If

            '--> Vaterzeile der Startzeile aufrufen:
            zeile = startzeile.getVater(Nothing)

            ' Example: A to B to A returns True at the second step; A to B to C to B stops at the
            ' repeated B and returns False.
            Do While Not zeile Is Nothing
                '--> Gleichheit mit Startzeile vorhanden?
                If zeile.isEqual(startzeile) Then
                    '--> ja: Zirkelbezug vorhanden:
                    checkHauptadresseZirkelBezugVorhanden = True
                    Exit Try
                Else
                    '--> Liste schon enthalten?
                    If liste.Contains(zeile.actIDInstanz) Then
                        '--> ja: => Überprüfung abbrechen, denn diese Zeile hat schon alle Vorfahren durchlaufen:
                        Exit Try
                    Else
                        '--> nein: Aufnahme in die Liste:
                        liste.Add(zeile.actIDInstanz, zeile.actIDInstanz)
                    End If
                End If

                zeile = zeile.getVater(Nothing)
            Loop

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns an SQL condition for one employee's appointments: either the record's IDMitarbeiter
    ''' equals the ID (or is NULL when mitarbeiterLeerErlaubt is set), or an open, not deleted
    ''' participant row for that ID exists. Single quotes in the ID are doubled first, so a'b is
    ''' written as 'a''b'. The subquery refers to Data_Termine.system_ID, so the condition works
    ''' only inside a query over Data_Termine.
    ''' </summary>
    Public Function getMitarbeiterSelektion(IDMitarbeiter As String, mitarbeiterLeerErlaubt As Boolean) As String
        Dim filter As String = ""
        Dim abfrage As String
        Dim mitarbeiterSql As String

        '--> Initialisierung:
        getMitarbeiterSelektion = ""

        Try
            '--> Es sollen nur Outlook-Termine des Mitarbeiters verarbeitet werden:
            mitarbeiterSql = Replace(IDMitarbeiter, "'", "''")

            '--> ist in diesem Datensatz der Mitarbeiter als Teilnehmer vorhanden? 
            filter = "IDMitarbeiter='" & mitarbeiterSql & "'"
            ' Allowing an empty employee widens only the IDMitarbeiter part, and the participant
            ' subquery is OR-ed in afterwards, giving (IDMitarbeiter='x' OR IDMitarbeiter IS NULL
            ' OR (...)>0).
            If mitarbeiterLeerErlaubt Then
                filter &= " OR " & "IDMitarbeiter IS NULL"
            End If

            '--> ist an diesem Termin auch der Mitarbeiter als Teilnehmer angegeben?
            abfrage = "(SELECT COUNT(system_ID) FROM Data_TerminTeilnehmer WHERE Data_TerminTeilnehmer.system_delete_at IS NULL AND Data_TerminTeilnehmer.IDAufgabeTermin=Data_Termine.system_ID AND Data_TerminTeilnehmer.IDAdresse='" & mitarbeiterSql & "' AND Data_TerminTeilnehmer.erledigtAm IS NULL)>0"

            '--> gesamte Selektion aufbauen:
            filter = "(" & filter & " OR " & abfrage & ")"

            '--> Ergebnis setzen:
            getMitarbeiterSelektion = filter

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Removes line-break characters from the address and returns the rest unchanged; no further
    ''' format check happens here, so any other text passes through.
    ''' </summary>
    Public Function checkMailAdresse(mailAdresse As String) As String
        checkMailAdresse = ""

        Try
            '--> Mailadresse bereinigen:
            checkMailAdresse = textErsetzen(mailAdresse, vbCrLf, "", CompareMethod.Text)
            ' CR+LF pairs are removed first, then lone CR and LF; callers compare the result with
            ' empty text to decide whether an address exists.
            checkMailAdresse = textErsetzen(checkMailAdresse, vbCr, "", CompareMethod.Text)
            checkMailAdresse = textErsetzen(checkMailAdresse, vbLf, "", CompareMethod.Text)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the folder's EntryID can be read and is not empty. A COMException while
    ''' reading it counts as no access and is not reported; other exceptions go to showError, and
    ''' both cases return False.
    ''' </summary>
    Public Function checkFolderZugriff(folder As Outlook.MAPIFolder) As Boolean
        checkFolderZugriff = False

        Try
            checkFolderZugriff = folder.EntryID <> ""
        Catch ex As System.Runtime.InteropServices.COMException
            'nicht durchführen
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

End Module
