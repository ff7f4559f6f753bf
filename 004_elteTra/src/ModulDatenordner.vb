Option Compare Text

Imports System.Windows
Imports System.Windows.Media
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module ModulDatenordner

    Public WithEvents actProgrammDatenbank As ClassProgrammDatenbank = Nothing

    Public Function erbeDefProp(vaterRecord As ClassDbRecord, record As ClassDbRecord, feldName As String, ByRef feldWert As String, Optional nachLower As Boolean = False) As Boolean
        Dim ret As Boolean = False
        Try
            ' Only an empty field inherits. An existing value is never overwritten.
            If feldWert <> "" Then
                Exit Try
            End If
            Dim lWert As String = nzStr(vaterRecord.getValue(feldName, True))
            If lWert = "" Then
                Exit Try
            End If
            If nachLower Then lWert = lWert.ToLower
            ' Record and feldWert are both updated, so the caller's copy matches the record. The
            ' result is True only when a value was actually inherited.
            record.setValue(feldName, lWert, True)
            feldWert = lWert
            ret = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return ret
    End Function

    Public Function relationsSelektionAnpassen(datenordnerZugriff As elteTra.ClassDatenordnerZugriff, relationSelektion As String, gebundenAn As String) As String

        Dim ret As String = ""
        Dim text1 As String = ""
        Dim text2 As String = ""

        ret = relationSelektion
        Try
            ' optional wird nur eine Selektion druchgeführt, falls die Doks. sehr viele Datensätze haben
            If ret.Contains("{DokumenteArchivSelektion}") Then
                ' With the default of 6, only documents changed since six months before today are
                ' selected, plus those marked nichtArchivieren=1. Zero or a negative value turns
                ' the filter off.
                Dim dokumenteInArchivMonate As Integer = nzInt(datenordnerZugriff.actGlobalOptions.getOption("System", "documentsInArchiveMonths", dbFeldTyp.typGanzeZahl, 6, False))
                Dim dokumenteInArchivFeld As String = nzStr(datenordnerZugriff.actGlobalOptions.getOption("System", "documentsInArchiveField", dbFeldTyp.typText, "system_last_change_at", False))
                If dokumenteInArchivMonate > 0 Then
                    Dim archivDatum As Date = Today.AddMonths(-dokumenteInArchivMonate)
                    ' The field name from the option goes into the SQL text as is.
                    text2 = "(" & dokumenteInArchivFeld & ">" & sqlDateKonst(archivDatum, True) & " OR nichtArchivieren=1)"
                End If
                ' "1=1" keeps the surrounding selection valid when no filter applies.
                If text2 = "" Then text2 = "1=1"
                ret = textErsetzen(ret, "{DokumenteArchivSelektion}", text2, CompareMethod.Text)
            End If
            ' optional Dokumente auf Vorgangsebene ablegen ?
            If ret.Contains("{DoksProVorg.}") Then
                ' With the option off, text1 stays empty and the placeholder becomes "1=1". Under
                ' Option Compare Text, the Case labels below match regardless of case.
                If nzBool(datenordnerZugriff.actGlobalOptions.getOption("System", "dokumentenAblageVorgangsbezogen", dbFeldTyp.typJaNein, False, False)) Then
                    Select Case gebundenAn
                        Case "IDAdresse"
                            text1 = "IDVertrag IS NULL AND IDSchaden IS NULL"
                        Case "IDVertrag"
                            text1 = "IDSchaden IS NULL"
                        ' Damage-level documents get no extra condition.
                        Case "IDSchaden"
                            text1 = ""
                        Case Else
                            text1 = ""
                    End Select
                End If
                If text1 = "" Then text1 = "1=1"
                ret = textErsetzen(ret, "{DoksProVorg.}", text1, CompareMethod.Text)
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return ret

    End Function

    ' Datenbankdatei (record) aus der Datenbank beinhlatet an einigen Stellen kodierte Werte, die auf Benutzerseite als Native oder als Klartext erscheinen müssen
    Public Function konvertToUserRecord(datenordnerZugriff As elteTra.ClassDatenordnerZugriff, def As ClassObjektDefinition, record As ClassDbRecord, inclKlartext As Boolean) As Boolean

        konvertToUserRecord = False
        Try
            ' The upper bound is evaluated once when the loop starts, so the "#" fields added with
            ' record.add during the loop raise Count without extending the loop.
            For i As Integer = 1 To record.actFelder.Count
                Dim feld As ClassDbFeld = record.actFelder.Values.ElementAtOrDefault(i - 1)

                ' Sonderfall, hier werden Änderungen an Datensätzen festgehalten; dieser Wert wird nicht konvertiert
                If feld.actGebundenAn = "system_changes" Then Continue For

                Dim eigenschaft As ClassObjektEigenschaft = def.findEigenschaft(feld.actGebundenAn, True)
                If eigenschaft Is Nothing Then
                    aBMsgBox("Unbekanntes Datenfeld '{Info1}'", feld.actGebundenAn, "", "", False, MessageBoxImage.None, False)
                    ' Leaving here returns False. Fields handled earlier in the loop are already
                    ' converted in place.
                    Exit Try
                End If

                ' Wenn es einen Unterschied zwischen User-Datentyp und DB-Datentyp gibt, wird die Konvertierung ausgeführt
                ' Dieser Unterschied entsteht bei vorhandenem DB-Speicher für Dezimalzahl, aber User-Darstellung als Währung oder als ganze Zahl
                ' Oder bei vorhandenem DB-Speicher für Datum/Uhrzeit, aber User-Darstellung als ganze Zahl oder als Uhrzeit
                ' oder bei Eingabe eines Wertes in die Verwaltungsseite bei kodierten Werten (Objekt oder Kodierung)
                If eigenschaft.actDatentypUser <> eigenschaft.actDatentypDb Then
                    ' Overwrites the field value in place, so the record holds user values from
                    ' here on.
                    feld.actWert = dbToUserWert(feld.actWert, eigenschaft)
                End If

                If inclKlartext Then
                    ' The plain text is added as an extra field named "#" plus the bound name,
                    ' only for objects or for codings that have a list or a system table.
                    If eigenschaft.actTyp = ModulObjTypConst.eigenschaftTyp.Objekt Or (eigenschaft.actTyp = ModulObjTypConst.eigenschaftTyp.Kodierung And (eigenschaft.actIDListe <> "" Or eigenschaft.actAuswahlSystemTabelle <> "")) Then
                        ' bei kodierten Werten wird der Klartext ergänzt
                        Dim klartext As String = datenordnerZugriff.eigenschaftToString(eigenschaft, feld.actWert, True, False, record)
                        ' Feld hinzufügen
                        record.add("#" & feld.actGebundenAn, klartext)
                    End If
                End If
            Next
            konvertToUserRecord = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function
    ' konvertiert ggf. einen kodierten Wert aus der Datenbank 
    Public Function dbToUserWert(dbWert As Object, eigenschaft As ClassObjektEigenschaft) As Object
        Dim userWert As Object = Nothing
        dbToUserWert = Nothing
        Try


            If eigenschaft.actDatentypDb = dbFeldTyp.typText Then
                ' ganzer Wert kodiert als Text
                If Not stringToData(nzStr(dbWert), eigenschaft.actDatentypUser, userWert) Then userWert = initData(eigenschaft.actDatentypUser)
            Else
                Dim wert As Object = dbWert
                If wert IsNot Nothing Then
                    If eigenschaft.actDatentypDb = dbFeldTyp.typDatumUhrzeit And eigenschaft.actDatentypUser = dbFeldTyp.typUhrzeit Then
                        ' hier hat man in der DB eine VB-Zahl für das Datum gespeichert; es wird nur die Uhrzeit ermittelt
                        Dim uhrzeit As Date = CDate(wert)
                        ' Only the time of day is kept, on the tick-zero date, and milliseconds
                        ' are dropped. Example: a stored value at 14:30:15 becomes that time on 1
                        ' Jan 0001.
                        wert = New DateTime(uhrzeit.Hour * TimeSpan.TicksPerHour +
                                            uhrzeit.Minute * TimeSpan.TicksPerMinute +
                                            uhrzeit.Second * TimeSpan.TicksPerSecond)
                    End If
                End If
                ' Der Wert wird evtl. kodiert in der DB, das Datum aber native abgelegt (CDate)
                If Not konvertData(wert, eigenschaft.actDatentypUser, userWert) Then userWert = initData(eigenschaft.actDatentypUser)
            End If
            dbToUserWert = userWert
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function
    ' konvertiert ggf. einen kodierten Wert für die Datenbank
    Public Function userToDbWert(eigenschaft As ClassObjektEigenschaft, userWert As Object) As Object
        Dim dbWert As Object = Nothing
        Try


            If eigenschaft.actDatentypDb = dbFeldTyp.typText Then
                ' ganzer Wert kodiert als Text
                dbWert = dataToString(userWert, eigenschaft.actDatentypUser, True, False)
                ' Feld mit Text darf nicht länger als angegeben sein
                If eigenschaft.actFeldlänge > 0 Then dbWert = Left(nzStr(dbWert), eigenschaft.actFeldlänge)
            Else
                Dim wert As Object = userWert
                If wert IsNot Nothing And eigenschaft.actDatentypDb = dbFeldTyp.typDatumUhrzeit Then
                    '  In der DB will man eine VB-Zahl für das Datum; aber im Code wird meist eigentlich nur die Uhrzeit übergeben
                    Select Case eigenschaft.actDatentypUser
                        Case dbFeldTyp.typDatum
                            Dim feiertag As Date = CDate(wert)
                            ' Drops the time part, so a pure date is always stored at midnight.
                            wert = New Date(feiertag.Year, feiertag.Month, feiertag.Day, 0, 0, 0)
                        Case dbFeldTyp.typUhrzeit
                            Dim uhrzeit As Date = CDate(wert)
                            '  wenn eine Uhrzeit kleiner als 00:01 Uhr sein soll, wird davon ausgegangen, dass man einfach eine Uhrzeit nicht angeben will, da sie keine Bedeutung hat
                            If uhrzeit.Hour = 0 And uhrzeit.Minute = 0 And uhrzeit.Second = 0 Then
                                ' An exact midnight counts as "no time given" and is stored as
                                ' empty, so 00:00:00 can never be saved as a real time.
                                wert = Nothing
                            Else
                                ' Every time is stored on the same fixed day, so stored times
                                ' compare and sort by time alone.
                                wert = New Date(1900, 1, 1, uhrzeit.Hour, uhrzeit.Minute, uhrzeit.Second)
                            End If
                    End Select
                End If
                ' Der Wert soll kodiert in der DB abgelegt werden, im Programmcode aber native (CDate)
                konvertData(wert, eigenschaft.actDatentypDb, dbWert)
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return dbWert
    End Function

    ' gibt an, ob die Eigenschaft nicht nur in der DB vorhanden ist, sondern auch als Eigenschaft in der Verwaltung (Definitonsdatei) zur Verfügung gestellt und verwaltet wird
    Public Function isStandardSystemProperty(bound_on As String, Optional checkID As Boolean = True) As Boolean
        isStandardSystemProperty = False
        Try
            ' Option Compare Text makes these comparisons case-insensitive.
            isStandardSystemProperty = _
                    bound_on = "system_delete_at" Or _
                    bound_on = "system_changes" Or _
                    bound_on = "system_idObject" Or _
                    bound_on = "system_lock_IDcomputer" Or _
                    bound_on = "system_lock_info" Or _
                    bound_on = "system_last_change_IDUser" Or _
                    bound_on = "system_last_change_at" Or _
                    bound_on = "system_id_replication" Or _
                    bound_on = "system_IDUserGroupOwner" Or _
                    bound_on = "system_ImportDestID" Or _
                    bound_on = "system_ImportStatus" Or _
                    bound_on = "systemPortalChangeRequest" Or _
                    bound_on = "systemStatus" Or _
                    bound_on = "systemStatusDate" Or _
                    bound_on = "systemRights"

            ' system_ID counts only when checkID is set.
            If checkID Then isStandardSystemProperty = isStandardSystemProperty Or bound_on = "system_ID"
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    Public Function reKonvertColorEigenschaft(nummer As Integer, Optional blackAsTransparent As Boolean = False) As Color
        reKonvertColorEigenschaft = New Color
        Try
            ' Farben, die komplett schwarz sind, sind nicht erlaubt (da dies der Wert für Schriftfarbe bei Transparenz war)
            If nummer = 0 And blackAsTransparent Then
                reKonvertColorEigenschaft = Colors.Transparent
            Else
                reKonvertColorEigenschaft = ModulColor.fromArgbInt(nummer)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function
    Public Function konvertColorEigenschaft(farbe As Color, Optional blackAsTransparent As Boolean = False) As Integer
        konvertColorEigenschaft = 0
        Try
            ' schwarze Farbe wird für End kodiert  - der Status Transparenz wird dann beim Anzeigen durch eine blaue Schrift dargestellt
            If isEqualColor(farbe, Colors.Transparent) And blackAsTransparent Then
                konvertColorEigenschaft = 0
            Else
                konvertColorEigenschaft = CInt(toArgbInt(farbe))
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    ' Abrufen des Pfades zum Archivordner
    Public Function getArchivOrdner(ArchivDatum As Date) As String
        getArchivOrdner = ""
        Try

            ' der Ordner entspricht folgendem Nummernschlüsse: jahr + monat + kalenderwoche, daraus ergibt sich die archiv-Struktur für die Dokumente
            Dim wocheImMonat As Integer = CInt(Int((ArchivDatum.Day - 1) / 7)) + 1
            ' wenn die 5. Woche angefangen hat, gilt sie noch als 4. Woche des Monats wegen Kontinuität bei der Archivierung
            If wocheImMonat >= 5 Then wocheImMonat = 4
            ' The week is (day - 1) \ 7 + 1, capped at 4, so days 29 to 31 share folder 4.
            ' Example: day 15 gives 14 \ 7 = 2, plus 1 = week 3. Month 3 is padded to "03", so the
            ' name is the year followed by "033".
            getArchivOrdner = ArchivDatum.Year & Format(Month(ArchivDatum), "00") & wocheImMonat
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function
    ' aus einem durch Trennzeichen getrennte Zeichenketten die Informationen herausparsen, die zu einem Verwaltungseinheit gehören (Benutzer, Computer, Gruppe,...)
    Public Function getDatenatzRecht(rechteStr As String) As ClassDatensatzRechte
        getDatenatzRecht = Nothing
        Try

            getDatenatzRecht = New ClassDatensatzRechte(rechteStr)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    Public Function platzhalterErsetzen(text As String, def As ClassObjektDefinition, record As ClassDbRecord) As String

        ' sämtliche Platzhalter, die in abgelegten Datensätzen bereits ersetzt wurden, neu mit dem entsprechenden Wert aus der Datenbank belegen
        platzhalterErsetzen = text
        Try
            ' alle Feldnamen suchen, die zwischen {} stehen
            Dim pos As Integer = 1
            Do
                pos = InStr(pos, text, "{")
                If pos = 0 Then Exit Do

                Dim pos2 As Integer = InStr(pos + 1, text, "}")
                ' A "{" without a closing "}" ends the scan, and every placeholder from there on
                ' stays in the text.
                If pos2 = 0 Then Exit Do

                Dim feldName As String = Mid(text, pos + 1, pos2 - pos - 1)
                Dim eigenschaft As ClassObjektEigenschaft = def.findEigenschaftPlatzhalter(feldName)
                If eigenschaft Is Nothing Then
                    aBMsgBox("Ungültiges Feld '{Info1}'", feldName, "", "", False, MessageBoxImage.None, False)
                    ' Leaving here returns the unchanged input text, because the result was set
                    ' before the loop. Replacements already made are discarded.
                    Exit Try
                End If

                Dim wert As Object
                If record Is Nothing Then
                    ' wenn kein Datensatz geladen ist, ist der Platzhalter nicht vorhanden und wird durch guten Wert ersetzt
                    wert = initData(eigenschaft.actDatentypUser)
                Else
                    ' wert aus der zugehörigen Relation holen
                    wert = record.getValue(eigenschaft.actGebundenAn, True)
                End If
                ' value zu einen String umwandeln
                Dim wertStr As String = dataToString(wert, eigenschaft.actDatentypUser, True, False)
                ' ersetzen
                text = Left(text, pos - 1) & wertStr & Mid(text, pos2 + 1)
                pos = pos + Len(wertStr)
            Loop
            platzhalterErsetzen = text

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function



