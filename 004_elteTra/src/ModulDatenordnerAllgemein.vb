' Helpers around data folders and the program installation. checkVersion compares a folder's
' database and SQL-assembly dates with the expected constants. getTempOrdner and getArbeitsplatzID
' read a general option and, when it is empty, create a value and store it. getProgrammInstallID
' keeps its ID in aBSystem.ini beside the program. Each function catches its own exceptions,
' reports them through showError and returns whatever it held at that moment, usually its empty
' start value.
Option Compare Text

Public Module ModulDatenordnerAllgemein


    ''' <summary>
    ''' Both dates must equal the expected constants exactly. The database date is checked first,
    ''' and its message names the folder and both dates. Only the first mismatch is reported, and
    ''' the result is True only when both match.
    ''' </summary>
    Public Function checkVersion(ByVal aktuelleDbVersion As Date, ByVal aktuelleSQLAssemblyVersion As Date, ByVal datenPfad As String) As Boolean
        Dim ret As Boolean = False

        Try

            If aktuelleDbVersion <> actDbVersion Then
                aBMsgBox("Erwarte für die Datenbank im Daten-Ordner '{Info1}' die Version vom {Info2} (aktuelle Version: {Info3}). Führen Sie das Online-Update aus, um den Daten-Ordner zu aktualisieren.", datenPfad, actDbVersion.ToShortDateString, aktuelleDbVersion.ToShortDateString)
                Exit Try
            End If

            If aktuelleSQLAssemblyVersion <> actSQLAssemblyVersion Then
                aBMsgBox("Ungültige SQL-Assembly")
                Exit Try
            End If

            ret = True
        Catch ex As Exception
            showError(ex, , )
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' liest den Ordner in System.ini, der für Temp-Dateien verwendet wird. Falls kein Ordner gespeichert ist, wird ein Standardordner erzeugt (Laufwerk des System-Temp-Ordners / valranor15 Temp)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getTempOrdner() As String
        Dim tempOrdner As String = ""

        Try
            ' A stored TempPath wins. Only when it is empty is a default derived and saved, so
            ' later calls return the same folder.
            tempOrdner = CStr(actOptionsAllgemein.getOption("System", "TempPath", dbFeldTyp.typText, ""))
            If tempOrdner = "" Then
                Dim tempPfad As String = getTempOrdnerSystem()

                ' Keeps only the drive of the system temp path when it has one:
                ' "C:\Users\x\AppData\Local\Temp" becomes "C:\" & actTempOrdner & " Temp". A path
                ' without a drive letter, such as a network path, is used whole.
                If Mid(tempPfad, 2, 1) = ":" Then
                    tempOrdner = Left(tempPfad, 2)
                Else
                    tempOrdner = tempPfad
                End If
                tempOrdner &= "\" & actTempOrdner & " Temp"

                actOptionsAllgemein.setOption("System", "TempPath", dbFeldTyp.typText, tempOrdner)
            End If
        Catch ex As Exception
            showError(ex, , )
        End Try

        Return tempOrdner
    End Function

    ''' <summary>
    ''' Bestimmt den Ordner für das Standard-Backup für einen Daten-Ordner.
    ''' </summary>
    ''' <param name="datenPfad">Pfad des Daten-Ordners. Der Backup-Ordner wird im selben Verzeichnis gesucht. Falls der Daten-Ordner auf "Daten" endet, wird das letzte "Daten" durch "Backup" ersetzt, sonst wird " Backup" angehängt</param>
    ''' <returns></returns>
    ''' <remarks>Der Backup-Ordner wird nicht angelegt, falls er nicht existiert</remarks>
    Public Function getDefaultBackupPfad(ByVal datenPfad As String) As String
        Dim backupPfad As String = ""

        Try

            ' Text comparison makes this case-insensitive. "D:\Firma\Daten" gives
            ' "D:\Firma\Backup", and "D:\Firma\Stammdaten" gives "D:\Firma\StammBackup".
            ' "D:\Firma\Kunden" gives "D:\Firma\Kunden Backup", and a bare "D:" gives "".
            If Right(datenPfad, 5) = "Daten" Then
                backupPfad = Left(datenPfad, Len(datenPfad) - 5) & "Backup"
            Else
                If Right(datenPfad, 1) <> ":" Then
                    backupPfad = datenPfad & " Backup"
                End If
            End If
        Catch ex As Exception
            showError(ex)
        End Try

        Return backupPfad
    End Function

    ''' <summary>
    ''' liefert die Programm-Installations-ID aus der aBSystem.ini bzw. erzeugt eine neue und speichert sie in der aBSystem.ini
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getProgrammInstallID(Optional ByVal programmPfad As String = "", Optional ByVal defaultProgrammInstallID As String = "") As String
        Dim ret As String = ""

        Try


            If programmPfad = "" Then programmPfad = InstallPfad(False)
            Dim systemParaName As String = programmPfad & "\aBSystem.ini"

            Dim systemPara As ClassParameter
            Dim systemText As String
            Dim installID As String


            ' The machine is identified by the IP address found for the name taken from the
            ' program path, or by that name when no address is found.
            Dim rechnerName As String = getRechnerNameFromPfad(programmPfad)
            Dim ipAdresse As String = getIPAdresseZuRechnername(rechnerName)
            If ipAdresse = "" Then
                ipAdresse = rechnerName
            End If

            ' On the first run, a new GUID, or the given default, is written together with the
            ' machine. The ID is returned only if the file was saved, otherwise "".
            If Not existDatei(systemParaName) Then
                If defaultProgrammInstallID = "" Then
                    installID = newGUID()

                Else
                    installID = defaultProgrammInstallID
                End If


                systemPara = New ClassParameter("", "")
                systemPara.setPara("System", "ID", dbFeldTyp.typText, installID)
                systemPara.setPara("System", "ProgramMachine", dbFeldTyp.typText, ipAdresse)
                systemText = systemPara.getParaString

                If saveText(systemParaName, systemText) Then
                    ret = installID
                End If

            Else
                systemText = loadText(systemParaName)
                If systemText = "" Then
                    aBMsgBox("Die System-Datei '{Info1}' ist leer oder konnte nicht geladen werden!", systemParaName)
                    Exit Try
                End If
                systemPara = New ClassParameter(systemText, "")

                Dim installPfad As String = nzStr(systemPara.getPara("System", "ProgramMachine", dbFeldTyp.typText, ""))
                installID = nzStr(systemPara.getPara("System", "ID", dbFeldTyp.typText, ""))
                ' The stored ID is kept when it is the support ID or when the recorded machine
                ' equals the current one. Otherwise a new GUID and the current machine replace it,
                ' and a failed save returns "".
                If installID <> ProgrammInstallIDSupport And
                  installPfad <> ipAdresse Then
                    installID = newGUID()
                    systemPara.setPara("System", "ID", dbFeldTyp.typText, installID)
                    systemPara.setPara("System", "ProgramMachine", dbFeldTyp.typText, ipAdresse)

                    systemText = systemPara.getParaString

                    If saveText(systemParaName, systemText) = False Then Exit Try

                End If

                ret = installID

            End If

        Catch ex As Exception
            showError(ex, , )
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Lese die ID des Arbeitsplatzes aus der lokalen Registry bzw. erzeuge eine neue ID und speichere sie in der lokalen Registry
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getArbeitsplatzID() As String
        Dim ret As String = ""

        Try

            ' Created once and stored in the general options, so later calls return the same ID.
            ret = nzStr(actOptionsAllgemein.getOption("System", "RemoteID", dbFeldTyp.typText, ""))

            If ret = "" Then
                ret = newGUID()

                actOptionsAllgemein.setOption("System", "RemoteID", dbFeldTyp.typText, ret)
            End If
        Catch ex As Exception
            showError(ex, , )
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' applListe is inserted as is and must already be valid SQL list content, while the customer
    ''' number has its quotes doubled. The ';' delimiters make matching exact per entry: for "K1",
    ''' Kundennummern "K1;K2" matches but "K10" does not. The number "entwicklung" skips both
    ''' customer conditions.
    ''' </summary>
    Function getModulZusatzFilter(ByVal kundennummer As String, ByVal applListe As String, Optional ByVal inklAusschluss As Boolean = True) As String
        Dim ret As String = ""

        Try
            ret = "IDapplication IS NULL OR IDapplication IN (" & applListe & ")"

            If kundennummer <> "entwicklung" Then
                Dim kundennummerSql As String = Replace(kundennummer, "'", "''")
                ret = appendBedingung(ret, "Kundennummern IS NULL OR InStr(';' & Kundennummern & ';', ';" & kundennummerSql & ";')>0")
                If inklAusschluss Then
                    ret = appendBedingung(ret, "ausschlussKundennummern IS NULL OR InStr(';' & ausschlussKundennummern & ';', ';" & kundennummerSql & ";')=0")
                End If
            End If


        Catch ex As Exception
            showError(ex, , )
        End Try

        Return ret
    End Function

    Function getLokaleEinstellungen(ByVal datenPfad As String) As ClassRegistrierungOptions
        Dim ret As ClassRegistrierungOptions = Nothing

        Try

            ' The settings key is derived from the data path through getZeichen, giving each data
            ' folder its own key.
            ret = New ClassRegistrierungOptions("valranor14\Options_" & getZeichen(datenPfad))

        Catch ex As Exception
            showError(ex, , )
        End Try

        Return ret
    End Function


    ''' <summary>
    ''' erben takes the father's right unchanged, even when that is erben too. An immerVerboten
    ''' father overrides any right set in the son. Otherwise the son's own right applies, so son
    ''' erlaubt under father nichtErlaubt gives erlaubt. On an exception, the result is
    ''' immerVerboten.
    ''' </summary>
    Public Function rechtErben(ByVal sohnRecht As typRecht,
                               ByVal vaterRecht As typRecht) As typRecht
        Dim ret As typRecht = typRecht.immerVerboten

        Try
            If sohnRecht = typRecht.erben Then
                ret = vaterRecht
            Else
                ' Im Sohn gesetztes Recht nur bei nicht Verboten
                If vaterRecht = typRecht.immerVerboten Then
                    ' Vater ist verboten, Sohn überstimmt:
                    ret = typRecht.immerVerboten
                Else
                    ' ansonsten hat der Sohn das Sagen.
                    ret = sohnRecht
                End If

            End If

        Catch ex As Exception
            showError(ex, , )
        End Try

        Return ret
    End Function

End Module
