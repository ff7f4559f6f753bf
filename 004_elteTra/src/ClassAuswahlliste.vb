''' <summary>
''' Klasse für eine dynamische Liste, deren Inhalte sich im Lauf der Benutzung ändern können.
''' </summary>
''' <remarks></remarks>
Public Class ClassAuswahlliste
    Inherits ClassAuswahllisteBasis

    ''' <summary>
    ''' Neither actIDListe nor actName is read in this class. They stay available to
    ''' getAuswahllisteWerte, which getListeEx hands this instance.
    ''' </summary>
    Public actIDListe As String
    Public actName As String

    ''' <summary>
    ''' Only stored; nothing in this class branches on it.
    ''' </summary>
    Public actAutoInsert As Boolean

    Public Sub New(ByVal masken As ClassMasken,
                   ByVal IDListe As String, ByVal name As String,
                   ByVal kodiert As Boolean,
                   ByVal datentyp As dbFeldTyp,
                   ByVal autoInsert As Boolean)

        ' The info and last-use fields are always "name" and "last_use_at". The code field is
        ' "value" only for coded lists, otherwise empty, which makes actKodiert False. Caching
        ' stays on, so getListe loads once and reuses the result.
        MyBase.New(masken, datentyp, _
                   "name", _
                   IIf(kodiert, "value", ""), _
                   "last_use_at")

        actIDListe = IDListe
        actName = name

        actAutoInsert = autoInsert

    End Sub

    ''' <summary>
    ''' Änderung der Kodierung
    ''' </summary>
    ''' <param name="kodiert"></param>
    ''' <remarks></remarks>
    Public Sub setKodiert(ByVal kodiert As Boolean)
        Try

            ' The cached actListe is not reloaded. findEintrag reads actCodeFeld on every pass, so
            ' lookups switch between code and text matching at once, on the records already
            ' loaded.
            actCodeFeld = IIf(kodiert, "value", "")

        Catch ex As Exception
            showError(ex, , )
        End Try
    End Sub

    Public Overrides Function getListeEx(ByVal selektion As String) As ClassDbRecordList
        Dim ret As ClassDbRecordList = Nothing

        Try
            ' On an exception this returns Nothing, so getListe leaves its cache empty and tries
            ' again on its next call.
            ret = actMasken.actDatenordnerZugriff.getAuswahllisteWerte(Me, selektion)
        Catch ex As Exception
            showError(ex, , )
        End Try

        Return ret
    End Function


    ''' <summary>
    ''' Counts entries whose last_use_at value is not Nothing; an unavailable list gives 0.
    ''' </summary>
    Public Function getAnzahlSelbstErlernt() As Integer
        Dim ret As Integer = 0

        Try

            Dim liste As ClassDbRecordList = getListe()
            If liste Is Nothing Then Exit Try

            For Each eintrag As ClassDbRecord In liste
                If eintrag.getValue(actLastUseAtFeld) IsNot Nothing Then
                    ret += 1
                End If
            Next
        Catch ex As Exception
            showError(ex, , )
        End Try

        Return ret
    End Function
    Public Function getÄltestenEintrag() As ClassDbRecord
        Dim aeltesterEintrag As ClassDbRecord = Nothing
        Try

            Dim liste As ClassDbRecordList = getListe()
            If liste Is Nothing Then Exit Try

            Dim aeltesterDate As Date

            For Each eintrag As ClassDbRecord In liste
                ' Entries without a last-use time are skipped. The strict < keeps the earlier
                ' entry on ties, so times 5, 3, 3 give the first entry with 3. If no entry has a
                ' time, the result is Nothing.
                Dim lastUseAt As Date? = eintrag.getValue(actLastUseAtFeld)
                If lastUseAt IsNot Nothing Then
                    If aeltesterEintrag IsNot Nothing Then
                        aeltesterDate = CDate(aeltesterEintrag.getValue(actLastUseAtFeld))
                        If lastUseAt < aeltesterDate Then
                            aeltesterEintrag = eintrag
                        End If
                    Else
                        aeltesterEintrag = eintrag
                    End If

                End If
            Next
        Catch ex As Exception
            showError(ex, , )
        End Try

        Return aeltesterEintrag
    End Function
End Class