End Module


Public Module ModulJson
    Public Function jsonToRecord(def As ClassObjektDefinition, recordString As String, isNew As Boolean) As ClassDbRecord
        jsonToRecord = Nothing
        Try
            ' recordtring ist Json
            Dim jsonObject As JObject = CType(JsonConvert.DeserializeObject(recordString), JObject)
            If jsonObject IsNot Nothing Then
                Dim record As New ClassDbRecord(isNew)
                ' First is the first property. An empty object gives Nothing here, which yields an
                ' empty record.
                If Not insertProperties(def, record, jsonObject.First) Then Exit Function
                jsonToRecord = record
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
    ' Eigenschaften eines Datensatzes einbinden
    Private Function insertProperties(def As ClassObjektDefinition, record As ClassDbRecord, token As JToken) As Boolean
        insertProperties = False
        Try
            While Not token Is Nothing
                Dim prop As JProperty = CType(token, JProperty)
                ' A nested object or array as a value fails this cast. The exception is caught and
                ' the whole record is rejected.
                Dim jsonvalue As JValue = CType(prop.Value, JValue)
                Dim name As String = prop.Name
                Dim data As Object = jsonvalue.Value
                Dim eigenschaft As ClassObjektEigenschaft
                ' Without a definition, the raw JSON values are kept unconverted.
                If def Is Nothing Then
                    ' Der Datensatz enthält keine Positionsinformationen, die Felder werden in der Reihenfolge einsortiert
                Else
                    ' Die Eigenschaft muss vorhanden sein und die Werte werden je nach Datentyp konvertiert
                    eigenschaft = def.findEigenschaft(name, True)
                    ' One unknown property rejects the whole record, and jsonToRecord then returns
                    ' Nothing.
                    If eigenschaft Is Nothing Then Exit Function

                    ' Daten konvertieren
                    data = konvertDatax(data, eigenschaft.actDatentypUser)

                End If
                ' Die Eigenschaft wird als Feld ins Ergebnis eingebunden
                record.add(name, data)
                token = token.Next
            End While
            insertProperties = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Public Function konvertDatax(daten As Object, datentyp As dbFeldTyp) As Object
        konvertDatax = Nothing
        Try
            ' A JSON null stays Nothing for every data type.
            If daten Is Nothing Then Exit Function
            Select Case datentyp
                Case dbFeldTyp.typGanzeZahl
                    ' CInt rounds halves to even: 2.5 becomes 2 and 3.5 becomes 4. Values out of
                    ' range throw, are caught, and give Nothing.
                    konvertDatax = CInt(daten)
                Case dbFeldTyp.typDezimalzahl, dbFeldTyp.typWährung
                    konvertDatax = CDbl(daten)
                Case dbFeldTyp.typDatum, dbFeldTyp.typUhrzeit, dbFeldTyp.typDatumUhrzeit
                    ' Incoming date and time values are taken as UTC and shifted to local time.
                    konvertDatax = TimeZoneInfo.ConvertTimeFromUtc(CDate(daten), TimeZoneInfo.Local)
                Case dbFeldTyp.typJaNein
                    konvertDatax = CBool(daten)
                Case Else
                    konvertDatax = CStr(daten)
            End Select
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
End Module

