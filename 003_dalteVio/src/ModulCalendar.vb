' Wraps one calendar day entry of kind appointment, holiday period or public holiday as a small
' value object. The constructor stores the text, date, kind and calendar abbreviation. getInfo
' turns the entry into display text. Option Compare Text makes string comparisons here
' case-insensitive.
Option Compare Text

Imports dalteVio.ModulControl
Imports System.Windows.Threading
Imports dalteVio.ModulDiagnose
Imports dalteVio.ModulSQL
Imports dalteVio.ModulDatentypen
Imports dalteVio.ModulCrypt
Imports System.Security.Cryptography
Imports System.Globalization   'CultureInfo
Imports elteTra

Public Module ModulCalendar
    Public Enum tagestyp
        termin
        ferien
        feiertag
    End Enum
    Public Class ClassSystemEvent
        Dim actInfo As String
        Public actKalenderKürzel As String
        Public actDatum As Date
        Public actTyp As tagestyp

        Public Sub New(info As String, datum As Date, typ As tagestyp, kalenderKürzel As String)
            Try
                actKalenderKürzel = kalenderKürzel
                actInfo = info
                actDatum = datum
                actTyp = typ
            Catch ex As Exception
                showError(ex, 0, "")
            End Try
        End Sub
        Public Function getInfo(inklKürzel As Boolean) As String
            getInfo = ""
            Try
                getInfo = actInfo
                ' The abbreviation is appended only when asked for and when it is not empty, e.g.
                ' info "Ostern" with abbreviation "BY" gives "Ostern (BY)", while an empty
                ' abbreviation leaves plain "Ostern".
                If inklKürzel And actKalenderKürzel <> "" Then
                    getInfo = getInfo & " (" & actKalenderKürzel & ")"
                End If
            Catch ex As Exception
                showError(ex, 0, "")
            End Try
        End Function
    End Class
End Module
