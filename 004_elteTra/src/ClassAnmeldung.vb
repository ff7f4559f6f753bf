' Stores the SQL login settings (database, server, user, password, data and backup paths,
' authentication mode) in public fields and moves them to and from a ClassParameter section.
' loadPara fills the fields from a parameter list, falling back to the supplied defaults, and
' savePara writes them back under the same keys. saveAnmeldung chains these steps: it builds an
' empty list, fills the section "anmeldung" through savePara and writes the resulting parameter
' string to an options file in the data folder.
Imports <xmlns:ns="http://schemas.microsoft.com/office/2006/excel/lists/">

Imports Dart.PowerTCP.Zip

Public Class ClassAnmeldung

    Public actDatenbank As String
    Public actServer As String
    Public actBenutzer As String
    Public actKennwort As String

    Public actDatenPfadServer As String
    Public actBackupPfadServer As String

    ''' <summary>
    ''' Stays at sqlServer until loadPara reads the "authentication" key, which also falls back to
    ''' sqlServer.
    ''' </summary>
    Public actAuthentifizierung As typAuthentifizierung = typAuthentifizierung.sqlServer


    '''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Parameter aus Optionen-Datei oder Registry laden
    '  (Prozedur aB_auth) übernehmen bzw. Eingabe
    '  anmeldung verwenden
    '''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function loadPara(ByVal liste As ClassParameter,
                             ByVal abschnitt As String,
                             ByVal defaultDatenPfad As String,
                             ByVal defaultBackup As String,
                             ByVal defaultServer As String,
                             ByVal defaultPassword As String) As Boolean

        ' liest Parameter aus Parameter-String aus
        ' in der Registry oder in INI-Datei

        loadPara = False
    Try


        ' The last argument of getPara is the fallback; database and user use fixed values here,
        ' while the other keys use the caller's defaults.
        actDatenbank = liste.getPara(abschnitt, "database", dbFeldTyp.typText, "artbaseDb")
        actBenutzer = liste.getPara(abschnitt, "user", dbFeldTyp.typText, "sa")
        actKennwort = liste.getPara(abschnitt, "password", dbFeldTyp.typText, defaultPassword)

        actDatenPfadServer = liste.getPara(abschnitt, "dataPath", dbFeldTyp.typText, defaultDatenPfad)

        actBackupPfadServer = liste.getPara(abschnitt, "backupPath", dbFeldTyp.typText, defaultBackup)

        actServer = liste.getPara(abschnitt, "server", dbFeldTyp.typText, defaultServer)

        ' Read as a whole number and assigned straight to the enum field.
        actAuthentifizierung = liste.getPara(abschnitt, "authentication", dbFeldTyp.typGanzeZahl, typAuthentifizierung.sqlServer)

        ' Reached only when every read has returned; on an exception showError reports it and the
        ' result stays False.
        loadPara = True

    Catch ex As Exception
        ' Fehlermeldung
        showError(ex, 0, "")
    End Try
    End Function


    '''''''''''''''''''''''''''''''''''''''''''''
    ' Parameter in Optionen-Datei bzw. Registry schreiben
    '''''''''''''''''''''''''''''''''''''''''''''
    Public Function savePara(ByVal liste As ClassParameter, ByVal abschnitt As String) As Boolean
        ' schreibt Parameterwerte in die Parameter-Liste


        savePara = False
    Try

        ' die Parameter enthalten keine Anführungszeichen
        ' Initialisierung erfolgt in LoadParameter
        liste.setPara(abschnitt, "database", dbFeldTyp.typText, actDatenbank)
        ' Each key name and type must match the one loadPara reads, or a saved file will not load
        ' back into the same field.
        liste.setPara(abschnitt, "server", dbFeldTyp.typText, actServer)
        liste.setPara(abschnitt, "user", dbFeldTyp.typText, actBenutzer)
        liste.setPara(abschnitt, "password", dbFeldTyp.typText, actKennwort)

        liste.setPara(abschnitt, "dataPath", dbFeldTyp.typText, actDatenPfadServer)

        liste.setPara(abschnitt, "backupPath", dbFeldTyp.typText, actBackupPfadServer)

        liste.setPara(abschnitt, "authentication", dbFeldTyp.typGanzeZahl, actAuthentifizierung)

        savePara = True

    Catch ex As Exception
        ' Fehlermeldung
        showError(ex, 0, "")
    End Try
    End Function

    Public Function saveAnmeldung(ByVal datenPfad As String, Optional ByVal dateiname As String = "aBOptions.ini") As Boolean
        ' Parameterwerte in eine INI-Datei schreiben
    Dim liste As ClassParameter
    Dim para As String
    Dim datei As String

        saveAnmeldung = False
    Try


        ' Starting from an empty parameter string means the written file holds only what savePara
        ' adds.
        liste = New ClassParameter("", "")
        If Not savePara(liste, "anmeldung") Then Exit Function

        para = liste.getParaString
        ' Joined with a backslash, so datenPfad is expected without a trailing one, e.g.
        ' "C:\Daten" gives "C:\Daten\aBOptions.ini".
        datei = datenPfad & "\" & dateiname
        ' Parameter-String in INI-Datei speichern
        If Not saveText(datei, para, True) Then
            ' A failed write is reported to the user and the function returns False.
            aBMsgBox("Die SQL-Anmeldedaten können nicht gespeichert werden", "", "", "", False, System.Windows.MessageBoxImage.None, False)
            Exit Function
        End If

        saveAnmeldung = True

    Catch ex As Exception
        ' Fehlermeldung
        showError(ex, 0, "")
    End Try
    End Function


End Class
