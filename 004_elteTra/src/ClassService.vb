' Keeps the server's open sessions and the data-folder services they share in two keyed Visual
' Basic collections, and runs their life cycle. initInterface stores the settings, loads the
' optional table access rules and can start a five-minute timer whose handler closes idle
' sessions; closeInterface stops the timer and closes everything. openDatenordnerZugriff returns
' one service per data path and creates it under a lock after folder, SQL server and licence
' checks. The find and count methods scan the session collection by identity, key or fields.
' Option Compare Text makes string equality in this file case-insensitive.
Option Compare Text

Imports System.Timers

Public Class ClassService
    ''' <summary>
    ''' Raised after a new data-folder service has been added to actServicesDatenordner, while its
    ''' lock is still held.
    ''' </summary>
    Event eventAddDatenordner(datenordner As ClassServiceDatenordner)

    Public actServiceEinstellungen As ClassServiceEinstellungen
    ''' <summary>
    ''' Sessions keyed by session ID, which is how findSitzungID looks them up; like every VB
    ''' Collection it is 1-based.
    ''' </summary>
    Public actSitzungen As New Collection
    ''' <summary>
    ''' Data-folder services keyed by data path; the collection itself is also the lock object
    ''' shared with ClassServiceDatenordner.close.
    ''' </summary>
    Public actServicesDatenordner As New Collection
    ''' <summary>
    ''' 5 * 60000 ms = 300000 ms, so idle sessions are checked every five minutes once the timer is
    ''' started.
    ''' </summary>
    Public WithEvents actSitzungenTimer As New System.Timers.Timer(5 * 60000)
    ''' <summary>
    ''' Stays Nothing unless the access file exists and is non-empty; checkServerAccess then passes
    ''' the caller's selection through unchanged.
    ''' </summary>
    Public actServerAccess As ClassParameter = Nothing


    ''' <summary>
    ''' Returns False only when an exception was caught and shown; with startTimer False, idle
    ''' sessions are never closed by the timer.
    ''' </summary>
    Public Function initInterface(serviceEinstellungen As ClassServiceEinstellungen, Optional startTimer As Boolean = True) As Boolean
        Dim erg As Boolean = False

        Try
            actServiceEinstellungen = serviceEinstellungen

            Call installErweiterteSicherheit()

            If startTimer Then
                Call actSitzungenTimer.Start()
            End If

            erg = True
        Catch ex As Exception
            Call showError(ex)
        End Try

        Return erg
    End Function

    Public Sub closeInterface()
        Try
            Call actSitzungenTimer.Stop()

            ' Always closes item 1, so each close must remove its own entry from the collection or
            ' the loop would not end; sessions are closed before the data-folder services they
            ' refer to.
            While actSitzungen.Count > 0
                Call CType(actSitzungen(1), ClassSitzung).close(False)
            End While
            While actServicesDatenordner.Count > 0
                Call CType(actServicesDatenordner(1), ClassServiceDatenordner).close(False)
            End While
        Catch ex As Exception
            Call showError(ex)
        End Try
    End Sub

    Public Sub installErweiterteSicherheit()
        Try
            ' A missing file leaves actServerAccess as it was.
            Dim file As String = InstallPfad(False) & "\aBServerAccess.ini"
            If existDatei(file) Then
                Dim strAccess As String = konvertString(loadText(file, False))
                ' An empty file after konvertString only shows a message and leaves
                ' actServerAccess unchanged.
                If strAccess = "" Then
                    aBMsgBox("Leere Zugriffsdatei!", "", "", "")
                Else
                    actServerAccess = New ClassParameter(strAccess, "")
                End If
            End If

        Catch ex As Exception
            Call showError(ex)
        End Try
    End Sub

    Public Function findSitzungDatenordner(datenordner As ClassServiceDatenordner) As ClassSitzung
        Dim erg As ClassSitzung = Nothing

        Try
            ' Matches by reference, so only this exact service instance counts, not another one
            ' with the same path; the first match in collection order is returned.
            For Each sitzung As ClassSitzung In actSitzungen
                If sitzung.actDatenordner Is datenordner Then
                    erg = sitzung
                    Exit For
                End If
            Next
        Catch ex As Exception
            Call showError(ex)
        End Try

        Return erg
    End Function

    Public Function findSitzungArbeitsplatzID(arbeitsplatzID As String, datenpfad As String) As ClassSitzung
        Dim erg As ClassSitzung = Nothing

        Try
            For Each sitzung As ClassSitzung In actSitzungen
                ' Both values must match, compared case-insensitively; the first matching session
                ' in collection order wins.
                If sitzung.actArbeitsplatzID = arbeitsplatzID And sitzung.actDatenordner.actDatenordnerZugriff.actDatenOrdner = datenpfad Then
                    erg = sitzung
                    Exit For
                End If
            Next
        Catch ex As Exception
            Call showError(ex)
        End Try

        Return erg
    End Function

    Public Function findSitzungID(IDSitzung As String) As ClassSitzung
        Dim erg As ClassSitzung = Nothing

        Try
            ' An empty ID or an unknown key returns Nothing silently; the message appears only
            ' when the key exists but holds Nothing.
            If IDSitzung = "" Then Exit Try
            If Not actSitzungen.Contains(IDSitzung) Then Exit Try
            erg = CType(actSitzungen.Item(IDSitzung), ClassSitzung)
            If erg Is Nothing Then
                Call aBMsgBox("Die Sitzung wurde beendet")
            End If
        Catch ex As Exception
            Call showError(ex)
        End Try

        Return erg
    End Function

    Private Function findDatenordnerMitPfad(datenpfad As String) As ClassServiceDatenordner
        Dim erg As ClassServiceDatenordner = Nothing

        Try
            ' An empty path returns Nothing without touching the collection.
            If datenpfad = "" Then Exit Try

            If Not actServicesDatenordner.Contains(datenpfad) Then
            Else
                erg = CType(actServicesDatenordner.Item(datenpfad), ClassServiceDatenordner)
            End If
        Catch ex As Exception
            Call showError(ex)
        End Try

        Return erg
    End Function

    Public Function openDatenordnerZugriff(datenpfad As String, anmeldung As ClassAnmeldung) As ClassServiceDatenordner
        Dim erg As ClassServiceDatenordner = Nothing

        Try
            ' Lookup and insertion run under one lock, so concurrent callers for the same path
            ' share one service and Add never meets a duplicate key.
            SyncLock actServicesDatenordner
                erg = findDatenordnerMitPfad(datenpfad)

                If erg Is Nothing Then
                    'Prüfen ob das Verzeichnis überhaupt existiert
                    If Not existOrdner(datenpfad) Then
                        Call aBMsgBox("Der Daten-Ordner '{Info1}' existiert nicht", datenpfad)
                        Exit Try
                    End If


                    ' Passes when the server name is empty or no share list is set; otherwise the
                    ' server must equal or lie under a listed entry.
                    If Not checkZugriff(actServiceEinstellungen.actServerSQLServerFreigabe, anmeldung.actServer) Then
                        Call aBMsgBox("Unzulässiger Zugriff auf die Datenbank '" & anmeldung.actServer & "'")
                        Exit Try
                    End If

                    erg = createDatenordnerService(datenpfad, anmeldung)

                    ' If creation failed nothing is added and no event is raised.
                    If erg Is Nothing Then Exit Try

                    Call actServicesDatenordner.Add(erg, datenpfad)

                    RaiseEvent eventAddDatenordner(erg)
                End If

            End SyncLock
        Catch ex As Exception
            Call showError(ex)
        End Try

        Return erg
    End Function

    Private Function createDatenordnerService(datenpfad As String, anmeldung As ClassAnmeldung) As ClassServiceDatenordner
        Dim erg As ClassServiceDatenordner = Nothing

        Try
            Dim datenordnerZugriff As ClassDatenordnerZugriffServer = openDatenordnerServer(datenpfad, anmeldung, "")

            If datenordnerZugriff Is Nothing Then Exit Try

            ' The licence file is chosen per application, e.g. application ID "7" gives "<install
            ' path>\aBLicence7.liz".
            Dim lizenz As ClassLizenz = loadLizenz(InstallPfad(False) & "\aBLicence" & datenordnerZugriff.actApplDef.actIDApplikation & ".liz")

            If lizenz Is Nothing Then
                ' Without a licence the access just opened is closed again, so nothing is left
                ' open when Nothing is returned.
                Call datenordnerZugriff.close()
                Exit Try
            End If

            erg = New ClassServiceDatenordner(Me, datenordnerZugriff, lizenz)

        Catch ex As Exception
            Call showError(ex)
        End Try

        Return erg
    End Function

    Public Function countAnmeldungen(datenordner As ClassServiceDatenordner) As Integer
        Dim erg As Integer = 0

        Try
            For Each sitzung As ClassSitzung In actSitzungen

                If sitzung.actDatenordner Is datenordner Then
                    erg += 1
                End If
            Next
        Catch ex As Exception
            Call showError(ex)
        End Try

        Return erg
    End Function

    Public Function countAnmeldungen(datenordnerPfad As String, typ As ClassSitzung.typSitzung, nurLesen As Boolean) As Integer
        Dim erg As Integer = 0

        Try
            Dim sitzung As ClassSitzung
            For Each sitzung In actSitzungen
                If sitzung.actTyp = typ And sitzung.actReadOnly = nurLesen And sitzung.actDatenordnerZugriff.actDatenOrdner = datenordnerPfad Then
                    erg += 1
                End If
            Next
        Catch ex As Exception
            Call showError(ex)
        End Try

        Return erg
    End Function

    Private Sub actSitzungenTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles actSitzungenTimer.Elapsed
        Try
            ' Stopping first keeps ticks from overlapping while sessions are closed; the Finally
            ' block restarts the timer even after an error.
            actSitzungenTimer.Stop()

Start:
            For Each sitzung As ClassSitzung In actSitzungen
                Dim maxZeit As Integer
                ' Remote sessions may stay idle 1000 minutes (about 16.7 hours), others 60; e.g. a
                ' local session last used 61 minutes ago is closed, a remote one is kept.
                If sitzung.actTyp = ClassSitzung.typSitzung.remoteZugriff Then
                    maxZeit = 1000
                Else
                    maxZeit = 60
                End If
                If Now.Subtract(sitzung.actLastZugriff).TotalMinutes > maxZeit Then
                    Call aBMsgBox("Sitzung wurde beendet, da längere Zeit kein Zugriff erfolgte")
                    Call sitzung.close(True)
                    ' Closing may change the collection, so the scan restarts from the first
                    ' session instead of continuing the enumeration; it ends after a full pass
                    ' that closes nothing.
                    GoTo Start
                End If
            Next
        Catch ex As Exception
            Call showError(ex)
        Finally
            actSitzungenTimer.Start()
        End Try
    End Sub
End Class
