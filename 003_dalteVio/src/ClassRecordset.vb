' Wraps business-object records loaded from the database. ClassObjektRecordset holds a list of
' ClassObjektRecord built from raw rows. The module functions open or create single records, fill
' new rows, flatten a record into text, substitute placeholders in selection strings and ask for
' confirmations. ClassObjektRecordStreamer hands out the rows of a large result one by one,
' loading them in batches. Every member catches exceptions and passes them to showError, so a
' failure shows up only as a default result such as Nothing, False or an empty string. Option
' Compare Text makes the string comparisons written with = and <> ignore case.
Option Compare Text

Imports elteTra
Imports elteTra.ModulDatentypen
Imports elteTra.ModulObjTypConst
Imports elteTra.ModulSql
Imports System.Windows

''' <summary>
''' A List of object records that also offers one-based access through getRecord.
''' </summary>
Public Class ClassObjektRecordset
    Inherits List(Of ClassObjektRecord)

    ''' <summary>
    ''' The application context and the definition passed to the constructor. For a group definition
    ''' this stays the group, while each record carries its own resolved definition.
    ''' </summary>
    Public actApplikation As ClassApplikation
    Public actDef As ClassObjektDefinition


    ''' <summary>
    ''' Builds one ClassObjektRecord per database row, using the row's system_ID as the instance ID.
    ''' When records is Nothing the set is created empty.
    ''' </summary>
    Public Sub New(applikation As ClassApplikation, def As ClassObjektDefinition, Optional records As ClassDbRecordList = Nothing)
        Try
            Me.actApplikation = applikation
            Me.actDef = def

            If records IsNot Nothing Then
                For Each dbRecord As ClassDbRecord In records
                    Dim id As String = nzStr(dbRecord.getValue("system_ID", True))
                    ' A group definition covers several object types, so the concrete definition
                    ' of each row is looked up from its system_idObject column. The shared def
                    ' variable is overwritten for that row.
                    If Me.actDef.actIsGroup Then
                        Dim IDDef As String = nzStr(dbRecord.getValue("system_idObject", True))
                        def = applikation.getObjektDefinition(IDDef, True)
                        ' An unresolvable definition stops construction without a message. Rows
                        ' already added stay in the list, and the remaining rows are skipped.
                        If def Is Nothing Then Exit Sub
                    End If
                    Dim neuerDatensatz As New ClassObjektRecord(applikation, def, id, dbRecord)
                    Me.Add(neuerDatensatz)
                Next
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Uses one-based positions. Out-of-range values such as 0 or Count+1 return Nothing rather
    ''' than throwing, and the streamer relies on this to detect the end of a selection list.
    ''' </summary>
    Public Function getRecord(ByVal nr As Integer) As ClassObjektRecord
        Dim result As ClassObjektRecord = Nothing

        Try
            If nr < 1 Or nr > Me.Count Then
                GoTo exitFunction
            End If

            result = Me(nr - 1)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
exitFunction:
        Return result
    End Function

    ''' <summary>
    ''' Deletes the records in list order and returns False at the first record whose delete fails.
    ''' The earlier records stay deleted, and the list itself is not changed. An empty set returns
    ''' True.
    ''' </summary>
    Public Function deleteAll(Optional ByVal flagDel As Boolean = True, Optional ByVal datum As Date? = Nothing) As Boolean
        Dim result As Boolean = False

        Try
            For i As Integer = 1 To Me.Count
                If Not Me.getRecord(i).delete(datum, "") Then
                    GoTo exitFunction
                End If
            Next
            result = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
exitFunction:
        Return result
    End Function
End Class

