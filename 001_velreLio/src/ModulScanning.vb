' Provides the scan-type values stored under the "Typ" option, the default program and folder for
' the external-program path, and a step that moves older settings to the current keys.
Imports elteTra.ModulDatentypen
Imports elteTra.ModulSystem
Imports elteTra.ModulMeldung
Imports elteTra.ModulDatentypenSystem

Public Module ModulScanning

    Public Enum scannerEinstellungen As Integer
        Keine = 0
        ExternesProgramm = 1
        WIA = 2
        TWAIN = 3
    End Enum

    Public Function getDefaultScanProgramm() As String
        Return "wiaacmgr.exe"
    End Function

    Public Function getDefaultScanOrdner(ByVal applBezeichnung As String) As String
        ' For example, the name "Archiv" gives "c:\Archiv Scans".
        Return "c:\" & applBezeichnung & " Scans"
    End Function

    ''' <summary>
    ''' Moves old settings to the current keys. When "Typ" is missing, it is written as WIA if
    ''' "WIAActive" was set, otherwise as ExternesProgramm.
    ''' </summary>
    Public Sub scannerParameterAnpassen()
        Dim scanTyp As scannerEinstellungen
        Dim abschnitt As String = "Scanning"
        Dim schluesselWIAAktiv As String = "WIAActive"
        Dim schluesselTyp As String = "Typ"
        Dim schluesselWIAGeraet As String = "WIADevice"
        Dim schluesselScanner As String = "Scanner"

        Try

            If Not actOptionsAllgemein.checkRegKeyVorhanden(abschnitt, schluesselTyp) Then
                If nzBool(actOptionsAllgemein.getOption(abschnitt, schluesselWIAAktiv, dbFeldTyp.typJaNein, False)) Then
                    scanTyp = scannerEinstellungen.WIA
                Else
                    scanTyp = scannerEinstellungen.ExternesProgramm
                End If
                actOptionsAllgemein.setOption(abschnitt, schluesselTyp, dbFeldTyp.typText, scanTyp)
            End If

            ' scanTyp is set only when "Typ" was missing; otherwise it stays at Keine (0). The old
            ' "WIADevice" value is therefore copied to "Scanner" only on that first conversion to
            ' WIA.
            If Not actOptionsAllgemein.checkRegKeyVorhanden(abschnitt, schluesselScanner) And scanTyp = scannerEinstellungen.WIA Then
                actOptionsAllgemein.setOption(abschnitt, schluesselScanner, dbFeldTyp.typText, actOptionsAllgemein.getOption(abschnitt, schluesselWIAGeraet, dbFeldTyp.typText, ""))
            End If

        Catch ex As Exception
            showError(ex)

        End Try
    End Sub

End Module
