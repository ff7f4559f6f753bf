Option Compare Text

Imports elteTra.ModulKonstanten
Imports elteTra.ModulMeldung
Imports elteTra.ModulServerBrowser
Imports elteTra.ClassDatenordnerBenutzerServer
Imports elteTra.ModulDatentypen
Imports elteTra.ModulDatentypenSystem


Imports elteTra
Imports elteTra.ModulObjTypConst

''' <summary>
''' Searches the records of one group for all given terms. A record matches only when every term is
''' found in at least one of its searchable properties. The system_ID values of the matches end up
''' in actIDs.
''' </summary>
Public Class ClassVolltextsuche

    ''' <summary>
    ''' Nothing after a call with no terms or after an exception. If the run is cancelled through
    ''' the progress object, it holds the hits found up to then.
    ''' </summary>
    Public actIDs As Collection
    Private actSuchWerte As Collection
    Private actApplikation As ClassDatenordnerBenutzerServer
    Private actDef As ClassObjektDefinition
    Private actSelektion As String
    Private actDelAuswahl As ModulObjTypConst.deleteAuswahl
    Private actFortschritt As ClassFortschritt


    ''' <summary>
    ''' Only stores the arguments. suchWerte must not be Nothing, because volltextsuche reads its
    ''' Count outside the Try block.
    ''' </summary>
    Public Sub New(ByVal suchWerte As Collection, ByVal applikation As ClassDatenordnerBenutzerServer, ByVal def As ClassObjektDefinition, ByVal selektion As String, ByVal delAuswahl As deleteAuswahl, Optional ByVal fortschritt As ClassFortschritt = Nothing)

        Try
            actSuchWerte = suchWerte
            actApplikation = applikation
            actDef = def
            actSelektion = selektion
            actDelAuswahl = delAuswahl
            actFortschritt = fortschritt
        Catch ex As Exception
            showError(ex)
        End Try

    End Sub

    Public Sub volltextsuche()
        Dim suchWert As String
        Dim sIDs As New Collection
        Dim record As ClassDbRecord = Nothing
        Dim recordstreamer As ClassRecordStreamer
        Dim value As Object
        Dim found As Boolean
        Dim recCount As Integer = 1
        Dim count As Integer
        Dim treffer As Integer = 0
        Dim defName As String
        Dim objektID As String
        Dim felder As ClassDbRecordList
        Dim feldName As String
        Dim feldListe As String
        Dim quote1 As String = ""
        Dim quote2 As String = ""
        Dim selektionNew As String
        Dim ord As ClassDatenordnerZugriffServer

        ' Cleared first, so that an empty or failed search never leaves the result of an earlier
        ' call in place.
        actIDs = Nothing

        ' wenn kein Suchwert vorhanden, return:
        If actSuchWerte.Count = 0 Then Exit Sub

        Try
            ord = actApplikation.actDatenordnerZugriffServer

            ' Feldliste ermitteln.
            ' Wenn es sich um eine Gruppe handelt, 
            ' alle Felder der Tabelle bergen (evtl. neu hinzugefügte in Fremd-Tabellen)
            ' z. B. bei Gruppen VOR einer JOIN-Operation:
            If actDef.actKeineEchteHauptgruppe Then
                felder = ord.actDbInterface.getTabellenFelder(actDef.actTableName)
                getQuote(quote1, quote2)

                feldListe = ""
                For Each record_ In felder
                    feldName = nzStr(record_.getValue("column_name"))
                    ' MDB-10748 + MDB-10929 isStandardSystemProperty Feld "system_idObject" NICHT ignorieren: für Gruppe "Relation" notwendig
                    If Not isStandardSystemProperty(feldName) Or feldName = "system_idObject" Then
                        If feldListe <> "" Then feldListe &= ","
                        feldListe &= quote1 & feldName & quote2
                    End If
                Next
            Else
                ' Standard-Felder des Objekts übernehmen
                ' MDB-10748 Statt den Methode getStandardFeldName() die allgemeine Listeroutine verwenden
                ' .system_idObject,.system_ID,.entwurf,.info,.password,.dateninfo,.typ,.vault
                feldListe = getFeldListe(actDef, Nothing, False)

            End If

            ' evtl. Selektion verändern: ermittelte Objekte, die man angeklickt bzw. für OPEN/PRINT ausgewählt hat
            selektionNew = actApplikation.getObjektSelektionx(actDef, actDelAuswahl)

            ' The combined condition replaces actSelektion, so a second call starts from the
            ' already combined value.
            actSelektion = appendBedingung(actSelektion, selektionNew)


            ' eigentliche Suche: über alle Daten der angegebenen Gruppe iterieren
            recordstreamer = New ClassRecordStreamer(
                            ord.actDbInterface,
                            actDef.actTableName,
                            actSelektion,
                            feldListe,
                            "system_ID",
                            ModulDatentypen.dbFeldTyp.typText, 500,
                            0, "", "", "", "")


            ' ProgressBar aktualisieren: insgesamt 
            count = recordstreamer.count()
            If Not ReferenceEquals(actFortschritt, Nothing) Then actFortschritt.setCount(count)

            Do
                Select Case recordstreamer.nextRecord(record)
                    ' ergError and ergEof both end the loop normally, and the hits collected so
                    ' far are kept.
                    Case ClassRecordStreamer.ergNext.ergError
                        ' programmed error, not necessary to handle that, but to exit loop
                        Exit Do
                    Case ClassRecordStreamer.ergNext.ergEof
                        Exit Do
                    Case ClassRecordStreamer.ergNext.ergDatensatz
                        ' remark: there was a select Distinct ........
                        ' in the inital implementation of this routine.
                        ' DISTINCT causes that a lot of records are ignored and is therefore not helpful.
                        ' You can easily create following example: A task with
                        ' 1 company, 2 persons and 2Tasks etc. That's a cross product.
                        ' After three joins you have plenty of identical relations
                        ' which are ignored using distinct.
                        ' So we cannot ignore these jobs.
                        ' If the job is too slow we can select all variabel fields of the
                        ' primary groups not relations as master key and do the search then

                        ' Batch vermerken
                        If Not ReferenceEquals(actFortschritt, Nothing) AndAlso
                            Not actFortschritt.update(recCount, actDef.actBezeichnung & " durchsuchen: " & recCount & "/" & count & ", Treffer: " & treffer) Then
                            Exit Do
                        End If

                        ' Incremented after the progress update, so the first update reports 1 of
                        ' count.
                        recCount += 1
                        ' Suchkriterium abarbeiten:

                        ' vorerst das Objekt selbst holen:
                        objektID = nzStr(record.getValue("system_idObject"))
                        ' The record is searched with the definition named in its
                        ' system_idObject; actDef stays the searched group for progress texts and
                        ' later calls. A record whose definition cannot be resolved is not searched.
                        defName = objektID
                        Dim satzDef As ClassObjektDefinition = ord.getObjektDefinition(defName, True)

                        If Not ReferenceEquals(satzDef, Nothing) Then
                            Dim eigenschaftenDef As Collection = satzDef.actEigenschaften.getDefaultEigenschaften()

                            ' AND logic: found is reset for each term, and the term loop stops at
                            ' the first term without a hit. After the loop, found is True only if
                            ' every term matched.
                            found = False  ' solange, bis Treffer
                            For Each suchWert In actSuchWerte
                                found = False
                                For Each eigenschaft As ClassObjektEigenschaft In eigenschaftenDef
                                    If eigenschaft.actTyp <> eigenschaftTyp.Objekt And eigenschaft.actTyp <> eigenschaftTyp.Relation And Not eigenschaft.actIsStandardSystemFeld Then
                                        value = record.getValue(eigenschaft.actGebundenAn)
                                        ' konvertData writes the converted value back into value.
                                        ' A failed conversion or a null value counts as no match
                                        ' for that property.
                                        If konvertData(value, eigenschaft.actDatentypUser, value) Then
                                            If Not isNull(value, eigenschaft.actDatentypUser) Then
                                                ' The comparison runs on the string form produced by
                                                ' eigenschaftToString, not on the raw value.
                                                If ord.eigenschaftToString(eigenschaft, value, True).containsCI(suchWert) Then
                                                    found = True
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    End If
                                Next eigenschaft
                                If Not found Then Exit For
                            Next suchWert

                            If found Then
                                treffer += 1
                                sIDs.add(record.getValue("system_ID"))
                            End If

                        End If

                End Select

            Loop

            ' reset Progress-Bar
            If Not ReferenceEquals(actFortschritt, Nothing) Then actFortschritt.reset()

            actIDs = sIDs

        Catch ex As Exception
            showError(ex)
        End Try

    End Sub


End Class
