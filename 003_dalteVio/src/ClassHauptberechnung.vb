' Extends the logged calculation with sub-calculations that are merged into the main amount and
' documented as numbered footnotes. Each merge method combines the other amount with its own, logs
' the label tagged with the current footnote number and the formula, then calls addFussNote.
' addFussNote stores the sub-calculation's whole log under that number and advances the counter.
' getInfo returns the main log followed by the footnotes.
Option Compare Text
Imports elteTra
Public Class ClassHauptberechnung
    Inherits ClassBerechnung
    Public actFussnoten As String = ""
    Public actFussnoteNr As Integer = 1

    Sub New(ByVal betrag As Double, ByVal infoBerechnung As String, ByVal infoBetrag As String)
        MyBase.New(betrag, infoBerechnung, infoBetrag)
    End Sub
    Sub New(ByVal berechnung As ClassBerechnung)
        MyBase.New(berechnung)
    End Sub


    Public Sub addUnterberechnung(ByVal berechnung As ClassBerechnung, ByVal info As String)
        Try
            Dim betrag As Double = getBetrag()

            ' A Nothing berechnung throws here before setBetrag, so the amount and log stay
            ' unchanged and the error goes to showError.
            setBetrag(betrag + berechnung.getBetrag())
            ' Adding 5 to 10 as the first merge logs "label (1)" and "15=10+5".
            appendZeile(actInfo, info & " (" & actFussnoteNr & ")")
            appendZeile(actInfo, getBetrag() & "=" & betrag & "+" & berechnung.getBetrag())
            addFussNote(berechnung, info)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
    Public Sub subtractUnterberechnung(ByVal berechnung As ClassBerechnung, ByVal info As String)
        Try
            Dim betrag As Double = getBetrag()

            setBetrag(betrag - berechnung.getBetrag())
            appendZeile(actInfo, info & " (" & actFussnoteNr & ")")
            appendZeile(actInfo, getBetrag() & "=" & betrag & "-" & berechnung.getBetrag())
            addFussNote(berechnung, info)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub
    Public Sub mulUnterberechnung(ByVal berechnung As ClassBerechnung, ByVal info As String)
        Try
            Dim betrag As Double = getBetrag()

            setBetrag(betrag * berechnung.getBetrag())
            appendZeile(actInfo, info & " (" & actFussnoteNr & ")")
            appendZeile(actInfo, getBetrag() & "=" & betrag & "*" & berechnung.getBetrag())
            addFussNote(berechnung, info)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Private Sub addFussNote(ByVal berechnung As ClassBerechnung, ByVal info As String)
        Try

            ' The counter is read before it is incremented, so it matches the number the calling
            ' method already printed in the main log.
            actFussnoten &= "(" & actFussnoteNr & ") " & berechnung.actInfo & vbNewLine
            actFussnoteNr += 1
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Public Function getInfo() As String
        getInfo = ""
        Try
            getInfo = actInfo
            ' An empty line separates the footnotes from the main log, and they are left out when
            ' none were added.
            If actFussnoten <> "" Then getInfo &= vbNewLine & vbNewLine & actFussnoten
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Function
End Class
