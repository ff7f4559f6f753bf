' Administers a SQL Server instance through the application's connection classes. It counts
' connections to a database and restarts the SQL Server Windows service. It refreshes a CLR
' assembly when the DLL version differs, and it drops, detaches, attaches and checks databases. It
' also copies database files, shrinks a database, rebuilds indexes and builds CREATE INDEX text.
' Several routines come in pairs: the overload taking server and login data opens its own
' connection, delegates to the overload taking a connection object and closes it again. Each
' routine reports exceptions through showError instead of throwing. Names put into SQL are
' bracket-quoted with "]" doubled or used as literals with "'" doubled.
Option Compare Text

Imports System.ServiceProcess
Imports System.Security.AccessControl
Imports System.Security.Principal

Public Module ModulSqlServer

    ''' <summary>
    ''' liefert für die angegebene Datenbank die Anzahl der geöffneten Verbindungen zurück
    ''' </summary>
    Public Function getAnzahlVerbindungen(dbInterface As ClassMSSQLDatenbank) _
                     As Integer

        Dim count As Object = Nothing

        ' -1 marks failure, so callers can tell it apart from a real count of 0.
        getAnzahlVerbindungen = -1

        Try

            ' Counts the sessions in master.dbo.sysprocesses whose dbid equals DB_ID of the
            ' connection's current database. For a name unknown to the server, DB_ID gives NULL,
            ' nothing matches and the result is 0.
            If Not dbInterface.dLookupSel("master.dbo.sysprocesses",
                                          "count(spid)",
                                          "dbid=DB_ID('" & Replace(dbInterface.actDatenbank, "'", "''") & "')",
                                          count, 0, "") Then Exit Function

            getAnzahlVerbindungen = nzInt(count)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function


    ''' <summary>
    ''' startet den Dienst des angegebenen SQL-Servers neu
    ''' </summary>
    Public Function sqlServerNeuStarten(ByVal server As String) _
                     As Boolean

        Dim dienst As ServiceController = Nothing

        sqlServerNeuStarten = False

        Try

            Dim dienstName As String
            ' Splits an instance name at the backslash. "SRV\INST" gives pos 4, service
            ' "MSSQL$INST" on machine "SRV". A plain "SRV" addresses the default instance service
            ' "MSSQLSERVER" on "SRV".
            Dim pos As Integer = InStr(server, "\")
            Dim rechner As String

            If pos = 0 Then
                dienstName = "MSSQLSERVER"
                rechner = server
            Else
                dienstName = "MSSQL$" & Mid(server, pos + 1)
                rechner = Left(server, pos - 1)
            End If

            If Not ModulWindowsService.getService(rechner, dienstName, dienst) Then
                aBMsgBox("SQL Server-Dienst für '" & server & "' konnte nicht bestimmt werden!", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                Exit Function
            End If

            ' Only a running service is stopped first; in any other state Start is called
            ' directly.
            If dienst.Status = ServiceControllerStatus.Running Then

                dienst.Stop()
                ' WaitForStatus waits at most five minutes and throws a timeout exception, which
                ' ends in the Catch. Refresh is needed because ServiceController caches Status
                ' until it is refreshed.
                dienst.WaitForStatus(ServiceControllerStatus.Stopped, New TimeSpan(0, 5, 0))
                dienst.Refresh()

                If dienst.Status <> ServiceControllerStatus.Stopped Then
                    aBMsgBox("SQL Server-Dienst für '" & server & "' konnte nicht neu gestoppt werden!", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                    Exit Function
                End If

            End If

            dienst.Start()
            dienst.WaitForStatus(ServiceControllerStatus.Running, New TimeSpan(0, 5, 0))
            dienst.Refresh()

            If dienst.Status <> ServiceControllerStatus.Running Then
                aBMsgBox("SQL Server-Dienst für '" & server & "' konnte nicht neu gestartet werden!", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                Exit Function
            End If

            sqlServerNeuStarten = True

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            ' Disposes the controller on every path, including the early exits after a message
            ' box.
            If dienst IsNot Nothing Then dienst.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' aktualisiert die Assembly in der Datenbank, sofern sich die Version unterscheidet
    ''' </summary>
    Public Function sqlAssemblyAnpassen(ByVal timeout As Integer,
                                        ByVal server As String,
                                        ByVal user As String,
                                        ByVal password As String,
                                        ByVal datenbank As String,
                                        ByVal datenPfadClientSicht As String,
                                        ByVal datenPfadServerSicht As String,
                                        ByVal assName As String) _
                     As Boolean

        sqlAssemblyAnpassen = False

        Try

            ' Always uses SQL Server authentication, regardless of any other authentication
            ' setting in the application.
            Dim dbInterface As New ClassMSSQLDatenbank(timeout, server, datenbank, user, password, ModulDbVerbindungen.typAuthentifizierung.sqlServer)

            If Not dbInterface.open() Then Exit Function

            ' The DLL file name is derived as the assembly name plus ".dll". The connection is
            ' closed only when no exception occurs before this point.
            sqlAssemblyAnpassen = ModulSqlServer.sqlAssemblyAnpassen(dbInterface, datenPfadClientSicht, datenPfadServerSicht, assName, assName & ".dll")

            dbInterface.close()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function


    ''' <summary>
    ''' aktualisiert die Assembly in der Datenbank, sofern sich die Version unterscheidet
    ''' </summary>
    Public Function sqlAssemblyAnpassen(ByVal dbInterface As ClassMSSQLDatenbank,
                                        ByVal datenPfadClientSicht As String,
                                        ByVal datenPfadServerSicht As String,
                                        ByVal assName As String,
                                        ByVal dllName As String) _
                     As Boolean

        sqlAssemblyAnpassen = False

        Try

            ' ALTER ASSEMBLY runs only when the versions differ; equal versions count as success
            ' without changing the database. The check always reads assName & ".dll" from the
            ' client path, whereas the ALTER statement uses dllName. SQL Server opens the file
            ' under datenPfadServerSicht itself, so that path must be valid on the server machine.
            If assemblyVersionUnterschiedlich(dbInterface, datenPfadClientSicht, datenPfadServerSicht, assName) Then

                Dim txt As String = "ALTER ASSEMBLY [" & Replace(assName, "]", "]]") & "] FROM '" & Replace(datenPfadServerSicht & "\" & dllName, "'", "''") & "'"

                If Not dbInterface.execute(txt, True, "", True) Then Exit Function

            End If

            sqlAssemblyAnpassen = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function


    ''' <summary>
    ''' prüft, ob sich die Version der Assembly-Datei von der Version in der Datenbank unterscheidet
    ''' </summary>
    Public Function assemblyVersionUnterschiedlich(ByVal dbInterface As ClassMSSQLDatenbank,
                                                   ByVal datenPfadClientSicht As String,
                                                   ByVal datenPfadServerSicht As String,
                                                   ByVal assName As String) _
                     As Boolean

        Dim txt As String
        Dim wert As Object = Nothing
        Dim versionServer As String = ""

        assemblyVersionUnterschiedlich = False

        Try

            ' File version of the DLL as read on this machine, compared as text with the version
            ' reported by the server.
            Dim versionClient As String = ModulDatei.getFileInfo(datenPfadClientSicht & "\" & assName & ".dll").actVersion
            Dim assNameSql As String = Replace(assName, "'", "''")

            txt = "CONVERT(nvarchar, ASSEMBLYPROPERTY('" & assNameSql & "', 'VersionMajor')) + '.' + " &
                  "CONVERT(nvarchar, ASSEMBLYPROPERTY('" & assNameSql & "', 'VersionMinor')) + '.' + " &
                  "CONVERT(nvarchar, ASSEMBLYPROPERTY('" & assNameSql & "', 'VersionBuild')) + '.' +  " &
                  "CONVERT(nvarchar, ASSEMBLYPROPERTY('" & assNameSql & "', 'VersionRevision'))"

            If Not dbInterface.dLookupSel("", txt, "", wert, Nothing, "") Then Exit Function

            versionServer = nzStr(wert)

            assemblyVersionUnterschiedlich = versionClient <> versionServer

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function


    ''' <summary>
    ''' löscht die angegebene Datenbank
    ''' </summary>
    Public Function deleteDatabase(ByVal dbInterface As ClassDatenbank,
                                   ByVal datenbank As String) _
                     As Boolean

        deleteDatabase = False

        Try

            Dim txt As String = "DROP DATABASE [" & Replace(datenbank, "]", "]]") & "]"

            ' The result is exactly that of execute; a missing database or open connections to it
            ' make the DROP fail.
            deleteDatabase = dbInterface.execute(txt, True, "", True)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function


    ''' <summary>
    ''' trennt die angegebene Datenbank vom Server
    ''' </summary>
    Public Function disconnectDatabase(ByVal timeout As Integer,
                                       ByVal server As String,
                                       ByVal user As String,
                                       ByVal password As String,
                                       ByVal datenbank As String) _
                     As Boolean

        disconnectDatabase = False

        Try

            ' Uses the server-level connection class, so the detach is not issued through a
            ' connection opened on the database being detached.
            Dim sqlServer As New ClassMSSqlServer(timeout, server, user, password, ModulDbVerbindungen.typAuthentifizierung.sqlServer)

            If Not sqlServer.open() Then Exit Function

            disconnectDatabase = ModulSqlServer.disconnectDatabase(sqlServer, datenbank)

            sqlServer.close()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function


    ''' <summary>
    ''' trennt die angegebene Datenbank vom Server
    ''' </summary>
    Public Function disconnectDatabase(ByVal dbInterface As ClassDatenbank,
                                       ByVal datenbank As String) _
                     As Boolean

        disconnectDatabase = False

        Try

            Dim txt As String = "sp_detach_db @dbname = N'" & Replace(datenbank, "'", "''") & "'"

            ' sp_detach_db receives the name as a Unicode literal; the return value is the result
            ' of execute.
            disconnectDatabase = dbInterface.execute(txt, True, "", True)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function


    ''' <summary>
    ''' hängt die Datenbankdateien als Datenbank an den Server an
    ''' </summary>
    Public Function connectDatabase(ByVal timeout As Integer,
                                    ByVal server As String,
                                    ByVal user As String,
                                    ByVal password As String,
                                    ByVal datenPfadServer As String,
                                    ByVal dateiName As String,
                                    ByVal datenbank As String,
                                    Optional ByVal autoClose As Boolean = False) _
                     As Boolean

        connectDatabase = False

        Try

            Dim sqlServer As New ClassMSSqlServer(timeout, server, user, password, ModulDbVerbindungen.typAuthentifizierung.sqlServer)

            If Not sqlServer.open() Then Exit Function

            ' Empty log path and name make the log file default to the data path and file name.
            connectDatabase = ModulSqlServer.connectDatabase(sqlServer, datenPfadServer, dateiName, datenbank, autoClose, "", "")

            sqlServer.close()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function


    ''' <summary>
    ''' hängt die Datenbankdateien als Datenbank an den Server an
    ''' </summary>
    Public Function connectDatabase(ByVal dbInterface As ClassDatenbank,
                                    ByVal mdfPfadServer As String,
                                    ByVal mdfDateiName As String,
                                    ByVal datenbank As String,
                                    Optional ByVal autoClose As Boolean = False,
                                    Optional ByVal ldfPfadServer As String = "",
                                    Optional ByVal ldfDateiName As String = "") _
                     As Boolean

        connectDatabase = False

        Try

            ' Missing log path or name default to the data file's. Path "D:\Data" with name "Demo"
            ' yields "D:\Data\Demo.mdf" and "D:\Data\Demo.ldf". The names are given without
            ' extension, which is appended here.
            If ldfPfadServer = "" Then ldfPfadServer = mdfPfadServer
            If ldfDateiName = "" Then ldfDateiName = mdfDateiName

            Dim txt As String
            Dim mdfDatei As String = mdfPfadServer & "\" & mdfDateiName & ".mdf"
            Dim ldfDatei As String = ldfPfadServer & "\" & ldfDateiName & ".ldf"

            txt = "CREATE DATABASE [" & Replace(datenbank, "]", "]]") & "] " &
                  "ON (FILENAME = '" & Replace(mdfDatei, "'", "''") & "'), " &
                  "(FILENAME = '" & Replace(ldfDatei, "'", "''") & "') FOR ATTACH"

            Dim konto As NTAccount

            ' Attaches the existing .mdf and .ldf files under the given name; only a failure of
            ' this step makes the function return False.
            If Not dbInterface.execute(txt, True, "", True) Then Exit Function

            txt = "ALTER DATABASE [" & Replace(datenbank, "]", "]]") & "] SET RECOVERY SIMPLE, RECURSIVE_TRIGGERS ON, AUTO_CLOSE "

            If autoClose Then
                txt &= "ON"
            Else
                txt &= "OFF"
            End If

            ' Sets SIMPLE recovery, recursive triggers on and AUTO_CLOSE according to the
            ' parameter. The result is ignored, so the attach still counts as success if these
            ' options fail.
            dbInterface.execute(txt, True, "", True)

            ' Grants Modify on both files to the well-known Authenticated Users group. The same
            ' paths that were sent to the server are used, so they must also be reachable from
            ' this process.
            konto = ModulSystem.getWindowsKonto(WellKnownSidType.AuthenticatedUserSid)

            ModulSystem.dateiBerechtigungSetzen(mdfDatei, konto, FileSystemRights.Modify, AccessControlType.Allow)
            ModulSystem.dateiBerechtigungSetzen(ldfDatei, konto, FileSystemRights.Modify, AccessControlType.Allow)

            connectDatabase = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function


    ''' <summary>
    ''' prüft, ob die angegebene Datenbank am Server angehängt ist
    ''' </summary>
    Public Function isConnectDatabase(ByVal dbInterface As ClassDatenbank,
                                      ByVal datenbank As String) _
                     As Boolean

        Dim wert As Object = Nothing

        isConnectDatabase = False

        Try

            ' Evaluates DB_ID in a table-less SELECT; a NULL result means no database of that name
            ' is attached.
            If Not dbInterface.dLookupSel("", "DB_ID(N'" & Replace(datenbank, "'", "''") & "')", "", wert, Nothing, "") Then Exit Function

            isConnectDatabase = Not isNullObj(wert)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function


    ''' <summary>
    ''' kopiert die Datei
    ''' </summary>
    Public Function sqlDateienKopieren(ByVal vonDatei As String,
                                       ByVal nachDatei As String,
                                       ByVal bestehendeVorherLöschen As Boolean) _
                     As Boolean


        sqlDateienKopieren = False

        Try


            ' Without overwrite, an existing target is kept and counted as success; the copy is
            ' skipped.
            If Not bestehendeVorherLöschen And ModulDatei.existDatei(nachDatei) Then
                sqlDateienKopieren = True
                Exit Function
            End If

            ' With overwrite, the target is deleted first and then copied, so a failed copy leaves
            ' no target file.
            If ModulDatei.existDatei(nachDatei) Then
                ModulDatei.deleteFile(nachDatei, True, False)
            End If

            ModulDatei.copyFile(vonDatei, nachDatei, False)

            sqlDateienKopieren = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function


    ''' <summary>
    ''' Komprimiert die angegebene Datenbank.
    ''' </summary>
    ''' <param name="sqlDatenbank">Die Datenbank, die komprimiert werden soll.</param>
    Public Function sqlDatenbankKomprimieren(ByVal timeout As Integer,
                                             ByVal sqlServer As String,
                                             ByVal sqlBenutzer As String,
                                             ByVal sqlKennwort As String,
                                             ByVal sqlDatenbank As String) _
                     As Boolean


        sqlDatenbankKomprimieren = False

        Try

            ' Switches to the database, issues a checkpoint so that log space can be reused under
            ' SIMPLE recovery, then shrinks the log file by the logical name aBDatabase_Log and
            ' finally the whole database. All four statements are sent as one batch.
            Dim txt As String = "use [" & Replace(sqlDatenbank, "]", "]]") & "]" & ControlChars.CrLf &
                        "checkpoint" & ControlChars.CrLf &
                        "dbcc shrinkfile(aBDatabase_Log)" & ControlChars.CrLf &
                        "dbcc shrinkdatabase('" & Replace(sqlDatenbank, "'", "''") & "')"

            sqlDatenbankKomprimieren = executeSQLCommand(timeout, sqlServer, sqlBenutzer, sqlKennwort, sqlDatenbank, txt)


        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' baut alle datenbankindizes neu auf
    ''' </summary>
    Public Function sqlIndizesNeuAufbauen(ByVal db As ClassDatenbank,
                                          ByVal isEntwickler As Boolean,
                                          ByVal fortschritt As ClassFortschritt) _
                     As Boolean

        Const cstAlle As String = "<alle>"
        Dim txt As String = ""
        Dim bed As String = ""
        Dim liste As ClassDbRecordList
        Dim tabelle As String
        Dim liste2 As ClassDbRecordList
        Dim ende As Integer
        Dim i As Integer = 0

        sqlIndizesNeuAufbauen = False

        Try

            'nachfragen, welche Tabelle, sofern die Funktion durch einen Entwickler aufgerufen wurde
            If isEntwickler Then

                ' Only developers are asked. An empty answer aborts with False, the default
                ' "<alle>" means all tables, and any other text is taken as a single table name.
                ' Everyone else always rebuilds all tables.
                txt = ModulDialoge.aBInputBoxX("Wenn nur die Indizes einer Tabelle neu erstellt werden sollen, " &
                                                "dann tragen Sie bitte den internen Namen der Tabelle ein.",
                                                "Tabelle eingeben",
                                                cstAlle,
                                                -1,
                                                -1)


                Select Case txt
                    Case ""
                        Exit Function

                    Case cstAlle
                        txt = ""

                End Select

            End If

            If txt <> "" Then bed = "TABLE_NAME='" & Replace(txt, "'", "''") & "'"

            ' Lists the entries of INFORMATION_SCHEMA.TABLES, filtered to the one table if a name
            ' was entered, sorted by TABLE_NAME.
            liste = db.loadRecords("INFORMATION_SCHEMA.TABLES",
                                   bed,
                                   "TABLE_NAME",
                                   "TABLE_NAME",
                                   0)

            If liste Is Nothing Then Exit Function

            'Anzahl der zu bearbeitenden Tabellen ermitteln
            ende = liste.Count

            'Indizes in den Tabellen neu aufbauen 
            fortschritt.setCount(ende)

            For Each datensatz As ClassDbRecord In liste

                'Tabellennamen ermitteln
                tabelle = nzStr(datensatz.getValue("TABLE_NAME", True))

                i = i + 1

                ' If the progress object returns False, the loop stops and the function returns
                ' False without calling fortschritt.reset.
                If Not fortschritt.update(i, "Indizes neu aufbauen (" & i & "/" & ende & "): " & tabelle & " ...", 0) Then Exit Function

                'Die Indizes der Tabelle neu aufbauen 
                bed = "NOT name IS NULL AND object_id=OBJECT_ID('" & Replace(tabelle, "'", "''") & "')"

                ' sys.indexes has a nameless entry for a heap, which cannot be rebuilt by name, so
                ' rows with NULL name are excluded.
                liste2 = db.loadRecords("sys.indexes",
                                        bed,
                                        "name",
                                        "name",
                                        0)

                If liste2 Is Nothing Then Exit Function

                For Each datensatz2 As ClassDbRecord In liste2

                    Dim index As String = nzStr(datensatz2.getValue("name", True))

                    ' Assumes the dbo schema for every table. The first failing ALTER INDEX ends
                    ' the whole run with False, leaving later indexes and tables untouched.
                    txt = "ALTER INDEX [" & Replace(index, "]", "]]") & "] ON [dbo].[" & Replace(tabelle, "]", "]]") & "] REBUILD"

                    If Not db.execute(txt,
                                      True,
                                      "",
                                      True) Then Exit Function

                Next

            Next

            ' Progress is reset only after every table was processed.
            fortschritt.reset()

            sqlIndizesNeuAufbauen = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' liefert den SQL-Befehl zum Anlegen eines Index
    ''' </summary>
    Public Function getSQLCreateIndex(ByVal tabelle As String,
                                      ByVal feld As String,
                                      Optional ByVal indexName As String = "",
                                      Optional ByVal aufsteigendSortieren As Boolean = True,
                                      Optional ByVal eindeutig As Boolean = False,
                                      Optional ByVal gruppiert As Boolean = False) _
                     As String

        Dim feldBedingung As String = ""
        Dim richtung As String
        Dim gruppe As String

        getSQLCreateIndex = ""

        Try

            ' Without an explicit name, the index is named after the field.
            If indexName = "" Then indexName = feld

            If eindeutig Then
                feldBedingung = "UNIQUE"
            End If

            If aufsteigendSortieren Then
                richtung = "ASC"
            Else
                richtung = "DESC"
            End If

            If gruppiert Then
                gruppe = "CLUSTERED"
            Else
                gruppe = "NONCLUSTERED"
            End If

            ' Example: ("Artikel", "Nr") gives "CREATE  NONCLUSTERED INDEX [Nr] ON [dbo].[Artikel]
            ' ([Nr] ASC) WITH (...) ON [PRIMARY]". The double space where UNIQUE is left out does
            ' no harm in SQL. Row locks are allowed, page locks are disabled, and the index goes
            ' to the PRIMARY filegroup.
            getSQLCreateIndex = "CREATE " & feldBedingung & " " & gruppe & " INDEX [" & indexName & "] " &
                                "ON [dbo].[" & tabelle & "] " &
                                "([" & feld & "] " & richtung & ") " &
                                "WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, " &
                                      "SORT_IN_TEMPDB = OFF, IGNORE_DUP_KEY = OFF, " &
                                      "DROP_EXISTING = OFF, ONLINE = OFF, " &
                                      "ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS  = OFF) " &
                                "ON [PRIMARY]"

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function


End Module
