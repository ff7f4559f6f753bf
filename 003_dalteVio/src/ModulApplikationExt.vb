' Helpers for an application built on elteTra: creating document records and linking them to a
' related record, resolving document file paths, bulk-deleting application data, copying backups
' to an external folder, storing interface credentials and setting up demo data folders. For
' documents, getDokumentRecord creates or copies a record and then relies on getIDAdresse and
' setDokumentenBezug to fill its address and reference fields. For a demo folder,
' createNewDemoDatenordner copies files, writes the login settings, attaches the database and
' imports the archive that demoDatenLaden gets through loadFiles. Routines catch exceptions
' themselves and pass them to showError instead of rethrowing, so callers must check for an empty
' string, Nothing or False. Option Compare Text makes string comparisons and InStr in this module
' case-insensitive.
Option Compare Text

Imports elteTra
Imports System.Windows

Public Module ModulApplikationExt

    ''' <summary>
    ''' SQL Server instance that createNewDemoDatenordner writes into each new demo login file and
    ''' connects to; demoSQLKennwort is stored as the password in that same login.
    ''' </summary>
    Public Const demoSQLServer = "demo-sql.example\ONLINEDEMO"
    Public Const demoSQLKennwort = "{demo-sql-password}"
    ' documents table and its file-name column
    Public Const dbTableName_Dokument As String = "Data_Dokumente"
    Public Const dbFieldNameArc_DocInfo As String = "dateninfo"


    ''' <summary>
    ''' Builds the full path of a document's file by joining the application's archive main folder
    ''' and the relative path from the record. For example, main folder "Archiv" and relative path
    ''' "Kunden\a.pdf" give "Archiv\Kunden\a.pdf".
    ''' </summary>
    Public Function getDokuPfadServer(ByVal dokuZeile As ClassObjektRecord) As String
        Dim abl As String
        Dim relPfad As String

        getDokuPfadServer = ""

        Try
            relPfad = getRelPfad(dokuZeile)

            ' Returns early so that a record without file info yields an empty string and not the
            ' bare archive folder.
            If relPfad = "" Then Exit Function

            abl = dokuZeile.actApplikation.getArchivHauptordner

            getDokuPfadServer = abl & "\" & relPfad


        Catch ex As Exception
            showError(ex)
        End Try

    End Function
    ''' <summary>
    ''' Reads the relative file path from the record's Dateninfo field; an empty result is what
    ''' makes getDokuPfadServer give up.
    ''' </summary>
    Public Function getRelPfad(ByVal dokuZeile As ClassObjektRecord) As String

        getRelPfad = ""

        Try

            getRelPfad = nzStr(dokuZeile.getValue("Dateninfo"))

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Resolves the object definition that a query is based on, through its actIDObjekt. A Nothing
    ''' query returns Nothing without asking the application. getAbfrageBildIndex and
    ''' getSelektionZuErsetzung both start from this result.
    ''' </summary>
    Public Function getAbfrageDef(ByVal applikation As ClassApplikation, ByVal abfrage As ClassAbfrage) As ClassObjektDefinition

        getAbfrageDef = Nothing

        Try
            If abfrage Is Nothing Then Exit Function

            getAbfrageDef = applikation.getObjektDefinition(abfrage.actIDObjekt, True)

        Catch ex As Exception
            showError(ex)
        End Try

    End Function
    ''' <summary>
    ''' Yields the image index of the query's object definition, or an empty string when there is no
    ''' query or no definition.
    ''' </summary>
    Public Function getAbfrageBildIndex(ByVal applikation As ClassApplikation, ByVal abfrage As ClassAbfrage) As String
        Dim objDef As ClassObjektDefinition

        getAbfrageBildIndex = ""

        Try
            objDef = getAbfrageDef(applikation, abfrage)

            If objDef Is Nothing Then Exit Function

            getAbfrageBildIndex = objDef.actBildIndex
        Catch ex As Exception
            showError(ex)
        End Try

    End Function


    ''' <summary>
    ''' Builds a document record for a local file. Without masterZeile, a new record is created and
    ''' every descriptive field below is filled from the arguments. With masterZeile, a copy of it
    ''' is taken and only the address and reference fields are set from bezugRecord, so typ, status,
    ''' info, entwurf, the date, the size, daten, protokollInfo and externeID are then ignored.
    ''' </summary>
    Public Function getDokumentRecord(ByVal applikation As ClassApplikation, ByVal lokaleDatei As String, ByVal bezugRecord As ClassObjektRecord,
                                      ByVal info As String, ByVal entwurf As Boolean, ByVal erstellungsDatum As Date?, ByVal masterZeile As ClassObjektRecord,
                         Optional ByVal typ As String = "", Optional ByVal status As String = "", Optional ByVal externeID As String = "",
                         Optional ByVal protokollInfo As String = "", Optional daten As String = "") As ClassObjektRecord
        Dim fileInfo As ClassFileInfo
        Dim dokuDef As ClassObjektDefinition
        Dim dokuZeile As ClassObjektRecord
        Dim idAdresse As String
        ' File size in megabytes with two decimals; stays 0 when the file is missing.
        Dim laenge As Double

        getDokumentRecord = Nothing

        Try
            ' A missing file is not treated as an error: the size stays 0 and the date stays as
            ' passed, which may be Nothing.
            If existDatei(lokaleDatei) Then
                fileInfo = getFileInfo(lokaleDatei)

                ' Divides by 1024^2 and rounds to two places. For example, a length of 3,670,016
                ' divided by 1,048,576 gives 3.5.
                laenge = Math.Round(fileInfo.actLänge / 1024 ^ 2, 2)

                If erstellungsDatum Is Nothing Then
                    ' Falls back to the file's change date only when the caller passed no creation
                    ' date.
                    erstellungsDatum = fileInfo.actÄnderungsDatum
                End If
            End If

            ' Without the documents definition no record can be built, so the function returns
            ' Nothing.
            dokuDef = applikation.getObjektDefinition(ModulObjTypConst.IDObjektDokumente, True)
            If dokuDef Is Nothing Then Exit Function

            If masterZeile Is Nothing Then
                dokuZeile = newObjektRecord(applikation, dokuDef, "", ModulObjTypConst.deleteAuswahl.nurAktive, "*", True, True)
                If dokuZeile Is Nothing Then Exit Function
            Else
                ' The copy keeps the master's field values; only the relation fields set below can
                ' change them.
                dokuZeile = masterZeile.kopie("")
            End If

            If Not bezugRecord Is Nothing Then
                ' The address comes from bezugRecord or, if it has none, from its nearest parent
                ' that has one.
                idAdresse = getIDAdresse(bezugRecord)
                dokuZeile.setValue("IDAdresse", idAdresse)

                ' IDMitarbeiter is excluded so the document's staff field is not filled from the
                ' related record. Key and item are both the field name because setDokumentenBezug
                ' tests the key with Contains.
                Dim ausschlussFelder As New Collection
                ausschlussFelder.Add("IDMitarbeiter", "IDMitarbeiter")

                setDokumentenBezug(dokuZeile, bezugRecord, ausschlussFelder)
            End If

            If masterZeile Is Nothing Then
                ' Typ is only written when it is still empty, so a value already placed by the new
                ' record or by setDokumentenBezug is kept.
                If typ <> "" And nzStr(dokuZeile.getValue("Typ")) = "" Then
                    dokuZeile.setValue("Typ", typ)
                End If

                If status <> "" Then
                    dokuZeile.setValue("Status", status)
                End If

                dokuZeile.setValue("Info", info)

                dokuZeile.setValue("Entwurf", entwurf)
                dokuZeile.setValue("Datum", erstellungsDatum)

                ' Stores only the file name of the local path, not its folder.
                dokuZeile.setValue("OrgFileName", getName(lokaleDatei))
                dokuZeile.setValue("DateiGröße", laenge)
                dokuZeile.setValue("daten", daten)

                dokuZeile.setValue("system_last_change_info", protokollInfo)
                Dim idBenutzerGruppe As String
                ' The owner group is taken from the related record, so the document gets the same
                ' owner group as the record it belongs to; without a related record, the current
                ' user's ID is stored.
                If bezugRecord Is Nothing Then
                    idBenutzerGruppe = applikation.actIDBenutzer
                Else
                    idBenutzerGruppe = nzStr(bezugRecord.getValue("system_IDUserGroupOwner"))
                End If
                dokuZeile.setValue("system_IDUserGroupOwner", idBenutzerGruppe)

                dokuZeile.setValue("ExterneID", externeID)
                ' Runs after all values are set, so formula fields are computed from the final
                ' field values.
                dokuZeile.recalcFormeln("")
            End If

            getDokumentRecord = dokuZeile

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Fills the document's empty object-reference fields from bezugRecord. For each default
    ''' property of type Objekt that is still empty and not excluded, there are two cases. If
    ''' bezugRecord's definition derives from the referenced definition, the field gets
    ''' bezugRecord's instance ID. Otherwise a relation from the referenced definition to
    ''' bezugRecord's definition names the field whose value is copied. Fields that already hold a
    ''' value are left alone.
    ''' </summary>
    Private Sub setDokumentenBezug(ByVal dokuRecord As ClassObjektRecord, ByVal bezugRecord As ClassObjektRecord, ausschlussFelder As Collection)
        Dim bezugEigenschaften As Collection
        Dim eig As ClassObjektEigenschaft
        Dim wert As Object
        Dim dokuBezugDef As ClassObjektDefinition
        Dim bezugEig As ClassObjektEigenschaft
        ' Stays True until some reference field receives bezugRecord's own instance ID; only that
        ' case suppresses the generic BezugIDObjekt/BezugIDInstanz pair.
        Dim setBezugInstanz As Boolean = True

        Try
            bezugEigenschaften = dokuRecord.actDefinition.getDefaultEigenschaften
            If bezugEigenschaften Is Nothing Then Exit Sub

            For Each eig In bezugEigenschaften
                wert = Nothing

                If eig.actTyp = ModulObjTypConst.eigenschaftTyp.Objekt AndAlso Not ausschlussFelder.Contains(eig.actGebundenAn) Then
                    ' Only empty fields are considered, so values copied from a master record or
                    ' set before this call stay as they are.
                    If isNull(dokuRecord.getValue(eig), eig.actDatentypUser) Then
                        dokuBezugDef = eig.getUnterObjektDefinition(Nothing)

                        If dokuBezugDef IsNot Nothing Then
                            If bezugRecord.actDefinition.istAbleitung(dokuBezugDef) Then
                                wert = bezugRecord.actIDInstanz
                                setBezugInstanz = False
                            Else
                                ' Indirect case: the referenced definition is not a base of
                                ' bezugRecord's type, so a relation between the two definitions
                                ' decides which field of bezugRecord supplies the value.
                                bezugEig = dokuBezugDef.findEigenschaftRelation(bezugRecord.actDefinition, True)
                                If bezugEig IsNot Nothing Then
                                    wert = bezugRecord.getValue(bezugEig.actRelationNachFeld)
                                End If
                            End If

                            ' A null value is not written, so the field stays empty and can still
                            ' be filled later.
                            If Not isNull(wert, eig.actDatentypUser) Then
                                'nur beim ersten Mal das Bezug Objekt setzen

                                dokuRecord.setValue(eig, wert)
                            End If

                        End If
                    End If
                End If
            Next


            ' The generic reference is only written when no typed field already points at
            ' bezugRecord itself and its root object is not the address object.
            If setBezugInstanz And bezugRecord.actDefinition.actIDRootObjekt <> ModulObjTypConst.IDObjektAdressen Then 'Verweis auf Dokumente vermeiden, die beim Anlegen eines Archivs entstehen
                ' Stores the main group of the related definition, not its exact object ID.
                dokuRecord.setValue("BezugIDObjekt", bezugRecord.actDefinition.actIDHauptGruppe)
                dokuRecord.setValue("BezugIDInstanz", bezugRecord.actIDInstanz)
            End If

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Walks up from the record through getVater until one reports a non-empty address. For
    ''' example, a record without an address whose parent has one yields the parent's address. If
    ''' the chain ends without any address, the result is an empty string.
    ''' </summary>
    Public Function getIDAdresse(ByVal record As ClassObjektRecord) As String
        Dim bezugZeile As ClassObjektRecord

        getIDAdresse = ""

        Try
            bezugZeile = record

            While Not bezugZeile Is Nothing

                getIDAdresse = bezugZeile.getAdresse
                If getIDAdresse <> "" Then Exit Function

                bezugZeile = bezugZeile.getVater(Nothing)
            End While

        Catch ex As Exception
            showError(ex)
        End Try

    End Function


    ''' <summary>
    ''' Deletes the data of every object type in the application's application list that is not
    ''' internal, deactivated, write-protected or a group, except for the IDs in ausnahmeObjekte.
    ''' With a local data folder, deletion goes through the server data folder with rights checking;
    ''' with a remote folder, it goes through the application after a rights prompt. The first
    ''' failure ends the run with False, and the types already processed stay deleted.
    ''' </summary>
    Public Function applikationsDatenLöschen(ByVal applikation As ClassApplikation, ByVal fortschritt As ClassFortschritt, Optional ByVal ausnahmeObjekte As String = "") As Boolean
        Dim selektion As String
        Dim actObjektDef As ClassObjektDefinition
        Dim applDef As ClassObjektDefinition
        Dim rs As ClassObjektRecordset
        Dim IDObjekt As String
        Dim i As Integer = 0

        applikationsDatenLöschen = False

        Try
            'Ressourcen löschen
            applDef = applikation.getObjektDefinition(ModulObjTypConst.IDObjektObjekte, True)
            If applDef Is Nothing Then Exit Function

            ' getVersionsSelektion adds a version condition, so only object definitions of the
            ' current version are chosen.
            selektion = "internal_object=0 AND deactivated=0 AND write_protection=0" _
                      & " AND is_group=0 AND IDApplication IN (" & applikation.actApplListe & ")" _
                      & " AND " & ModulDatenordnerServer.getVersionsSelektion

            ' ausnahmeObjekte is inserted unchanged into the IN list, so it must already be
            ' written the way the SQL list expects.
            If ausnahmeObjekte <> "" Then
                selektion = selektion & " AND not system_ID IN (" & ausnahmeObjekte & ")"
            End If
            ' Sorted by name, so object types are processed and reported in alphabetical order.
            rs = applikation.loadRecords(applDef, "system_ID", selektion, "name", 0, True, ModulObjTypConst.deleteAuswahl.nurAktive, Nothing, Nothing)
            If rs Is Nothing Then Exit Function

            ' The progress total is the number of object types, and it advances by one per type.
            fortschritt.setCount(rs.Count)

            For Each zeile As ClassObjektRecord In rs
                IDObjekt = ModulDatentypenSystem.nzStr(zeile.getValue("system_ID"))
                actObjektDef = applikation.getObjektDefinition(IDObjekt, True)
                ' A definition that cannot be loaded ends the whole run with False.
                If actObjektDef Is Nothing Then Exit Function

                i = i + 1
                fortschritt.update(i, "'" & actObjektDef.actBezeichnung & "' löschen ...")
                ' The local branch casts the application to ClassApplikationServer; any other type
                ' raises a cast error, which ends up in showError.
                If Not applikation.actDatenordnerPfad.isRemote Then
                    If Not CType(applikation, ClassApplikationServer).actDatenordnerBenutzerServer.deleteRecordsEx2(actObjektDef.actIDObjekt, "", True, False, 0, ModulObjTypConst.typCheckRecht.checkAndFilter) Then
                        Exit Function
                    End If
                Else
                    ' Remote branch: only types that actually hold data are processed. Missing
                    ' delete rights trigger a question, where No ends the run with False and Yes
                    ' goes on to the delete attempt.
                    If applikation.datenVorhanden(actObjektDef, "") Then
                        If Not applikation.getRechtLöschen(actObjektDef) Then
                            If aBMsgBoxX("Sie besitzen nicht die notwendigen Rechte, um '{Info1}' zu löschen! Fortfahren?", MessageBoxButton.YesNo, MessageBoxResult.No, "", actObjektDef.actBezeichnung) = MessageBoxResult.No Then Exit Function
                        End If

                        If Not applikation.deleteRecordsx(actObjektDef, "", True) Then Exit Function
                    End If
                End If
            Next

            ' Reached only after every type has been processed, so the progress display is reset
            ' only on success.
            fortschritt.reset()

            applikationsDatenLöschen = True

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Decides whether a property appears on a form. Properties marked as not for reports are
    ''' dropped when nurBericht is set, and standard system fields are dropped when ohneSystemfelder
    ''' is set. After that, with nurDaten False every property counts; with nurDaten True, only
    ''' relations or properties whose value in zeile is not null count. For example, a text field
    ''' with an empty value under nurDaten gives False.
    ''' </summary>
    Public Function isFormularFeld(ByVal zeile As ClassObjektRecord, ByVal eigenschaft As ClassObjektEigenschaft, ByVal nurDaten As Boolean, ByVal nurBericht As Boolean, ByVal ohneSystemfelder As Boolean) As Boolean
        isFormularFeld = False

        Try
            If nurBericht And eigenschaft.actNoReport Then Exit Function

            If ohneSystemfelder And eigenschaft.actIsStandardSystemFeld Then Exit Function

            If Not nurDaten Or eigenschaft.actTyp = ModulObjTypConst.eigenschaftTyp.Relation Then
                isFormularFeld = True
            Else
                If Not ModulDatentypen.isNull(zeile.getValue(eigenschaft), eigenschaft.actDatentypUser) Then
                    isFormularFeld = True
                End If
            End If

        Catch ex As Exception
            showError(ex)
        End Try

    End Function
    ''' <summary>
    ''' Returns a new query of type Selektion, built from the given one, with one displayed
    ''' condition for each list property of the query's definition, keyed by the field that property
    ''' is bound to. It returns Nothing when the query, its definition or its list properties are
    ''' missing.
    ''' </summary>
    Public Function getSelektionZuErsetzung(ByVal applikation As ClassApplikation, ByVal abfrage As ClassAbfrage) As ClassAbfrage
        Dim abfrageDefinition As ClassObjektDefinition
        Dim eigenschaften As Collection
        Dim eig As ClassObjektEigenschaft
        Dim neueAbfrage As ClassAbfrage

        getSelektionZuErsetzung = Nothing

        Try
            abfrageDefinition = getAbfrageDef(applikation, abfrage)

            If abfrageDefinition Is Nothing Then Exit Function

            eigenschaften = abfrageDefinition.getListeEigenschaften
            If eigenschaften Is Nothing Then Exit Function

            neueAbfrage = New ClassAbfrage(abfrage)
            neueAbfrage.actTyp = ClassAbfrage.abfrageTyp.Selektion

            For Each eig In eigenschaften
                neueAbfrage.actSelektion.actBedingungen.addBedingung(eig.actGebundenAn).actAnzeigen = True
            Next

            getSelektionZuErsetzung = neueAbfrage

        Catch ex As Exception
            showError(ex)
        End Try

    End Function



    ''' <summary>
    ''' Copies the contents of the backup folder into an external folder. The folder comes from the
    ''' local option BackupPathExtern or, if that is empty, from a folder dialog, except in
    ''' automatic mode, where an empty option ends with False and no dialog. Declining the final
    ''' confirmation skips the copy but still returns True.
    ''' </summary>
    Public Function copyDatensicherungExtern(ByVal applikation As ClassApplikation, ByVal fortschritt As ClassFortschritt, Optional ByVal automatisch As Boolean = False) As Boolean
        Dim regAbschnitt As String = "Backup"
        Dim datenPfad As String
        Dim backupPfad As String

        copyDatensicherungExtern = False

        Try
            backupPfad = getBackupPfad(applikation, regAbschnitt)
            ' An unusable backup folder ends the function before the user is asked anything.
            If checkBackupPfad(backupPfad) = False Then Exit Function

            datenPfad = ModulDatentypenSystem.nzStr(applikation.getLokalOption(regAbschnitt, "BackupPathExtern", dbFeldTyp.typText, ""))

            If datenPfad = "" And automatisch Then Exit Function

            If datenPfad = "" Then
                datenPfad = getFolder(Nothing, "Ordner für externe Sicherung wählen")
                If datenPfad = "" Then Exit Function
            End If

            ' Neither the data folder nor the backup folder may lie inside the chosen folder or
            ' contain it. The user is asked again until a valid folder is chosen or the dialog is
            ' cancelled.
            While istUnterordner(applikation.actDatenordnerPfad.actPfad, datenPfad) Or istUnterordner(datenPfad, applikation.actDatenordnerPfad.actPfad) Or istUnterordner(backupPfad, datenPfad) Or istUnterordner(datenPfad, backupPfad)
                If aBMsgBoxX("Der gewählte Ordner für die externe Sicherung ist ungültig! Wollen Sie einen anderen Ordner auswählen?", MessageBoxButton.YesNo, MessageBoxResult.No) = MessageBoxResult.Yes Then
                    datenPfad = getFolder(Nothing, "Ordner für externe Sicherung wählen", "")
                    If datenPfad = "" Then Exit Function
                Else
                    Exit Function
                End If
            End While

            ' Saved before copying, so a later automatic run finds the folder even if this copy is
            ' declined or fails.
            applikation.setLokalOption("Backup", "BackupPathExtern", dbFeldTyp.typText, datenPfad)

            If aBMsgBoxX("Der Inhalt des Backup-Ordners '{Info1}' wird nun in den Ordner '{Info2}' kopiert. Dies kann einige Minuten dauern. Fortfahren?", MessageBoxButton.YesNo, MessageBoxResult.Yes, "", backupPfad, datenPfad) = MessageBoxResult.Yes Then
                If Not verzeichnisCopy(backupPfad & "\*.*", datenPfad, True, False, True, fortschritt, "", False, False, Nothing, "Externe Sicherung") Then Exit Function
            End If

            copyDatensicherungExtern = True

        Catch ex As Exception
            showError(ex)
        End Try

    End Function


    ''' <summary>
    ''' Reads the BackupPath option from the given section; when it is unset, the default backup
    ''' path derived from the current data folder path is used.
    ''' </summary>
    Public Function getBackupPfad(ByVal applikation As ClassApplikation, ByVal regAbschnitt As String) As String
        Dim standardPfad As String

        getBackupPfad = ""

        Try
            standardPfad = ModulDatenordnerAllgemein.getDefaultBackupPfad(applikation.actDatenordnerPfad.actPfad)
            getBackupPfad = ModulDatentypenSystem.nzStr(applikation.getLokalOption(regAbschnitt, "BackupPath", dbFeldTyp.typText, standardPfad))

        Catch ex As Exception
            showError(ex)
        End Try

    End Function
    ''' <summary>
    ''' Stores the user name, the password and one optional extra value as global user options in
    ''' the given section. The password passes through konvertString before it is stored, and
    ''' getAnmeldedatenSchnittstelle applies konvertString again when reading. The first failed
    ''' write returns False, and the values written before it stay stored.
    ''' </summary>
    Public Function setAnmeldeDatenSchnittstelle(ByVal applikation As ClassApplikation, ByVal regAbschnittUserPassword As String, ByVal benutzer As String, ByVal passwort As String, Optional ByVal feldZusatzdaten As String = "", Optional ByVal zusatzdaten As String = "") As Boolean
        setAnmeldeDatenSchnittstelle = False

        Try
            If applikation.setGlobalUserOption(regAbschnittUserPassword, "user", dbFeldTyp.typText, benutzer) = False Then Exit Function
            If applikation.setGlobalUserOption(regAbschnittUserPassword, "password", dbFeldTyp.typText, konvertString(passwort)) = False Then Exit Function
            If feldZusatzdaten <> "" Then
                If applikation.setGlobalUserOption(regAbschnittUserPassword, feldZusatzdaten, dbFeldTyp.typText, zusatzdaten) = False Then Exit Function
            End If

            setAnmeldeDatenSchnittstelle = True

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Reads back what setAnmeldeDatenSchnittstelle stored; a missing option gives an empty string.
    ''' zusatzdaten is left untouched when no field name is given, and on an error the ByRef
    ''' arguments keep whatever was assigned before the failure.
    ''' </summary>
    Public Sub getAnmeldedatenSchnittstelle(ByVal applikation As ClassApplikation, ByVal regAbschnittUserPassword As String, ByRef benutzer As String, ByRef passwort As String, Optional feldZusatzdaten As String = "", Optional ByRef zusatzdaten As String = "")

        Try
            benutzer = ModulDatentypenSystem.nzStr(applikation.getGlobalUserOption(regAbschnittUserPassword, "user", dbFeldTyp.typText, ""))
            passwort = konvertString(ModulDatentypenSystem.nzStr(applikation.getGlobalUserOption(regAbschnittUserPassword, "password", dbFeldTyp.typText, "")))

            If feldZusatzdaten <> "" Then
                zusatzdaten = ModulDatentypenSystem.nzStr(applikation.getGlobalUserOption(regAbschnittUserPassword, feldZusatzdaten, dbFeldTyp.typText, ""))
            End If

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sets up a demo data folder in a fixed order: copy the master files, make the database files
    ''' from the Init templates, write aBOptions.ini, attach the database if needed, load the
    ''' application definition, adjust the SQL assembly, tag the database with IDApplikation, import
    ''' the demo data, then store the backup path. Each step must succeed before the next one runs,
    ''' and Finally closes any connection still open.
    ''' </summary>
    Public Function createNewDemoDatenordner(ByVal datenordner As String, ByVal IDApplikation As String) As Boolean
        Dim actAnmeldung As ClassAnmeldung
        Dim actDatenbank As String
        Dim pos As Integer
        Dim actDoppelDef As ClassApplDef
        Dim actDoppelDb As ClassMSSQLDatenbank = Nothing
        Dim actSqlServer As ClassMSSqlServer = Nothing
        Dim backupOrdner As String
        Dim dateien As String = "aBDatabase.mdf;aBDatabase.ldf"

        createNewDemoDatenordner = False
        Try
            ' Creates the target folder first so that the copy has a destination.
            If existOrdner(datenordner) = False Then
                createOrdner(datenordner)
            End If

            If verzeichnisCopy("D:\brimeVex\Daten_Master\*.*", datenordner, False, False, True, Nothing, dateien, False, False, Nothing, "") = False Then Exit Function

            ' The working database files are overwritten from the Init copies, so each demo starts
            ' from the initial database state.
            If sqlDateienKopieren(datenordner & "\" & "aBDatabaseInit.mdf", datenordner & "\" & "aBDatabase.mdf", False) = False Then Exit Function
            If sqlDateienKopieren(datenordner & "\" & "aBDatabaseInit.ldf", datenordner & "\" & "aBDatabase.ldf", False) = False Then Exit Function


            ' Option Compare Text makes this search case-insensitive. The text after "Daten_"
            ' becomes the database suffix, e.g. "...\Daten_Test1" gives "valranorDb_Test1";
            ' without it a new GUID is used, so each call gets its own database.
            pos = InStr(datenordner, "Daten_")
            If pos = 0 Then
                actDatenbank = newGUID()
            Else
                actDatenbank = Mid(datenordner, pos + 6)
            End If


            ' Backup folder named after the data folder, e.g. "Daten_Test1" becomes "Backup_Test1"
            ' under the fixed backup root.
            backupOrdner = "E:\Backup Interessenten\" & textErsetzen(ModulDatei.getName(datenordner), "Daten_", "Backup_")

            actAnmeldung = New ClassAnmeldung
            actAnmeldung.actServer = demoSQLServer
            actAnmeldung.actAuthentifizierung = typAuthentifizierung.windows
            actAnmeldung.actBenutzer = "sa"
            actAnmeldung.actKennwort = demoSQLKennwort
            actAnmeldung.actDatenbank = "valranorDb_" & actDatenbank
            actAnmeldung.actDatenPfadServer = datenordner
            actAnmeldung.actBackupPfadServer = backupOrdner
            ' The login file is written before any SQL connection is made, so the folder keeps its
            ' settings even if a later step fails.
            If actAnmeldung.saveAnmeldung(datenordner, "aBOptions.ini") = False Then Exit Function

            ' Connects to the server without a database in order to attach the files. It is closed
            ' and set to Nothing straight after, so Finally does not close it a second time.
            actSqlServer = New ClassMSSqlServer(getTimeoutSec, actAnmeldung.actServer, actAnmeldung.actBenutzer, actAnmeldung.actKennwort, typAuthentifizierung.windows)
            If actSqlServer.open = False Then Exit Function

            ' The database is attached only when it is not already connected, so a repeated run
            ' for the same folder name reuses it.
            If ModulSqlServer.isConnectDatabase(actSqlServer, actAnmeldung.actDatenbank) = False Then
                If ModulSqlServer.connectDatabase(actSqlServer, actAnmeldung.actDatenPfadServer, "aBDatabase", actAnmeldung.actDatenbank, True) = False Then Exit Function
            End If
            actSqlServer.close()
            actSqlServer = Nothing

            'Applikationsliste einlesen
            actDoppelDef = New ClassApplDef
            ' The loaded definition's application list later decides which data the import brings
            ' in.
            If actDoppelDef.load(IDApplikation, actProgrammDatenbank.actPrgDbInterface) = False Then Exit Function

            actDoppelDb = New ClassMSSQLDatenbank(getTimeoutSec, actAnmeldung.actServer, actAnmeldung.actDatenbank, actAnmeldung.actBenutzer, actAnmeldung.actKennwort, typAuthentifizierung.windows)
            If actDoppelDb.open() = False Then Exit Function


            If ModulSqlServer.sqlAssemblyAnpassen(actDoppelDb, datenordner, datenordner & "\" & "aBSqlServer", "aBSqlServer", "aBSqlServer.dll") = False Then Exit Function

            ' Single quotes in the ID are doubled so the ID fits inside the SQL string literal.
            Dim newSQL As String = "UPDATE Info SET IDApplication='" & Replace(IDApplikation, "'", "''") & "', master_database=1"
            If actDoppelDb.execute(newSQL, True) = False Then Exit Function

            Dim tempOrdner As String
            Dim demoOrdner As String = ""
            tempOrdner = getTempOrdnerSystem()
            ' Downloads and unpacks the application's demo archive into a demodata subfolder of
            ' the system temp folder; demoOrdner receives that path by reference.
            demoDatenLaden(Nothing, "https://downloads.example/setup-dateien_fx", tempOrdner, IDApplikation, Nothing, demoOrdner)

            If exportImportDaten(actDoppelDb, demoOrdner, False, "Demo-Daten importieren", actDoppelDef.actApplListe, Nothing) = False Then Exit Function

            ' Writes into the new folder's own local settings, not into those of the running
            ' application.
            getLokaleEinstellungen(datenordner).setOption("Backup", "BackupPath", dbFeldTyp.typText, backupOrdner)


            createNewDemoDatenordner = True

        Catch ex As Exception
            showError(ex)

        Finally
            If Not actSqlServer Is Nothing Then actSqlServer.close()
            If Not actDoppelDb Is Nothing Then actDoppelDb.close()

        End Try
    End Function

    ''' <summary>
    ''' Names the archive Demo plus IDApplikation plus .zip, e.g. ID "X1" gives "DemoX1.zip", and
    ''' loads it from the DemoDataZipFiles subfolder of sourceOrdner, using the separator
    ''' getOrdnerTrennzeichen picks for that source. demoOrdner is set before loading, so the caller
    ''' gets the path even when loading fails.
    ''' </summary>
    Public Function demoDatenLaden(ByVal proxy As System.Net.IWebProxy, ByVal sourceOrdner As String, ByVal tempOrdner As String, ByVal IDApplikation As String, ByVal fortschritt As ClassFortschritt, ByRef demoOrdner As String) As Boolean
        Dim trennzeichen As String
        Dim archiv As String

        demoDatenLaden = False

        Try
            trennzeichen = getOrdnerTrennzeichen(sourceOrdner)
            archiv = "Demo" & IDApplikation & ".zip"

            demoOrdner = tempOrdner & "\" & "demodata"

            demoDatenLaden = loadFiles(proxy, sourceOrdner & trennzeichen & "DemoDataZipFiles", archiv, demoOrdner, fortschritt)

        Catch ex As Exception
            showError(ex)
        End Try

    End Function

    ''' <summary>
    ''' Downloads archiv into the system temp folder, unpacks it with a password into zielOrdner,
    ''' then deletes the zip. An old zip of the same name is removed first, so only the fresh
    ''' download is unpacked. The result is that of unzipAll; a failed download returns False before
    ''' anything is unpacked.
    ''' </summary>
    Public Function loadFiles(ByVal proxy As System.Net.IWebProxy, ByVal sourceOrdner As String, ByVal archiv As String, ByVal zielOrdner As String, ByVal fortschritt As ClassFortschritt) As Boolean
        Dim kennwortFileRestore As String
        Dim zipFile As String
        Dim tempOrdner As String
        loadFiles = False

        Try
            kennwortFileRestore = "{database-password}"
            ' The password passes through kennwortAnpassen before it is used for unpacking.
            kennwortFileRestore = ModulPasswords.kennwortAnpassen(kennwortFileRestore)

            tempOrdner = getTempOrdnerSystem()
            zipFile = tempOrdner & "\" & archiv
            If existDatei(zipFile) Then deleteFile(zipFile)

            ' Progress is reported only when a progress object was given, since demoDatenLaden may
            ' pass Nothing.
            If Not fortschritt Is Nothing Then fortschritt.update(0, getBezeichnungPara("Installationsdatei '{Info1}' downloaden ...", archiv))
            If ModulHTTP.downloadFile(sourceOrdner, proxy, archiv, tempOrdner, fortschritt) = False Then Exit Function

            If Not fortschritt Is Nothing Then fortschritt.update(0, getBezeichnungPara("Installationsdatei '{Info1}' entpacken ...", archiv))
            loadFiles = ModulZip.unzipAll(zipFile, zielOrdner, kennwortFileRestore, True)

            deleteFile(zipFile)

        Catch ex As Exception
            showError(ex)
        End Try

    End Function


    ''' <summary>
    ''' Clears the read-only license flag of the user data folder when the license is a master
    ''' license; this routine never sets the flag.
    ''' </summary>
    Public Sub checkLizenzReadonly(ByVal applikation As ClassApplikation)
        Try

            If applikation.actLizenz.actMasterBestand Then applikation.actDatenordnerBenutzer.actLizenzReadOnly = False

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub


End Module