Public Module ModulObjektRecordset
    ''' <summary>
    ''' An empty IDInstanz creates a new, unsaved record after checking the insert right. Any other
    ''' ID loads that record after checking the open right. Both rights checks are skipped for chat
    ''' objects. Failures return Nothing, with a message box in most cases.
    ''' </summary>
    Public Function newObjektRecord(ByVal applikation As ClassApplikation, ByVal def As ClassObjektDefinition, ByVal IDInstanz As String, _
        Optional ByVal delAuswahl As deleteAuswahl = deleteAuswahl.nurAktive, _
        Optional ByVal felder As String = "*", _
        Optional ByVal klartext As Boolean = True, _
        Optional ByVal inclMeldung As Boolean = True) As ClassObjektRecord
        Dim actRecord As ClassDbRecord = Nothing
        Dim objDefID As String
        Dim selektion As String
        Dim recordFehler As String = ""
        Dim result As ClassObjektRecord = Nothing

        Try
            If IDInstanz = "" Then
                ' A new record needs a concrete type, so group definitions are rejected here. For
                ' existing records, the group is resolved to a concrete type first.
                If def.actIsGroup Then
                    aBMsgBox("Ungültiger Objekttyp für neuen Datensatz", "", "", "", False, MessageBoxImage.None, False)
                    GoTo exitFunction
                End If
                If Not def.isChatObjekt AndAlso Not applikation.getRechtEinfügen(def) Then
                    aBMsgBox("Einfügen für '{Info1}' nicht erlaubt", def.actBezeichnung, "", "", False, MessageBoxImage.None, False)
                    GoTo exitFunction
                End If
                ' actRecord is still Nothing here, so the record starts with no database row and
                ' an empty ID.
                result = New ClassObjektRecord(applikation, def, "", actRecord)
            Else
                If def.actIsGroup Then
                    objDefID = applikation.getRecordIDObjekt(def.actIDObjekt, IDInstanz)
                    If objDefID = "" Then GoTo exitFunction
                    def = applikation.getObjektDefinition(objDefID, True)
                    If def Is Nothing Then GoTo exitFunction
                End If

                If Not def.isChatObjekt AndAlso Not def.actIsGroup AndAlso Not applikation.getRechtÖffnen(def) Then
                    If inclMeldung Then aBMsgBox("Öffnen von '{Info1}' nicht erlaubt", def.actBezeichnung, "", "", False, MessageBoxImage.None, False)
                    GoTo exitFunction
                End If
                ' Single quotes in the ID are doubled so the ID stays inside the SQL literal. For
                ' example, the ID A'B becomes system_ID='A''B'.
                selektion = "system_ID='" & Replace(IDInstanz, "'", "''") & "'"

                If Not applikation.loadRecordSel(result, def, felder, selektion, "", klartext, delAuswahl, True, recordFehler) Then
                    GoTo exitFunction
                End If

                ' A load that succeeds but yields no record gets one of two messages. If
                ' recordFehler is empty, the record is reported as missing; otherwise access is
                ' reported as denied. inclMeldung suppresses both messages.
                If result Is Nothing And inclMeldung Then
                    If recordFehler = "" Then
                        aBMsgBox("Datensatz '{Info1}' in '{Info2}' nicht vorhanden", IDInstanz, def.actBezeichnung, "", False, MessageBoxImage.None, False)
                    Else
                        aBMsgBox("Zugriff auf Datensatz '{Info1}' in '{Info2}' nicht erlaubt", IDInstanz, def.actBezeichnung, "", False, MessageBoxImage.None, False)
                    End If
                End If

            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
exitFunction:
        Return result
    End Function

    ''' <summary>
    ''' The order of steps matters. The parent link is written first so that default values and
    ''' formulas can see it, formulas are recalculated after the defaults, and edit mode starts
    ''' last. The parent field is set only when both the field name and the parent ID are non-empty.
    ''' </summary>
    Public Sub initNeueZeile(ByVal zeile As ClassObjektRecord, ByVal vaterFeld As String, ByVal IDVaterInstanz As String, ByVal abfrageStandardwerte As ClassAbfrage)
        Try
            'Standardwerte eintragen:
            If vaterFeld <> "" And IDVaterInstanz <> "" Then
                zeile.setValue(vaterFeld, IDVaterInstanz, True)
            End If
            zeile.setStandardwerte(abfrageStandardwerte)
            zeile.recalcFormeln("", True)
            zeile.beginEdit(False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Loads the active records whose system_ID is in the collection, using a single query. For
    ''' example, the IDs A and B'C produce system_ID IN ('A','B''C').
    ''' </summary>
    Public Function loadZeilenGruppe(ByVal applikation As ClassApplikation, ByVal def As ClassObjektDefinition, ByVal felder As String, ByVal instanzen As Collection, ByVal inclKlartext As Boolean) As ClassObjektRecordset
        Dim result As ClassObjektRecordset = Nothing

        Try
            ' An empty collection returns an empty recordset without querying, since an empty IN
            ' () list would not be valid SQL.
            If instanzen.Count = 0 Then
                result = New ClassObjektRecordset(applikation, def, New ClassDbRecordList)
                GoTo exitFunction
            End If

            Dim instanzListe As String = ""
            For Each teilInstanz As String In instanzen
                If instanzListe <> "" Then instanzListe &= ","
                instanzListe &= "'" & Replace(teilInstanz, "'", "''") & "'"
            Next
            Dim selektion As String = "system_ID IN (" & instanzListe & ")"
            Dim sel As New ClassSelektion(selektion, Nothing, deleteAuswahl.nurAktive)
            result = applikation.loadRecords(def, felder, sel, "", 0, inclKlartext, Nothing)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
exitFunction:
        Return result
    End Function

    ''' <summary>
    ''' Appends the displayed field values of a selection to text as tab-separated cells, in
    ''' condition order. It recurses into sub-object conditions using the linked sub-row.
    ''' </summary>
    Public Sub getRecordAlsText(ByVal zeile As ClassObjektRecord, ByVal def As ClassObjektDefinition, ByVal selektion As ClassBedingungen, ByRef text As String, Optional ByVal applikation As ClassApplikation = Nothing)
        Dim eDef As ClassObjektDefinition
        Dim eZeile As ClassObjektRecord

        Try
            ' A missing sub-object row comes in as Nothing, so the application is passed down.
            If applikation Is Nothing Then applikation = zeile.actApplikation
            'Felder:
            For Each bed As ClassBedingung In selektion.actBedingungen
                Dim eigenschaft As ClassObjektEigenschaft = def.findEigenschaft(bed.actGebundenAn, True)
                ' A condition bound to an unknown field ends the whole walk, leaving text with
                ' only the cells added so far.
                If eigenschaft Is Nothing Then Exit Sub

                'Feld nur anzeigen, wenn die Bedingung erfuellt ist
                If applikation.feldAnzeigen(def, eigenschaft, bed, "", False) Then
                    Dim zelleText As String
                    ' A missing row still contributes an empty cell for each visible field, so the
                    ' number of cells does not depend on whether the row exists.
                    If zeile Is Nothing Then
                        zelleText = ""
                    Else
                        zelleText = zeile.getText(eigenschaft, False)
                    End If
                    ' The tab is added only when text is already non-empty, so no tab comes before
                    ' the first cell.
                    If text <> "" Then text &= vbTab
                    text = text & zelleText
                End If

                If applikation.objektAnzeigen(def, eigenschaft, bed) Then
                    eDef = eigenschaft.getUnterObjektDefinition(Nothing)
                    If zeile Is Nothing Then
                        eZeile = Nothing
                    Else
                        eZeile = zeile.getObjektZeile(eigenschaft, True, True, False, deleteAuswahl.nurAktive)
                    End If
                    ' The sub-row may be Nothing. The recursion then still emits empty cells for
                    ' the sub-object's visible fields.
                    getRecordAlsText(eZeile, eDef, bed.actUnterselektion, text, applikation)
                End If
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the property's formula. When standartWertFormeln is True and a standard value is
    ''' set, the standard value is returned instead.
    ''' </summary>
    Public Function getFormel(ByVal eigenschaft As ClassObjektEigenschaft, ByVal standartWertFormeln As Boolean) As String
        Dim result As String = ""

        Try
            result = eigenschaft.actFormel
            If standartWertFormeln And eigenschaft.actStandard <> "" Then
                result = eigenschaft.actStandard
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Links record to bezugRecord. Every object-type form field whose target definition
    ''' bezugRecord's definition derives from is set to bezugRecord's instance ID. bezugGefunden
    ''' reports whether any field was set.
    ''' </summary>
    Public Sub bezugBefüllen(ByVal record As ClassObjektRecord, ByVal bezugRecord As ClassObjektRecord, ByRef bezugGefunden As Boolean, _
                             Optional ByVal inklFormelAuswertung As Boolean = True, Optional ByVal auchFürAdressen As Boolean = False)
        Dim bezugDefinition As ClassObjektDefinition
        Dim suchFelder As Collection
        Dim suchEigenschaft As ClassObjektEigenschaft
        Dim geändertesFeld As String = ""

        Try
            'Initialisieren:
            bezugGefunden = False
            If bezugRecord Is Nothing Then Exit Sub
            bezugDefinition = bezugRecord.actDefinition

            ' A reference whose root is the address object counts as found but sets no field,
            ' unless auchFürAdressen is True.
            If bezugDefinition.actIDRootObjekt = ModulObjTypConst.IDObjektAdressen And Not auchFürAdressen Then
                '--> Person
                bezugGefunden = True
                Exit Sub
            End If

            'Alle suchfelder durchlaufen:
            suchFelder = record.actDefinition.getFormularEigenschaften()
            For Each suchEigenschaft In suchFelder
                If suchEigenschaft.actTyp = eigenschaftTyp.Objekt Then
                    If bezugDefinition.istAbleitung(suchEigenschaft.getUnterObjektDefinition(Nothing)) Then
                        record.setValue(suchEigenschaft, bezugRecord.actIDInstanz, True)
                        ' When several fields match, only the last one is passed on to
                        ' recalcFormeln. If none match, an empty field name is passed.
                        geändertesFeld = suchEigenschaft.actGebundenAn
                        bezugGefunden = True
                    End If
                End If
            Next

            'Bezugsfelder nachführen
            If inklFormelAuswertung Then record.recalcFormeln(geändertesFeld, False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' The prompt text has the form 'Type: short info', built from the definition name and the
    ''' record's short info.
    ''' </summary>
    Public Function löschBestätigung(ByVal zeile As ClassObjektRecord) As Boolean
        Dim result As Boolean = False

        Try
            result = löschBestätigung2("'" & zeile.actDefinition.actBezeichnung & ": " & zeile.getKurzinfo & "'")
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Resolves placeholders in a selection string in a fixed order: {UserFilter},
    ''' {IDApplikationsliste} and {AdressSelektion} first, then any remaining {…} placeholders from
    ''' the record's values. Returns an empty string if the final replacement fails.
    ''' </summary>
    Public Function checkSelektionPlatzhalter(ByVal applikation As ClassApplikation, ByVal record As ClassObjektRecord, ByVal selektion As String,
                                              ByVal def As ClassObjektDefinition, Optional ByVal selDef As ClassObjektDefinition = Nothing) As String
        Dim globalMandantenFilter As String
        Dim plHandler As ClassPlatzhalterErsetzen
        Dim adressSelektion As String = ""
        Dim result As String = ""

        Try
            If applikation.actBenutzer.actUseUserFilter Then
                globalMandantenFilter = doGetUserSelektion(applikation.actBenutzer.actID, applikation.actBenutzer.actUserListe, "system_ID")
            Else
                ' 1=1 is an always-true condition. It keeps the SQL valid when no user filter
                ' applies.
                globalMandantenFilter = "1=1"
            End If
            selektion = textErsetzen(selektion, "{UserFilter}", globalMandantenFilter, CompareMethod.Text)
            selektion = textErsetzen(selektion, "{IDApplikationsliste}", applikation.actApplListe, CompareMethod.Text)

            ' String.Contains compares case-sensitively, so this branch runs only when the
            ' placeholder is written exactly as shown.
            If selektion.Contains("{AdressSelektion}") Then
                Dim adressOption As Boolean
                If def.actIDHauptGruppe = ModulObjTypConst.IDObjektVerträge Then
                    adressOption = nzBool(applikation.getGlobalDbOption("System", "Vor_FolgevertragProKunde", dbFeldTyp.typJaNein, True, False))
                Else
                    adressOption = True
                End If

                ' The address filter needs both a selection definition and a record. Without them,
                ' or when a contract main group has the global option switched off, the
                ' placeholder becomes 1=1.
                adressOption = adressOption And selDef IsNot Nothing And record IsNot Nothing
                If Not adressOption Then
                    adressSelektion = "1=1"
                Else
                    ' When either definition has no address field, adressSelektion stays the empty
                    ' string and the placeholder is replaced with that.
                    If selDef.actAdressFeld <> "" And record.actDefinition.actAdressFeld <> "" Then
                        adressSelektion = getFeldSelektion(selDef.actAdressFeld, dbFeldTyp.typText, record.getAdresse, False, Nothing, "", "", True)
                    End If
                End If
                selektion = textErsetzen(selektion, "{AdressSelektion}", adressSelektion, CompareMethod.Text)
            End If

            plHandler = New ClassPlatzhalterErsetzen(applikation, Nothing)
            If Not plHandler.platzhalterErsetzenFormel(selektion, record, Nothing, "{", "}", False, def) Then GoTo exitFunction

            result = selektion
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
exitFunction:
        Return result
    End Function

    ''' <summary>
    ''' Shows a Yes/No prompt with Yes as the default. Only an explicit No returns False, although
    ''' an exception also leads to False.
    ''' </summary>
    Public Function löschBestätigung2(ByVal info As String) As Boolean
        Dim result As Boolean = False

        Try
            Dim res As MessageBoxResult = aBMsgBoxX("{Info1} löschen?", MessageBoxButton.YesNo, MessageBoxResult.Yes, "", info, "", "", False, MessageBoxImage.None, False)
            If res = MessageBoxResult.No Then GoTo exitFunction
            result = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
exitFunction:
        Return result
    End Function

    ''' <summary>
    ''' Asks the user to type the confirmation word. Because of Option Compare Text the comparison
    ''' ignores case, so typing löschen accepts LÖSCHEN. An empty input, including Cancel, returns
    ''' False without a message.
    ''' </summary>
    Public Function bestätigungEx(ByVal info As String, Optional bestätigungText As String = "LÖSCHEN") As Boolean
        Dim result As Boolean = False

        Try
            Dim inhalt As String = InputBox("Bitte " & bestätigungText & " als Bestätigung eintragen", info)
            If inhalt = "" Then GoTo exitFunction

            If inhalt <> bestätigungText Then
                aBMsgBox("Ungültige Bestätigung", "", "", "", False, MessageBoxImage.None, False)
                GoTo exitFunction
            End If
            result = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
exitFunction:
        Return result
    End Function

    ''' <summary>
    ''' Returns True as soon as one relation property finds at least one active child row. The
    ''' property must come from the record's default properties, relate on the child's parent field
    ''' and share the record's root object. The search stops at the first child row found.
    ''' </summary>
    Public Function checkShowAdressAuswahl(ByVal zeile As ClassObjektRecord) As Boolean
        Dim result As Boolean = False

        Try
            Dim _defVater As ClassObjektDefinition = zeile.actDefinition
            Dim adressEigenschaften As Collection = _defVater.getDefaultEigenschaften()
            For Each eigenschaft As ClassObjektEigenschaft In adressEigenschaften
                If eigenschaft.actTyp = eigenschaftTyp.relation Then
                    Dim defKind As ClassObjektDefinition = eigenschaft.getUnterObjektDefinition(Nothing)
                    If defKind IsNot Nothing Then
                        If eigenschaft.actRelationNachFeld = defKind.actVaterFeld And _defVater.actIDRootObjekt = defKind.actIDRootObjekt Then
                            Dim adressSelektion As String = eigenschaft.getRelationSelektion(zeile.actIDInstanz)
                            Dim anz As Integer = zeile.actApplikation.getCount(defKind, adressSelektion, deleteAuswahl.nurAktive, "")
                            If anz > 0 Then
                                result = True
                                GoTo exitFunction
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
exitFunction:
        Return result
    End Function
End Module


'*********************************************
'*** ClassObjektRecordStreamer
'*********************************************
Public Class ClassObjektRecordStreamer
    ''' <summary>
    ''' The application and definition used for each batch load.
    ''' </summary>
    Private actApplikation As ClassApplikation
    Private actDef As ClassObjektDefinition

    ''' <summary>
    ''' The batch size, the currently loaded batch and the one-based position of the next row within
    ''' that batch.
    ''' </summary>
    Private actPaketGroesse As Integer
    Private actPaket As ClassObjektRecordset = Nothing
    Private actPaketIndex As Integer

    ''' <summary>
    ''' Query settings reused for every batch. actSel is empty in list mode.
    ''' </summary>
    Private actFelder As String
    Private actSel As String
    Private actDelAuswahl As deleteAuswahl
    Private actInklKlartext As Boolean

    ''' <summary>
    ''' The ID of the last row handed out. In query mode, the next batch starts after this ID.
    ''' </summary>
    Private actLastID As String = ""
    ''' <summary>
    ''' The total number of rows, fixed at construction. actGesamtIndex is the one-based overall
    ''' position, and reaching past actCount ends the stream.
    ''' </summary>
    Private actCount As Integer = 0
    Private actGesamtIndex As Integer = 1

    ''' <summary>
    ''' In list mode, the recordset whose IDs are streamed. Nothing means query mode.
    ''' </summary>
    Private actSelRecords As ClassObjektRecordset

    ''' <summary>
    ''' Query mode counts the matching rows once here. Rows inserted later beyond that count are not
    ''' returned.
    ''' </summary>
    Public Sub New(ByVal applikation As ClassApplikation, ByVal def As ClassObjektDefinition, ByVal sel As String,
                   ByVal felder As String, Optional ByVal paketGroesse As Integer = 500, Optional ByVal delAuswahl As deleteAuswahl = deleteAuswahl.nurAktive,
                   Optional ByVal inklKlartext As Boolean = False)
        Try
            Me.actApplikation = applikation
            Me.actDef = def
            Me.actPaketGroesse = paketGroesse
            Me.actFelder = felder
            Me.actSel = sel
            Me.actDelAuswahl = delAuswahl
            Me.actInklKlartext = inklKlartext

            Me.actCount = applikation.getCount(def, sel, delAuswahl, "")
            Me.actSelRecords = Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' List mode streams fresh copies of the given records. The count is the list size, and
    ''' clear-text values are not loaded.
    ''' </summary>
    Public Sub New(ByVal applikation As ClassApplikation, ByVal def As ClassObjektDefinition, ByVal selRecords As ClassObjektRecordset,
                   ByVal felder As String, Optional ByVal paketGroesse As Integer = 500, Optional ByVal delAuswahl As deleteAuswahl = deleteAuswahl.nurAktive)
        Try
            Me.actApplikation = applikation
            Me.actDef = def
            Me.actPaketGroesse = paketGroesse
            Me.actFelder = felder
            Me.actSelRecords = selRecords
            Me.actDelAuswahl = delAuswahl
            Me.actCount = selRecords.Count

            Me.actInklKlartext = False
            Me.actSel = ""
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Function count() As Integer
        Return Me.actCount
    End Function

    ''' <summary>
    ''' Returns the next row through datensatz, with ergDatensatz as the result. It returns ergEof
    ''' once every counted position has been passed or a batch comes back empty, and ergError on
    ''' failure.
    ''' </summary>
    Public Function nextRecord(ByRef datensatz As ClassObjektRecord) As ClassRecordStreamer.ergNext
        Dim result As ClassRecordStreamer.ergNext = ClassRecordStreamer.ergNext.ergError

        Try
            If Me.actGesamtIndex > Me.actCount Then
                result = ClassRecordStreamer.ergNext.ergEof
                GoTo exitFunction
            End If

            ' A new batch is loaded on the first call and whenever every row of the current batch
            ' has been handed out.
            If Me.actPaket Is Nothing OrElse Me.actPaketIndex > Me.actPaket.Count Then
                'paket neu laden
                Dim nSel As String = Me.actSel
                Dim selectionListe As New Collection
                If Me.actSelRecords Is Nothing Then
                    'alle tätigen, nur die nächsten laden:
                    If Me.actLastID <> "" Then
                        ' Keyset paging: batches are sorted by system_ID, and each new batch
                        ' starts after the last ID returned. For example, after a row with ID X
                        ' the query adds system_ID>'X'. This needs the sort order passed below and
                        ' unique IDs.
                        nSel = appendBedingung(nSel, "system_ID>'" & Replace(Me.actLastID, "'", "''") & "'", "AND")
                    End If
                Else
                    'nur die paketanzahl der Selection laden:
                    ' In list mode a batch covers positions actGesamtIndex to actGesamtIndex +
                    ' batch size - 1 of the given recordset. Example: at index 501 with size 500,
                    ' positions 501 to 1000 are loaded. getRecord returns Nothing past the end,
                    ' which stops the loop.
                    For zPos As Integer = Me.actGesamtIndex To Me.actGesamtIndex + Me.actPaketGroesse - 1
                        Dim record As ClassObjektRecord = Me.actSelRecords.getRecord(zPos)
                        If record Is Nothing Then Exit For
                        selectionListe.Add(record.actIDInstanz)
                    Next

                    If selectionListe.Count > 0 Then
                        nSel = appendBedingung(nSel, "system_ID IN (" & collectionToListeSQL(selectionListe, ",", dbFeldTyp.typText) & ")", "AND")
                    End If
                End If
                ' Sorting by system_ID and limiting to the batch size make the keyset condition
                ' above return the next rows in order.
                Me.actPaket = Me.actApplikation.loadRecords(Me.actDef, Me.actFelder, nSel, "system_ID", Me.actPaketGroesse,
                                                            Me.actInklKlartext, Me.actDelAuswahl, Nothing, Nothing)
                ' A failed load leaves the result at ergError, which is also what the caller gets
                ' after an exception.
                If Me.actPaket Is Nothing Then GoTo exitFunction
                ' Requested positions that returned no row (deleted or not visible) count as passed.
                If Me.actSelRecords IsNot Nothing Then Me.actGesamtIndex += selectionListe.Count - Me.actPaket.Count
                ' With 500 IDs requested and 498 rows returned, the overall position moves ahead
                ' by 2 here. An empty batch ends the stream, even if fewer rows than counted have
                ' been returned.
                If Me.actPaket.Count = 0 Then
                    result = ClassRecordStreamer.ergNext.ergEof
                    GoTo exitFunction
                End If
                Me.actPaketIndex = 1
            End If

            datensatz = Me.actPaket.getRecord(Me.actPaketIndex)
            Me.actPaketIndex += 1
            Me.actGesamtIndex += 1
            ' Recorded for the keyset condition of the next batch load.
            Me.actLastID = datensatz.actIDInstanz

            result = ClassRecordStreamer.ergNext.ergDatensatz
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
exitFunction:
        Return result
    End Function
End Class
