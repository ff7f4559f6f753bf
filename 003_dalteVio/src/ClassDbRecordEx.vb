Imports elteTra

''' <summary>
''' Eine Klasse, die einen Datensatz repräsentiert, der durch den Benutzer veränderbar ist. Geänderte und neu eingegebene Benutzerwerte
''' werden registriert, dadurch ist deren Ermittlung auch nach mehreren Benutzereingaben problemlos möglich
''' Diese kapselt dabei ClassDbRecord und sorgt dafür dass nur die vom Benutzer gesetzten Werte auch als gesetzt geführt werden
''' Es wird automatisch z.B. davon ausgegangen, dass neue Datensätze alle als gesetzt geführt werden
''' </summary>
Public Class ClassDbRecordEx
    ''' <summary>
    ''' Der zugeordnete Datensatz Record
    ''' </summary>
    Public actRecord As ClassDbRecord

    ''' <summary>
    ''' Enthält die gebunden an-Namen der geänderten Felder in Kleinbuchstaben
    ''' </summary>
    Public actChangeFields As New Collection

    ''' <summary>
    ''' Wird auf true gesetzt, wenn alle Werte als geändert angesehen, und somit als Ganzes gespeichert werden müssen.
    ''' Dies trifft für neue Datensätze zu 
    ''' </summary>
    Public actChangedAll As Boolean = False


    ''' <summary>
    ''' The record is held by reference, so every setValue here writes straight into the caller's
    ''' ClassDbRecord.
    ''' </summary>
    Sub New(ByVal [record] As ClassDbRecord)
        Me.actRecord = [record]
    End Sub

    ''' <summary>
    ''' Setzt einen Wert
    ''' </summary>
    ''' <param name="gebundenAn">Name des Feldes</param>
    ''' <param name="wert">Wert</param>
    ''' <returns>True wenn erfolgreich, 
    ''' </returns>
    ''' <remarks>
    ''' Setzt einen Wert. Sofern er sich geändert hat, wird das Feld als geändert markiert
    ''' </remarks>
    Public Function setValue(ByVal gebundenAn As String, ByVal wert As Object, Optional ByVal checkVorhanden As Boolean = True) As Boolean
        Dim erg As Boolean = False
        Try
            ' erst nachsehen ob es überhaupt Änderungen gibt, unabhängig von Type des Datensatzes
            If (Not Me.actRecord.actIstNeu) Then
                ' For existing records both sides are compared as strings via nzStr, so a value
                ' whose string form is unchanged is not recorded as a change. New records skip
                ' this check, and every set marks the field.
                If StrComp(nzStr(Me.actRecord.getValue(gebundenAn, checkVorhanden)), nzStr(wert)) = 0 Then
                    ' kein Wert geändert
                    Exit Try
                End If
            End If

            ' The value is set before the field is marked, so if setValue throws, the field stays
            ' unmarked.
            Me.actRecord.setValue(gebundenAn, wert, checkVorhanden)
            Me.setChanged(gebundenAn)
            erg = True

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return erg

    End Function
    ''' <summary>
    ''' Holt einen Wert
    ''' </summary>
    ''' <param name="gebundenAn">Name des Feldes</param>
    ''' <returns>Wert
    ''' </returns>
    ''' <remarks>
    ''' Ruft nur die Methode ab
    ''' </remarks>
    Public Function getValue(ByVal gebundenAn As String, Optional ByVal checkExist As Boolean = True) As Object
        Dim erg As Object = Nothing
        Try
            erg = Me.actRecord.getValue(gebundenAn, checkExist)
        Catch ex As Exception
            showError(ex)
        End Try
        Return erg
    End Function


    ''' <summary>
    ''' Verizeichnet geänderte Felder
    ''' </summary>
    ''' <param name="gebundenAn">Name des Feldes</param>
    ''' <remarks>
    ''' Ein Feld, welches nicht im Datensatz vorhanden ist, kann gleichwohl zugewiesen werden
    ''' Vorsicht: Keine Prüfung, ob das Feld wirklich geändert wurde
    ''' </remarks>
    Public Sub setChanged(ByVal gebundenAn As String)
        Try
            ' Zur Sicherheit in Kleinbuchstaben
            gebundenAn = gebundenAn.ToLower

            ' Collection.Add throws on an existing key, so each field name is stored only once.
            If (Not Me.actChangeFields.Contains(gebundenAn)) Then
                Me.actChangeFields.Add(gebundenAn, gebundenAn, Nothing, Nothing)
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub


    Public Function istChanged() As Boolean

        Dim erg As Boolean = False
        Try

            ' actChangedAll is never set to True in this class. Callers set it to force a full
            ' save.
            erg = Me.actChangedAll _
                    OrElse Me.actChangeFields.Count > 0

        Catch ex As Exception
            showError(ex)
        End Try

        Return erg

    End Function

    Public Function istNeu() As Boolean
        Dim erg As Boolean = False

        Try
            erg = Me.actRecord.actIstNeu
        Catch ex As Exception
            showError(ex)
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Returiert einen neuen Datensatz, der ausschließlich alle geänderten Werte enthält
    ''' </summary>
    ''' <returns>
    ''' Ein Datensatz, nothing bei Fehler
    ''' </returns>
    ''' <remarks>
    ''' Ist der Datensatz neu, so wird der komplette Datensatz zurückgegeben
    ''' </remarks>
    Public Function getUpdateRecord(Optional ByVal protokollInfo As String = "") As ClassDbRecord
        Dim erg As ClassDbRecord = Nothing
        Try


            ' The copy keeps the new-record flag, so it is stored as an insert or an update just
            ' like the source.
            erg = New ClassDbRecord(Me.actRecord.actIstNeu)

            If Me.actRecord.actIstNeu _
                    Or Me.actChangedAll Then
                ' bei neuem Datenstatz alle Felder übernehmen inkl system_ID
                For Each feld As ClassDbFeld In Me.actRecord.actFelder.Values
                    ' The '#' filter applies to the full copy and also to the names in
                    ' actChangeFields.
                    If feld.actGebundenAn.StartsWith("#") Then
                        ' nur echte DbFelder übernehmen
                        Continue For
                    End If
                    erg.setValue(feld.actGebundenAn, feld.actWert, False)
                Next
            Else

                Dim gebundenAn As String

                For Each gebundenAn In Me.actChangeFields
                    ' Names come in lower case from setChanged and are read back with checkExist
                    ' True.
                    If gebundenAn.StartsWith("#") Then
                        ' nur echte DbFelder übernehmen
                        Continue For
                    End If
                    erg.setValue(gebundenAn, Me.actRecord.getValue(gebundenAn), False)
                Next
            End If
            ' nun immer die system_ID setzen, ist bei geänderten Datensätzen erforderlich
            ' Bei neuen Datensätzen die temporäre ID
            erg.setValue("system_ID", Me.actRecord.getValue("system_ID", True), False)

            ' This is written even when protokollInfo is empty, so the field is always part of the
            ' update.
            erg.setValue("system_last_change_info", protokollInfo, False)

        Catch ex As Exception
            showError(ex)
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' übernimt einen Wert von 
    ''' </summary>
    ''' <param name="recordVon">Ouell-Datensatz wenn Record, dann dessen Primärname</param>
    ''' <param name="gebundenAn">Name des Feldes</param>
    ''' <remarks>
    ''' Es wird nur der Wert übernommen
    ''' </remarks>
    Public Sub copyValueFrom(ByVal recordVon As ClassDbRecord, ByVal gebundenAn As String)
        Try
            ' Wert zuweisen, dies speichert auch, dass der Wert geändert wurde
            Me.setValue(gebundenAn, recordVon.getValue(gebundenAn))
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' setzt alle Changes zurück, die Werte sind nicht geändert
    ''' </summary>
    Public Sub resetChanges()
        Try
            ' Only the change tracking is reset. The values in actRecord keep their edited state.
            Me.actChangeFields = New Collection
            Me.actChangedAll = False
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

End Class
