' Applies a set of replacement conditions to every record delivered by a record streamer and
' counts how many records were saved with changes. doFindReplace checks the change right and that
' at least one condition exists, then pulls records until end of stream and passes each one to
' ersetzenZeile. For each condition, ersetzenZeile finds the bound field and takes the new value
' from the literal value, from the formula text "null", or from evaluating a placeholder formula.
' It saves the record once, and only if a condition applied. An unknown field, a failed formula, a
' stream error or a refused continue ends the whole run with False.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Windows
Imports elteTra

Public Module ModulErsetzung


    '''--------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Daten ersetzen </summary>
    '''--------------------------------------------------------------------------------------------------
    Public Function doFindReplace _
         (fortschritt As ClassFortschritt, applikation As ClassApplikation, recordstreamer As ClassObjektRecordStreamer, def As ClassObjektDefinition, _
          ersetzungsBedingungen As ClassBedingungen, ersetzungsInfo As String, ByRef countÄnderungen As Integer) As Boolean

        Dim record As ClassObjektRecord
        Dim ok As Boolean
        Dim i As Integer
        Dim count As Integer
        Dim rc As ClassRecordStreamer.ergNext
        Dim ersetzInfo As String

        record = Nothing
        doFindReplace = False

        Try

            ' Set to 0 before the checks, so the caller also reads 0 after an early exit.
            countÄnderungen = 0

            ' *** Prüfen, ob Bearbeitungsrecht besteht
            If Not applikation.getRechtÄndern(def) Then
                ModulMeldung.aBMsgBox("Sie besitzen kein Änderungrecht für '{Info1}'", def.actBezeichnung, "", "", False, MessageBoxImage.None, False)
                Exit Function
            End If

            If ersetzungsBedingungen.actBedingungen.Count = 0 Then
                ModulMeldung.aBMsgBox("Keine Ersetzungen vorhanden", "", "", "", False, MessageBoxImage.None, False)
                Exit Function
            End If


            ' The protocol text is cut to 50 characters: "Ersetzung: " takes 11, which leaves 39
            ' for the caller's info.
            ersetzInfo = Left("Ersetzung: " & ersetzungsInfo, 50)

            ' fortschritt is used without a Nothing check, so callers must pass one.
            count = recordstreamer.count
            fortschritt.setCount(count)

            Do
                ' End of stream ends the loop normally, an error result returns False, and any
                ' other result is treated as a delivered record.
                rc = recordstreamer.nextRecord(record)
                Select Case rc
                    Case ClassRecordStreamer.ergNext.ergEof
                        Exit Do

                    Case ClassRecordStreamer.ergNext.ergError
                        Exit Function

                    Case Else
                        ' i counts delivered records and is used only for the progress text.
                        i = i + 1

                        ' *** Aktualisieren: Fortschritt
                        ok = fortschritt.update(i, "Datensatz: " & i & "/" & count, 0)
                        If Not ok Then
                            Exit Function
                        End If

                        ' *** Daten ersetzen
                        ok = ersetzenZeile(record, ersetzungsBedingungen, countÄnderungen, ersetzInfo)
                        If Not ok Then Exit Function
                End Select
            Loop

            doFindReplace = True

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function


    '''--------------------------------------------------------------------------------------------------
    ''' <summary>
    '''   Zeile ersetzen </summary>
    '''--------------------------------------------------------------------------------------------------
    Private Function ersetzenZeile(zeile As ClassObjektRecord, bedingungen As ClassBedingungen, ByRef countÄnderungen As Integer, protokollInfo As String) As Boolean

        Dim bedingung As ClassBedingung
        Dim feld As ClassObjektEigenschaft
        Dim wert As Object
        Dim platzhalterErsetzen As ClassPlatzhalterErsetzen
        Dim typ As ModulDatentypen.dbFeldTyp
        Dim geändert As Boolean

        geändert = False
        ersetzenZeile = False

        Try

            ' A single placeholder evaluator is created per record and shared by all of its
            ' conditions.
            platzhalterErsetzen = New ClassPlatzhalterErsetzen(zeile.actApplikation, Nothing)

            For Each bedingung In bedingungen.actBedingungen
                ' The field is looked up by the name the condition is bound to; an unknown name
                ' shows a message and stops the whole run.
                feld = zeile.actDefinition.findEigenschaft(bedingung.actGebundenAn, True)
                If feld Is Nothing Then
                    ModulMeldung.aBMsgBox("Ungültige Ersetzungsfeld '{Info1}'", bedingung.actGebundenAn, "", "", False, MessageBoxImage.None, False)
                    Exit Function
                End If

                typ = feld.actDatentypUser
                ' A condition applies when its literal value is not null for the field's type or
                ' when a formula is given; otherwise it is skipped.
                If Not ModulDatentypen.isNull(bedingung.actErsetzenWert, typ) Or bedingung.actErsetzenFormel <> "" Then
                    If bedingung.actErsetzenFormel = "" Then
                        ' *** Wert über Wert
                        wert = bedingung.actErsetzenWert
                    ElseIf bedingung.actErsetzenFormel = "null" Then
                        ' Wert soll auf Null gesetzt werden
                        wert = Nothing
                    Else
                        ' *** Wert über Formel
                        wert = Nothing
                        ' The formula is evaluated against the current record with placeholders in
                        ' { }; typ is passed by reference and may come back changed.
                        If Not platzhalterErsetzen.evalFeldFormel(bedingung.actErsetzenFormel, zeile, Nothing, feld.actDatentypUser, typ, wert, feld.actBezeichnung, "{", "}") Then Exit Function
                    End If

                    ' When typ comes back as typUnbekannt the field is not set, but the record
                    ' still counts as changed.
                    If typ <> ModulDatentypen.dbFeldTyp.typUnbekannt Then
                        zeile.setValue(feld, wert, True)
                    End If
                    geändert = True
                End If

            Next bedingung

            ' The record is saved once, after all conditions, and only if one of them applied; a
            ' failed save asks whether to continue, where Yes goes on without counting the record
            ' and No ends the run.
            If geändert Then
                ' *** Neuen Wert
                If Not zeile.update(protokollInfo, True, False, False, False) Then
                    If ModulMeldung.aBMsgBoxX("Fortfahren?", MessageBoxButton.YesNo, MessageBoxResult.Yes, "", "", "", "", False, MessageBoxImage.None, False) = MessageBoxResult.No Then
                        Exit Function
                    End If
                Else
                    countÄnderungen = countÄnderungen + 1
                End If
            End If

            ersetzenZeile = True

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

    End Function

End Module
