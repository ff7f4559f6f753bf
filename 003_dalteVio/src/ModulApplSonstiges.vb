' Opens, closes and swaps application sessions. openApplikation picks a remote or a local path. On
' the remote path it copies its arguments into the module fields, runs openApplikationRemoteEx
' inline or on a joined thread, and reads the client and update status back from those fields. On
' the local path it opens the data folder server and a licence, then builds a
' ClassApplikationServer. closeApplikation logs out and releases the connection in a way that
' depends on the application type. datenbankTauschen closes both applications, lets
' sqlDatenbankTauschen detach, replace and reattach the SQL Server database files, then reopens
' the target and logs in again.
Option Strict On
Option Explicit On

Public Module ModulApplSonstiges

    ''' <summary>
    ''' Result slot written by openApplikationRemoteEx; Nothing after the run means the remote open
    ''' did not succeed.
    ''' </summary>
    Private actApplikationClientX As ClassApplikationClient

    ''' <summary>
    ''' This and the following act* fields hand the arguments of openApplikation to
    ''' openApplikationRemoteEx, which takes no parameters.
    ''' </summary>
    Private actDatenOrdnerPfadX As elteTra.ClassDatenOrdnerPfad

    ''' <summary>
    ''' Written by the remote open and copied back into the caller's ByRef startUpdate after the
    ''' run.
    ''' </summary>
    Private actStartUpdate As elteTra.ModulObjTypConst.startUpdateTyp

    Private actUpdateInfo As String

    Private actSpezialOption As String
    Private actIDApplikation As String

    Private actLizenzDatei As String

    Private actCheckIDApplikation As Boolean

    Private actApIDZusatz As String

    ''' <summary>
    ''' Lock object serialising use of the shared act* fields by concurrent remote opens.
    ''' </summary>
    Private actSyncObj As New Object


    ''' <summary>
    ''' Returns Nothing on any failure. startUpdate and updateInfo are ByRef outputs telling the
    ''' caller whether an update is needed. keineAPLizenzNotwendig skips the systemLogIn check.
    ''' </summary>
    Public Function openApplikation(datenordnerPfad As elteTra.ClassDatenOrdnerPfad, _
                               Optional lizenzPfad As String = "", _
                               Optional imHintergrund As Boolean = True, _
                               Optional ByRef startUpdate As elteTra.ModulObjTypConst.startUpdateTyp = elteTra.ModulObjTypConst.startUpdateTyp.keinUpdate, _
                               Optional ByRef updateInfo As String = "", _
                               Optional spezialOption As String = "", _
                               Optional keineAPLizenzNotwendig As Boolean = False, _
                               Optional IDApplikation As String = "", _
                               Optional lizenzDatei As String = "", _
                               Optional checkIDApplikation As Boolean = True, _
                               Optional apIDZusatz As String = "") As ClassApplikation

        Dim funcAnswer As ClassApplikation = Nothing

        Try
            If datenordnerPfad.isRemote = True Then

                ' The fields are module-wide, so two callers opening at once would overwrite each
                ' other's arguments and result without this lock.
                SyncLock actSyncObj

                    ' Cleared first so a client left over from an earlier call is never returned.
                    actApplikationClientX = Nothing
                    actDatenOrdnerPfadX = datenordnerPfad
                    actStartUpdate = elteTra.ModulObjTypConst.startUpdateTyp.keinUpdate
                    actUpdateInfo = ""
                    actSpezialOption = spezialOption
                    actIDApplikation = IDApplikation
                    actLizenzDatei = lizenzDatei
                    actCheckIDApplikation = checkIDApplikation
                    actApIDZusatz = apIDZusatz

                    ' With imHintergrund the work runs on a separate thread, but Join still blocks
                    ' the caller until it has finished.
                    If imHintergrund = False Then
                        openApplikationRemoteEx()
                    Else
                        Dim thread As New System.Threading.Thread(AddressOf openApplikationRemoteEx)
                        thread.Start()
                        thread.Join()
                    End If

                    ' Copied back even when the open failed, so the caller can show updateInfo or
                    ' start an update.
                    startUpdate = actStartUpdate
                    updateInfo = actUpdateInfo

                    ' Exit Try releases the SyncLock. When no client was built, execution falls
                    ' through to the Nothing check below.
                    If Not actApplikationClientX Is Nothing Then
                        funcAnswer = actApplikationClientX
                        Exit Try
                    End If

                End SyncLock


            Else
                Dim datenordnerServer = elteTra.ModulDatenordnerServer.openDatenordnerServer(datenordnerPfad.actPfad,
                                                                                    Nothing, _
                                                                                    IDApplikation)
                If datenordnerServer Is Nothing Then Exit Try

                ' The licence is looked up with the application ID from the opened server's
                ' definition, not the IDApplikation argument. startUpdate and updateInfo are
                ' passed through by reference.
                Dim lizenz As elteTra.ClassLizenz = elteTra.ModulLizenz.loadLizenzEx(datenordnerServer.actApplDef.actIDApplikation, _
                                                             startUpdate, _
                                                             updateInfo, _
                                                             lizenzPfad, lizenzDatei, checkIDApplikation)
                If lizenz Is Nothing Then
                    ' Closes the already opened server so the data folder is not left open when no
                    ' licence is available.
                    datenordnerServer.close()
                    Exit Try
                End If

                funcAnswer = New ClassApplikationServer(New elteTra.ClassDatenordnerBenutzerServer(datenordnerServer,
                                                                                          lizenz.actReadOnly,
                                                                                          spezialOption, False, Nothing), lizenz)
            End If

            If funcAnswer Is Nothing Then Exit Try

            ' A failed system login closes the application again, so the caller gets Nothing
            ' instead of a half-opened session.
            If keineAPLizenzNotwendig = False Then
                'ist benutzer-login abgelaufen, wird versucht den Login zu wiederholen - nur für Gruppe Adminbenutzer
                If funcAnswer.systemLogIn = False Then
                    closeApplikation(funcAnswer)
                    Exit Try
                End If
            End If
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex)
        End Try

        Return funcAnswer
    End Function

    ''' <summary>
    ''' Takes all inputs from the act* fields and writes its results back into them, so it relies on
    ''' openApplikation having set those fields first.
    ''' </summary>
    Public Sub openApplikationRemoteEx()


        Dim serverInterface As IServerInterfaceWebEx = Nothing
        Dim cf As System.ServiceModel.DuplexChannelFactory(Of IServerInterfaceWebEx) = Nothing

        Dim dbUserOrdner As elteTra.ClassDbRecord = Nothing

        Try

            ' For demo remote paths, a temporary TCP connection first checks that a data folder
            ' exists for the demo e-mail address.
            If actDatenOrdnerPfadX.actTyp = elteTra.ModulDatenordnerPfad.typDatenordnerpfad.demoRemote Then
                Dim serverCallbacks As New ClassServerInterfaceWebCallbacks
                serverInterface = openRemoteClientTcp("login.demo-server.example", 50002, "demo", "<demo-password>", "", serverCallbacks, cf, actStartUpdate, actUpdateInfo)
                If serverInterface Is Nothing Then Exit Try

                If serverInterface.checkExistDemoUserOrdner(actDatenOrdnerPfadX.actDemoMailadresse, actDatenOrdnerPfadX.actPfad, True, dbUserOrdner) = False Then
                    ' dbUserOrdner tells the two failures apart: Nothing means no registration
                    ' exists, otherwise the registration exists but its folder is missing.
                    If dbUserOrdner Is Nothing Then
                        actUpdateInfo = "Für diese E-Mail Adresse ist keine Registrierung vorhanden!"
                    Else
                        actUpdateInfo = "Für diese E-Mail Adresse ist kein Daten-Ordner vorhanden! Eventuell wurde dieser gelöscht, weil Sie sich längere Zeit nicht angemeldet hatten."
                    End If

                    ' updateErforderlich makes the caller act on the message in actUpdateInfo.
                    actStartUpdate = elteTra.ModulObjTypConst.startUpdateTyp.updateErforderlich
                    Exit Try
                End If

                serverInterface = Nothing
            End If

            ' The real session is opened through ClassApplikationClient, which receives all the
            ' stored options. A False result leaves the field Nothing.
            actApplikationClientX = New ClassApplikationClient(actDatenOrdnerPfadX)
            If actApplikationClientX.open(actStartUpdate, actUpdateInfo, actSpezialOption, actIDApplikation, actLizenzDatei, actCheckIDApplikation, actApIDZusatz) = False Then
                actApplikationClientX = Nothing
                Exit Try
            End If

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex)
        Finally

            ' Runs on every path, including the early exits above, so the temporary demo channel
            ' factory is always closed once it has been created.
            If Not (cf Is Nothing) Then
                cf.Close()
                cf = Nothing
            End If

        End Try
    End Sub

    ''' <summary>
    ''' A Nothing argument is ignored. The system logout happens before the connection or data
    ''' folder access is released.
    ''' </summary>
    Public Sub closeApplikation(applikation As ClassApplikation)

        Try
            If applikation Is Nothing Then Exit Try

            applikation.systemLogOut()

            ' This is an exact type comparison, so only instances whose runtime type is exactly
            ' ClassApplikationClient take the client branch.
            If applikation.GetType Is GetType(ClassApplikationClient) Then
                DirectCast(applikation, ClassApplikationClient).closeVerbindung()
            Else
                If Not applikation.actDatenordnerBenutzer Is Nothing Then
                    DirectCast(applikation.actDatenordnerZugriff(), elteTra.ClassDatenordnerZugriffServer).close()
                End If
            End If

            applikation.close()

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when both actObjectVersion dates are equal. On a mismatch it shows a
    ''' message and returns False, and an exception also yields False.
    ''' </summary>
    Public Function objektVersionenVergleichen(applikation As ClassApplikation, tempApplikation As ClassApplikation) As Boolean

        Dim funcAnswer As Boolean = False

        Try
            Dim dateTeplateVersion As Date = tempApplikation.actObjectVersion
            Dim dateDatenbankVersion As Date = applikation.actObjectVersion

            If dateTeplateVersion <> dateDatenbankVersion Then
                elteTra.ModulMeldung.aBMsgBox("Die Objekt-Versionen der Datenbanken stimmen nicht überein. Dadurch kommt es möglicherweise zu Problemen.")
                Exit Try
            End If

            funcAnswer = True

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex)
        End Try

        Return funcAnswer
    End Function

    ''' <summary>
    ''' Both parameters are ByRef. quellApplikation comes back as Nothing, and zielApplikation comes
    ''' back as the reopened instance. Returns True only when every step succeeded.
    ''' </summary>
    Public Function datenbankTauschen(ByRef zielApplikation As ClassApplikation,
                                      ByRef quellApplikation As ClassApplikation,
                                      fortschritt As elteTra.ClassFortschritt) As Boolean

        Dim funcAnswer As Boolean = False

        Try

            ' The swap moves database files on disk, so both applications must use local data
            ' folders.
            If zielApplikation.actDatenordnerPfad.isRemote = True Or quellApplikation.actDatenordnerPfad.isRemote = True Then
                elteTra.ModulMeldung.aBMsgBox("Datenbank tauschen ist nur bei lokaler Anmeldung möglich!")
                Exit Try
            End If

            '*************************

            Dim anmeldungTempDb As elteTra.ClassAnmeldung = quellApplikation.actDatenordnerZugriff().actSqlAnmeldung
            ' The source's SQL login and folder are read before it is closed, because they can no
            ' longer be reached from it afterwards.
            Dim datenpfadTempDb As String = quellApplikation.actDatenordnerZugriff().actDatenOrdner

            closeApplikation(quellApplikation)
            quellApplikation = Nothing

            ' The master data ID and master flag are taken from the target before it is closed, so
            ' they can be written into the swapped-in database later.
            Dim idDataMasterbestand As String = zielApplikation.actIDDataMasterbestand
            Dim isMasterbestand As Boolean = zielApplikation.actLizenz.actMasterBestand

            '*************************

            Dim anmeldungOrgDb As elteTra.ClassAnmeldung = zielApplikation.actDatenordnerZugriff().actSqlAnmeldung

            Dim datenpfadOrgDb As elteTra.ClassDatenOrdnerPfad = zielApplikation.actDatenordnerPfad
            Dim benutzerName As String = zielApplikation.actBenutzer.actBenutzerName

            ' User name and password are kept so the reopened application can log in as the same
            ' user.
            Dim kennwort As String = zielApplikation.actBenutzer.actKennwort

            ' The target is closed so its database can be detached in sqlDatenbankTauschen.
            closeApplikation(zielApplikation)

            If sqlDatenbankTauschen(anmeldungTempDb, datenpfadTempDb,
                            anmeldungOrgDb, datenpfadOrgDb.actPfad, "org", fortschritt) = False Then Exit Try

            ' Reopened with only the data folder path, so all other openApplikation options take
            ' their defaults.
            zielApplikation = openApplikation(datenpfadOrgDb)
            If zielApplikation.benutzerLogin(benutzerName, kennwort) = False Then
                Exit Try
            End If

            zielApplikation.setGlobalDbOption("Backup", "Active", elteTra.ModulDatentypen.dbFeldTyp.typJaNein, True)

            ' Single quotes are doubled to keep the value inside the SQL string literal, for
            ' example ab'c becomes ab''c.
            Dim idDataMasterbestandSql As String = Replace(idDataMasterbestand, "'", "''")

            Dim updateString As String = "UPDATE Info SET IDMasterbestand='" & idDataMasterbestandSql & "'"

            If isMasterbestand Then
                updateString &= ", id_data='" & idDataMasterbestandSql & "', master_database=1"
            End If

            ' The cast to ClassApplikationServer relies on the local-only check at the start,
            ' since a local open produces a server application.
            DirectCast(zielApplikation, ClassApplikationServer).getDatenordnerZugriffServer().actDbInterface.execute(updateString)

            funcAnswer = True

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex)
        End Try


        Return funcAnswer
    End Function

    ''' <summary>
    ''' Order of steps: detach both databases, rename the original files to a backup name, move or
    ''' copy the temporary files in, then attach them under the original database name. Any failed
    ''' step returns False.
    ''' </summary>
    Public Function sqlDatenbankTauschen(anmeldungTempDb As elteTra.ClassAnmeldung, datenpfadTempDb As String,
                         anmeldungOrgDb As elteTra.ClassAnmeldung, datenpfadOrgDb As String,
                         dbNameZusatz As String, fortschritt As elteTra.ClassFortschritt, _
                         Optional datenbankVerschieben As Boolean = True) As Boolean

        Dim funcAnswer As Boolean = False

        Try

            fortschritt.update(0, "Datenbank trennen ...")

            If elteTra.ModulSqlServer.disconnectDatabase(elteTra.ModulDatenbank.getTimeoutSec(), _
                                                         anmeldungTempDb.actServer,
                                                         anmeldungTempDb.actBenutzer,
                                                         anmeldungTempDb.actKennwort,
                                                         anmeldungTempDb.actDatenbank) = False Then Exit Try

            If elteTra.ModulSqlServer.disconnectDatabase(elteTra.ModulDatenbank.getTimeoutSec(), anmeldungOrgDb.actServer,
                                                         anmeldungOrgDb.actBenutzer,
                                                         anmeldungOrgDb.actKennwort,
                                                         anmeldungOrgDb.actDatenbank) = False Then Exit Try

            ' With dbNameZusatz "org" the backup files become aBDatabase_org.mdf and
            ' aBDatabase_org.ldf.
            Dim dbNameOld As String = "aBDatabase_" & dbNameZusatz

            fortschritt.update(0, "Datenbank übernehmen ...")

            ' An older backup is deleted first, because a rename onto an existing file name fails.
            Dim zwPfad As String = datenpfadOrgDb & "\" & dbNameOld
            If elteTra.ModulDatei.existDatei(zwPfad & ".mdf") = True Then
                FileIO.FileSystem.DeleteFile(zwPfad & ".mdf")
            End If

            If elteTra.ModulDatei.existDatei(zwPfad & ".ldf") = True Then
                FileIO.FileSystem.DeleteFile(zwPfad & ".ldf")
            End If

            FileIO.FileSystem.RenameFile(datenpfadOrgDb & "\" & "aBDatabase.mdf", dbNameOld & ".mdf")
            FileIO.FileSystem.RenameFile(datenpfadOrgDb & "\" & "aBDatabase.ldf", dbNameOld & ".ldf")

            ' Moving empties the temporary folder. Copying leaves the files there, so the
            ' temporary database is attached again below.
            If datenbankVerschieben = True Then
                FileIO.FileSystem.MoveFile(datenpfadTempDb & "\" & "aBDatabase.mdf", datenpfadOrgDb & "\" & "aBDatabase.mdf")
                FileIO.FileSystem.MoveFile(datenpfadTempDb & "\" & "aBDatabase.ldf", datenpfadOrgDb & "\" & "aBDatabase.ldf")
            Else
                FileIO.FileSystem.CopyFile(datenpfadTempDb & "\" & "aBDatabase.mdf", datenpfadOrgDb & "\" & "aBDatabase.mdf")
                FileIO.FileSystem.CopyFile(datenpfadTempDb & "\" & "aBDatabase.ldf", datenpfadOrgDb & "\" & "aBDatabase.ldf")
            End If

            fortschritt.update(0, "Datenbank neu anbinden ...")

            ' The swapped-in files are attached under the original database name, using the
            ' server-side data path from the original login.
            If elteTra.ModulSqlServer.connectDatabase(elteTra.ModulDatenbank.getTimeoutSec(), anmeldungOrgDb.actServer,
                                                      anmeldungOrgDb.actBenutzer,
                                                      anmeldungOrgDb.actKennwort,
                                                      anmeldungOrgDb.actDatenPfadServer, "aBDatabase", anmeldungOrgDb.actDatenbank, False) = False Then Exit Try

            If datenbankVerschieben = False Then
                If Not elteTra.ModulSqlServer.connectDatabase(elteTra.ModulDatenbank.getTimeoutSec(), anmeldungTempDb.actServer,
                                                                anmeldungTempDb.actBenutzer,
                                                                anmeldungTempDb.actKennwort,
                                                                anmeldungTempDb.actDatenPfadServer, "aBDatabase", anmeldungTempDb.actDatenbank, True) Then
                    Exit Try
                End If
            End If

            funcAnswer = True

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex)
        End Try

        Return funcAnswer
    End Function
End Module
