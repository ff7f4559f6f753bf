' Loads the SQL login settings from the options file in a data folder and returns them as a
' ClassAnmeldung. The file text is parsed into a ClassParameter and handed to
' ClassAnmeldung.loadPara together with defaults derived from the folder and the PC name. Any
' failure returns Nothing.
Option Compare Text

Imports <xmlns:ns="http://schemas.microsoft.com/office/2006/excel/lists/">

Imports Dart.PowerTCP.Zip

Public Module ModulAnmeldung

    Public Function loadAnmeldung(ByVal datenPfad As String,
                                  ByVal pcName As String,
                                  Optional ByVal dateiname As String = "aBOptions.ini",
                                  Optional ByVal inclMeldung As Boolean = True) As ClassAnmeldung
        ' Parameterwerte aus einer INI-Datei laden
        ' Prozedur nur noch für die Anmeldung verwenden (Datenbank-Eigenschaft wird ausgeklammert)

    Dim anmeldungHv As ClassAnmeldung
    Dim liste As ClassParameter
    Dim datei As String
    Dim para As String
    Dim defaultBackupPfad As String

        ' The object is returned only after loadPara succeeds, so callers get either Nothing or a
        ' fully loaded instance.
        anmeldungHv = New ClassAnmeldung
        loadAnmeldung = Nothing
    Try


        datei = datenPfad & "\" & dateiname
        ' selbst in der Client-DB kann aus der Datei der Initialisierungspfad gelesen werden
        If Not existDatei(datei) Then
            ' keine Anmeldeinfos
            If inclMeldung Then
                ' Messages appear only when inclMeldung is set, so callers can check for login
                ' data without showing a message.
                aBMsgBox("Keine SQL-Anmeldedaten im Daten-Ordner '{Info1}' vorhanden.", datenPfad, "", "", False, System.Windows.MessageBoxImage.None, False)
            End If
            Exit Function
        End If
        ' Anmeldedaten aus Datei laden
        para = loadText(datei, True)
        ' Empty file content is treated the same as a read failure.
        If para = "" Then
            If inclMeldung Then
                aBMsgBox("Die SQL-Anmeldedaten können nicht geladen werden.", "", "", "", False, System.Windows.MessageBoxImage.None, False)
            End If
            Exit Function
        End If

        liste = New ClassParameter(para, "")

        defaultBackupPfad = getDefaultBackupPfad(datenPfad)
        ' Defaults: the data folder itself, the derived backup folder, an empty password and a
        ' server name built from the PC name, e.g. pcName "PC1" gives "PC1\artbase2008".
        If Not anmeldungHv.loadPara(liste, "anmeldung", datenPfad, defaultBackupPfad, pcName & "\artbase2008", "") Then Exit Function

        loadAnmeldung = anmeldungHv
    Catch ex As Exception
        ' Fehlermeldung
        showError(ex, 0, "")
    End Try
    End Function

End Module
