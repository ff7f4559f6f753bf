Option Compare Text
Imports System.Data.OleDb
''' <summary>
''' Tracks program sessions in the Access database aBProgram.mdb inside the program folder, using
''' one ClassOleDbDatenbank connection held in actPrgDbInterface. The constructor only builds that
''' connection object, open must run before any session method, and close releases it. systemLogIn
''' writes a row and returns a GUID string as session ID, which systemRefreshLogIn uses to stamp
''' logged_in_refresh_at and systemLogOut uses to delete the row. removeOldLogins deletes rows whose
''' refresh stamp is older than LOGIN_RESET_AFTER, while getAnzahlEinloggungen and getAnmeldeInfos
''' read the other sessions of the same application.
''' </summary>
Public Class ClassProgrammDatenbank

    ' ############################ Konstanten ##############################

    Public Const REFRESH_LOGIN As Integer = 60000

    ' -------------------------------------
    ' 10 Minuten
    ' -------------------------------------
    Public Const LOGIN_RESET_AFTER As Integer = 10 * 60 * 1000


    ' ############################ Öffentliche Interfaces ##############################

    Public actPrgDbInterface As ClassOleDbDatenbank


    ' ############################ Öffentliche Properties ##############################

    ' --------------------------------------
    ' Name/Pfad des Programm-Ordners 
    ' --------------------------------------
    Public actProgrammOrdner As String


    ' ############################ Öffentliche Members ##############################

    ' -------------------------------------
    ' ShutDown auslösen, falls die Programm-Datenbank abgeschossen wird 
    ' --------------------------------------
    Public actShutDown As Boolean = False


    '-^*
    '-^**************************************
    '-^* Konstruktor
    '-^**************************************
    '-^
    Public Sub New(Optional ByVal programmOrdner As String = "")

        ' Any exception below is only reported and the object is still created; actPrgDbInterface
        ' then stays Nothing, so a later open call fails inside its own Try and returns False.
        Try

            ' ----------------------------------------------------
            ' Default-Wert setzen
            ' ----------------------------------------------------
            If programmOrdner = "" Then

                ' An empty argument falls back to InstallPfad(False); the folder must have no
                ' trailing backslash, because "\aBProgram.mdb" here and "\aBProgram.ldb" in open
                ' are appended to it.
                actProgrammOrdner = InstallPfad(False)

            Else

                actProgrammOrdner = programmOrdner

            End If

            ' -----------------------------------------------------
            ' Passwort für Zugriff auf Datenbank abfragen
            ' -----------------------------------------------------
            Dim dbNewDatabasePassword = getDatabasePassword()

            ' -----------------------------------------------------
            ' Interface für Programm-Datenbank erstellen
            ' -----------------------------------------------------
            actPrgDbInterface = New ClassOleDbDatenbank(getTimeoutSec(), actProgrammOrdner & "\aBProgram.mdb", "", "", dbNewDatabasePassword, "", oleTyp.oleAccess, False, False, "")

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

    End Sub

    '-^*
    '-^**************************************
    '-^* Public open
    '-^**************************************
    '-^
    Public Function open() As Boolean

        Dim erg As Boolean = False

        ' The exclusive check runs before this instance opens its own connection; its result is
        ' only acted on after the open below has succeeded. The .ldb path is the lock file Access
        ' keeps next to aBProgram.mdb.
        Try

            ' --------------------------------------------
            ' Logins löschen, falls Datenbank exclusiv 
            ' geöffnet werden kann 
            ' --------------------------------------------
            Dim exclusiv = checkExclusiv(actProgrammOrdner & "\aBProgram.ldb")

            ' --------------------------------------------
            ' Programm-Datenbank öffnen
            ' --------------------------------------------
            If Not actPrgDbInterface.open() Then

                '-> 
                Exit Function

            End If

            ' With exclusive access every row of Logins is deleted, whatever its application,
            ' computer or user; the result of execute is ignored, so open still returns True if
            ' that delete fails.
            If exclusiv Then

                Dim sql As String = "DELETE * FROM Logins"

                actPrgDbInterface.execute(sql, True, "", True)

            End If

            erg = True

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

        ' True only when the connection opened and no exception occurred.
        Return erg

    End Function


    '-^*
    '-^**************************************
    '-^* Öffentlich
    '-^**************************************
    '-^
    Public Sub close()

        Try

            ' Makes repeated calls harmless: the first call sets the field to Nothing, and any
            ' later call leaves here.
            If actPrgDbInterface Is Nothing Then

                '-> Datenbank ist bereits geschlossen
                Exit Sub

            End If

            actPrgDbInterface.close()

            ' After this, every other method fails in its Try block and returns its failure value,
            ' because nothing in this class creates the connection again.
            actPrgDbInterface = Nothing

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

    End Sub


    '-^*
    '-^**************************************
    '-^* Programm anmelden
    '-^**************************************
    '-^
    Public Function systemLogIn(ByVal IDApplication As String, ByVal pcName As String, ByVal benutzerName As String) As String

        ' Stays "" on every failure, so a caller tests the result against "" to see whether the
        ' login worked.
        Dim erg As String = ""

        Try

            ' -----------------------------------------------
            ' Neue ID erstellen
            ' -----------------------------------------------
            Dim neueId = newGUID()

            ' -------------------------------------------------
            ' Datensetz erstellen
            ' -------------------------------------------------
            Dim rec As ClassDbRecord = createNewDbRecord("ID", neueId)

            ' createNewDbRecord already holds the new GUID under "ID", the key column that update
            ' uses below.
            If rec Is Nothing Then

                '-> Fehler aufgetreten
                Exit Function

            End If

            ' The same instant goes into logged_in_at and logged_in_refresh_at, so a new session
            ' starts with a fresh refresh stamp and is not removed by removeOldLogins within
            ' LOGIN_RESET_AFTER.
            Dim zeit As DateTime = Now()

            ' All fields are set before update writes the row into Logins, keyed by the text
            ' column ID.
            rec.setValue("computer_name", pcName, True)
            rec.setValue("IDApplication", IDApplication, True)
            rec.setValue("logged_in_at", zeit, True)
            rec.setValue("logged_in_refresh_at", zeit, True)
            rec.setValue("user_name", benutzerName, True)

            ' -----------------------------------------------
            ' Anmeldeinformationen eintragen
            ' -----------------------------------------------
            If Not actPrgDbInterface.update("Logins", "ID", rec, dbFeldTyp.typText, False) Then

                '-> Eine Anmeldung darf nur mit exclusiven Rechten an der Datenbank vorgenommen werden
                '   Startet ein Programm seine Anmeldung, so wird das Programm einen Datenbank-Zugriff anfordern
                '   Für den Fall, dass ein Programm gerade an einem Datensetz arbeitet, wird hier ein Fehler
                '   vermeldet und die Programm-Anmeldung abgebrochen
                Exit Function

            End If

            ' -----------------------------------------------
            ' Programmsitzung stellen
            ' -----------------------------------------------
            erg = neueId

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

        ' The returned ID is the key that later goes to systemRefreshLogIn and systemLogOut.
        Return erg

    End Function


    '-^*
    '-^**************************************
    '-^* Programm abmelden
    '-^**************************************
    '-^
    Public Function systemLogOut(ByVal logInID As String) As Boolean

        Dim erg As Boolean = False

        Try

            ' An empty ID means no session was opened, so there is nothing to delete and the
            ' result is True.
            If logInID <> "" Then

                ' Single quotes are doubled for the SQL literal, e.g. a'b becomes 'a''b'; the same
                ' escaping is used for every value put into SQL text in this class.
                Dim sql As String = "DELETE * FROM Logins WHERE ID='" & Replace(logInID, "'", "''") & "'"

                ' False only when execute itself reports a failure.
                If Not actPrgDbInterface.execute(sql, True, "", True) Then

                    ' -----------------------------------------
                    ' Abmeldung ist fehlgeschlagen
                    ' -----------------------------------------
                    ' -> 
                    Exit Function

                End If

            End If

            erg = True

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

        Return erg

    End Function

    '-^*
    '-^**************************************
    '-^* Programm-Sitzung "aktualisieren"
    '-^**************************************
    '-^
    Public Function systemRefreshLogIn(ByVal logInID As String) As Boolean

        ' Receives the ID that dLookup finds and stays Nothing when no row matches; that is how a
        ' session whose row has vanished is detected below.
        Dim varLogInID As Object = Nothing

        Dim erg As Boolean = False

        Try

            ' ------------------------------------------------------
            ' Es ist nichts angemeldet 
            ' ------------------------------------------------------
            If logInID = "" Then

                ' An empty ID counts as success, since with no session there is nothing to
                ' refresh.
                Return True

            End If

            ' ------------------------------------------------------
            ' Datenzeile suchen
            ' ------------------------------------------------------
            If Not actPrgDbInterface.dLookup("Logins", "ID", logInID, varLogInID, Nothing, "ID", dbFeldTyp.typText) Then

                ' -----------------------------------------------------
                ' Die Sitzungs-ID ist unbekannt 
                ' -----------------------------------------------------
                Exit Function

            End If

            ' -----------------------------------------------------
            ' Zeile wurde nicht mehr gefunden:
            ' Vermutlich wurden die Programmsitzungen "resettet", 
            ' weil Änderung am Datenbestand vorgenommen wurden 
            ' oder auf einem anderen Computer die Zeiteinstellungen
            ' auf eine andere Zeitzone geändert wurden 
            ' -----------------------------------------------------
            If varLogInID Is Nothing Then

                ' Sets the flag that callers read as actShutDown; within this class it is set only
                ' here and never reset.
                actShutDown = True

                ' The user is told, and the method returns False without creating a new session
                ' row.
                aBMsgBox("Die Programm-Sitzung konnte nicht aktualisiert werden. Vermutlich wurden die " &
                         "Programm-Sitzungen auf einem anderen Rechner zurückgesetzt. " &
                         "Speichern Sie alle Änderungen und starten das Programm neu. Prüfen Sie die " &
                         "Windows-Zeiteinstellungen auf allen Rechnern in Ihrem Netzwerk!", "", "", "", False, System.Windows.MessageBoxImage.None, False)


                '-> Programm_Sitzung wurde zurück gesetzt 
                Exit Function

            End If

            ' ------------------------------------------------------
            ' Rückstellung löschen 
            ' ------------------------------------------------------
            Dim sql As String = "UPDATE Logins SET logged_in_refresh_at=" & objToSqlConst(Now(), dbFeldTyp.typDatumUhrzeit, False, "'") & " WHERE ID='" & Replace(logInID, "'", "''") & "'"

            ' Only logged_in_refresh_at changes and logged_in_at keeps the login time, so
            ' removeOldLogins, which looks only at the refresh stamp, keeps the session as long as
            ' this call is repeated within LOGIN_RESET_AFTER.
            If Not actPrgDbInterface.execute(sql, False, "", True) Then

                Exit Function

            End If

            erg = True

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

        Return erg

    End Function

    '-^*
    '-^**************************************
    '-^* Anzahl Einloggungen
    '-^**************************************
    '-^
    Public Function getAnzahlEinloggungen(ByVal IDApplication As String, ByVal pcName As String, ByVal benutzer As String) As Integer

        Dim liste As New ClassDbRecordList

        ' -1 marks an error and differs from 0, which means no other session.
        Dim erg As Integer = -1

        Try

            ' -------------------------------------------------------
            ' Ermittelt den Namen aller angemeldeten Rechner
            ' -------------------------------------------------------
            Dim ausgabeFelder As String = "DISTINCT computer_name, user_name"
            ' Rows flagged freeLicence are not counted, and a row is left out only when both
            ' computer_name and user_name equal the caller's; the same user on another computer is
            ' counted.
            Dim filter As String = "not freeLicence AND (computer_name<>'" & Replace(pcName, "'", "''") & "' OR user_name<>'" & Replace(benutzer, "'", "''") & "') AND IDApplication='" & Replace(IDApplication, "'", "''") & "'"

            ' DISTINCT in the field list makes each computer/user pair count once. For example,
            ' rows (PC1,u1), (PC1,u1), (PC2,u2) with caller PC1/u1 leave the single pair PC2/u2,
            ' so the result is 1.
            liste = actPrgDbInterface.loadRecords("logins", filter, ausgabeFelder, "", 0)

            If liste Is Nothing Then

                '-> es ist ein Fehler aufgetreten
                Exit Function

            End If

            erg = liste.Count

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

        Return erg

    End Function

    '-^*
    '-^**************************************
    '-^* Veraltete Logins löschen
    '-^**************************************
    '-^
    Public Function removeOldLogins() As Boolean

        Dim erg As Boolean = False

        Try

            ' ------------------------------------------------------
            '  Die letzte Aktualisierung der Einloggung ist älter
            '  als ..., d.h. der Einharkvorgang wird gelöscht
            ' -----------------------------------------------------
            Dim filter = "NOT freeLicence AND NOT logged_in_refresh_at IS NULL AND logged_in_refresh_at<" & _
                                "DATEADD(""s"",-" & LOGIN_RESET_AFTER / 1000 & ",Now())"

            ' The cutoff is Now minus LOGIN_RESET_AFTER / 1000 seconds: 600000 / 1000 = 600, so
            ' the filter reads DATEADD("s",-600,Now()). Rows with freeLicence set or a NULL
            ' refresh stamp are never removed here.
            Dim liste = actPrgDbInterface.loadRecords("logins", filter, "ID,logged_in_refresh_at", "", 0)

            If liste Is Nothing Then

                Exit Function

            End If

            For Each rec As ClassDbRecord In liste

                Dim ID = nzStr(rec.getValue("ID", True))
                Dim sql As String

                sql = "DELETE * FROM Logins WHERE ID='" & Replace(ID, "'", "''") & "'"

                ' Each row is deleted with its own statement and the result is not checked, so one
                ' failed delete neither stops the loop nor changes the True result.
                actPrgDbInterface.execute(sql, True, "", True)

            Next

            ' True means the list loaded; it does not mean that any row was deleted.
            erg = True

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

        Return erg

    End Function

    '-^*
    '-^**************************************
    '-^* Anmeldeinformationen ermitteln
    '-^**************************************
    '-^
    Public Function getAnmeldeInfos(ByVal IDApplication As String, ByVal pcName As String, ByVal benutzer As String) As String

        Dim erg As String = ""

        Try

            ' -------------------------------------------------------
            ' Ermittelt den Namen aller angemeldeten Rechner
            ' -------------------------------------------------------
            Dim ausgabeFelder As String = "DISTINCT computer_name, user_name"
            ' Uses the same filter as getAnzahlEinloggungen, so the lines built here match the
            ' pairs counted there.
            Dim filter As String = "not freeLicence AND (computer_name<>'" & Replace(pcName, "'", "''") & "' OR user_name<>'" & Replace(benutzer, "'", "''") & "') AND IDApplication='" & Replace(IDApplication, "'", "''") & "'"

            Dim liste As ClassDbRecordList = actPrgDbInterface.loadRecords("logins", filter, ausgabeFelder, "", 0)

            If liste Is Nothing Then

                '-> es ist ein Fehler aufgetreten
                Exit Function

            End If

            For Each rec As ClassDbRecord In liste

                Dim computerName As String = nzStr(rec.getValue("computer_name", True))
                Dim userName As String = nzStr(rec.getValue("user_name", True))

                ' Lines are joined with CRLF and have no trailing break, e.g. two pairs give "PC2,
                ' u2" & vbCrLf & "PC3, u3".
                If erg <> "" Then erg = erg & vbCrLf

                erg = erg & computerName & ", " & userName

            Next

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

        ' "" stands both for no other session and for a load error, and callers cannot tell these
        ' apart.
        Return erg

    End Function


End Class
