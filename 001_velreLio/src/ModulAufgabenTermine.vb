' Gathers task and appointment helpers: the scheduler day width, a SQL filter for due reminders,
' and a lookup of the record an item refers to. It also marks items done, loads their
' participants, opens the appointment form and prints appointment lists. aufgabeTerminErledigt
' relies on getWeitereTeilnehmer to choose between closing the whole record and stamping
' participants. getTerminBezugRecord delegates each lookup to findObjZeile. Option Compare Text
' makes the string comparisons here case-insensitive.
Option Compare Text

Imports elteTra
Imports dalteVio

Public Module ModulAufgabenTermine
    Public Const actBreiteUhrzeit As Integer = 50

    Public Enum terminplanerZeitraster
        unbekannt = 0
        halbeStunde = 2
        viertelStunde = 4
    End Enum

    ''' <summary>
    ''' Serves as the default and is overwritten by initBreiteTag from the user option.
    ''' </summary>
    Public actBreiteTage As Double = 200

    ''' <summary>
    ''' Passes the current width as the option's fallback, so a missing setting keeps the default of
    ''' 200.
    ''' </summary>
    Public Sub initBreiteTag(ByVal applikation As ClassApplikation, ByVal flag As Boolean)
        Try
            actBreiteTage = nzDbl(applikation.getGlobalUserOption("Scheduler", "BreiteTag", dbFeldTyp.typDezimalzahl, actBreiteTage, False))
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a condition fragment without a WHERE keyword, or an empty string if building it
    ''' fails.
    ''' </summary>
    Public Function getSelektionErinnerungen(ByVal IDObjekt As String, Optional ByVal IDMitarbeiter As String = "") As String
        Dim ret As String = ""
        Dim teilSql As String
        Dim retSql As String
        Dim timeNow As String = sqlTimeKonst(Now, True)
        Dim dateNow As String = sqlDateKonst(Now, True)

        Try
            If IDObjekt = "" Then
                teilSql = "system_idObject IN ('-674684324', '-674684326')"
            Else
                ' Doubling single quotes keeps an apostrophe in the id from ending the SQL
                ' literal.
                teilSql = "system_idObject='" & Replace(IDObjekt, "'", "''") & "'"
            End If


            ' A reminder is due if it has no date, a date before today, or today's date with no
            ' time or a time not after now. At 14:30, today 14:00 is due, today 15:00 is not,
            ' yesterday is due. AND binds tighter than OR, so the date-equals part stays grouped.
            retSql = "system_delete_at IS NULL AND " &
                     "reminder_activated=1 AND " &
                     teilSql &
                     " AND " &
                     "(reminder_date IS NULL OR reminder_date<" & dateNow & " OR reminder_date=" & dateNow & " AND (reminder_time IS NULL OR reminder_time<=" & timeNow & "))"

            If IDMitarbeiter <> "" Then
                retSql &= " AND " & getMitarbeiterSelektion(IDMitarbeiter, True)
            End If

            ret = retSql
        Catch ex As Exception
            showError(ex)
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Checks the damage link first, then contract, then address. The first linked record that
    ''' exists and may be opened wins, so an unopenable damage record falls through to the contract.
    ''' </summary>
    Public Function getTerminBezugRecord(ByVal recordAufgabeTermin As ClassObjektRecord) As ClassObjektRecord
        Dim retRecord As ClassObjektRecord = Nothing
        Dim recordObj As ClassObjektRecord

        Try
            recordObj = findObjZeile(recordAufgabeTermin, "IDSchaden")
            If recordObj Is Nothing Then
                recordObj = findObjZeile(recordAufgabeTermin, "IDVertrag")
                If recordObj Is Nothing Then
                    recordObj = findObjZeile(recordAufgabeTermin, "IDAdresse")
                End If
            End If

            retRecord = recordObj
        Catch ex As Exception
            showError(ex)
        End Try

        Return retRecord
    End Function

    Private Function findObjZeile(ByVal zeile As ClassObjektRecord, ByVal feld As String) As ClassObjektRecord
        Dim retZeile As ClassObjektRecord = Nothing
        Dim recordObj As ClassObjektRecord = Nothing

        Try
            recordObj = zeile.getObjektZeile(feld)

            If recordObj Is Nothing Then Exit Try
            ' Returns Nothing when the user lacks open rights, the same result as no linked
            ' record.
            If Not recordObj.actApplikation.getRechtÖffnen(recordObj.actDefinition) Then Exit Try

            retZeile = recordObj
        Catch ex As Exception
            showError(ex)
        End Try

        Return retZeile
    End Function

    ''' <summary>
    ''' Leaves everything unchanged when the participant query returns Nothing. With no
    ''' participants, the item itself is closed; otherwise only the loaded participants are stamped.
    ''' With IDMitarbeiter set, "no participants" means none for that employee.
    ''' </summary>
    Public Sub aufgabeTerminErledigt(ByVal recordAufgabeTermin As ClassObjektRecord, Optional ByVal IDMitarbeiter As String = "")
        Dim jetzt As Date = Now
        Dim newIDObjekt As String
        Dim weitereTeilnehmer As ClassObjektRecordset

        Try
            If recordAufgabeTermin Is Nothing Then Exit Sub

            weitereTeilnehmer = getWeitereTeilnehmer(recordAufgabeTermin, IDMitarbeiter)
            If Not weitereTeilnehmer Is Nothing Then
                If weitereTeilnehmer.Count = 0 Then
                    If recordAufgabeTermin.actDefinition.actIDHauptGruppe = ModulObjTypConst.IDObjektAufgaben Then
                        newIDObjekt = ModulObjTypConst.IDObjektAufgabenErledigt

                        ' Only tasks get a finish date, and that is the date alone; appointments
                        ' just move group.
                        recordAufgabeTermin.setValue("finished_on", Today, True)
                    Else
                        newIDObjekt = ModulObjTypConst.IDObjektTermineErledigt
                    End If

                    recordAufgabeTermin.setValue("reminder_activated", False, True)
                    ' Changing system_idObject moves the record into the matching done group.
                    recordAufgabeTermin.setValue("system_idObject", newIDObjekt, True)
                    recordAufgabeTermin.update(, True)
                Else
                    For Each recordTeilnehmer As ClassObjektRecord In weitereTeilnehmer
                        ' Participants get the full current date and time, taken once so that all
                        ' of them share it.
                        recordTeilnehmer.setValue("erledigtAm", jetzt, True)
                        recordTeilnehmer.update(, True)
                    Next
                End If
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing if the participant definition is unavailable; otherwise filters by the
    ''' item's instance id and, optionally, by the employee's address id.
    ''' </summary>
    Public Function getWeitereTeilnehmer(ByVal recordAufgabeTermin As ClassObjektRecord, Optional ByVal IDMitarbeiter As String = "") As ClassObjektRecordset
        Dim retRecords As ClassObjektRecordset = Nothing
        Dim teilnehmerDef As ClassObjektDefinition
        Dim bedingung As String

        Try
            teilnehmerDef = recordAufgabeTermin.actApplikation.getObjektDefinition(ModulObjTypConst.IDObjektTerminTeilnehmer, True)
            If teilnehmerDef Is Nothing Then Exit Try

            bedingung = "IDAufgabeTermin='" & recordAufgabeTermin.actIDInstanz & "'"
            If IDMitarbeiter <> "" Then
                bedingung = appendBedingung(bedingung, "IDAdresse='" & Replace(IDMitarbeiter, "'", "''") & "'", "AND")
            End If

            retRecords = recordAufgabeTermin.actApplikation.loadRecords(teilnehmerDef,
                                                                        "IDAdresse",
                                                                        bedingung)
        Catch ex As Exception
            showError(ex)
        End Try

        Return retRecords
    End Function

    Public Sub openAufgabeTermin(ByVal applikationUI As ClassApplikationUI, ByVal vaterFrm As Windows.Window, ByVal zeile As ClassObjektRecord)
        Try
            ' Opens the appointment form for the given record with vaterFrm as its parent window.
            openForm(New FormularTermin(applikationUI, zeile), vaterFrm, True)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the stored list query from the data folder and always applies the selection. It
    ''' overrides the object id and sort only when they are non-empty, then prints every record in
    ''' form mode with a progress window sized to the record count.
    ''' </summary>
    Public Sub termineDrucken(ByVal vaterWindow As Windows.Window, ByVal applikationUI As ClassApplikationUI, ByVal selektion As ClassSelektion, Optional ByVal sortierung As String = "", Optional ByVal IDObjekt As String = "")
        Try
            Dim pfadListe As String = applikationUI.actApplikation.actDatenordnerPfad.actPfad & "\Abfragen\System\Termin-Liste.abf"
            Dim abfrage As ClassAbfrage
            Dim recordset As ClassObjektRecordset
            Dim formularWait As FormularWait

            abfrage = applikationUI.actApplikation.loadAbfrageServer(pfadListe, True)
            If IDObjekt <> "" Then
                abfrage.actIDObjekt = IDObjekt
            End If
            abfrage.actSelektion = selektion
            If sortierung <> "" Then
                abfrage.actUserSortierung = sortierung
            End If
            recordset = applikationUI.actApplikation.loadObjektRecordset(abfrage, "*")
            If recordset Is Nothing Then Exit Sub

            formularWait = openWait(vaterWindow, "Liste im Formular-Modus drucken", recordset.Count)
            objektInstanzAlsFormularDrucken(applikationUI, recordset, formularWait.actFortschritt, selektion.actBedingungen)
            formularWait.closeWait()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Module
