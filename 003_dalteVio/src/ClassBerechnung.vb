' Tracks a running amount and builds a readable log of each arithmetic step applied to it. The
' first constructor seeds the amount and logs a starting line. Each arithmetic method saves the
' old amount, updates actBetrag, then calls insertInfo with a formula such as "new=old*factor",
' and insertInfo hands actInfo and that line to appendZeile. setBetrag overwrites the amount
' without logging. Exceptions in every method are caught and passed to ModulMeldung.showError
' rather than thrown to the caller.
Option Compare Text
Imports elteTra
Public Class ClassBerechnung
    Private actBetrag As Double
    Public actInfo As String

    Sub New(ByVal betrag As Double, ByVal infoBerechnung As String, ByVal infoBetrag As String)
        Try
            actBetrag = betrag
            actInfo = infoBerechnung
            ' The log starts with the amount and its label, e.g. "200=Netto" for betrag 200 and
            ' infoBetrag "Netto".
            appendZeile(actInfo, betrag & "=" & infoBetrag)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
    Sub New(ByVal berechnung As ClassBerechnung)
        Try
            ' A Nothing source gives an amount of 0 and an empty log instead of an error.
            If berechnung Is Nothing Then
                actBetrag = 0
                actInfo = ""
            Else
                actBetrag = berechnung.actBetrag
                actInfo = berechnung.actInfo
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Public Function getBetrag() As Double
        getBetrag = actBetrag
    End Function
    Public Sub setBetrag(ByVal betrag As Double)
        actBetrag = betrag
    End Sub

    Public Sub calcProzente(ByVal prozent As Double, ByVal info As String)
        Try
            ' The old amount is kept so the log shows both sides: 200 at 15 percent gives 30 and
            ' the line "30=200*15/100".
            Dim m As Double = actBetrag

            actBetrag *= prozent / 100
            insertInfo(actBetrag & "=" & m & "*" & prozent & "/100", info)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
    Public Sub calcPromille(ByVal promille As Double, ByVal info As String)
        Try
            Dim m As Double = actBetrag

            actBetrag *= promille / 1000
            insertInfo(actBetrag & "=" & m & "*" & promille & "/1000", info)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Public Sub mulDiv(ByVal faktor As Double, ByVal quotient As Double, ByVal info As String)
        Try
            ' A zero divisor sets the amount to 0 and logs an error line without dividing, so
            ' later steps continue from 0.
            If quotient = 0 Then
                actBetrag = 0
                insertInfo("FEHLER: Division durch 0", info)
                Return
            End If
            Dim m As Double = actBetrag

            actBetrag *= faktor / quotient
            insertInfo(actBetrag & "=" & m & "*" & faktor & "/" & quotient, info)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
    Public Sub mul(ByVal faktor As Double, ByVal info As String)
        Try
            Dim m As Double = actBetrag

            actBetrag *= faktor
            insertInfo(actBetrag & "=" & m & "*" & faktor, info)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
    Public Sub div(ByVal quotient As Double, ByVal info As String)
        Try
            ' Same zero-divisor rule as mulDiv.
            If quotient = 0 Then
                actBetrag = 0
                insertInfo("FEHLER: Division durch 0", info)
                Return
            End If

            Dim m As Double = actBetrag

            actBetrag /= quotient
            insertInfo(actBetrag & "=" & m & "/" & quotient, info)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
    Public Sub add(ByVal betrag As Double, ByVal info As String)
        Try
            Dim m As Double = actBetrag

            actBetrag += betrag
            insertInfo(actBetrag & "=" & m & "+" & betrag, info)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
    Public Sub subtract(ByVal betrag As Double, ByVal info As String)
        Try
            Dim m As Double = actBetrag

            actBetrag -= betrag
            insertInfo(actBetrag & "=" & m & "-" & betrag, info)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
    Public Sub runden()
        Try
            Dim m As Double = actBetrag

            ' betragRunden does the rounding; a step that leaves the amount unchanged adds no line
            ' to the log.
            actBetrag = betragRunden(actBetrag)

            If m = actBetrag Then Return
            insertInfo(actBetrag & "=runden(" & m & ")", "")
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Public Sub insertInfo(ByVal berechnungsInfo As String, ByVal info As String)
        Try

            ' A non-empty label follows after a semicolon, e.g. "30=200*15/100; Rabatt"; an empty
            ' label leaves the formula alone.
            If info <> "" Then berechnungsInfo &= "; " & info
            appendZeile(actInfo, berechnungsInfo)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
End Class
