' Builds read-only change-history tables for a record and supplies the helpers they need.
' ClassProtokoll asks the application for protocol records, adds one change column per change up
' to a per-user limit plus a "Gelöschte" column, and then adds a row for each record whose bound
' property the user may open. ClassProtokoll12 reads a separate protocol database, opened by
' openProtokollDatenbank12 as either an Access file or SQL Server. It splits each row's Liste text
' into tab-separated lines, and each line becomes a ClassProtokollZeile12 whose cells are built on
' eventCreate. Option Compare Text makes the string comparisons and Select Case on table names
' case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports dalteVio.ModulProtokoll

Public Class ClassProtokoll
    Inherits ClassTabelle
    ''' <summary>
    ''' Record whose history is shown; insertEinträge uses its definition to resolve the bound
    ''' property of each protocol record and to check rights.
    ''' </summary>
    Public actZeile As dalteVio.ClassObjektRecord
    Private actAbDatum As Object = Nothing
    ''' <summary>
    ''' Upper limit for the number of change columns, read from the user's data folder before
    ''' loading so that it can also be passed to loadProtokoll.
    ''' </summary>
    Public actMaxHistorie As Integer
    ''' <summary>
    ''' Read-only, left-aligned text formatting built once in the constructor.
    ''' </summary>
    Public actFormatierung As ClassTextelementFormatierung
    ''' <summary>
    ''' Read-only integer formatting, centred, built alongside actFormatierung.
    ''' </summary>
    Public actFormatierungAnzahl As ClassTextelementFormatierung

    Public Sub New(ByVal applikationUI As ClassApplikationUI, ByVal zeile As dalteVio.ClassObjektRecord, ByVal abDatum As Object, Optional ByVal nurFeld As String = "")
        ' The table is sized from the current style set: the label width and four times the line
        ' height are handed to the base table.
        MyBase.New("", applikationUI, False, False, "Datenfeld", CDbl(applikationUI.actStyleset.actBreiteBezeichnung), False, CDbl(applikationUI.actStyleset.actHöhe * 4), False, HorizontalAlignment.Left)
        Dim anzahlMax As Integer = 0
        Dim protokollListe As elteTra.ClassDbRecordList
        Dim protokollRecord As elteTra.ClassDbRecord
        Dim anzahl As Integer

        Try
            actZeile = zeile
            actAbDatum = abDatum
            actFormatierung = New ClassTextelementFormatierung(applikationUI, applikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld), elteTra.ModulDatentypen.dbFeldTyp.typText)
            actFormatierung.actSchreibschutz = True
            actFormatierungAnzahl = New ClassTextelementFormatierung(applikationUI, applikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld), elteTra.ModulDatentypen.dbFeldTyp.typGanzeZahl)
            actFormatierungAnzahl.actSchreibschutz = True
            actFormatierungAnzahl.actAusrichtung = HorizontalAlignment.Center
            ' This must be computed before loadProtokoll, because the same limit is passed to the
            ' load and later caps the column count.
            actMaxHistorie = getMaxHistorie(applikationUI.actApplikation.actDatenordnerBenutzer)
            ' nurFeld is passed straight through; its default is an empty string.
            protokollListe = actApplikationUI.actApplikation.loadProtokoll(zeile.actDefinition.actIDObjekt, zeile.actIDInstanz, actMaxHistorie, nurFeld)
            ' With no list the table keeps only the base setup: no change columns, no "Gelöschte"
            ' column and no rows.
            If protokollListe Is Nothing Then Exit Sub
            For Each protokollRecord In protokollListe
                ' The largest "anzahl" over all records decides how many change columns are
                ' needed. For example, counts 2, 5 and 3 with a limit of 4 give 5, which is
                ' clipped to 4, so the table gets four change columns and "Gelöschte".
                anzahl = elteTra.ModulDatentypenSystem.nzInt(protokollRecord.getValue("anzahl", True))
                If anzahl > anzahlMax Then anzahlMax = anzahl
            Next

            If anzahlMax > actMaxHistorie Then anzahlMax = actMaxHistorie
            ' Columns are inserted before any rows so that rows added by insertEinträge find their
            ' columns present.
            insertProtokollColumns(anzahlMax)
            insertEinträge(protokollListe)
        Catch ex As Exception
            ' Any failure is reported, and the table is left as far as it was built.
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    '--- neue Spalten einfügen -----------------------------
    Public Sub insertProtokollColumns(ByVal anzahlSpalten As Integer)
        Dim s As Integer
        Dim tzc As ClassTabellenColumn

        Try
            ' Headings run "1. Änderung", "2. Änderung" and so on. For zero or a negative count
            ' the loop does nothing, but the "Gelöschte" column below is still added.
            For s = 1 To anzahlSpalten
                tzc = New ClassTabellenColumn(Me, CStr(s) + ". Änderung", CDbl(actApplikationUI.actStyleset.actBreiteDatenfeld), True, elteTra.ModulDatentypen.dbFeldTyp.typText, False, "")
                addColumn(tzc, Nothing)
            Next

            ' The deleted column has a fixed width of 100 instead of the style set's data-field
            ' width.
            tzc = New ClassTabellenColumn(Me, "Gelöschte", 100, True, elteTra.ModulDatentypen.dbFeldTyp.typText, False, "")
            addColumn(tzc, Nothing)
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds a row per protocol record, but only when its "gebundenAn" names a property found in the
    ''' record's definition and the user holds the open right on it. Records failing either test are
    ''' skipped without a message.
    ''' </summary>
    Private Sub insertEinträge(ByVal protokollListe As elteTra.ClassDbRecordList) '11.01.2010
        Dim zeile As elteTra.ClassDbRecord
        Dim fld As ClassProtokollZeile
        Dim gebundenAn As String
        Dim eg As elteTra.ClassObjektEigenschaft

        Try
            For Each zeile In protokollListe
                gebundenAn = elteTra.ModulDatentypenSystem.nzStr(zeile.getValue("gebundenAn", True))
                eg = actZeile.actDefinition.findEigenschaft(gebundenAn, True)
                If eg IsNot Nothing Then
                    ' The right is checked per property, so one record can show some rows and hide
                    ' others.
                    If actApplikationUI.actApplikation.getEigenschaftRecht(actZeile.actDefinition, eg).getRechtÖffnen = True Then '31.01.2012
                        fld = New ClassProtokollZeile(Me, zeile)
                        addZeile(fld, Nothing)
                    End If
                End If
            Next
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
End Class

''' <summary>
''' Five fixed text columns (date, user, area, type, changes), filled from the protocol database
''' that the caller passes in.
''' </summary>
Public Class ClassProtokoll12
    Inherits ClassTabelle

    Private Const proDatumDx As Integer = 100
    Private Const proMADx As Integer = 100
    Private Const proBereichDx As Integer = 100
    Private Const proArtDx As Integer = 100
    Private Const proÄnderungenDx = 400

    ''' <summary>
    ''' IDMaske values that mark history entries; for contract and address tables these are fetched
    ''' together with the record's own mask and labelled as history groups.
    ''' </summary>
    Private IDHistorieAdressen As Integer = 6
    Private IDHistorieVerträge As Integer = 5

    ''' <summary>
    ''' protokollDb12 must already be open, normally via openProtokollDatenbank12; the constructor
    ''' only builds and runs the query.
    ''' </summary>
    Public Sub New(ByVal applikationUI As ClassApplikationUI, ByVal def As elteTra.ClassObjektDefinition, ByVal IDInstanz As String, ByVal protokollDb12 As elteTra.ClassDatenbank)
        MyBase.New("Protokoll 12.0", applikationUI, False, False, "", 0.0R, False, applikationUI.actStyleset.actHöhe * 4, False, HorizontalAlignment.Left)

        '--- neue Spalten einfügen -----------------------------
        insertColumn("Datum", proDatumDx)
        insertColumn("Mitarbeiter", proMADx)
        insertColumn("Bereich", proBereichDx)
        insertColumn("Art", proArtDx)
        insertColumn("Änderungen", proÄnderungenDx)

        ' The mask is the definition's main group ID and may be Nothing if reading it fails.
        Dim IDMaske As String = ModulProtokoll12.IDObjektToIDMaske(def)

        Dim IDDatensatzZahl As Long
        Dim IDMaskeZahl As Long
        ' Both IDs must parse as Long, otherwise the table keeps only its headers. Parsing also
        ' means only digits reach the SQL text built below.
        If Not Long.TryParse(IDInstanz, IDDatensatzZahl) OrElse Not Long.TryParse(IDMaske, IDMaskeZahl) Then Exit Sub

        Dim where As System.String = "IDDatensatz=" + CStr(IDDatensatzZahl) + " AND "

        ' For example, instance "42", mask "7" and table Data_Verträge give "IDDatensatz=42 AND
        ' IDMaske IN (7, 5)"; any other table gives "IDDatensatz=42 AND IDMaske=7".
        Select Case def.actTableName
            Case "Data_Verträge"
                where = where + "IDMaske IN (" + CStr(IDMaskeZahl) + ", " + CStr(IDHistorieVerträge) + ")"
            Case "Data_Adressen"
                where = where + "IDMaske IN (" + CStr(IDMaskeZahl) + ", " + CStr(IDHistorieAdressen) + ")"
            Case Else
                where = where + "IDMaske=" + CStr(IDMaskeZahl)
        End Select

        ' Sorting by IDMaske keeps each mask's rows together, so insertEinträge recomputes the
        ' group label only when the mask changes.
        Dim sql As String = "SELECT ID, IDMaske, IDDatensatz, Liste FROM Protokoll WHERE " + where + " ORDER BY IDMaske"
        Dim rst As elteTra.ClassRecordset = protokollDb12.createRst(sql, False)

        ' If the recordset cannot be opened, the table stays empty and no message is shown here.
        If rst.open() Then '30.01.2012
            insertEinträge(rst)
            rst.close()
        End If
    End Sub

    Private Sub insertColumn(ByVal bezeichnung As String, ByVal dx As Double)
        Dim tzc As ClassTabellenColumn

        Try
            tzc = New ClassTabellenColumn(Me, bezeichnung, dx, True, elteTra.ModulDatentypen.dbFeldTyp.typText, False, "")
            addColumn(tzc, Nothing)
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Each recordset row carries an IDMaske, which selects the "Bereich" label, and a Liste text
    ''' of CRLF-separated entries, each turned into one table row.
    ''' </summary>
    Private Sub insertEinträge(ByVal rstProtokoll As elteTra.ClassRecordset)
        Dim l As System.String
        Dim zeile As System.String
        Dim trennung As System.String = ""
        Dim pos As Integer
        Dim postab1 As Integer
        Dim postab2 As Integer
        Dim IDTabelle As Integer
        Dim objektdef As elteTra.ClassObjektDefinition
        ' Starting at 0 means rows with IDMaske 0 never trigger a label lookup and keep an empty
        ' label.
        Dim protokollIDTabelle As Integer = 0
        Dim i As Integer
        Dim zeilenNr As Integer = 1
        Dim maKürzel As String = "" '25.01.2012

        Try
            ' Recordset rows are addressed from 1 to count.
            For i = 1 To rstProtokoll.count
                Dim protokollRow As elteTra.ClassRow = rstProtokoll.getRow(i)
                IDTabelle = elteTra.ModulDatentypenSystem.nzInt(protokollRow.getValue("IDMaske"))

                ' The label is recomputed only when the mask differs from the previous row's mask,
                ' which relies on the ORDER BY IDMaske in the query.
                If IDTabelle <> protokollIDTabelle Then
                    trennung = ""
                    Select Case IDTabelle
                        Case 0
                            '--- tue nix ---------------------------------------------
                        Case IDHistorieAdressen
                            trennung = "Historie Adressen"
                        Case IDHistorieVerträge
                            trennung = "Historie Verträge"
                        Case Else
                            ' Ordinary masks are mapped back to an object ID and resolved to a
                            ' definition; if none is found, the label is "<unbekannt>".
                            objektdef = actApplikationUI.actApplikation.getObjektDefinition(ModulProtokoll12.IDTabelleToIDObjekt(IDTabelle), True) '31.01.2012
                            If objektdef Is Nothing Then
                                trennung = "<unbekannt>"
                            Else
                                trennung = objektdef.actBezeichnung
                            End If
                    End Select

                    protokollIDTabelle = IDTabelle
                End If

                '--- Protokoll-Liste auslesen -----------------------------
                l = elteTra.ModulDatentypenSystem.nzStr(protokollRow.getValue("Liste"))

                ' Splits on CRLF. For "a" CRLF "b", the first pass takes "a" and leaves "b", and
                ' the second pass takes "b" and empties l. Empty lines, such as a trailing CRLF,
                ' are skipped below.
                While l <> ""
                    pos = InStr(l, vbCrLf, CompareMethod.Text)
                    If pos = 0 Then
                        zeile = l
                        l = ""
                    Else
                        zeile = Left(l, pos - 1)
                        l = Mid(l, pos + 2)
                    End If

                    If zeile <> "" Then
                        ' A line has the form type TAB date TAB initials TAB text. For "3" TAB "D"
                        ' TAB "MK" TAB "x": pos is 2, postab1 is 4, postab2 is 7, the date part is
                        ' "D", the initials are "MK" and the text is "x".
                        pos = InStr(zeile, vbTab, CompareMethod.Text)
                        Dim ART As ProtokollArt12
                        ' A line without a tab gives pos 0, and Left with length -1 throws. The
                        ' catch below then ends the whole load, keeping the rows added so far.
                        ART = CInt(Left(zeile, pos - 1))
                        postab1 = InStr(pos + 1, zeile, vbTab, CompareMethod.Text)
                        Dim datum As Date
                        ' CDate parses using the current culture settings.
                        datum = CDate(Mid(zeile, pos + 1, postab1 - pos - 1))
                        postab2 = InStr(postab1 + 1, zeile, vbTab, CompareMethod.Text)
                        ' The text after the third tab is taken whole, so further tabs stay inside
                        ' the entry text.
                        maKürzel = Mid(zeile, postab1 + 1, postab2 - postab1 - 1) '25.01.2012
                        Dim eintrag As String
                        eintrag = Mid(zeile, postab2 + 1)

                        createEintrag(zeilenNr, trennung, datum, maKürzel, ART, eintrag)

                        zeilenNr = zeilenNr + 1
                    End If
                End While
            Next
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Numeric type codes as stored in the Liste text. Codes 3 and 6 are both displayed as
    ''' "Geändert".
    ''' </summary>
    Public Enum ProtokollArt12 'wie MSWORD Enum ProtokollArt
        ProtokollNeu = 1
        ProtokollGelöscht = 2
        ProtokollGeändert = 3 ' vorher hieß es ProtokollGeändert 'nachher ProtokollGeändert2 ( das ohne Geändert)
        ProtokollGedruckt = 4
        ProtokollBrief = 5
        ProtokollGeändert2 = 6
        ProtokollManuell = 7
        ProtokollSerienbrief = 8
        ProtokollAnruf = 9
        ProtokollAnrufVon = 10
    End Enum

    ''' <summary>
    ''' Wraps the row construction so that a failing row is reported without stopping the caller's
    ''' loop.
    ''' </summary>
    Public Sub createEintrag(ByVal zeilenNr As Integer, ByVal bereich As String, ByVal datum As Date, ByVal ma As String,
                             ByVal art As ProtokollArt12, ByVal eintrag As String)
        Dim tzr As ClassProtokollZeile12

        Try
            tzr = New ClassProtokollZeile12(Me, bereich, datum, ma, art, eintrag)
            addZeile(tzr, Nothing)
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
End Class

''' <summary>
''' Row that stores one parsed protocol entry; its cells are not created until the base row raises
''' eventCreate.
''' </summary>
Public Class ClassProtokollZeile12
    Inherits ClassTabellenZeile

    Private actBereich As String
    Private actDatum As Date
    Private actMa As String
    Private actArt As ClassProtokoll12.ProtokollArt12
    Private actEintrag As String


    Public Sub New(ByVal tabelle As ClassProtokoll12, ByVal bereich As String, ByVal datum As Date, ByVal ma As String,
                   ByVal art As ClassProtokoll12.ProtokollArt12, ByVal eintrag As String)
        ' Only the table link and fixed flags go to the base row; the entry values are kept in
        ' fields for eventCreate.
        MyBase.New(tabelle, "", False, True, "")

        actBereich = bereich
        actDatum = datum
        actMa = ma
        actArt = art
        actEintrag = eintrag
    End Sub

    ''' <summary>
    ''' Builds five cells in the same order as ClassProtokoll12's columns: date, user, area, type
    ''' and text. All five share one text formatting based on the row's text style.
    ''' </summary>
    Private Sub ClassProtokollZeile12_eventCreate() Handles Me.eventCreate
        Dim zelle As ClassTabellenZelle
        Dim art As String = ""
        Dim datum As String

        Try
            Dim style As ClassTextStyle = getTextStyle()
            Dim formatierung As New ClassTextelementFormatierung(actTabelle.actApplikationUI, style, elteTra.ModulDatentypen.dbFeldTyp.typText)

            Select Case actArt
                Case ClassProtokoll12.ProtokollArt12.ProtokollNeu
                    art = "Neu eingefügt"
                Case ClassProtokoll12.ProtokollArt12.ProtokollGelöscht
                    art = "Gelöscht"
                Case ClassProtokoll12.ProtokollArt12.ProtokollGeändert, ClassProtokoll12.ProtokollArt12.ProtokollGeändert2
                    art = "Geändert"
                Case ClassProtokoll12.ProtokollArt12.ProtokollGedruckt
                    art = "Gedruckt"
                Case ClassProtokoll12.ProtokollArt12.ProtokollBrief
                    art = "Brief erstellt"
                Case ClassProtokoll12.ProtokollArt12.ProtokollManuell
                    art = "Manuell"
                Case ClassProtokoll12.ProtokollArt12.ProtokollSerienbrief
                    art = "Serienbrief"
                Case ClassProtokoll12.ProtokollArt12.ProtokollAnruf
                    art = "Anruf-Ausgang"
                Case ClassProtokoll12.ProtokollArt12.ProtokollAnrufVon
                    art = "Anruf-Eingang"
                ' Codes outside the enum, as well as any code not listed above, leave the type
                ' cell blank.
                Case Else
                    art = ""
            End Select

            ' Date and time are shown to the minute in day.month.year order.
            datum = Format(actDatum, "dd.MM.yyyy HH:mm")

            zelle = New ClassTabellenZelle(Me, 1, formatierung, Nothing, datum, "")
            addZelle(zelle, Nothing, 1, Nothing)
            zelle = New ClassTabellenZelle(Me, 2, formatierung, Nothing, actMa, "")
            addZelle(zelle, Nothing, 1, Nothing)
            zelle = New ClassTabellenZelle(Me, 3, formatierung, Nothing, actBereich, "")
            addZelle(zelle, Nothing, 1, Nothing)
            zelle = New ClassTabellenZelle(Me, 4, formatierung, Nothing, art, "")
            addZelle(zelle, Nothing, 1, Nothing)
            zelle = New ClassTabellenZelle(Me, 5, formatierung, Nothing, actEintrag, "")
            addZelle(zelle, Nothing, 1, Nothing)
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
End Class

Public Module ModulProtokoll12

    ''' <summary>
    ''' Returns Nothing when ident.liz or brimevex.ini is missing or empty, or when the database
    ''' cannot be opened; callers must check before use.
    ''' </summary>
    Public Function openProtokollDatenbank12(ByVal applikationUI As ClassApplikationUI) As elteTra.ClassDatenbank
        ' Result stays Nothing on every early exit and on exceptions, so only a database whose
        ' open succeeded is returned.
        Dim result As elteTra.ClassDatenbank = Nothing

        Try
            Dim daten As String
            Dim daten2 As String
            Dim brimeVex_daten As String
            Dim _SQLDatenbank As String
            Dim _Server As String
            Dim _Benutzer As String
            Dim _Kennwort As String
            Dim protokollDb12 As elteTra.ClassDatenbank

            ' The loader has already shown a message if the licence file is missing or empty.
            daten = loadbrimeVex12Lizenz(applikationUI.actApplikation.actDatenordnerPfad.actPfad)
            If daten = "" Then Exit Try

            ' The "SQLDatenbank" key in the "Lizenzdaten" section of the licence text decides
            ' which database kind is opened.
            _SQLDatenbank = New elteTra.ClassParameter(daten, "").getPara("Lizenzdaten", "SQLDatenbank", elteTra.ModulDatentypen.dbFeldTyp.typText, "")

            ' An ident.liz with no SQLDatenbank entry selects the Access file Protokol.mdb in
            ' the data folder. Otherwise SQL Server is used with server and login from the
            ' "anmeldung" section of brimevex.ini.
            If _SQLDatenbank = "" Then

                '--- ident.liz ohne SQL-Datenbank (alte Lizenzdatei) ---------------
                daten2 = applikationUI.actApplikation.actDatenordnerPfad.actPfad + "\Protokol.mdb"

                ' Opens the Access file through OLE DB as user "Anwender", with a workgroup file
                ' taken from the install folder.
                protokollDb12 = New elteTra.ClassOleDbDatenbank(0, daten2, "Anwender", "", "", elteTra.ModulSystem.InstallPfad(False) + "\aBDorbenex_AccessDb.mdw", elteTra.ModulDbVerbindungen.oleTyp.oleAccess, False, False, "")

                If protokollDb12.open() = False Then Exit Try

            Else

                '--- ident.liz mit SQL-Datenbank ---------------
                brimeVex_daten = loadbrimeVex12Ini(applikationUI.actApplikation.actDatenordnerPfad.actPfad)
                ' The ini loader has already shown its own message when the file is empty.
                If brimeVex_daten = "" Then Exit Try

                Dim parameter As New elteTra.ClassParameter(brimeVex_daten, "")
                Dim abschnitt As String = "anmeldung"
                _Server = parameter.getPara(abschnitt, "Server", elteTra.ModulDatentypen.dbFeldTyp.typText, "")
                _Benutzer = parameter.getPara(abschnitt, "Benutzer", elteTra.ModulDatentypen.dbFeldTyp.typText, "")
                _Kennwort = parameter.getPara(abschnitt, "Kennwort", elteTra.ModulDatentypen.dbFeldTyp.typText, "")


                ' Uses SQL Server authentication with the server, login and password read from the
                ' ini file.
                protokollDb12 = New elteTra.ClassMSSQLDatenbank(0, _Server, _SQLDatenbank, _Benutzer, _Kennwort, elteTra.ModulDbVerbindungen.typAuthentifizierung.sqlServer)

                If protokollDb12.open() = False Then Exit Try

            End If

            ' Reached only after a successful open in either branch.
            result = protokollDb12
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the full text of brimevex.ini from the given folder. When the file is missing or
    ''' empty, it shows a message and returns "".
    ''' </summary>
    Public Function loadbrimeVex12Ini(ByVal datenPfad As String) As String
        Dim result As String = ""

        Try
            Dim daten As String

            daten = elteTra.ModulDatei.loadText(datenPfad + "\brimevex.ini", True)
            If daten = "" Then
                elteTra.ModulMeldung.aBMsgBox("Die Datei 'brimevex.ini' konnte nicht geladen werden oder ist leer", "", "", "", False, MessageBoxImage.None, False)
                Exit Try
            End If

            result = daten
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Same contract as loadbrimeVex12Ini: "" with a message when the file is missing or empty.
    ''' </summary>
    Public Function loadbrimeVex12Lizenz(ByVal datenPfad As String) As String
        Dim result As String = ""

        Try
            Dim daten As String

            daten = elteTra.ModulDatei.loadText(datenPfad + "\ident.liz", True)
            If daten = "" Then
                elteTra.ModulMeldung.aBMsgBox("Lizenzdatei 'ident.liz' konnte nicht geladen werden oder ist leer", "", "", "", False, MessageBoxImage.None, False)
                Exit Try
            End If

            result = daten
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

        Return result
    End Function

    '06.06.2011 wird zum Suchen in der Protokoll-12-Liste benötigt
    Public Function IDObjektToIDTabelle(ByVal IDObjekt As String) As Integer
        Dim result As Integer = 0

        Try
            ' The integer test guards the CInt below against non-numeric text.
            If elteTra.ModulString.istGanzeZahl(IDObjekt, True) = False Then Exit Try

            Dim IDObjektIntern As Integer = CInt(IDObjekt)

            Select Case IDObjektIntern
                Case -1608889182
                    IDObjektIntern = 2104450279
                Case -1443203457
                    IDObjektIntern = 2104450280
                Case -1441388921
                    IDObjektIntern = 179
                Case -334245042
                    IDObjektIntern = 2104450281
                Case 1279061588
                    IDObjektIntern = 2104450281
                Case -54346246 'Kampagne
                    IDObjektIntern = 1020
                Case -54346245, -5
                    IDObjektIntern = 20
                Case -59
                    IDObjektIntern = -688991903
                Case -58
                    IDObjektIntern = 10
                Case -57
                    IDObjektIntern = 279
                Case -8
                    IDObjektIntern = 120
                Case -7
                    IDObjektIntern = 145
                Case -2 'Scanbriefe
                    IDObjektIntern = 1171551441
                Case -1 'temporäre Löschung
                    IDObjektIntern = 297925493
                Case 676573
                    IDObjektIntern = 215
                Case 1067356201
                    IDObjektIntern = 213
                Case 96357322
                    IDObjektIntern = 1
                Case 253453361, 366304453
                    IDObjektIntern = 214
                Case 1067417396
                    IDObjektIntern = 218
                Case 1067934670
                    IDObjektIntern = 157
            End Select

            result = IDObjektIntern
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Reverse of IDObjektToIDTabelle, returning the ID as text; unlisted table IDs pass through.
    ''' Where several object IDs share a table, one fixed object ID is returned, and both 179 and
    ''' 1179 map to the same object.
    ''' </summary>
    Public Function IDTabelleToIDObjekt(ByVal IDTabelle As Integer) As String
        Dim result As String = ""

        Try
            Dim IDObjekt As Integer

            Select Case IDTabelle
                Case -688991903
                    IDObjekt = -59
                Case 1
                    IDObjekt = 96357322
                Case 10
                    IDObjekt = -58
                Case 20
                    IDObjekt = -54346245
                Case 120
                    IDObjekt = -8
                Case 145
                    IDObjekt = -7
                Case 157
                    IDObjekt = 1067934670
                Case 2104450279
                    IDObjekt = -1608889182
                Case 2104450280
                    IDObjekt = -1443203457
                Case 2104450281
                    IDObjekt = 1279061588
                Case 215
                    IDObjekt = 676573
                Case 213
                    IDObjekt = 1067356201
                Case 214
                    IDObjekt = 253453361
                Case 279
                    IDObjekt = -57
                Case 218
                    IDObjekt = 1067417396
                Case 179, 1179
                    IDObjekt = -1441388921
                Case 1020 'Kampagne
                    IDObjekt = -54346246
                Case 297925493 'temporäre Löschung
                    IDObjekt = -1
                Case 1171551441 'Scanbriefe
                    IDObjekt = -2
                Case Else
                    IDObjekt = IDTabelle
            End Select

            ' On an exception the result stays "", which getObjektDefinition then receives as the
            ' object ID.
            result = CStr(IDObjekt)
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Masks and object IDs are identical here, so the text is returned unchanged.
    ''' </summary>
    Public Function IDMaskeToIDObjekt(ByVal IDMaske As String) As String
        Return IDMaske
    End Function

    Public Function IDObjektToIDMaske(ByVal def As elteTra.ClassObjektDefinition) As String
        ' Stays Nothing if reading the definition fails; the ClassProtokoll12 constructor then
        ' fails Long.TryParse and adds no rows.
        Dim result As String = Nothing

        Try
            result = def.actIDHauptGruppe '31.01.2012
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try

        Return result
    End Function
End Module

''' <summary>
''' ScrollViewer whose content is a public grid that callers fill directly.
''' </summary>
Public Class ClassScrollGrid
    Inherits ScrollViewer

    Public actGrid As Grid = New Grid

    Public Sub New()
        Try
            Me.Content = actGrid
            ' The viewer itself does not take keyboard focus; focus stays with the controls inside
            ' the grid.
            Me.Focusable = False
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
End Class

'--- Label für Spaltenbezeichnung ----------------------------------
Public Class ClassColLabel
    Inherits ClassLabel

    ''' <summary>
    ''' Column heading label, centred, in the column-heading text style with its background, in
    ''' bold, and with a 2-unit right margin that separates neighbouring headings.
    ''' </summary>
    Public Sub New(ByVal tabelle As ClassTabelle, ByVal bezeichnung As String)
        MyBase.New(bezeichnung, HorizontalAlignment.Center, tabelle.actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleSpaltenÜberschrift), Nothing)
        Try
            Dim style As ClassTextStyle = tabelle.actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleSpaltenÜberschrift)
            Me.Background = style.actBackgroundBrush
            Me.FontWeight = System.Windows.FontWeights.Bold
            Me.Margin = New Thickness(0, 0, 2, 0)
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub
End Class
