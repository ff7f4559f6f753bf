' Captures one agency commission definition record as public fields for the commission
' calculation. The record is either a Pauschale (AP) or a Folge (BP) definition. The constructor
' reads the shared fields first, then the fields for that kind, chosen by the record's object
' definition, and finally builds the attached ClassFormel from the same record. getZW and
' getHauptfälligkeitBP resolve the payment mode and the main due date, using the contract's
' defaults when the definition leaves them open. Option Compare Text makes the string comparisons
' here case-insensitive.
Option Compare Text
Imports System.Math
Imports elteTra.ModulDatentypen
Imports elteTra.ModulMeldung
Imports dalteVio.ModulProvision
Imports elteTra.ModulDatentypenSystem

Public Class ClassAgenturFormel
    Public actID As String
    Public actInfo As String
    Public actIDMitarbeiter As String
    Public actIDVU As String
    Public actIDVermittlernummer As String
    Public actIDHauptsparte As String
    Public actIDSparte As String
    Public actTarifFeld As String
    Public actTarifDaten As String
    Public actFormel As ClassFormel
    Public actIDVUAbrechnung As String
    Public actStornohaftungszeit As String
    Public actStornoreserve As Double
    Public actAbMonat As Integer
    Public actErhöhungAbMonat As Integer
    Public actArt As typProvisionsArt
    Public actKeineUntervermittler As Boolean
    Public actErhöhungsprovision As Boolean
    Public actBeteiligungsAbrechnung As typeBeteiligungsAbrechnung
    ''' <summary>
    ''' Kept private so that callers go through getZW, where the markers meaning "take the
    ''' contract's mode" are resolved.
    ''' </summary>
    Private actZW As typZahlungsweise
    Public actHauptfälligkeit As String
    Public actRatenZeitraumMonate As Integer
    Public actRatenProzent As Double
    Public actVermittlerMehrAls100ProzentErlaubt As Boolean

    Public Sub New(record As ClassObjektRecord)
        ' An exception in any of these reads skips all later assignments, so actFormel stays
        ' Nothing after a failed load.
        Try
            actID = nzStr(record.getValue("system_ID"))
            actInfo = nzStr(record.getValue("Info"))
            actIDMitarbeiter = nzStr(record.getValue("IDMitarbeiter"))
            actIDVU = nzStr(record.getValue("IDVU"))
            actIDVermittlernummer = nzStr(record.getValue("IDVermittlerNummer"))
            actIDHauptsparte = nzStr(record.getValue("IDHauptsparte"))
            actIDSparte = nzStr(record.getValue("IDSparte"))
            actTarifFeld = nzStr(record.getValue("TarifFeldGebundenAn"))
            actTarifDaten = Trim(nzStr(record.getValue("TarifDaten")))
            actIDVUAbrechnung = nzStr(record.getValue("IDVUAbrechnung"))
            actKeineUntervermittler = record.getValue("KeineUntervermittler")
            actErhöhungsprovision = record.getValue("Erhöhungsprovision")
            actBeteiligungsAbrechnung = nzInt(record.getValue("Beteiligungsabrechnung"))
            actZW = record.getValue("ZW")

            actVermittlerMehrAls100ProzentErlaubt = record.getValue("VermÜber100ProzErlaubt")

            ' actArt and the kind-specific fields are set only when the object ID matches one of
            ' the two definitions; otherwise they keep their default values.
            Select Case record.actDefinition.actIDObjekt
                Case ModulProvision.IDObjektAgenturProvisionsDefinitionAbschluss    ' Pauschale
                    actArt = typProvisionsArt.AP
                    actStornohaftungszeit = nzStr(record.getValue("Stornohaftungszeit"))
                    actStornoreserve = nzDbl(record.getValue("Stornoreserve"))
                    actRatenZeitraumMonate = nzInt(record.getValue("APZeitraumMonate"))
                    actRatenProzent = nzDbl(record.getValue("RatenProzent"))

                Case ModulProvision.IDObjektAgenturProvisionsDefinitionFolge    ' BP
                    actArt = typProvisionsArt.BP
                    actHauptfälligkeit = nzStr(record.getValue("Hauptfälligkeit"))
                    actAbMonat = nzInt(record.getValue("abMonat"))
                    ' A missing or zero start month becomes 1, and the increase start month then
                    ' falls back to it. abMonat 4 with no ErhöhungAbMonat gives 4 and 4; both
                    ' empty gives 1 and 1.
                    If actAbMonat = 0 Then actAbMonat = 1
                    actErhöhungAbMonat = nzInt(record.getValue("ErhöhungAbMonat"))
                    If actErhöhungAbMonat = 0 Then actErhöhungAbMonat = actAbMonat
            End Select

            actFormel = New ClassFormel(record)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts from the stored ZW, so that value is returned unchanged for other kinds or if the
    ''' lookup throws. For AP the wieVertragAP marker, and for BP the value 0, mean the contract's
    ''' default payment mode is used instead.
    ''' </summary>
    Public Function getZW(vertrag As ClassVertrag) As typZahlungsweise
        getZW = actZW

        Try
            Select Case actArt
                Case typProvisionsArt.AP
                    If actZW = typZahlungsweise.wieVertragAP Then
                        getZW = vertrag.actZWDefault
                    End If

                Case typProvisionsArt.BP
                    If actZW = 0 Then
                        getZW = vertrag.actZWDefault
                    End If

            End Select
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the definition's main due date, or the contract's default when it is empty; Nothing
    ''' also compares equal to an empty string.
    ''' </summary>
    Public Function getHauptfälligkeitBP(vertrag As ClassVertrag) As String
        getHauptfälligkeitBP = actHauptfälligkeit

        Try
            If actHauptfälligkeit = "" Then
                getHauptfälligkeitBP = vertrag.actHauptfälligkeitDefault
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Function

End Class
