Option Compare Text

Imports elteTra
Imports elteTra.ModulHilfen
Imports elteTra.ModulDatensatz
Imports elteTra.ModulMeldung
Imports elteTra.ModulKonstanten
Imports elteTra.ModulWertemenge
Imports elteTra.ModulSonstiges
Imports elteTra.ModulObjektDefinition
Imports elteTra.ModulDatentypen
Imports elteTra.ModulTabellenDefinition
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ClassWpfMessage

Public Module ModulPlatzhalter


    Public Const benutzerPlatzhalter As String = "Benutzer" ' wird auch im Konfigurationsdialog benötigt, darum per Konstante geregelt

    Public Const databaseOptionsPlatzhalter As String = "Datenbank-Optionen"
    Public Const userOptionsPlatzhalter As String = "Benutzer-Optionen"
    Public Const localDatabaseOptionsPlatzhalter As String = "Lokale Datenbank-Optionen"
    Public Const localOptionsPlatzhalter As String = "Lokale Optionen"

    ''' <summary>
    ''' hier wird eine Formel ausgewertet
    ''' </summary>
    ''' <param name="applikation">die Applikation</param>
    ''' <param name="formel">die Formel</param>
    ''' <param name="erg">B:das Ergebnis</param>
    ''' <returns>True=ohne Fehler/False=mit Fehler</returns>
    ''' <remarks></remarks>
    Public Function eval(ByVal applikation As ClassApplikation, ByVal formel As String, ByRef erg As Object) As Boolean
        ' On False, erg is left unchanged, so callers must not use it.
        eval = False
        Dim rec As ClassDbRecord = Nothing
        Try
            ' die Formel aus der Tabelle 'dummy' eine Formel ausführen
            If Not applikation.loadSystemRecord(rec, "formula_dummy", formel & " AS Ergebnis", "", "", True) Then Exit Function
            ' das berechnete Feld zurückgeben
            If (rec Is Nothing) Then
                ' A successful load that still returns no record counts as an evaluation error.
                ' The formula is shown in the message.
                aBMsgBox("Fehler bei der Auswertung der Formel '{Info1}'", formel, "", "", False, System.Windows.MessageBoxImage.None, False)
                Exit Function
            End If
            ' The name must match the "AS Ergebnis" alias that was appended to the formula in the
            ' query.
            erg = rec.getValue("Ergebnis", True)
            Return True
        Catch ex As Exception
            showError(ex, 0, "") ' Systemfehlermeldungen
            Exit Function ' Funktion wurde nicht positiv abgearbeitet
        End Try
    End Function


    ''' <summary>
    ''' den Platzhalter bzw ein Stück des Platzhalter zerlegen.
    ''' Als Ergebnis kommt ein evt Feldname, eine evt ZeilenNr bzw auch ein UnterPlatzhalter zurück.
    ''' Dieses Zerlegen des Platzhalters geschieht schrittweise. Solange noch ein UnterPlatzhalter da ist, so lange
    ''' können noch weitere Informationen zerlegt werden.
    ''' </summary>
    ''' <param name="platzhalter">der Platzhalter bzw Rest-Platzhalter</param>
    ''' <param name="feld">B:das Feld des PLatzhalters</param>
    ''' <param name="zeilenNr">B:die Zeilen-Nr des PLatzhalters</param>
    ''' <param name="unterPlatzhalter">B:der unterPlatzhalter, falls vorhanden</param>
    ''' <returns>True=erfolgreich ausgewertet, Fale=sonst Fehler bei der Auswertung</returns>
    ''' <remarks></remarks>
    Public Function zerlegePlatzhalter(ByVal platzhalter As String, ByRef feld As String, ByRef zeilenNr As Integer, ByRef unterPlatzhalter As String) As Boolean
        ' The outputs are reset before parsing. When False is returned, feld may already hold a
        ' parsed name, so callers must check the result before using the outputs.
        zerlegePlatzhalter = False
        Try
            ' alle Parameter zurücksetzen
            feld = ""
            zeilenNr = 0
            unterPlatzhalter = ""

            Dim positionBis As Integer

            ' 1.Schritt: evt. einen Feldnamen vom Platzhalter trennen
            ' = der Platzhalter beginnt mit einem "["
            ' -> dann ist das Ende des Feldnamens die  nächste "]" die von links gesehen kommt
            If Left(platzhalter, 1) = "[" Then ' = Platzhalter beginnt mit einem "["
                ' Only the first "]" ends the field name, so a bracketed name cannot contain "]"
                ' itself. "[]" gives an empty field name, and "[Kunde Name](3).Ort" gives "Kunde
                ' Name" with "(3).Ort" left over.
                positionBis = InStr(platzhalter, "]", vbTextCompare)
                If positionBis = 0 Then Exit Function ' = Fehler bei der Auswertung
                ' - den FeldName extrahieren
                feld = Mid(platzhalter, 2, positionBis - 2)
                ' - jetzt ist das erste Feld auswertet, der RestPlatzhalter kann den nächsten Schritten zugeführt werden
                platzhalter = Mid(platzhalter, positionBis + 1)
            Else
                ' wenn der PLatzhalter nicht mit einem "[" beginnt, so steht zunächst einmal der Feldname darin, bis an der
                ' nächsten Stelle die ersten der Zeichen "(" oder "." ist.
                ' -> oder der Platzhalter enthält weder eine klammer noch einen Punkt, dann besteht keine Zeilen-Nr und kein unterplatzhalter

                Dim posKlammer As Integer = InStr(platzhalter, "(", vbTextCompare)
                Dim posPunkt As Integer = InStr(platzhalter, ".", vbTextCompare)
                ' With neither "(" nor ".", the whole text is the field name, and zeilenNr stays
                ' 0.
                If posKlammer = 0 And posPunkt = 0 Then
                    ' - der Platzhalter enthält weder eine Zeilen-Nr., noch einen unterplatzhalter
                    ' -> ist schon alles erledigt, kein Punkt mehr frei
                    feld = platzhalter
                    platzhalter = ""
                Else
                    ' Whichever of "(" and "." comes first ends the field name.
                    ' "Position(2).Preis" gives field "Position" and rest "(2).Preis", which
                    ' parses to row 2 and unterPlatzhalter "Preis". In "Feld.Sub(2)", "Sub(2)"
                    ' stays inside unterPlatzhalter for the next call.
                    If posKlammer = 0 Then
                        ' der Platzhalter hat keine Definition einer Zeilen-Nr.-> der Anfang des unterPlatzhalter, also der Punkt
                        ' muss als Ende des FeldNamens gelten (-1)
                        positionBis = posPunkt
                    ElseIf posPunkt = 0 Then
                        ' kein Punkt vorhanden, also alles bis zur Klammer kommt in das Feld
                        positionBis = posKlammer
                    Else
                        ' beides ist vorhanden, die Klammer oder der Punkt wars zuerst? = kleine Zahl gewinnt
                        positionBis = MinimumInt(posKlammer, posPunkt)
                    End If
                    ' den feldNamen eintragen
                    feld = Left(platzhalter, positionBis - 1)
                    ' den RestPlatzhalter den weiteren Schritten zuführen
                    platzhalter = Mid(platzhalter, positionBis)
                End If
            End If

            ' 2.Schritt: 
            ' 2.1. evt. eine ZeilenNr auslesen
            ' 2.2. evt. einen unterPlatzhalter extrahieren -> der Beginn des unterPlatzhalters ist immer ein
            '      Punkt

            ' wenn beides fehlt ist der Platzhalteranteil "leer" und fertig.
            If platzhalter <> "" Then
                ' die ZeilenNr geht vor dem unterPlatzhalter
                If Left(platzhalter, 1) = "(" Then
                    ' A non-numeric or empty row number such as "()" makes CInt throw. The error
                    ' is shown through showError, and the function returns False.
                    positionBis = InStr(platzhalter, ")", vbTextCompare)
                    If positionBis = 0 Then Exit Function
                    ' - die Zahl fummeln
                    zeilenNr = CInt(Mid(platzhalter, 2, positionBis - 2))
                    ' ich kann den PlatzhalterRest um die ZahlDefiniton reduzieren
                    platzhalter = Mid(platzhalter, positionBis + 1)
                End If
                ' evt. einen unterPlatzhalter parken
                If platzhalter <> "" Then
                    ' After the field name and an optional row number, only a dot may follow.
                    ' Input like "Feld(2)x" or "[Feld]x" is rejected.
                    If Left(platzhalter, 1) <> "." Then Exit Function
                    unterPlatzhalter = Mid(platzhalter, 2)
                End If
            End If
            Return True ' = erfolgreich bis zum Ende abgearbeitet
        Catch ex As Exception
            showError(ex, 0, "") ' Systemfehlermeldungen
            Exit Function
        End Try
    End Function


    ''' <summary>
    ''' Hiereine "Spezialvariable" aus der gleichnamigen Tabelle holen und als "Platzhalter" im Standardformat
    ''' für die Auswertung zurückgeben<br/>
    ''' die Spezialformel kann evt von Tabelle zu Tabelle abweichen.
    ''' </summary>
    ''' <param name="applikation">die Applikation</param>
    ''' <param name="def">die Objekt-Definition</param>
    ''' <param name="platzhalter">der Spezial-Platzhalter aus dem Datensatz {Spezial-Formel}"</param>
    ''' <param name="sqlFormel">True=die Formel für einen Sql-Befehl holen/False=Formel werten die Spezial-Formel im Standardformat aus</param>
    ''' <returns>leer=Fehler bei der Auswertung/genormte Formel im Systemformat</returns>
    ''' <remarks>wird in der Definition von Feldern gebraucht</remarks>
    Public Function getSpezialPlatzhalter(ByVal applikation As ClassApplikation, ByVal def As ClassObjektDefinition, ByVal platzhalter As String, Optional ByVal sqlFormel As Boolean = False) As String
        ' An empty string means the lookup or evaluation failed.
        getSpezialPlatzhalter = ""
        Dim rec As ClassDbRecord = Nothing
        Try ' die Formel löst die Funktion aus
            Dim feldName As String
            ' sqlFormel chooses which column of the special table is read, "formulaSql" or
            ' "formula".
            If sqlFormel Then
                feldName = "formulaSql"
            Else
                feldName = "formula"
            End If
            ' Quotes are doubled so that a name or table containing "'" cannot break the filter.
            ' Rows with no table_name apply to every table, and other rows apply only to the
            ' current one.
            Dim filter As String = "(table_name is null OR table_name='" & Replace(def.actTableName, "'", "''") & "') AND name='" & Replace(platzhalter, "'", "''") & "'"
            If Not applikation.loadSystemRecord(rec, "special_substitution_symbols", feldName, filter, "", False) Then Exit Function
            ' Formel aus der SpezialTabelle zurückgeben
            Return nzStr(rec.getValue(feldName, True))
        Catch ex As Exception
            showError(ex, 0, "") ' Systemfehlermeldungen
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Interface zur Abarbeitung der Tabelle dokument_bild<br/>
    ''' hier wird ein Bild aus der Tabelle "dokument_bild" geholt<br/>
    ''' es wird nicht verifiziert ob es unter Umständen mehrer Bilder mit demselben Namen gibt
    ''' </summary>
    ''' <param name="applikation">die Applikation</param>
    ''' <param name="IDDokument">der SchlüsselName des Bildes</param>
    ''' <returns>dateiPfad/Netz-Pfad</returns>
    ''' <remarks></remarks>
    Public Function getBildDateiPfad(ByVal applikation As ClassApplikation, ByVal IDDokument As String) As String
        ' Every failure path returns an empty string, so callers can detect a missing image by
        ' checking for "".
        getBildDateiPfad = ""
        Try
            Dim doku As ClassDokument = applikation.actDokumentenVerwaltung.getDokument(IDDokument)
            ' An unknown document key returns an empty path, and no error message is shown.
            If doku Is Nothing Then Exit Function
            getBildDateiPfad = doku.getDatei(Nothing)
        Catch ex As Exception
            showError(ex, 0, "") ' Systemfehlermeldungen
            Exit Function
        End Try
    End Function

End Module
