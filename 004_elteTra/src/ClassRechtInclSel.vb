Option Compare Text

''' <summary>
''' A right plus an optional user filter whose placeholders are resolved per user.
''' </summary>
Public Class ClassRechtInclSel
    Public actID As String
    Public actRecht As ClassRecht
    Private actRechtUserSelektion As String = ""

    Public Sub New(ByVal ID As String, ByVal recht As ClassRecht, ByVal selektion As String)
        Try
            actID = ID
            actRecht = recht
            actRechtUserSelektion = selektion
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    'returns actRechtUserSelektion
    'if rechtuserSelektion has platzhalterText "{...undAndereFelder...}", dann wird dieses von der Platzhalterfunktion erstz
    Public Function getRechtUserSelektion(ByVal datenordnerBenutzer As ClassDatenordnerBenutzerServer) As String
        Dim objektDefinition As ClassObjektDefinition
        Dim rueck As String = ""
        Dim objektDaten As ClassDbRecord = Nothing
        Dim buffer As String

        Try
            ' Text without "{" is returned unchanged, with no record loaded.
            buffer = actRechtUserSelektion
            If InStr(buffer, "{") <> 0 Then
                objektDefinition = datenordnerBenutzer.actDatenordnerZugriff.getObjektDefinition(IDObjektMitarbeiterVermittler, True)
                ' If the definition or the record can't be loaded, the result is "", not the
                ' unresolved text.
                If objektDefinition Is Nothing Then Exit Try

                'wegen Verwendung als Platzhalter muss objektDaten geladen werden
                If Not datenordnerBenutzer.actDatenordnerZugriffServer.actDbInterface.loadRecord(objektDaten, objektDefinition.actTableName, datenordnerBenutzer.actBenutzer.actIDMitarbeiter, "*", "system_ID", dbFeldTyp.typText, True) Then Exit Try

                'erstmal den zu sparenden Text bereinigen auf Platzhalter, die von meinBenutzer abgeleitet werden
                buffer = textErsetzen(buffer, "{benutzer.", "{", CompareMethod.Text)
                'jetzt verarbeiten der Platzhalter, die aus mitarbeiter kommen und nicht gespeichert werden
                buffer = platzhalterErsetzen(buffer, objektDefinition, objektDaten)

            End If
            rueck = buffer
        Catch ex As Exception
            showError(ex)
        End Try

        Return rueck
    End Function

    'returns true if a userselektion exists
    Public Function hatUserSelektion() As Boolean
        ' Checks the stored text, so this can be true while getRechtUserSelektion returns "".
        Return actRechtUserSelektion <> ""
    End Function

    'copy rechte from vaterrecht that ones in rechtinclsel
    Public Sub erben(ByVal vaterRecht As ClassRechtInclSel)
        'everything in vaterRecht that has "erben" set in myrecht will be replaced
        '(not existing rechte in vaterrecht will be deleted)

        Try
            ' Without a parent, both rights and filter stay as they are.
            If vaterRecht Is Nothing Then Exit Sub
            actRecht.erben(vaterRecht.actRecht)
            ' An own filter always wins; only an empty one takes the parent's.
            If actRechtUserSelektion = "" Then actRechtUserSelektion = vaterRecht.actRechtUserSelektion
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    'returns true if Erben exists
    Public Function checkErbenVorhanden() As Boolean
        'gibt es Erbenrechte?
        Dim istRueck As Boolean = False

        Try
            ' True if any of the four rights is still set to erben.
            istRueck = actRecht.actOpen = typRecht.erben Or
                    actRecht.actInsert = typRecht.erben Or
                    actRecht.actChange = typRecht.erben Or
                    actRecht.actDelete = typRecht.erben
        Catch ex As Exception
            showError(ex)
        End Try

        Return istRueck
    End Function

    'replaces typRecht.erben in current recht with ersetzenDurch
    Public Sub erbenErsetzen(ByVal ersetzenDurch As typRecht)
        Try
            ' Only erben slots are replaced; other values are kept.
            If actRecht.actOpen = typRecht.erben Then actRecht.actOpen = ersetzenDurch
            If actRecht.actInsert = typRecht.erben Then actRecht.actInsert = ersetzenDurch
            If actRecht.actChange = typRecht.erben Then actRecht.actChange = ersetzenDurch
            If actRecht.actDelete = typRecht.erben Then actRecht.actDelete = ersetzenDurch
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Function copy() As ClassRechtInclSel
        Dim kopie As ClassRechtInclSel = Nothing

        Try
            ' actRecht.copy is used because erben and erbenErsetzen change actRecht in place.
            ' Returns Nothing if copying fails.
            kopie = New ClassRechtInclSel(actID, actRecht.copy, actRechtUserSelektion)
        Catch ex As Exception
            showError(ex)
        End Try

        Return kopie
    End Function

End Class
