Option Compare Text

Imports System.Windows
Imports elteTra
Imports dalteVio

Public Class ClassImportSchema
    ''' <summary>
    ''' The open source connection. doLoad and kopie replace it, and closeDb sets it to Nothing.
    ''' initZuordnungen reads the column schema through it.
    ''' </summary>
    Public actDb As ClassDatenbank
    ''' <summary>
    ''' Holds the mappings, keyed by source field name (actFeld). Collection keys ignore case, so
    ''' "Name" and "NAME" are one entry. Items keep insertion order, and initZuordnungen inserts
    ''' them in column order.
    ''' </summary>
    Public actZuordnungen As New Collection
    Public actDatei As String
    Public actTabelle As String
    Public actExcelÜberschrift As Boolean
    ''' <summary>
    ''' Holds one ClassImportZiel per target object definition, keyed by actIDObjekt. It stays
    ''' Nothing until setImportZielDefinitionen runs, and getAbgleichfelder and
    ''' getAbgleichFelderInklAbleitungen behave differently depending on whether it is Nothing.
    ''' </summary>
    Public actImportZiele As Collection
    Public actZuordnungsDatei As String
    ''' <summary>
    ''' The parameter set that setZuordnungen reads and speichern writes. Only load (through
    ''' initDaten) and kopie assign it; neither constructor does.
    ''' </summary>
    Public actPara As ClassParameter

    ''' <summary>
    ''' These connection settings are saved in the "Datenbank" section by speichern and read back by
    ''' initDaten.
    ''' </summary>
    Public actDatenbank As String
    Public actBenutzer As String
    Public actKennwort As String
    Public actSQLServerName As String
    Public actAuthentifizierung As typAuthentifizierung

    ''' <summary>
    ''' kopie uses this constructor and then fills every field itself.
    ''' </summary>
    Public Sub New()
        'leerer Standard-Konstruktor
    End Sub

    ''' <summary>
    ''' Opens the given workbook through OLE DB with the header flag and then builds one mapping per
    ''' column of tabelle. If opening fails, the mappings stay the empty collection from the field
    ''' initializer.
    ''' </summary>
    Public Sub New(ByVal datei As String, ByVal tabelle As String, ByVal excelÜberschrift As Boolean)
        Try
            actDatei = datei
            actDatenbank = datei
            actTabelle = tabelle
            actExcelÜberschrift = excelÜberschrift
            actDb = New ClassOleDbDatenbank(getTimeoutSec, actDatei, "", "", "", "", oleTyp.oleExcel, actExcelÜberschrift,
                                            False, "")
            If Not openDb() Then Exit Sub
            Call initZuordnungen()

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Reuses a connection the caller already owns and does not open it, so db must already answer
    ''' schema queries for initZuordnungen to find any columns. actDatenbank is left unset here.
    ''' </summary>
    Public Sub New(ByVal datei As String, ByVal db As ClassDatenbank, ByVal tabelle As String, ByVal excelÜberschrift As Boolean)
        Try
            actDatei = datei
            actTabelle = tabelle
            actExcelÜberschrift = excelÜberschrift
            actDb = db

            Call initZuordnungen()

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when there is no connection object. For workbook extensions, the Jet Excel
    ''' registry setting is switched before opening. closeDb switches it back, so opens and closes
    ''' should come in pairs.
    ''' </summary>
    Public Function openDb() As Boolean
        Dim ret As Boolean = False

        Try
            If actDb Is Nothing Then Exit Function

            Dim extension As String = getExtension(actDatei)

            ' Option Compare Text makes these comparisons ignore case, so "XLSX" matches as well.
            If extension = "xls" Or extension = "xlsx" Or extension = "xlsm" Or extension = "xlsb" Then
                Call changeJetExcelRegistry(False)
            End If

            ret = actDb.open()

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Drops the reference after closing, so a later openDb returns False until a new connection is
    ''' assigned. The registry reset still runs when actDb was already Nothing, as long as actDatei
    ''' has a workbook extension.
    ''' </summary>
    Public Sub closeDb()
        Try
            If Not actDb Is Nothing Then
                Call actDb.close()
                actDb = Nothing
            End If

            Dim extension As String = getExtension(actDatei)

            If extension = "xls" Or extension = "xlsx" Or extension = "xlsm" Or extension = "xlsb" Then
                Call changeJetExcelRegistry(True)
            End If

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Also returns True when a mapping with the same source field name already exists. In that
    ''' case the existing mapping is kept and the new object is not stored.
    ''' </summary>
    Public Function addZuordnung(ByVal feldZuordnung As ClassFeldZuordnung) As Boolean
        Dim ret As Boolean = False

        Try
            If Not enthältZuordnung(feldZuordnung.actFeld) Then
                Call actZuordnungen.Add(feldZuordnung, feldZuordnung.actFeld)
            End If

            ret = True

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Also returns True when no mapping with that field name exists.
    ''' </summary>
    Public Function removeZuordnung(ByVal feldZuordnung As ClassFeldZuordnung) As Boolean
        Dim ret As Boolean = False

        Try
            If enthältZuordnung(feldZuordnung.actFeld) Then
                Call actZuordnungen.Remove(feldZuordnung.actFeld)
            End If

            ret = True

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Checks the key first, so an unknown field gives Nothing instead of an error from
    ''' Collection.Item.
    ''' </summary>
    Public Function getZuordnung(ByVal feld As String) As ClassFeldZuordnung
        Dim ret As ClassFeldZuordnung = Nothing

        Try

            If enthältZuordnung(feld) Then
                ret = actZuordnungen.Item(feld)
            End If

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Compares by object identity, not by content, and returns the first match in collection
    ''' order. Mappings without a target property are skipped, so a Nothing argument never matches.
    ''' </summary>
    Public Function getZuordnungNachZielfeld(ByVal zielEigenschaft As ClassObjektEigenschaft) As ClassFeldZuordnung
        Dim ret As ClassFeldZuordnung = Nothing

        Try
            For Each fzuordnung As ClassFeldZuordnung In actZuordnungen
                If Not fzuordnung.actZielEigenschaft Is Nothing AndAlso
                    fzuordnung.actZielEigenschaft Is zielEigenschaft Then
                    ret = fzuordnung
                    Exit For
                End If
            Next

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

        Return ret
    End Function

    Public Function feldIstZugeordnet(ByVal zielEigenschaft As ClassObjektEigenschaft) As Boolean
        Dim ret As Boolean = False

        Try
            ret = getZuordnungNachZielfeld(zielEigenschaft) IsNot Nothing

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' The lookup is by key, so only the source field name matters, not the mapping object.
    ''' </summary>
    Public Function enthältZuordnung(ByVal feld As String) As Boolean
        Dim ret As Boolean = False

        Try
            ret = actZuordnungen.Contains(feld)
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Stops at the first mapping of type formula.
    ''' </summary>
    Public Function hatFormeln() As Boolean
        Dim ret As Boolean = False

        Try
            For Each fzuordnung As ClassFeldZuordnung In actZuordnungen
                If fzuordnung.actTyp = ClassFeldZuordnung.feldTyp.formel Then
                    ret = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Requires actImportZiele to be set; both callers check this first. Otherwise the exception is
    ''' reported and Nothing is returned.
    ''' </summary>
    Private Function getImportZiel(ByVal def As ClassObjektDefinition) As ClassImportZiel
        Dim ret As ClassImportZiel = Nothing

        Try

            If actImportZiele.Contains(def.actIDObjekt) Then
                ret = actImportZiele.Item(def.actIDObjekt)
            End If
        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Adds the match fields of def, then of all its derived definitions depth first, to the
    ''' caller's collection. Entries are keyed by actGebundenAn of the target property, so when a
    ''' parent and a derived definition bind the same key, the parent's entry wins. The values are
    ''' ClassObjektEigenschaft objects, not mappings. Without import targets it exits before any
    ''' recursion.
    ''' </summary>
    Public Sub getAbgleichFelderInklAbleitungen(ByVal def As ClassObjektDefinition, ByRef abgleichFelder As Collection)
        Try
            If actImportZiele Is Nothing Then Exit Sub
            Dim importziel As ClassImportZiel = getImportZiel(def)

            If Not importziel Is Nothing Then
                'die importziele werden im formular festgelegt und verwaltet
                Dim afColl As Collection = importziel.getAbgleichFelder(False)

                For Each fzuordnung As ClassFeldZuordnung In afColl
                    If Not abgleichFelder.Contains(fzuordnung.actZielEigenschaft.actGebundenAn) Then
                        Call abgleichFelder.Add(fzuordnung.actZielEigenschaft, fzuordnung.actZielEigenschaft.actGebundenAn)
                    End If
                Next

            End If

            Dim ableit As Collection = def.getAbleitungen()
            ' A definition without derivations ends the recursion here.
            If ableit Is Nothing Then Exit Sub

            For Each unterdef As ClassObjektDefinition In ableit
                Call getAbgleichFelderInklAbleitungen(unterdef, abgleichFelder)
            Next

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Picks its source by state. With import targets, the target for def decides, and the result
    ''' is an empty collection when def has none. Without targets, it scans the mappings that are
    ''' flagged as match fields and point to a definition with the same ID. The result is Nothing
    ''' only after an exception.
    ''' </summary>
    Public Function getAbgleichfelder(ByVal def As ClassObjektDefinition) As Collection
        Dim ret As New Collection
        Dim fzuordnung As ClassFeldZuordnung

        getAbgleichfelder = Nothing

        Try
            If Not actImportZiele Is Nothing Then
                Dim importziel As ClassImportZiel = getImportZiel(def)

                If Not importziel Is Nothing Then
                    'die importziele werden im formular festgelegt und verwaltet
                    ret = importziel.getAbgleichFelder(True)
                End If
            Else
                For Each fzuordnung In actZuordnungen
                    If fzuordnung.actAbgleichFeld AndAlso
                        fzuordnung.actZielDefinition.actIDObjekt = def.actIDObjekt AndAlso
                        Not ret.Contains(fzuordnung.actFeld) Then

                        Call ret.Add(fzuordnung, fzuordnung.actFeld)
                    End If
                Next
            End If

            getAbgleichfelder = ret

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the mappings from the column schema of actTabelle: one standard mapping per column,
    ''' named after the column, with a type name derived from its data type. All earlier mappings
    ''' are discarded, including constants and any initialization done on them.
    ''' </summary>
    Private Sub initZuordnungen()
        Dim sRecords As ClassDbRecordList = Nothing
        ' Four restriction values. Only the third, the table name, is filled, so columns are
        ' filtered by table alone.
        Dim felder(3) As String
        Dim fName As String
        Dim fTyp As String
        Dim datenTyp As Object
        Dim obj As Object
        Dim zFelder As New Collection
        Dim fzuordnung As ClassFeldZuordnung

        Try
            'System Tabelle für die Felder einlesen, sortiert nach Position, um die Reihenfolge der Felder zu erhalten
            actZuordnungen = New Collection
            felder(2) = actTabelle
            ' Sorting by ORDINAL_POSITION makes the collection order match the column order of the
            ' sheet or table.
            sRecords = actDb.getSchemaTable("COLUMNS", felder, "ORDINAL_POSITION", "")

            ' If the schema read fails, the collection stays empty.
            If sRecords Is Nothing Then Exit Sub

            For Each record As ClassDbRecord In sRecords
                fName = nzStr(record.getValue("COLUMN_NAME", True))

                datenTyp = record.getValue("DATA_TYPE", True)
                obj = Nothing
                ' actDb.isSql selects how the raw data type code is turned into the type name
                ' stored on the mapping.
                fTyp = getTypName(getDatatypeFieldsize(datenTyp, obj, actDb.isSql))

                ' The check ignores case because it uses Collection keys. For example, with
                ' columns "Ort" and "ORT" the read stops at the second one; mappings for the
                ' earlier columns remain, and later columns are not read.
                If zFelder.Contains(fName) Then
                    aBMsgBox(
                        "Doppelter Spalten-Name in der Quell-Tabelle." & vbNewLine & "Bitte benennen Sie die Spalten der Quell-Tabelle eindeutig!",
                        "", "", "", False, MessageBoxImage.None, False)

                    Exit Sub
                End If

                Call zFelder.Add(fName, fName)

                fzuordnung = New ClassFeldZuordnung(Me, fName, fTyp)
                Call addZuordnung(fzuordnung)

            Next

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Fully reinitializes the mappings. It builds column mappings from the schema, binds each to
    ''' application targets through init with the given filters, then appends the constants,
    ''' references and formulas listed in KonstantenVerweise. It needs an open actDb and a set
    ''' actPara, and returns False only after a reported exception.
    ''' </summary>
    Public Function setZuordnungen(ByVal applikation As ClassApplikation, ByVal nurAdressdaten As Boolean, ByVal nurIDZielObjekt As String, ByVal nichtErlaubteEigenschaften As Collection) As Boolean
        Dim ret As Boolean = False
        Dim fZuordnung As ClassFeldZuordnung
        Dim konstantenVerweise As String
        Dim verwListe As Collection
        Dim verweis As String

        Try
            Call initZuordnungen()

            For Each fZuordnung In actZuordnungen
                Call fZuordnung.init(applikation, actPara, nurAdressdaten, nurIDZielObjekt, nichtErlaubteEigenschaften)
            Next

            'Konstanten- und Verweisfelder initialisieren
            konstantenVerweise = nzStr(actPara.getPara("Allgemein", "KonstantenVerweise", dbFeldTyp.typText, ""))

            ' For example, "K1;F1" adds two mappings named K1 and F1 with an empty source type.
            ' speichern writes this list, so loading a saved schema brings back the mappings that
            ' have no source column.
            If konstantenVerweise <> "" Then
                verwListe = listeToCollection(konstantenVerweise, ";", False, dbFeldTyp.typText, True)

                For Each verweis In verwListe
                    fZuordnung = New ClassFeldZuordnung(Me, verweis, "")
                    Call addZuordnung(fZuordnung)
                    Call fZuordnung.init(applikation, actPara, nurAdressdaten, nurIDZielObjekt, nichtErlaubteEigenschaften)

                Next

            End If

            ret = True

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Groups the mappings by target definition: one ClassImportZiel per distinct actIDObjekt, in
    ''' order of first appearance, each holding the result of getZielfelderZuDef. With no mappings
    ''' it returns True and leaves actImportZiele unchanged. It returns False only after an
    ''' exception.
    ''' </summary>
    Public Function setImportZielDefinitionen() As Boolean
        setImportZielDefinitionen = False

        Try
            If actZuordnungen.Count = 0 Then Return True
            ' The targets are rebuilt from scratch on every call, so the state of earlier targets
            ' is dropped.
            actImportZiele = New Collection

            'Importziele initialisieren
            For Each fzuordnung As ClassFeldZuordnung In actZuordnungen
                Dim def As ClassObjektDefinition = fzuordnung.actZielDefinition

                If Not def Is Nothing AndAlso Not actImportZiele.Contains(def.actIDObjekt) Then
                    Call actImportZiele.Add(New ClassImportZiel(def, getZielfelderZuDef(def)), def.actIDObjekt)
                End If
            Next

            Return True

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Returns the mappings that have a target property whose definition has the same ID as def,
    ''' keyed by source field. Returns Nothing after an exception.
    ''' </summary>
    Private Function getZielfelderZuDef(ByVal def As ClassObjektDefinition) As Collection
        Dim zFelder As New Collection

        getZielfelderZuDef = Nothing

        Try
            For Each fzuordnung As ClassFeldZuordnung In actZuordnungen
                If Not fzuordnung.actZielEigenschaft Is Nothing AndAlso fzuordnung.actZielDefinition.actIDObjekt = def.actIDObjekt Then
                    Call zFelder.Add(fzuordnung, fzuordnung.actFeld)
                End If
            Next

            Return zFelder

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Builds a comma-separated list of source fields from the standard mappings that have a
    ''' target. For example, prefix "[" and suffix "]" with fields A and B give "[A], [B]". The
    ''' result is empty when no mapping qualifies.
    ''' </summary>
    Public Function getZugeordneteQuellfelder(ByVal prefix As String, ByVal suffix As String) As String
        Dim ret As String = ""

        getZugeordneteQuellfelder = String.Empty

        Try
            For Each fzuordnung As ClassFeldZuordnung In actZuordnungen
                If fzuordnung.actTyp = ClassFeldZuordnung.feldTyp.standard AndAlso Not fzuordnung.actZielEigenschaft Is Nothing Then
                    If ret <> "" Then ret = ret & ", "
                    ret = ret & prefix & fzuordnung.actFeld & suffix
                End If
            Next
            Return ret

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Writes the schema as an .abz file on the server: the general settings, each mapping's own
    ''' entries, the list of mappings without a source column, and the connection section, then the
    ''' whole parameter text. Any failing step returns False and the file is not written; True can
    ''' come only from saveTextServer.
    ''' </summary>
    Public Function speichern(frm As Window, applikationUI As ClassApplikationUI) As Boolean
        Dim konstanten As String = "" 'Liste der Konstanten und Verweise, durch ";" getrennt
        Dim pfad As String
        Dim sektion As String

        speichern = False

        Try
            ' Schemes are stored in the "Import-Schemen" subfolder of the data folder. The folder
            ' is created when missing so the file picker can start there.
            pfad = applikationUI.actApplikation.actDatenordnerPfad.actPfad & "\" & "Import-Schemen"

            If Not applikationUI.actApplikation.existOrdnerServer(pfad) Then
                Call applikationUI.actApplikation.createOrdnerServer(pfad, True)
            End If

            ' The picker appears only when there is no file yet, so later saves overwrite the same
            ' file. Cancelling returns False.
            If actZuordnungsDatei = "" Then
                actZuordnungsDatei = DateiAuswahlEx(applikationUI, True, "Schema-Datei auswählen", pfad, "", "Zuordnungs-Dateien (*.abz)|*.abz", 0, True, frm, "")

                If actZuordnungsDatei = "" Then Exit Function
            End If

            sektion = "Allgemein"

            If Not actPara.setPara(sektion, "ExcelHeader", dbFeldTyp.typJaNein, actExcelÜberschrift) Then Exit Function
            If Not actPara.setPara(sektion, "Tabelle", dbFeldTyp.typText, actTabelle) Then Exit Function
            If Not actPara.setPara(sektion, "Import-Datei", dbFeldTyp.typText, actDatei) Then Exit Function

            'Konstanten und Verweise
            For Each fzuordnung As ClassFeldZuordnung In actZuordnungen
                If Not fzuordnung.speichern(actPara) Then Exit Function

                ' Constants, references and formulas have no source column, so their names are
                ' collected for setZuordnungen to recreate on load. For example, constant K1
                ' followed by formula F1 gives "K1;F1".
                Select Case fzuordnung.actTyp
                    Case ClassFeldZuordnung.feldTyp.konstante, ClassFeldZuordnung.feldTyp.verweis, ClassFeldZuordnung.feldTyp.formel

                        If konstanten <> "" Then konstanten &= ";"

                        konstanten &= fzuordnung.actFeld
                End Select
            Next

            If Not actPara.setPara(sektion, "KonstantenVerweise", dbFeldTyp.typText, konstanten) Then Exit Function

            sektion = "Datenbank"

            If Not actPara.setPara(sektion, "Datenbank", dbFeldTyp.typText, actDatenbank) Then Exit Function
            If Not actPara.setPara(sektion, "Benutzer", dbFeldTyp.typText, actBenutzer) Then Exit Function
            If Not actPara.setPara(sektion, "Kennwort", dbFeldTyp.typText, actKennwort) Then Exit Function
            If Not actPara.setPara(sektion, "Server", dbFeldTyp.typText, actSQLServerName) Then Exit Function
            ' The enum value is stored as a long, and initDaten reads it back with CInt.
            If Not actPara.setPara(sektion, "Authentifizierung", dbFeldTyp.typLong, actAuthentifizierung) Then Exit Function

            Return applikationUI.actApplikation.saveTextServer(actZuordnungsDatei, konvertString(actPara.getParaString), False)

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Reads the scheme file, or starts from empty parameters when datei is blank so the initDaten
    ''' defaults apply. It then lets doLoad open the source and build the mappings. With neuLaden
    ''' the user picks a new source; without it the stored source is used. Returns False on cancel
    ''' or failure.
    ''' </summary>
    Public Function load(ByVal vaterForm As Window, ByVal applikation As ClassApplikation, ByVal datei As String,
                         ByVal neuLaden As Boolean, ByVal nurAdressdaten As Boolean, Optional ByVal sqlDb As Boolean = False,
                         Optional ByVal dateiFilter As String = "", Optional ByVal nurIDZielObjekt As String = "", Optional ByVal nichtErlaubteEigenschaften As Collection = Nothing) As Boolean
        'ein vorhandenes Zuordnungsschema wird geladen
        Dim rec As String = ""
        Dim para As ClassParameter

        load = False

        Try
            If datei <> "" Then rec = applikation.loadTextServer(datei, True)

            actZuordnungsDatei = datei

            para = New ClassParameter(rec, "")
            Call initDaten(para)

            If Not neuLaden Then
                ' For a stored source, the sqlDb argument is overridden: the source is treated as
                ' SQL only when the stored file ends in .mdf.
                sqlDb = getExtension(actDatei) = "mdf"

            End If


            If Not doLoad(vaterForm, applikation, neuLaden, sqlDb, nurAdressdaten, dateiFilter, nurIDZielObjekt, nichtErlaubteEigenschaften) Then Exit Function

            Return True

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Chooses the source, creates a connection that matches the file extension, opens it, asks for
    ''' the table, and builds the mappings. Every abort clears actDatei and closes the connection.
    ''' </summary>
    Private Function doLoad(ByVal vaterForm As Window, ByVal applikation As ClassApplikation, ByVal neuLaden As Boolean, ByVal sqlDb As Boolean, ByVal nurAdressdaten As Boolean,
                            ByVal dateiFilter As String, ByVal nurIDZielObjekt As String, ByVal nichtErlaubteEigenschaften As Collection) As Boolean
        'technischen Teil zum laden bündeln -> doLoad
        Dim typ As oleTyp

        doLoad = False

        Try

            If neuLaden Then
                ' For a new SQL source, initSqlAnmeldung sets actDatei to the physical file path
                ' of the database. That path normally ends in .mdf, so the extension check below
                ' takes the SQL route.
                If sqlDb Then
                    Call initSqlAnmeldung(vaterForm, applikation.actApplHilfeDatei, applikation.actBenutzerIsEntwickler)
                Else
                    ' A filter given by the caller wins. Otherwise the full filter is narrowed to
                    ' the group of the previous file; for example, a previous "daten.accdb" offers
                    ' only Access files.
                    If dateiFilter = "" Then
                        dateiFilter = "Unterstützte Formate (*.accdb; *.mdb; *.mdf; *.xls; *.xlsx, *.xlsm)|*.accdb;*.mdb;*.mdf;*.xls;*.xlsx;*.xlsm|" &
                                        "Access-Dateien (*.mdb; *.accdb)|*.accdb;*.mdb|Excel-Dateien (*.xls; *.xlsx, *.xlsm, *.xlsb)|*.xls;*.xlsx;*.xlsm;*.xlsb|MSSQL-Datenbanken (*.mdf)|*.mdf"

                        If actDatei <> "" Then
                            Dim ext As String = getExtension(actDatei)
                            If ext = "mdb" OrElse ext = "accdb" Then
                                dateiFilter = "Access-Dateien (*.mdb; *.accdb)|*.accdb;*.mdb"
                            ElseIf ext = "xls" OrElse ext = "xlsx" OrElse ext = "xlsm" OrElse ext = "xlsb" Then
                                dateiFilter = "Excel-Dateien (*.xls; *.xlsx, *.xlsm, *.xlsb)|*.xls;*.xlsx;*.xlsm;*.xlsb"
                            ElseIf ext = "mdf" Then
                                dateiFilter = "MSSQL-Datenbanken (*.mdf)|*.mdf"
                            End If
                        End If

                    End If

                    ' The picker starts at the folder and name of the previous file. Cancelling
                    ' returns an empty path and ends the load here with False.
                    actDatei = DateiAuswahl(False, "Import-Datei auswählen", cutName(actDatei, "\"), getName(actDatei, "\"),
                                            dateiFilter, 0, True, vaterForm)

                    If actDatei = "" Then Exit Function
                End If
            End If

            Dim extension As String = getExtension(actDatei)

            ' For file sources the file itself is the database, and the login fields are cleared
            ' so speichern writes empty values.
            If extension = "xls" Or extension = "xlsx" Or extension = "xlsm" Or extension = "xlsb" Then
                actDatenbank = actDatei
                actBenutzer = ""
                actKennwort = ""
                actSQLServerName = ""
                typ = oleTyp.oleExcel

                actDb = New ClassOleDbDatenbank(getTimeoutSec, actDatenbank, actBenutzer, actKennwort, "", "", typ,
                                                actExcelÜberschrift, False, "")
            ElseIf extension = "mdb" OrElse extension = "accdb" Then
                actDatenbank = actDatei
                actBenutzer = ""
                actKennwort = ""
                actSQLServerName = ""
                typ = oleTyp.oleAccess

                actDb = New ClassOleDbDatenbank(getTimeoutSec, actDatenbank, actBenutzer, actKennwort, "", "", typ,
                                                actExcelÜberschrift, False, "")
            ElseIf extension = "mdf" Then
                ' Uses the stored server settings; the login dialog appears only when they are
                ' missing or the connection fails.
                Call initSqlAnmeldung(vaterForm, applikation.actApplHilfeDatei, applikation.actBenutzerIsEntwickler)
                actDb = New ClassMSSQLDatenbank(getTimeoutSec, actSQLServerName, actDatenbank, actBenutzer, actKennwort, actAuthentifizierung)
            Else
                aBMsgBox("Ungültiger Dateityp!", "", "", "", False, MessageBoxImage.None, False)
                GoTo abbruch
            End If

            If Not openDb() Then GoTo abbruch

            ' A local copy lets getImportTabelle report the user's header choice, which is
            ' compared with the current setting below.
            Dim b As Boolean = actExcelÜberschrift
            If Not getImportTabelle(vaterForm, actDb, actTabelle, b, applikation.actApplHilfeDatei, typ) Then GoTo abbruch

            ' The header flag is a constructor argument of the OLE DB connection, so a changed
            ' choice for a workbook needs a new connection. closeDb resets the registry setting
            ' and openDb sets it again.
            If b <> actExcelÜberschrift And typ = oleTyp.oleExcel Then
                'die db neu aufbauen, excelheader anders...
                actExcelÜberschrift = b
                Call closeDb()

                actDb = New ClassOleDbDatenbank(getTimeoutSec, actDatei, "", "", "", "", oleTyp.oleExcel, actExcelÜberschrift,
                                                False, "")
                If Not openDb() Then GoTo abbruch
            End If

            ' Runs after the table is chosen, because initZuordnungen reads the columns of
            ' actTabelle.
            If Not setZuordnungen(applikation, nurAdressdaten, nurIDZielObjekt, nichtErlaubteEigenschaften) Then GoTo abbruch

            Return True

' Reached only through GoTo. The function then ends with its default result, False.
abbruch:
            actDatei = ""
            If Not actDb Is Nothing Then Call closeDb()

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Sets up the SQL Server login, attaches the database when needed, and replaces actDatei with
    ''' the database's physical file path. The fields are copied from the dialog only after the
    ''' server connection has succeeded.
    ''' </summary>
    Private Sub initSqlAnmeldung(ByVal vaterForm As Window, ByVal hilfeDatei As String, ByVal isEntwickler As Boolean)
        Dim anm As ClassAnmeldung = Nothing
        Dim server As ClassMSSqlServer
        Dim sql As String
        Dim rst As ClassRecordset = Nothing
        Dim row As ClassRow
        Dim db As ClassDatenbank = Nothing

        Try
            anm = New ClassAnmeldung


            anm.actBenutzer = actBenutzer
            anm.actDatenbank = actDatenbank
            anm.actKennwort = actKennwort
            anm.actServer = actSQLServerName
            anm.actAuthentifizierung = actAuthentifizierung
            ' The folder of the current file, used as the place to attach the database from.
            anm.actDatenPfadServer = cutName(actDatei, "\")

            ' The dialog opens when either the server or the database name is missing. Cancelling
            ' clears actDatei.
            If actSQLServerName = "" Or actDatenbank = "" Then
                If Not editSqlAnmeldung(vaterForm, anm, hilfeDatei, isEntwickler, True, True) Then
                    actDatei = ""
                    Exit Sub
                End If

            End If

            server = New ClassMSSqlServer(getTimeoutSec, anm.actServer, anm.actBenutzer, anm.actKennwort, anm.actAuthentifizierung)

            ' Keeps retrying until the server opens or the user cancels. Each correction builds a
            ' new server object with the changed login.
            Do
                If Not server.open() Then
                    If editSqlAnmeldung(vaterForm, anm, hilfeDatei, isEntwickler, True, True) Then
                        'Nochmal versuchen zu connecten, mit den korrigierten Anmeldedaten
                        server = New ClassMSSqlServer(getTimeoutSec, anm.actServer, anm.actBenutzer, anm.actKennwort, anm.actAuthentifizierung)
                        Continue Do
                    Else
                        Call server.close()
                        Exit Sub
                    End If
                End If

                Exit Do
            Loop

            actBenutzer = anm.actBenutzer
            actDatenbank = anm.actDatenbank
            actKennwort = anm.actKennwort
            actSQLServerName = anm.actServer
            actAuthentifizierung = anm.actAuthentifizierung

            ' Attaches the database only when it is not already connected, using the folder and
            ' the file name without extension. For example, "Daten\Kunden.mdf" gives the name
            ' "Kunden". If attaching fails, the method returns with the login fields already
            ' updated.
            If Not isConnectDatabase(server, actDatenbank) AndAlso Not connectDatabase(server, anm.actDatenPfadServer, cutExtension(getName(actDatei, "\")), actDatenbank, True, "", "") Then Exit Sub

            Call server.close()

            'Lese den Pfad
            db = New ClassMSSQLDatenbank(getTimeoutSec, actSQLServerName, actDatenbank, actBenutzer, actKennwort, actAuthentifizierung)

            If Not db.open Then Exit Sub

            ' Single quotes are doubled so the name stays inside the SQL literal; for example,
            ' Kunde's becomes Kunde''s.
            sql = "SELECT filename FROM sys.sysdatabases WHERE name='" & Replace(actDatenbank, "'", "''") & "'"
            rst = db.createRst(sql, False)

            If Not rst.open Then Exit Sub

            ' Takes the first row. Without a row, actDatei keeps its value.
            row = rst.getRow(1)

            If Not row Is Nothing Then
                actDatei = nzStr(row.getValue("filename"))
            End If


        Catch ex As Exception
            Call showError(ex, 0, "")
        Finally
            ' Releases the recordset and the database connection on every path; the server object
            ' is closed separately above.
            If Not rst Is Nothing Then Call rst.close()
            If Not db Is Nothing Then Call db.close()

        End Try


    End Sub

    ''' <summary>
    ''' Fills the fields from the parameters, with defaults for missing keys: header True,
    ''' authentication sqlServer, and empty login strings. Keeps para as actPara, so later saves
    ''' write into the same set.
    ''' </summary>
    Private Sub initDaten(ByVal para As ClassParameter)
        Dim sektion As String

        Try
            actPara = para
            sektion = "Allgemein"


            actExcelÜberschrift = CBool(para.getPara(sektion, "ExcelHeader", dbFeldTyp.typJaNein, True))
            actTabelle = nzStr(para.getPara(sektion, "Tabelle", dbFeldTyp.typText, Nothing))
            actDatei = nzStr(para.getPara(sektion, "Import-Datei", dbFeldTyp.typText, Nothing))

            sektion = "Datenbank"

            actBenutzer = nzStr(para.getPara(sektion, "Benutzer", dbFeldTyp.typText, ""))
            actKennwort = nzStr(para.getPara(sektion, "Kennwort", dbFeldTyp.typText, ""))
            actDatenbank = nzStr(para.getPara(sektion, "Datenbank", dbFeldTyp.typText, ""))
            actSQLServerName = nzStr(para.getPara(sektion, "Server", dbFeldTyp.typText, ""))
            actAuthentifizierung = CInt(para.getPara(sektion, "Authentifizierung", dbFeldTyp.typLong,
                                                          typAuthentifizierung.sqlServer))

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds an independent copy. The copy gets its own open connection, a parameter set built
    ''' from the original's text instead of the shared object, and mappings copied through
    ''' kopie(ret) so they refer to the new schema. Returns Nothing for an unknown file type or a
    ''' failed open.
    ''' </summary>
    Public Function kopie() As ClassImportSchema
        Dim ret As New ClassImportSchema
        Dim typ As oleTyp

        kopie = Nothing

        Try

            ret.actDatei = actDatei
            ret.actPara = New ClassParameter(actPara.getParaString, "")

            Dim extension As String = getExtension(actDatei)

            If extension = "xls" Or extension = "xlsx" Or extension = "xlsm" Or extension = "xlsb" Then
                typ = oleTyp.oleExcel

                ' For file sources, doLoad sets actDatenbank equal to the file path, so the
                ' workbook or Access file is opened from it.
                ret.actDb = New ClassOleDbDatenbank(getTimeoutSec, actDatenbank, actBenutzer, actKennwort, "", "", typ,
                                                    actExcelÜberschrift, False, "")
            ElseIf extension = "mdb" OrElse extension = "accdb" Then
                typ = oleTyp.oleAccess

                ret.actDb = New ClassOleDbDatenbank(getTimeoutSec, actDatenbank, actBenutzer, actKennwort, "", "", typ,
                                                    actExcelÜberschrift, False, "")
            ElseIf extension = "mdf" Then
                ret.actDb = New ClassMSSQLDatenbank(getTimeoutSec, actSQLServerName, actDatenbank, actBenutzer, actKennwort, actAuthentifizierung)
            Else
                aBMsgBox("Ungültiger Dateityp!", "", "", "", False, MessageBoxImage.None, False)
                Exit Function
            End If

            ' The connection is opened before the remaining fields are copied. If opening fails,
            ' the copy is discarded and Nothing is returned.
            If Not ret.openDb() Then Exit Function

            ret.actTabelle = actTabelle
            ret.actExcelÜberschrift = actExcelÜberschrift
            ret.actZuordnungsDatei = actZuordnungsDatei

            ret.actDatenbank = actDatenbank
            ret.actBenutzer = actBenutzer
            ret.actKennwort = actKennwort
            ret.actSQLServerName = actSQLServerName
            ret.actAuthentifizierung = actAuthentifizierung


            ret.actZuordnungen = New Collection
            If Not actZuordnungen Is Nothing AndAlso actZuordnungen.Count > 0 Then
                Dim fzuordnung As ClassFeldZuordnung

                For Each fzuordnung In actZuordnungen
                    Call ret.addZuordnung(fzuordnung.kopie(ret))
                Next
            End If

            ' Import targets are rebuilt from the copied mappings instead of being shared, and
            ' only when the original has some. A copy of a schema without targets keeps Nothing,
            ' so getAbgleichfelder scans the mappings instead.
            If Not actImportZiele Is Nothing AndAlso actImportZiele.Count > 0 Then
                Call ret.setImportZielDefinitionen()
            End If

            Return ret

        Catch ex As Exception
            Call showError(ex, 0, "")
        End Try

    End Function
End Class
