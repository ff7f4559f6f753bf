Option Compare Text
Imports Microsoft.Office.Interop
Imports dalteVio
Imports elteTra
Public Class ClassWordBericht

  Private actApplikation As ClassApplikation
  Private actRecord As ClassObjektRecord ' Record, der den Kontext enthält, auf den sich Relationen beziehen
  Private actRecordAlternativ As ClassObjektRecord 'Alternativer Record, um Relationen aufzulösen

  Private actDefinition As ClassObjektDefinition
  Private actRelationsEigenschaft As ClassObjektEigenschaft
  Private actKopf As String
  Private actKopfHintergrundFarbe As Word.WdColor?
  Private actKopfTextFarbe As Word.WdColor?
  Private actSpaltenüberschriftHintergrundfarbe As Word.WdColor?
  Private actSpaltenüberschriftTextfarbe As Word.WdColor?
  Private actSortierung As String
  Private actGruppeFeld As String
  Private actGruppensummeNurMehrereDatensätze As Boolean = False
  Private actSelektion As String
  Private actLeerzeilen As Int32 = 0
  Private actÜberschriftWiederholen As Boolean = True
  Private actSpaltenÜberschrift As Boolean = True
  Private actSpaltenDynamisch As Boolean
  Private actOhneNummerierung As Boolean = False
  Private actHatSummenSpalten As Boolean
  Private actAutoFit As Boolean
  Private actOhneRahmen As Boolean = False
  Private actSpalten As New Collection

  ''' <summary>
  ''' initialisiert neu ein Object
  ''' </summary>
  ''' <param name="applikation">Das aktuelle ClassApplikation-Objekt</param>
  ''' <param name="record">ClassObjektRecord, der den Kontext für Relationen bildet</param>
  ''' <param name="recordAlternativ">Datensatz-Alternative, wenn record leer oder Platzhalter auf dessen Objekt-Definition nicht passen</param>
  ''' <remarks>Bei recordAlternativ würde man etwa als Businessobjekt bei dessen Briefdefinition die Adresse vom Referenzkunden nehmen</remarks>
  Public Sub New(ByVal applikation As ClassApplikation, ByVal record As ClassObjektRecord, ByVal recordAlternativ As ClassObjektRecord)
    Try
      ' übergebene Werte merken
      actApplikation = applikation
      actRecord = record
      actRecordAlternativ = recordAlternativ
    Catch ex As Exception
      showError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Alle Eigenschaften des Objekts initialisieren
  ''' </summary>
  ''' <param name="defText">der Wert der Objekt-Eigenschaft "Präsentation" (Text, der die Tabelle beschreibt)</param>
  ''' <returns>True wenn Initialisierung erfolgreich</returns>
  Public Function init(ByVal defText As String) As Boolean
    Dim wert As Object = Nothing
    Dim upperRelation As String = ""
    Dim unterRelation As String = ""
    Dim relationsDefinition As ClassObjektDefinition = Nothing
    Dim unterRelationsDefinition As ClassObjektDefinition = Nothing
    Dim unterRelationsEigenschaft As ClassObjektEigenschaft
    Dim defReader As System.IO.StringReader
    Dim zeile As String
    Dim selektionUnterRelation As String = ""
    Dim selektionRelation As String = ""
    ' Column 1 holds the running number, so defined columns start at 2.
    Dim naechsteSpaltenNr As Int32 = 2
    Dim neueSpalte As ClassBerichtsSpalte
    init = False
    Try
      defReader = New System.IO.StringReader(defText)
      Do While defReader.Peek <> -1
        zeile = defReader.ReadLine
        If zeile.StartsWith("Kopf=", StringComparison.InvariantCultureIgnoreCase) Then
          initKopfDaten(zeile)
        ElseIf zeile.StartsWith("SpaltenüberschriftHintergrundfarbe", StringComparison.InvariantCultureIgnoreCase) Or
               zeile.StartsWith("SpaltenüberschriftTextfarbe", StringComparison.InvariantCultureIgnoreCase) Then
          initFarben(zeile, False)
        ElseIf zeile.StartsWith("KopfHintergrundfarbe", StringComparison.InvariantCultureIgnoreCase) Or
              zeile.StartsWith("KopfTextfarbe", StringComparison.InvariantCultureIgnoreCase) Then
          initFarben(zeile, True)
        ElseIf zeile.StartsWith("Relation=", StringComparison.InvariantCultureIgnoreCase) Then
          ' Mid is 1-based, so the value starts right after the 9-character prefix "Relation=".
          ' Every offset below is the length of its prefix plus one.
          upperRelation = Trim(Mid(zeile, 10))
        ElseIf zeile.StartsWith("Unter-Relation=", StringComparison.InvariantCultureIgnoreCase) Then
          unterRelation = Trim(Mid(zeile, 16))
        ElseIf zeile.StartsWith("Selektion=", StringComparison.InvariantCultureIgnoreCase) Then
          selektionRelation = Trim(Mid(zeile, 11))
        ElseIf zeile.StartsWith("SelektionUnterRelation=", StringComparison.InvariantCultureIgnoreCase) Then
          selektionUnterRelation = Trim(Mid(zeile, 24))
        ElseIf zeile.StartsWith("Sortierung=", StringComparison.InvariantCultureIgnoreCase) Then
          actSortierung = Trim(Mid(zeile, 12))
        ElseIf zeile.StartsWith("Gruppe=", StringComparison.InvariantCultureIgnoreCase) Then
          actGruppeFeld = Trim(Mid(zeile, 8))
        ElseIf zeile.StartsWith("GruppenSumme>1Datensatz=", StringComparison.InvariantCultureIgnoreCase) Then
          stringToData(Trim(Mid(zeile, 25)), dbFeldTyp.typJaNein, wert)
          actGruppensummeNurMehrereDatensätze = CBool(wert)
        ElseIf zeile.StartsWith("AutoAnpassen=", StringComparison.InvariantCultureIgnoreCase) Then
          stringToData(Trim(Mid(zeile, 14)), dbFeldTyp.typJaNein, wert)
          actAutoFit = CBool(wert)
        ElseIf zeile.StartsWith("Überschrift wiederholen=", StringComparison.InvariantCultureIgnoreCase) Then
          stringToData(Trim(Mid(zeile, 25)), dbFeldTyp.typJaNein, wert)
          actÜberschriftWiederholen = CBool(wert)
        ElseIf zeile.StartsWith("Spalten dynamisch=", StringComparison.InvariantCultureIgnoreCase) Then
          stringToData(Trim(Mid(zeile, 19)), dbFeldTyp.typJaNein, wert)
          actSpaltenDynamisch = CBool(wert)
        ElseIf zeile.StartsWith("Nummerierung=", StringComparison.InvariantCultureIgnoreCase) Then
          stringToData(Trim(Mid(zeile, 14)), dbFeldTyp.typJaNein, wert)
          actOhneNummerierung = Not CBool(wert)
          ' Column numbers are handed out while the Spalte= lines are read. Nummerierung= must
          ' therefore come before them for the columns to start at 1; a later Nummerierung line
          ' leaves the earlier columns starting at 2.
          If actOhneNummerierung Then
            naechsteSpaltenNr = 1
          End If
        ElseIf zeile.StartsWith("Spalte=", StringComparison.InvariantCultureIgnoreCase) Then
          neueSpalte = New ClassBerichtsSpalte(zeile, naechsteSpaltenNr)
          actSpalten.Add(neueSpalte)
          ' A column with several fields and labels in front takes two cells: the label at
          ' actSpaltenNr and the data at actSpaltenNr + 1. getAnzahlSpalten and insertZelldaten
          ' rely on the same rule. Example: three columns, the middle one with labels, get numbers
          ' 2, 3 and 5 in a table of 5 columns.
          If neueSpalte.actFelder.Count > 1 And neueSpalte.actFeldnamenVorDaten Then
            'bei Bezeichnung davor können zwei Zellen in einer Zeile sein
            naechsteSpaltenNr += 2
          Else
            naechsteSpaltenNr += 1
          End If
        ElseIf zeile.StartsWith("Leerzeilen=", StringComparison.InvariantCultureIgnoreCase) Then
          actLeerzeilen = nzInt(Trim(Mid(zeile, 12)))
        ElseIf zeile.StartsWith("Spaltenüberschrift=", StringComparison.InvariantCultureIgnoreCase) Then
          stringToData(Trim(Mid(zeile, 20)), dbFeldTyp.typJaNein, wert)
          actSpaltenÜberschrift = CBool(wert)
        ElseIf zeile.StartsWith("OhneRahmen=", StringComparison.InvariantCultureIgnoreCase) Then
          stringToData(Trim(Mid(zeile, 12)), dbFeldTyp.typJaNein, wert)
          actOhneRahmen = CBool(wert)
        End If
      Loop
      ' Without a relation there is nothing to load; init then returns False and actDefinition
      ' stays Nothing.
      If upperRelation = "" Then Exit Try
      ' Requires actRecord to be set, since the relation is looked up on its definition.
      actRelationsEigenschaft = findRelationInclAbleitungen(actRecord.actDefinition, upperRelation, relationsDefinition)
      If actRelationsEigenschaft Is Nothing Then
        aBMsgBox("Die angegebene Relation kann nicht gefunden werden!")
        Exit Try
      End If
      If unterRelation = "" Then
        actDefinition = relationsDefinition
        unterRelationsEigenschaft = Nothing
      Else
        unterRelationsEigenschaft = findRelationInclAbleitungen(relationsDefinition, unterRelation, unterRelationsDefinition)
        ' Both the property and its definition are needed, because that definition becomes the one
        ' the records are loaded from.
        If unterRelationsEigenschaft Is Nothing OrElse unterRelationsDefinition Is Nothing Then
          aBMsgBox("Die angegebene Unter-Relation kann nicht gefunden werden!")
          Exit Try
        End If
        actDefinition = unterRelationsDefinition
      End If
      actSelektion = getSelektionsString(actRecord, actRelationsEigenschaft, unterRelationsEigenschaft, selektionRelation, selektionUnterRelation)

      If actGruppeFeld <> "" Then
        'bei Gruppenfeld als Platzhalter testen, ob dieses bei der definition dabei ist
        unterRelationsEigenschaft = actDefinition.findEigenschaftPlatzhalter(actGruppeFeld)
        If unterRelationsEigenschaft Is Nothing Then
          'Platzhalter wird als Ganzes nicht angezeigt, daher ist es auch kein mögliches Gruppenfeld
          actGruppeFeld = ""
        Else
          ' The placeholder name is replaced by the field it is bound to, because this name is
          ' used both in the sort string and by record.getValue when detecting group changes.
          actGruppeFeld = unterRelationsEigenschaft.actGebundenAn
        End If
      End If
      If actGruppeFeld <> "" Then
        ' Gruppenfeld als weiterer Sortierungsbestandteil
        If actSortierung <> "" Then
          actSortierung = "," & actSortierung
        End If
        ' Group changes are found only by comparing each record with the one before it, so the
        ' group field must lead the sort order. For example, Sortierung=Datum with a group field
        ' becomes the group's bound field name followed by ",Datum".
        actSortierung = actGruppeFeld & actSortierung
      End If
      ' Each column resolves its fields against the definition the records come from, so this must
      ' follow the choice between relation and sub-relation.
      For Each neueSpalte In actSpalten
        neueSpalte.init(actDefinition)
      Next
      ' Dynamic columns replace all Spalte= lines read above.
      If actSpaltenDynamisch Then
        insertSpaltenDynamisch()
      End If
      ' Evaluated after the dynamic columns so it reflects the columns actually used.
      actHatSummenSpalten = hatSummenSpalten()
      init = True
    Catch ex As Exception
      showError(ex)
    End Try
  End Function

  ''' <summary>
  ''' Initialisierung aller Daten, die den Tabellenkopf betreffen
  ''' </summary>
  ''' <param name="defZeile">der Wert der Objekt-Eigenschaft "Präsentation" (Text, der die Tabelle beschreibt)</param>
  Private Sub initKopfDaten(ByVal defZeile As String)
    Dim teile As Collection
    Dim Zeile As String
    Try
      ' Alle Werte löschen, um keine Reste einer vorherigen Berichtsdefinition zu erhalten
      actKopf = ""
      actKopfHintergrundFarbe = Nothing
      actKopfTextFarbe = Nothing
      teile = listeToCollection(defZeile, ";", False, dbFeldTyp.typText, True)
      If teile.Count = 0 Then Exit Sub
      For Each Zeile In teile
        If Zeile.StartsWith("Kopf=") Then
          actKopf = Trim(Mid(Zeile, 6))
        End If
      Next Zeile
    Catch ex As Exception
      showError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Initialisierung aller Daten, im Zusammenhang mit Farbwerten
  ''' </summary>
  ''' <param name="defZeile">der Wert der Objekt-Eigenschaft "Präsentation" (Text, der die Tabelle beschreibt)</param>
  ''' <param name="kopfFarben">bei True Kopf- ansonsten Spaltenüberschriftfarben initialisieren</param>
  Private Sub initFarben(ByVal defZeile As String, ByVal kopfFarben As Boolean)
    Dim teile As Collection
    Dim farbeString As String
    Dim rot As Byte
    Dim grün As Byte
    Dim blau As Byte
    Dim zeile As String
    Dim farbDefinitionKopfHintergrund As String
    Dim farbDefinitionKopfText As String
    Dim wordFarbe As Word.WdColor
    Try
      ' A colour line first resets both colours of its group, so only the last matching line
      ' counts. Background and text colour on separate lines clear each other; both must go on one
      ' line, separated by ";".
      If kopfFarben Then
        actKopfHintergrundFarbe = Nothing
        actKopfTextFarbe = Nothing
        farbDefinitionKopfHintergrund = "KopfHintergrundfarbe="
        farbDefinitionKopfText = "KopfTextfarbe="
      Else
        actSpaltenüberschriftHintergrundfarbe = Nothing
        actSpaltenüberschriftTextfarbe = Nothing
        farbDefinitionKopfHintergrund = "SpaltenüberschriftHintergrundfarbe="
        farbDefinitionKopfText = "SpaltenüberschriftTextfarbe="
      End If
      teile = listeToCollection(defZeile, ";", False, dbFeldTyp.typText, True)
      If teile.Count = 0 Then Exit Sub
      For Each zeile In teile
        If zeile.StartsWith(farbDefinitionKopfHintergrund) Then
          farbeString = Trim(Mid(zeile, farbDefinitionKopfHintergrund.Length + 1))
          getRGBFromString(farbeString, rot, grün, blau)
          ' RGB puts red in the low byte, the byte order WdColor uses; for example, 255,0,0 gives
          ' 255.
          wordFarbe = RGB(rot, grün, blau)
          If kopfFarben Then
            actKopfHintergrundFarbe = wordFarbe
          Else
            actSpaltenüberschriftHintergrundfarbe = wordFarbe
          End If
        ElseIf zeile.StartsWith(farbDefinitionKopfText) Then
          farbeString = Trim(Mid(zeile, farbDefinitionKopfText.Length + 1))
          getRGBFromString(farbeString, rot, grün, blau)
          wordFarbe = RGB(rot, grün, blau)
          If kopfFarben Then
            actKopfTextFarbe = wordFarbe
          Else
            actSpaltenüberschriftTextfarbe = wordFarbe
          End If
        End If
      Next zeile
    Catch ex As Exception
      showError(ex)
    End Try
  End Sub

  ''' <summary>
  '''  liefert einen Farbwert aus einem definierten RGB-String
  ''' </summary>
  ''' <param name="farbestring">Ein String mit durch Kommata getrennten Werten für Rot, Grün, Blau</param>
  ''' <param name="rot">In diesem Parameter wird der Rot-Anteil zurückgeliefert</param>
  ''' <param name="grün">In diesem Parameter wird der Grün-Anteil zurückgeliefert</param>
  ''' <param name="blau">In diesem Parameter wird der Blau-Anteil zurückgeliefert</param>
  Private Sub getRGBFromString(ByVal farbestring As String, ByRef rot As Byte, ByRef grün As Byte, ByRef blau As Byte)
    Dim stelle As Int32
    Try
      rot = 0
      grün = 0
      blau = 0
      ' Expects "r,g,b" with each part from 0 to 255, such as "200, 200, 200". A part outside that
      ' range or a missing comma raises an error that is shown, and the components not yet parsed
      ' stay 0.
      stelle = InStr(farbestring, ",")
      rot = CByte(Trim(Left(farbestring, stelle - 1)))
      farbestring = Trim(Mid(farbestring, stelle + 1))
      stelle = InStr(farbestring, ",")
      grün = CByte(Trim(Left(farbestring, stelle - 1)))
      farbestring = Trim(Mid(farbestring, stelle + 1))
      blau = CByte(farbestring)
    Catch ex As Exception
      showError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' liefert einen Selektions-String für die Relation bzw. Unter-Relation
  ''' </summary>
  ''' <param name="record">Record, auf den sich die Unter-Relation oder Relation bezieht</param>
  ''' <param name="eigenschaftRelation">Relations-Eigenschaft</param>
  ''' <param name="eigenschaftUnterRelation">Unter-Relations-Eigenschaft (kann Nothing sein)</param>
  ''' <param name="zusatzSelektionRelation">Zusätzliche Selektion für die Relation</param>
  ''' <param name="zusatzSelektionUnterRelation">Zusätzliche Selektion für die Unter-Relation</param>
  ''' <returns>Selektions-String</returns>
  Private Function getSelektionsString(ByVal record As ClassObjektRecord,
                                       ByVal eigenschaftRelation As ClassObjektEigenschaft,
                                       ByVal eigenschaftUnterRelation As ClassObjektEigenschaft,
                                       ByVal zusatzSelektionRelation As String,
                                       ByVal zusatzSelektionUnterRelation As String) As String
    Dim definitionRelation As ClassObjektDefinition
    Dim definitionUnterRelation As ClassObjektDefinition
    Dim unterRelationsselektion As String
    Dim returnVal As String = ""
    Try
      If eigenschaftUnterRelation Is Nothing Then
        'wenn nur Relation, hängt die Selektion von dieser ab
        returnVal = appendBedingung(eigenschaftRelation.getRelationSelektion(record.actIDInstanz), zusatzSelektionRelation, "AND")
      Else
        ' es sind zwei Relations Eigenschaften, hängt die Selektion von dieser ab
        definitionRelation = eigenschaftRelation.getUnterObjektDefinition()
        definitionUnterRelation = eigenschaftUnterRelation.getUnterObjektDefinition()
        ' Joins the relation's table to the sub-relation's table through system_ID and the
        ' sub-relation's target field.
        unterRelationsselektion = definitionRelation.actTableName & ".system_ID=" & definitionUnterRelation.actTableName & "." & eigenschaftUnterRelation.actRelationNachFeld
        unterRelationsselektion = appendBedingung(unterRelationsselektion, eigenschaftRelation.actRelationSelektion, "AND")
        unterRelationsselektion = appendBedingung(unterRelationsselektion, zusatzSelektionRelation, "AND")
        If definitionUnterRelation.actIDObjekt = ModulObjTypConst.IDObjektSpezielleVertragsdaten Then
          'bei einer Eigenschaft als Unter-Relation, wo hinterher als Wert nur eine Textlink "Ja" stattfindet (IDObjekt = -1441388921)
          'immer auf den aktuellen Datensatz abstellen, ansonsten funktioniert das nicht
          unterRelationsselektion = appendBedingung(unterRelationsselektion, "Historie IS NULL", "AND")
        End If
        ' The subquery is compared as a single value, so for each sub-relation row it may return
        ' at most one row. Single quotes in the instance ID are doubled: ab'c becomes 'ab''c'.
        returnVal = appendBedingung("(SELECT " & eigenschaftRelation.actRelationNachFeld & " FROM " & definitionRelation.actTableName &
                                    " WHERE " & unterRelationsselektion & ")='" & Replace(record.actIDInstanz, "'", "''") & "'",
                                    zusatzSelektionUnterRelation, "AND")
      End If
    Catch ex As Exception
      showError(ex)
    End Try
    ' After an error the empty string is returned.
    getSelektionsString = returnVal
  End Function

  ''' <summary>
  ''' erzeugt eine Tabelle an der Stelle des übergebenen Word-Abschnitts
  ''' und fügt die Daten aus den Selektionen ein
  ''' </summary>
  ''' <param name="abschnitt">Der Abschnitt, an dessen Stelle die Tabelle erzeugt werden soll</param>
  ''' <returns> True, wenn fehlerfrei, ansonsten False</returns>
  Public Function tabelleErzeugen(ByVal abschnitt As Word.Section) As Boolean
    Dim tabelle As Word.Table
    Dim wordApp As Word.Application
    Dim anzSpalten As Int32
    Dim startZeile As Int32
    Dim records As ClassObjektRecordset
    Dim zeilenAuflistung As New Collection

    tabelleErzeugen = False
    Try
      'records laden
      records = actApplikation.loadRecords(actDefinition, "*", actSelektion, actSortierung)
      ' No recordset means loading failed; the section is left untouched and False is returned.
      If records Is Nothing Then Exit Try
      wordApp = abschnitt.Application
      abschnitt.Range.Select()
      ' An empty result removes the section's content and still counts as success.
      If records.Count = 0 Then
        'es wurde kein Datensatz gefunden, daher Bereich an dieser Stelle löschen
        wordApp.Selection.Delete()
        tabelleErzeugen = True
        Exit Try
      End If
      'Abstand zum Abschnitt einfügen (nicht bei Bereich Kopf/Fußzeile oder bei "Textrahmen")
      '(weil im Bereich nach Einfügen einer Tabelle leere Zeile)
      If InStr(abschnitt.Range.Text, vbCr & vbFormFeed) > 0 Then
        'enthält am Anfang eine Sektionsgrenze + neue(r) Paragraph/Textrahmen
        wordApp.Selection.InsertParagraphBefore()
        ' Steps past the new paragraph, clears the former content and collapses the selection just
        ' in front of the cleared range, where the table is then inserted.
        wordApp.Selection.Start += 1
        wordApp.Selection.Text = ""
        wordApp.Selection.SetRange(wordApp.Selection.Start - 1, wordApp.Selection.Start - 1)
      Else
        'Markierung "aufheben"
        wordApp.Selection.Delete()
      End If

      anzSpalten = getAnzahlSpalten()
      ' startZeile counts the rows above the data: one for the Kopf and one for the column
      ' headings.
      If (actKopf = "") Then startZeile = 1 Else startZeile = 2
      If actSpaltenÜberschrift = False Then startZeile -= 1
      'Tabelle erzeugen
      tabelle = wordApp.Selection.Tables.Add(wordApp.Selection.Range, startZeile + 1, anzSpalten, , Word.WdAutoFitBehavior.wdAutoFitWindow)
      'unsichtbare Leerzeile unter der Tabelle einfügen
      zeilenAuflistung.Add(New ClassZeilenTyp(typWordZeile.löschZeile, startZeile + 1, ""))
      If actSpaltenÜberschrift = True Then
        ' wenn eingestellt folgt nun noch die Spaltenüberschrift
        insertSpaltenÜberschrift(tabelle)
      End If
      '' nun folgen alle Datenzeilen
      If insertZeilen(tabelle, records, zeilenAuflistung) = False Then
        Exit Try
      End If
      '' nun folgt die Gesamtsummenzeile
      If insertSummenZeile(tabelle, True, zeilenAuflistung) = False Then
        Exit Try
      End If
      ' Leerzeilen einfügen
      leerzeilenEinfügen(tabelle, zeilenAuflistung)
      ' Tabellenformatierung
      setTabellenFormat(wordApp, tabelle, zeilenAuflistung)
      ' fertig
      tabelleErzeugen = True
    Catch ex As Exception
      showError(ex)
    End Try
  End Function

  ''' <summary>
  ''' Liefert die Anzahl der Spalten, welche in der Tabelle verwendet werden
  ''' </summary>
  Private Function getAnzahlSpalten() As Int32
    Dim returnVal As Int32 = 0
    Dim spalte As ClassBerichtsSpalte
    Try
      For Each spalte In actSpalten
        ' Must count exactly as init numbers the columns, or the cell numbers used by
        ' insertZelldaten would lie beyond the table width.
        If spalte.actFelder.Count > 1 And spalte.actFeldnamenVorDaten Then
          returnVal += 2
        Else
          returnVal += 1
        End If
      Next spalte
      If actOhneNummerierung = False Then returnVal += 1
    Catch ex As Exception
      showError(ex)
    End Try
    Return returnVal
  End Function

  ''' <summary>
  ''' liefert für das übergebene Relationen-Objekt die Liste der Objekt-Instanzen
  ''' die über die Relation hergestellt werden
  ''' </summary>
  ''' <param name="objektinstanzen">Die Objektinstanzen-Auflistung, welche die schon abgefragten Objektlisten zwischenspeichert</param>
  ''' <param name="def">Die ClassObjektDefinition des Objektes, auf die sich die Relation bezieht</param>
  ''' <param name="relEigenschaft">Die Relations-Eigenschaft</param>
  ''' <param name="record">Der Record, auf den sich die Eigenschaft bezieht</param>
  ''' <returns>Die Collection mit Objektinstanzen, die via Relation erreicht werden</returns>
  Private Function getRelationsObjektinstanz(ByVal objektinstanzen As Collection,
                                             ByVal def As ClassObjektDefinition,
                                             ByVal relEigenschaft As ClassObjektEigenschaft,
                                             ByVal record As ClassObjektRecord) As ClassObjektRecordset
    Dim returnVal As ClassObjektRecordset = Nothing 'diese Auflistung vom Typ ClassObjektRecordset wird zurückgeliefert
    Dim eindeutigerKey As String
    Try
      'die Unterobjektinstanzen holen und auflisten
      'Achtung, dass darf jetzt nur genau einmal vorkommen, daher über Key in der Collection,
      'ansonsten gibt es Problem bei mehrfachen Zuweisungen auf eine Relation
      eindeutigerKey = relEigenschaft.actID & "/" & def.actIDObjekt
      If objektinstanzen.Contains(eindeutigerKey) Then
        returnVal = objektinstanzen(eindeutigerKey)
      Else
        returnVal = record.getRelationObjektRecordset(relEigenschaft, True, , def)
        objektinstanzen.Add(returnVal, eindeutigerKey)
      End If
    Catch ex As Exception
      showError(ex)
    End Try
    Return returnVal
  End Function

  ''' <summary>
  ''' Setzt die Formate der Zellen
  ''' </summary>
  ''' <param name="wordApp">Word-Applikation</param>
  ''' <param name="tabelle">Tabelle</param>
  ''' <param name="summenGruppenZeilen">Collection der Summen-Zeilen</param>
  Private Sub setTabellenFormat(ByVal wordApp As Word.Application,
                                ByVal tabelle As Word.Table,
                                ByVal summenGruppenZeilen As Collection)
    Dim spalte As Word.Column
    Dim zeile As Word.Row
    Dim zelle As Word.Cell
    Dim anzSpalten As Int32
    Dim zeilenDef As ClassZeilenTyp
    Dim index As Int32
    Dim index2 As Int32
    Dim index3 As Int32
    Dim tabellenBreite As Single
    Dim zelle2 As Word.Cell
    Dim spaltenBreite As Single
    Dim spaltenDef As ClassBerichtsSpalte
    Try
      ' Die erste Spalte bekommt eine farbige Hintergrund-Schattierung
      If actOhneNummerierung = False Then
        spalte = tabelle.Columns(0)
        If actSpaltenüberschriftHintergrundfarbe.HasValue Then
          spalte.Cells.Shading.BackgroundPatternColor = actSpaltenüberschriftHintergrundfarbe.Value
        Else
          spalte.Cells.Shading.BackgroundPatternColor = Word.WdColor.wdColorGray05
        End If

        ' The width freed by fitting the number column goes to the second column, so the table
        ' width stays the same. A first column shrinking from 60 to 25 points widens the second by
        ' 35.
        spaltenBreite = spalte.Width
        spalte.Cells.AutoFit()
        'ist die erste Spalte unter AutoFit geschrumpft, wird dessen Breitedifferenz der 2. Spalte zugeschrieben
        spaltenBreite = spaltenBreite - spalte.Width
        spalte = tabelle.Columns(1)
        spalte.SetWidth(spalte.Width + spaltenBreite, Word.WdRulerStyle.wdAdjustNone)
      End If

      'AutoFit der restlichen Spalten
      tabellenBreite = getTabellenBreite(tabelle)
      tabelle.Range.Cells.AutoFit()
      ' The autofitted layout is kept when the table did not get narrower, or when AutoAnpassen is
      ' set.
      If tabellenBreite > getTabellenBreite(tabelle) And actAutoFit = False Then
        'wenn autoFitted Tabelle größer als Anfangswert
        ' Spaltenbreite zurücksetzen
        wordApp.ActiveDocument.Undo()
        If actOhneNummerierung Then
          index = 1
        Else
          index = 2
        End If
        wordApp.Selection.SetRange(tabelle.Cell(1, index).Range.Start,
                                   tabelle.Cell(tabelle.Rows.Count, tabelle.Columns.Count).Range.End)
        If wordApp.Selection.Columns.Count > 1 Then
          wordApp.Selection.Cells.DistributeWidth()
        End If
      End If
      ' Auf eine Tabellenverbindung kann nur zugegriffen werden, wenn die Zellen in einer Reihe verbunden sind
      ' Verbinden der Tabellen-Kopfzeilen
      If actKopf <> "" Then
        ' Ausrichtung
        zeile = tabelle.Rows(0)
        zeile.Cells.Merge()
        zelle = tabelle.Cell(1, 1)
        If actKopfHintergrundFarbe.HasValue Then
          zelle.Shading.BackgroundPatternColor = actKopfHintergrundFarbe.Value
        Else
          zelle.Shading.BackgroundPatternColor = Word.WdColor.wdColorGray15
        End If
        If actKopfTextFarbe.HasValue Then
          zelle.Select()
          wordApp.Selection.Font.Color = actKopfTextFarbe.Value
        End If
        setZellFormat(zelle, Word.WdParagraphAlignment.wdAlignParagraphCenter, True)
        zelle.Range.Text = actKopf
      End If
      ' Tabellenüberschrift wiederholen
      If actÜberschriftWiederholen Then
        ' markieren inkl. Gesamtüberschrift, sonst nur Spaltenüberschrift
        If actKopf = "" Then
          wordApp.Selection.SetRange(tabelle.Cell(1, 1).Range.Start, tabelle.Cell(1, tabelle.Columns.Count).Range.End)
        Else
          wordApp.Selection.SetRange(tabelle.Cell(1, 1).Range.Start, tabelle.Cell(2, tabelle.Columns.Count).Range.End)
        End If
        ' Marked rows repeat at the top of each page the table spans.
        wordApp.Selection.Rows.HeadingFormat = True
      End If
      If actSpaltenÜberschrift = True Then
        ' bei Spaltenüberschrift
        ' Ausrichtung
        zeile = tabelle.Rows(1)
        ' Farbige Schattierung
        If actSpaltenüberschriftHintergrundfarbe.HasValue Then
          zeile.Cells.Shading.BackgroundPatternColor = actSpaltenüberschriftHintergrundfarbe.Value
        Else
          zeile.Cells.Shading.BackgroundPatternColor = Word.WdColor.wdColorGray05
        End If
        If actSpaltenüberschriftTextfarbe.HasValue Then
          zeile.Select()
          wordApp.Selection.Font.Color = actSpaltenüberschriftTextfarbe.Value
        End If
        ' verbinden vorhandener zweizeiliger Spaltenüberschriften
        For index = actSpalten.Count To 1 Step -1
          spaltenDef = actSpalten.Item(index)
          If spaltenDef.actFelder.Count > 1 And spaltenDef.actFeldnamenVorDaten Then
            zelle = zeile.Cells(spaltenDef.actSpaltenNr - 1)
            zelle.Merge(zeile.Cells(spaltenDef.actSpaltenNr))
            setZellFormat(zelle, Word.WdParagraphAlignment.wdAlignParagraphCenter, True)
          End If
        Next index
      End If
      If actOhneRahmen = False Then
        ' Rahmen für die Tabelle
        tabelle.Borders.Enable = True
      End If
      ' Rows are handled from the last registered entry backwards. Merging cells or deleting a row
      ' never shifts the numbers of the rows above it, so each stored actZeilenNr still points at
      ' its row. The placeholder row is registered first, so it is deleted last for the same
      ' reason.
      For index = summenGruppenZeilen.Count To 1 Step -1
        ' alles in Summenformatierung setzen
        zeilenDef = summenGruppenZeilen.Item(index)
        zeile = tabelle.Rows(zeilenDef.actZeilenNr - 1)
        Select Case zeilenDef.actTyp
          Case typWordZeile.gruppenSumme, typWordZeile.gesamtSumme
            anzSpalten = zeile.Cells.Count + 1
            zelle = zeile.Cells(0)
            zelle.Shading.BackgroundPatternColorIndex = Word.WdColorIndex.wdAuto
            ' Sum columns are handled from right to left. Each sum cell takes the empty cells up
            ' to the previous sum column, and anzSpalten then moves to this column so the next
            ' pass stops before it. What remains left of the first sum column is merged into the
            ' label cell below.
            For index2 = zeilenDef.actSummenspalten.Count To 1 Step -1
              'die Summen verbinden
              index3 = zeilenDef.actSummenspalten.Item(index2)
              If anzSpalten > index3 + 1 Then
                'es gibt mehrer verbundene Spalten, welche verbunden werden sollen
                wordApp.Selection.SetRange(CType(zeile.Cells(index3), Word.Cell).Range.Start,
                                           CType(zeile.Cells(anzSpalten - 2), Word.Cell).Range.End)
                If wordApp.Selection.Cells.Count > 1 Then
                  wordApp.Selection.Cells.Merge()
                End If
                'Sichtbaren Rand zwischen den weg lassen
                If actOhneRahmen = False Then
                  zelle = zeile.Cells(index3)
                  If zeilenDef.actTyp <> typWordZeile.gesamtSumme Then
                    zelle.Borders.Item(Word.WdBorderType.wdBorderBottom).LineStyle = Word.WdLineStyle.wdLineStyleNone
                  End If
                End If
              End If
              'linken statt rechten Rand bei kürzeren Summenzeilen
              zelle2 = zeile.Cells(index3 - 1)
              If actOhneRahmen = False Then
                If zeilenDef.actTyp = typWordZeile.gesamtSumme Then
                  zelle2.Shading.BackgroundPatternColor = Word.WdColor.wdColorGray15
                  zelle2.Borders.Item(Word.WdBorderType.wdBorderTop).LineStyle = Word.WdLineStyle.wdLineStyleDouble
                Else
                  With zelle2.Borders.Item(Word.WdBorderType.wdBorderBottom)
                    If .LineStyle = Word.WdLineStyle.wdLineStyleNone Then
                      .LineStyle = Word.WdLineStyle.wdLineStyleSingle
                    End If
                  End With
                End If
              End If
              anzSpalten = index3
            Next index2
            If anzSpalten > 0 Then
              'nun muss noch ganz links die Summenbezeichnung fertig formatiert und die Zellen verbunden werden
              wordApp.Selection.SetRange(CType(zeile.Cells(0), Word.Cell).Range.Start,
                                         CType(zeile.Cells(anzSpalten - 2), Word.Cell).Range.End)
              If wordApp.Selection.Cells.Count > 1 Then
                wordApp.Selection.Cells.Merge()
              End If
              'Sichtbaren Rand zwischen den weg lassen
              If actOhneRahmen = False Then
                zelle = zeile.Cells(0)
                'wenn es eine Gesamtsumme ist, bleibt der rechte Rand offen, er wird automatisch zum Abschlussrahmen, daher hier niemals linken weglassen
                If zeilenDef.actTyp <> typWordZeile.gesamtSumme Then
                  zelle.Borders.Item(Word.WdBorderType.wdBorderBottom).LineStyle = Word.WdLineStyle.wdLineStyleNone
                End If
              End If
            End If
          Case typWordZeile.gruppe
            ' Ausrichtung
            zeile.Cells.Merge()
            zelle = zeile.Cells(0)
            zelle.Range.Text = zeilenDef.actGruppenText
            zelle.Shading.BackgroundPatternColor = Word.WdColor.wdColorGray15
            setZellFormat(zelle, Word.WdParagraphAlignment.wdAlignParagraphCenter, True)
          Case typWordZeile.leerZeile
            zeile.Cells.Merge()
            zelle = zeile.Cells(0)
            zelle.Shading.BackgroundPatternColorIndex = Word.WdColorIndex.wdAuto
            ' kleine Schrift
            zelle.Range.Font.Size = zelle.Range.Font.Size / 2
            If actOhneRahmen = False Then
              ' The first blank row from leerzeilenEinfügen keeps its top border as the table's
              ' closing line. Blank rows before group headings lose it, except within the first
              ' three rows.
              If Not zeilenDef.actLeerzeileMitRahmen And zeilenDef.actZeilenNr > 3 Then
                zelle.Borders.Item(Word.WdBorderType.wdBorderTop).LineStyle = Word.WdLineStyle.wdLineStyleNone
              End If
            End If
          Case typWordZeile.löschZeile
            zeile.Delete()
        End Select
      Next index
    Catch ex As Exception
      showError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Setzt die Ausrichtung, Schriftart, Fett etc
  ''' </summary>
  ''' <param name="zelle">Zelle, die formatiert werden soll</param>
  ''' <param name="ausrichtungHorizontal">Horizontale Ausrichtung</param>
  ''' <param name="fett">Fettschrift</param>
  Private Sub setZellFormat(ByVal zelle As Word.Cell, ByVal ausrichtungHorizontal As Word.WdParagraphAlignment, ByVal fett As Boolean)
    Try
      ' Zeilenabstand
      zelle.Range.ParagraphFormat.SpaceAfter = 0
      ' Ausrichtung
      zelle.VerticalAlignment = Word.WdCellVerticalAlignment.wdCellAlignVerticalTop
      ' horizontal
      zelle.Range.ParagraphFormat.Alignment = ausrichtungHorizontal
      If fett Then
        ' Fettschrift
        zelle.Range.Bold = True
      End If
    Catch ex As Exception
      showError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' fügt die Spaltenüberschrift ein
  ''' </summary>
  ''' <param name="tabelle">Die zugehörige Tabelle</param>
  Private Sub insertSpaltenÜberschrift(ByVal tabelle As Word.Table)
    Dim zelle As Word.Cell
    Dim spaltenDef As ClassBerichtsSpalte
    Dim überschriftZeile As Int32
    Try
      ' Ohne Kopf stehen die Spaltenüberschriften in der ersten Zeile
      If actKopf = "" Then überschriftZeile = 1 Else überschriftZeile = 2
      '' zuerst die Spaltenüberschriften hinzufügen ''
      If actOhneNummerierung = False Then
        ' Nr.-Spalte
        zelle = tabelle.Cell(überschriftZeile, 1)
        setZellFormat(zelle, Word.WdParagraphAlignment.wdAlignParagraphCenter, True)
        zelle.Range.Text = "Nr."
      End If
      ' Spaltenüberschrift muss jetzt über die Zellerzeugung erfolgen
      For Each spaltenDef In actSpalten
        zelle = tabelle.Cell(überschriftZeile, spaltenDef.actSpaltenNr)
        zelle.Range.Text = spaltenDef.actBezeichnung
        setZellFormat(zelle, Word.WdParagraphAlignment.wdAlignParagraphCenter, True)
      Next
    Catch ex As Exception
      showError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' alle Datensätze eintragen
  ''' </summary>
  ''' <param name="tabelle">Die zugehörige Tabelle</param>
  ''' <param name="records">Recordset, für das die einzelnen Objektinstanzen eingetragen werden</param>
  ''' <param name="zeilenAuflistung">Auflistung der Zeilen, die eingefügt wurden</param>
  ''' <returns>True wenn erfolgreich</returns>
  Private Function insertZeilen(ByVal tabelle As Word.Table, ByVal records As ClassObjektRecordset, ByVal zeilenAuflistung As Collection) As Boolean
    Dim zeile As Int32
    Dim record As ClassObjektRecord
    Dim platzhalter As ClassPlatzhalterErsetzen
    Dim vorgängerGruppenWert As String = ""
    Dim gruppenWert As String
    Dim gruppenZähler As Int32 = 0 ' Zähler für gleichen Datensatz

    insertZeilen = False
    Try
      platzhalter = New ClassPlatzhalterErsetzen(actApplikation)
      ' The record index is also the printed row number, so numbering runs on across groups and
      ' skips group, blank and sum rows.
      For zeile = 1 To records.Count
        record = records.getRecord(zeile)
        If actGruppeFeld <> "" Then
          'vorangehende Gruppensumme nur Einfügen, wenn der nachfolgende Datensatz anders ist und (mehr als 1 Zeile und nur mehr als 1 Zeile einfügen gewählt)!
          'je nachdem, ob die Definition Gruppe=Gruppenfeld gewählt wurde
          gruppenWert = nzStr(record.getValue(actGruppeFeld))
          If gruppenWert = vorgängerGruppenWert Then
            gruppenZähler += 1
          Else
            If vorgängerGruppenWert <> "" And (actGruppensummeNurMehrereDatensätze = False Or gruppenZähler > 1) Then
              insertSummenZeile(tabelle, False, zeilenAuflistung)
            End If
            ' Only group sums start over; grand totals keep accumulating over all records.
            resetSummen(False)
            insertGruppenZeile(tabelle, zeilenAuflistung, record, actGruppeFeld)
            gruppenZähler = 1
            vorgängerGruppenWert = gruppenWert
          End If
        End If
        insertWordZeile(tabelle, platzhalter, record, zeile)
      Next zeile
      'letzte Summenzeile einfügen, wenn es Gruppenzeilen gibt und immer dann, wenn es Gruppensummen gibt, welche eingefügt werden sollen
      If actGruppeFeld <> "" And (actGruppensummeNurMehrereDatensätze = False Or gruppenZähler > 1) Then
        'vorangehende Gruppensumme nur Einfügen, wenn der nachfolgende Datensatz anders ist!
        If insertSummenZeile(tabelle, False, zeilenAuflistung) = False Then
          Exit Try
        End If
      End If
      insertZeilen = True
    Catch ex As Exception
      showError(ex)
    End Try
  End Function

  ''' <summary>
  ''' optionale Leerzeilen einfügen
  ''' </summary>
  ''' <param name="tabelle">Die zugehörige Tabelle</param>
  ''' <param name="zeilenAuflistung">Auflistung der Zeilen, die eingefügt wurden</param>
  Private Sub leerzeilenEinfügen(ByVal tabelle As Word.Table, ByVal zeilenAuflistung As Collection)
    Dim zeile As Word.Row
    Dim index As Int32
    Try
      '' Leerzeilen einfügen, wenn definiert
      If actLeerzeilen = 0 Then Exit Sub
      ' die erste Zeile, ohne Dicke Schrift
      zeile = tabelle.Rows.Add
      ' Only this first row is registered, so only it is merged and set in half-size font; the
      ' actLeerzeilen rows after it keep normal cells. Leerzeilen=2 appends 3 rows.
      zeilenAuflistung.Add(New ClassZeilenTyp(typWordZeile.leerZeile, zeile.Index, "", True))
      ' die Leerzeilen
      For index = 1 To actLeerzeilen
        zeile = tabelle.Rows.Add
        zeile.Range.Bold = False
      Next index
    Catch ex As Exception
      showError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' fügt eine Zeile mit den Gruppen-Überschrift ein
  ''' </summary>
  ''' <param name="wordTabelle">Word-Tabellen-Objekt</param>
  ''' <param name="zeilenAuflistung">Auflistung der Word-Zeilen</param>
  ''' <param name="gruppenZeile">Datensatz, für den die Gruppen-Überschrift eingefügt wird</param>
  ''' <param name="gruppenFeld">Das Feld, auf das sich die Überschrift bezieht</param>
  Private Sub insertGruppenZeile(ByVal wordTabelle As Word.Table, ByVal zeilenAuflistung As Collection, ByVal gruppenZeile As ClassObjektRecord, ByVal gruppenFeld As String)
    Dim zeile As Word.Row
    Dim zeilenDef As ClassZeilenTyp
    Try
      ' Leerzeile
      zeile = wordTabelle.Rows.Add()
      zeilenAuflistung.Add(New ClassZeilenTyp(typWordZeile.leerZeile, zeile.Index, "", False))
      ' Gruppenzeile
      zeile = wordTabelle.Rows.Add()
      zeilenDef = New ClassZeilenTyp(typWordZeile.gruppe, zeile.Index, gruppenZeile.getText(gruppenFeld))
      zeilenAuflistung.Add(zeilenDef)
    Catch ex As Exception
      showError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' fügt eine Datenzeile in die Wordtabelle ein
  ''' </summary>
  ''' <param name="wordTabelle">Word-Tabellen-Objekt</param>
  ''' <param name="platzhalter">ClassPlatzhalterErsetzen-Objekt, mit dem, Platzhalter automatisch aufgelöst werden können</param>
  ''' <param name="record">Datensatz, der entsprechend der Vorgaben eingefügt werden soll</param>
  ''' <param name="zeilenNr">Zeilensummer, gleichzeitig Nummer, ansonsten einfach laufende Nummer bei optional gewählter Spalte "Nummerierung"</param>
  Private Sub insertWordZeile(ByVal wordTabelle As Word.Table,
                              ByVal platzhalter As ClassPlatzhalterErsetzen,
                              ByVal record As ClassObjektRecord,
                              ByVal zeilenNr As Int32)
    Dim zeile As Word.Row
    Dim zelle As Word.Cell
    Dim spaltenDef As ClassBerichtsSpalte
    Dim unterRecordset As ClassObjektRecordset
    Dim unterRecord As ClassObjektRecord
    Dim eigenschaft As ClassObjektEigenschaft
    Dim definition As ClassObjektDefinition
    Dim index5 As Int32
    Dim wert As Object
    Dim formelString As String
    Dim wertString As String
    ' The cache lives for one row only. It spares loading the same relation twice within a row,
    ' such as two columns on one relation, but not across rows.
    Dim gefundeneObjektInstanzen As New Collection

    Try
      '' zuerst eine Zeile einfügen
      zeile = wordTabelle.Rows.Add()
      zeile.Range.Bold = False
      ' zuerst eine optionale Nummern-Zelle für die Zeile einfügen, linksbündig
      If actOhneNummerierung = False Then
        zelle = wordTabelle.Cell(zeile.Index, 1)
        setZellFormat(zelle, Word.WdParagraphAlignment.wdAlignParagraphRight, True)
        zelle.Range.Text = zeilenNr & "."
      End If
      '' nun alle Spalten durchgehen, um in die jeweilige Zelle Werte einzusetzen
      For Each spaltenDef In actSpalten
        wertString = ""
        If spaltenDef.actFormel <> "" Then
          'Formel als Platzhalterersatz heranziehen
          wert = Nothing
          ' Braces become brackets and a leading "=" marks a formula, e.g. "{Menge}*{Preis}" turns
          ' into "=[Menge]*[Preis]".
          formelString = "=" & Replace(Replace(spaltenDef.actFormel, "{", "["), "}", "]")
          ' If the formula cannot be evaluated, the row stays as added and its remaining cells
          ' stay empty.
          If Not platzhalter.getPlatzhalterValue(formelString, wert, record, Nothing, Nothing) Then Return
          wertString = dataToString(wert, spaltenDef.getDatentyp)
          ' An empty result leaves the cell unformatted and adds nothing to the sums.
          If wertString <> "" Then
            ' Formatierung
            zelle = wordTabelle.Cell(zeile.Index, spaltenDef.actSpaltenNr)
            setZellFormat(zelle, spaltenDef.getAusrichtung, spaltenDef.actFett)
            ' Inhalt
            zelle.Range.Text = wertString
            If spaltenDef.actSummierbar Then
              ' wenn eine Summierung durchzuführen ist
              spaltenDef.actGruppenSumme += nzDbl(wert)
              spaltenDef.actGesamtSumme += nzDbl(wert)
            End If
          End If
        ElseIf spaltenDef.actRelation <> "" Then
          'wenn eine Spalte eine Relation ist, müssen alle Datensätze ausgegeben werden
          definition = Nothing
          eigenschaft = findRelationInclAbleitungen(record.actDefinition, spaltenDef.actRelation, definition)
          If Not eigenschaft Is Nothing Then
            unterRecordset = getRelationsObjektinstanz(gefundeneObjektInstanzen, definition, eigenschaft, record)
            For index5 = 1 To unterRecordset.Count
              unterRecord = unterRecordset.getRecord(index5)
              insertZelldaten(platzhalter, wordTabelle, zeile, spaltenDef, unterRecord)
            Next index5
          End If
        Else
          insertZelldaten(platzhalter, wordTabelle, zeile, spaltenDef, record)
        End If
      Next
    Catch ex As Exception
      showError(ex)
    End Try
  End Sub

  Private Sub insertZelldaten(ByVal platzhalter As ClassPlatzhalterErsetzen,
                              ByVal wordTabelle As Word.Table,
                              ByVal wordZeile As Word.Row,
                              ByVal spalte As ClassBerichtsSpalte,
                              ByVal record As ClassObjektRecord)
    Dim spaltenPlatzhalter As ClassPlatzhalterZelle = Nothing
    Dim zelleninhalt As String = ""
    Dim wertString As String = ""
    Dim feldBezeichnung As String = ""
    Dim feldName As String
    Dim bezeichnungZelle As Word.Cell
    Dim datenZelle As Word.Cell
    Dim zellenOffset As Int32 = 0
    Dim bildPfad As String = ""
    Dim bild As Word.InlineShape
    Dim bildBreite As Int32
    Dim bildRatio As Single = 1
    Try
      'nun die Platzhalter für die Spalte feststellen und auswerten

      For Each feldName In spalte.actFelder
        ' aktuelles Feld als Platzhalter parsen
        spaltenPlatzhalter = platzhalter.getPlatzhalter(record,
                                                        Nothing,
                                                        feldName,
                                                        record.actDefinition)
        If spaltenPlatzhalter Is Nothing Then
          'der PLatzhalter existiert nicht
          If zelleninhalt <> "" Then
            'bei weiteren Feldern als dem ersten durch Zeilenwechsel trennen
            zelleninhalt &= vbCrLf
          End If
          ' A missing placeholder is written into the cell as a visible marker rather than
          ' stopping the row.
          zelleninhalt &= "<Nicht gefunden: " & feldName & ">"
        Else
          ' A picture is only placed when it is the column's only field; among several fields it
          ' is handled as text.
          If spaltenPlatzhalter.istBild And spalte.actFelder.Count = 1 Then
            'bei Bildern, die in einer eigenen Spalte stehen, wird die definierte Größe vorgemerkt
            bildBreite = spalte.actBildbreite
          Else
            wertString = spaltenPlatzhalter.getText
            ' Empty values are dropped from multi-field cells unless actLeereFelderAnzeigen is
            ' set. A single-field column always takes its value, even when empty.
            If spalte.actFelder.Count = 1 Or wertString <> "" Or spalte.actLeereFelderAnzeigen Then
              'wenn es nur ein Feld gibt oder unter Lesefeld nicht leer, Leerfelder aber definiert sind, immer einfügen
              If zelleninhalt <> "" Then
                'bei weiteren Feldern als dem ersten durch Zeilenwechsel trennen
                zelleninhalt &= vbCrLf
              End If
              'und nun Daten Kumulieren
              zelleninhalt &= wertString
              ' Labels are collected only for values that were taken, so label lines and value
              ' lines stay aligned. Columns with labels are never summed.
              If spalte.actFeldnamenVorDaten Then
                'sind die Bezeichnungen definiert, in die Bezeichnung mit aufnehmen
                If feldBezeichnung <> "" Then
                  feldBezeichnung &= vbCrLf
                End If
                feldBezeichnung &= spaltenPlatzhalter.actEigenschaft.actBezeichnung & ":"
              Else
                spalte.setEigenschaft(spaltenPlatzhalter.actEigenschaft)
                ' Optionale Summenwerte setzen
                If spalte.actSummierbar Then
                  'wenn eine Summierung durchzuführen ist
                  spalte.actGruppenSumme += nzDbl(spaltenPlatzhalter.getValue())
                  spalte.actGesamtSumme += nzDbl(spaltenPlatzhalter.getValue())
                End If
              End If
            End If ' ist der Wert nicht leer
          End If
        End If
      Next feldName
      '' nun die Spalte füllen
      ' ggf. noch die Bezeichnung hinzufügen
      If spalte.actFeldnamenVorDaten Then
        bezeichnungZelle = wordTabelle.Cell(wordZeile.Index, spalte.actSpaltenNr)
        setZellFormat(bezeichnungZelle, Word.WdParagraphAlignment.wdAlignParagraphRight, False)
        bezeichnungZelle.Range.Text = feldBezeichnung
        zellenOffset = 1
      End If
      datenZelle = wordTabelle.Cell(wordZeile.Index, spalte.actSpaltenNr + zellenOffset)
      ' Formatierung der Datenzelle
      setZellFormat(datenZelle, spalte.getAusrichtung, spalte.actFett)
      ' After the loop, spaltenPlatzhalter holds the last field's placeholder, which with one
      ' field is the only one.
      If Not spaltenPlatzhalter Is Nothing AndAlso spaltenPlatzhalter.istBild AndAlso spalte.actFelder.Count = 1 Then
        'Bildersetzung, da bei "Einzelbildern" keine Mehrfachzeile definiert werden kann
        datenZelle.Range.Text = ""
        bildPfad = getBildDateiPfad(platzhalter.actApplikation, nzStr(spaltenPlatzhalter.getValue))
        ' If no file path is found, the cell stays empty.
        If bildPfad <> "" Then
          bild = datenZelle.Range.Document.InlineShapes.AddPicture(bildPfad, False, True, datenZelle.Range)
          If bildBreite > 0 Then
            ' ggf. auf Bildbreite skalieren
            bildRatio = bildBreite / bild.Width
          End If
          bild.Width *= bildRatio
          bild.Height *= bildRatio
        End If
      Else
        'Inhalt
        datenZelle.Range.Text = zelleninhalt
      End If

    Catch ex As Exception
      showError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' fügt eine Zeile mit den Summen ein
  ''' </summary>
  ''' <param name="tabelle">Tabelle, in die die Zeile eingefügt wird</param>
  ''' <param name="gesamtSumme">bei True die Gesamtsumme einfügen, ansonsten Gruppensumme auslassen</param>
  ''' <param name="zeilenAuflistung">Auflistung der Word-Zeilen</param>
  ''' <returns>True wenn erfolgreich</returns>
  Private Function insertSummenZeile(ByVal tabelle As Word.Table, ByVal gesamtSumme As Boolean, ByVal zeilenAuflistung As Collection) As Boolean
    Dim spaltenDef As ClassBerichtsSpalte
    Dim spaltenNr As Int32
    Dim zelle As Word.Cell
    Dim wert As Double
    Dim zeilenDef As ClassZeilenTyp
    Dim typ As typWordZeile
    insertSummenZeile = False
    Try
      ' Bei Spalten mit Summierung eintragen
      If hatSummenSpalten() = False Then
        insertSummenZeile = True
        Exit Try
      End If
      '' Summenzeile einfügen
      tabelle.Rows.Add()
      ' spaltenNr holds the number of the new last row, not a column.
      spaltenNr = tabelle.Rows.Count
      If gesamtSumme Then
        typ = typWordZeile.gesamtSumme
      Else
        typ = typWordZeile.gruppenSumme
      End If
      zeilenDef = New ClassZeilenTyp(typ, spaltenNr)
      For Each spaltenDef In actSpalten
        If spaltenDef.actSummierbar Then
          ' The summable column numbers are kept with the row so that setTabellenFormat can merge
          ' the empty cells between the sums.
          zeilenDef.actSummenspalten.Add(spaltenDef.actSpaltenNr)
          If gesamtSumme Then
            wert = spaltenDef.actGesamtSumme
          Else
            wert = spaltenDef.actGruppenSumme
          End If
          ' Formatierung
          zelle = tabelle.Cell(spaltenNr, spaltenDef.actSpaltenNr)
          setZellFormat(zelle, Word.WdParagraphAlignment.wdAlignParagraphRight, True)
          ' Inhalt
          zelle.Range.Text = dataToString(wert, spaltenDef.getDatentyp)
        End If
      Next
      zeilenAuflistung.Add(zeilenDef)

      insertSummenZeile = True
    Catch ex As Exception
      showError(ex)
    End Try
  End Function

  ''' <summary>
  ''' liefert die Info, ob mindestens eine Spalte summierbar ist
  ''' </summary>
  ''' <returns>True bei mindestens einer Summierbaren Zeile, sonst False</returns>
  Private Function hatSummenSpalten() As Boolean
    Dim returnval As Boolean = False
    Try
      For Each spaltenDef As ClassBerichtsSpalte In actSpalten
        If spaltenDef.actSummierbar Then
          returnval = True
          Exit For
        End If
      Next spaltenDef
    Catch ex As Exception
      showError(ex)
    End Try
    Return returnval
  End Function

  ''' <summary>
  ''' setzt alle Summen (und optional auch Gesamt-Summen) auf Nullwerte zurück
  ''' </summary>
  ''' <param name="inklGesamtsumme">bei True werden auch die Gesamtsummen mit gesetzt</param>
  Private Sub resetSummen(ByVal inklGesamtsumme As Boolean)
    Dim spaltenDef As ClassBerichtsSpalte
    Try
      For Each spaltenDef In actSpalten
        If spaltenDef.actSummierbar Then
          spaltenDef.actGruppenSumme = 0
          If inklGesamtsumme Then
            spaltenDef.actGesamtSumme = 0
          End If
        End If
      Next
    Catch ex As Exception
      showError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Einfügen aller Eigenschaften als Spalten, die nicht noReport gesetzt haben und nicht an das Relationsfeld gebunden sind
  ''' </summary>
  Private Sub insertSpaltenDynamisch()
    Dim eigenschaften As Collection
    Dim eigenschaft As ClassObjektEigenschaft
    Dim neueSpalte As ClassBerichtsSpalte
    Dim spaltenNr As Int32
    Dim definitionsBezeichnung As String
    Try
      If actDefinition Is Nothing Then Exit Sub
      ' The Spalte= lines read in init are discarded here.
      actSpalten.Clear()
      'Da immer eine Spalte für die zugehörige Nr. eingefügt wird, bei optional zugewiesener Nummerierungsspalte aus
      If actOhneNummerierung Then
        spaltenNr = 1
      Else
        spaltenNr = 2
      End If
      eigenschaften = actDefinition.getListeEigenschaften
      For Each eigenschaft In eigenschaften
        'alle Eigenschaften (wo nicht noReport gesetzt ist und die Relationseigenschaften nicht herangezogen werden)
        If eigenschaft.actNoReport = False And eigenschaft.actGebundenAn <> actRelationsEigenschaft.actRelationNachFeld Then
          'wenn eine sprechende Definitionsbezeichnung
          If eigenschaft.actInterneBezeichnung = "" Then
            definitionsBezeichnung = eigenschaft.actGebundenAn
          Else
            definitionsBezeichnung = eigenschaft.actInterneBezeichnung
          End If
          neueSpalte = New ClassBerichtsSpalte(eigenschaft.actBezeichnung,
                                               definitionsBezeichnung,
                                               eigenschaft.actDatenHervorgehoben,
                                               eigenschaft.isSummierbar,
                                               eigenschaft.actDatentypUser,
                                               False, spaltenNr)
          actSpalten.Add(neueSpalte)
          spaltenNr += 1
        End If
      Next
    Catch ex As Exception
      showError(ex)
    End Try
  End Sub

End Class
