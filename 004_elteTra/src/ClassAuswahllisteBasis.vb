' Base for selection lists. A subclass loads the records through getListeEx, and getListe calls it
' under a lock and, by default, caches the result. findEintrag and codeToString then look values
' up in that cached list. The constructor fixes which record fields hold the display text, the
' code and the last-use time. An empty code field makes the list uncoded, and lookups then match
' on text instead. Option Compare Text makes every string comparison in this file
' case-insensitive.
Option Compare Text

Public MustInherit Class ClassAuswahllisteBasis

    Public actMasken As ClassMasken
    Public actDatentyp As dbFeldTyp
    ''' <summary>
    '''Feld, welches der Codierung zugeordnet wird (z.B. "text" in der Liste "Anrede")
    ''' </summary>
    ''' <remarks></remarks>
    Public actInfoFeld As String
    ''' <summary>
    '''Feld, welches die Kodierung enthält. Ist leer, falls die Liste nicht kodiert ist
    ''' </summary>
    ''' <remarks></remarks>
    Public actCodeFeld As String
    ''' <summary>
    '''Feld, welches zur Sortierung nach letzter Nutzung führt
    ''' </summary>
    ''' <remarks></remarks>
    Public actLastUseAtFeld As String
    ''' <summary>
    '''Selektion für innere Tabelle. Wird in getEinträge berücksichtigt.
    ''' </summary>
    ''' <remarks></remarks>
    Public actSelektion As String = ""

    ''' <summary>
    '''Sortierung für innere Tabelle. Wird in getEinträge berücksichtigt.
    ''' </summary>
    ''' <remarks></remarks>
    Public actSortierung As String = ""


    ''' <summary>
    ''' When False, getListe calls getListeEx on every call instead of reusing actListe.
    ''' </summary>
    Private actCacheListe As Boolean


    ''' <summary>
    ''' Cache filled by getListe. It stays Nothing until a load returns a list, so a failed load is
    ''' retried on the next call.
    ''' </summary>
    Protected actListe As ClassDbRecordList = Nothing


    ''' <summary>
    ''' Loads the records for one selection; getListe always passes actSelektion.
    ''' </summary>
    Public MustOverride Function getListeEx(ByVal selektion As String) As ClassDbRecordList


    Public Sub New(ByVal masken As ClassMasken,
                   ByVal datentyp As dbFeldTyp,
                   ByVal infoFeld As String,
                   Optional ByVal codeFeld As String = "",
                   Optional ByVal lastUseAtFeld As String = "",
                   Optional ByVal selektion As String = "",
                   Optional ByVal sortierung As String = "",
                   Optional ByVal cacheListe As Boolean = True)

        actMasken = masken
        actDatentyp = datentyp
        actInfoFeld = infoFeld
        actCodeFeld = codeFeld
        actLastUseAtFeld = lastUseAtFeld
        actSelektion = selektion
        actSortierung = sortierung

        actCacheListe = cacheListe
    End Sub

    Public Function getListe() As ClassDbRecordList
        Dim ret As ClassDbRecordList = Nothing

        Try

            ' Locking the instance lets only one caller load at a time, so parallel first calls
            ' don't load the list twice.
            SyncLock Me
                If actListe Is Nothing Or Not actCacheListe Then
                    actListe = getListeEx(actSelektion)
                End If
            End SyncLock

            ' Callers get the cached list object itself, the same reference on every call until
            ' the next reload.
            ret = actListe

        Catch ex As Exception
            showError(ex, , )
        End Try

        Return ret
    End Function
    Public ReadOnly Property actKodiert As Boolean
        Get
            Return actCodeFeld <> ""
        End Get
    End Property

    ''' <summary>
    ''' Returns "" for Nothing and, after a message, for an uncoded list. Otherwise the record whose
    ''' code matches supplies its info field: code "2" on a record with info "Frau" gives "Frau",
    ''' while an unknown code "9" comes back as "9".
    ''' </summary>
    Public Function codeToString(ByVal wert As Object) As String
        Dim ret As String = ""

        Try
            If wert Is Nothing Then Exit Try

            If actCodeFeld = "" Then
                aBMsgBox("codeToString nur für kodierte Liste")
                Exit Try
            End If

            Dim eintrag As ClassDbRecord = findEintrag(wert, "")

            If eintrag Is Nothing Then
                ret = nzStr(wert)
            Else
                ret = nzStr(eintrag.getValue(actInfoFeld))
            End If


        Catch ex As Exception
            showError(ex, , )
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Returns the first match, or Nothing. Coded lists compare wert with the code field as strings
    ''' and ignore info; uncoded lists compare info with the info field. Text comparison makes both
    ''' case-insensitive, so "frau" finds "Frau".
    ''' </summary>
    Public Function findEintrag(ByVal wert As Object, ByVal info As String) As ClassDbRecord
        Dim ret As ClassDbRecord = Nothing
        Try

            Dim liste As ClassDbRecordList = getListe()
            If liste Is Nothing Then Exit Try

            For Each eintrag As ClassDbRecord In liste

                If actCodeFeld <> "" Then
                    If nzStr(wert) <> nzStr(eintrag.getValue(actCodeFeld)) Then
                        Continue For
                    Else
                        ret = eintrag
                        Exit For
                    End If
                Else
                    If info = nzStr(eintrag.getValue(actInfoFeld)) Then
                        ret = eintrag
                        Exit For
                    End If
                End If
            Next


        Catch ex As Exception
            showError(ex, , )
        End Try

        Return ret
    End Function

End Class