Public Class ClassApplOptions
    Enum typOption
        optionLokal = 1
        optionDBGlobal = 2
        optionUserGlobal = 3
    End Enum
    Private actDatenordnerBenutzer As ClassDatenordnerBenutzer
    Private actTyp As typOption
    Private actReg As ClassRegistrierungOptions = Nothing

    Public Sub New(datenordnerBenutzer As ClassDatenordnerBenutzer, typ As typOption)
        Try
            Me.actDatenordnerBenutzer = datenordnerBenutzer
            Me.actTyp = typ
            ' Only local options are read at construction. The other types go through the user and
            ' data folder on each call.
            If typ = typOption.optionLokal Then
                Me.actReg = getLokaleEinstellungen(datenordnerBenutzer.actDatenordnerZugriff.actDatenOrdner)
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' This object has no user, so it is meant for the local type only.
    ''' </summary>
    Public Sub New(reg As ClassRegistrierungOptions)
        Try
            Me.actDatenordnerBenutzer = Nothing
            Me.actTyp = typOption.optionLokal
            Me.actReg = reg

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Function getOption(abschnitt As String, feld As String, typ As dbFeldTyp, standard As Object, Optional immerNeuLaden As Boolean = False) As Object
        getOption = standard
        Try
            Select Case Me.actTyp
                Case typOption.optionLokal
                    ' immerNeuLaden has no effect on local options.
                    getOption = Me.actReg.getOption(abschnitt, feld, typ, standard)
                Case typOption.optionUserGlobal
                    getOption = Me.actDatenordnerBenutzer.actBenutzer.actGlobalUserOptions.getOption(abschnitt, feld, typ, standard, immerNeuLaden)
                Case typOption.optionDBGlobal
                    getOption = Me.actDatenordnerBenutzer.actDatenordnerZugriff.actGlobalOptions.getOption(abschnitt, feld, typ, standard, immerNeuLaden)
            End Select
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function
    Public Function setOption(abschnitt As String, feld As String, typ As dbFeldTyp, daten As Object) As Boolean
        setOption = False
        Try
            Select Case Me.actTyp
                Case typOption.optionLokal
                    Me.actReg.setOption(abschnitt, feld, typ, daten)
                    ' Local writes always report True, because the registry call returns no
                    ' result. An exception gives False.
                    Return True
                Case typOption.optionUserGlobal
                    Return Me.actDatenordnerBenutzer.actBenutzer.actGlobalUserOptions.setOption(abschnitt, feld, typ, daten)
                Case typOption.optionDBGlobal
                    Return Me.actDatenordnerBenutzer.actDatenordnerZugriff.actGlobalOptions.setOption(abschnitt, feld, typ, daten)
            End Select
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function
    Public Function delOption(abschnitt As String, feld As String) As Boolean
        delOption = False
        Try
            Select Case Me.actTyp
                Case typOption.optionLokal
                    Me.actReg.delOption(abschnitt, feld)
                    Return True
                Case typOption.optionUserGlobal
                    Return Me.actDatenordnerBenutzer.actBenutzer.actGlobalUserOptions.delOption(abschnitt, feld)
                Case typOption.optionDBGlobal
                    Return Me.actDatenordnerBenutzer.actDatenordnerZugriff.actGlobalOptions.delOption(abschnitt, feld)
            End Select
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

End Class
