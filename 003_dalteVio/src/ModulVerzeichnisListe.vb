Option Compare Text

Imports elteTra

''' <summary>
''' Keeps Collections of ClassDatenOrdnerPfad keyed by getKey. Each Collection is persisted in
''' actOptionsAllgemein under a section, with entries numbered 1 to Count plus a "Count" value.
''' </summary>
Public Module ModulVerzeichnisListe

    ' Funktionen zur Arbeit mit der Verzeichnisliste 

    ''' <summary>
    ''' Laden der Pfad-Liste
    ''' </summary>
    ''' <returns>Verzeichnisliste</returns>
    Public Function loadVerzeichnisliste() As ClassVerzeichnisListe

        Dim liste As New ClassVerzeichnisListe

        Try

            liste.loadVerzeichnisliste()


        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        ' The instance is returned even when loading threw, so callers may get a partly filled
        ' list.
        Return liste

    End Function

    ''' <summary>
    ''' Laden der Verzeichnis-Liste
    ''' </summary>
    Public Sub doLoadVerzeichnisliste(ByVal liste As Collection, ByVal abschnitt As String, ByVal flagRemote As Boolean)

        Try
            ' The default 0 applies when no count is stored, and then the loop does not run.
            Dim anzahl As Integer = nzInt(actOptionsAllgemein.getOption(abschnitt, "Count", dbFeldTyp.typGanzeZahl, 0))

            Dim optionen As New ClassApplOptions(actOptionsAllgemein)

            For i As Integer = 1 To anzahl

                Dim datenordner As New ClassDatenOrdnerPfad

                ' Indexes start at 1, the same scheme doSaveVerzeichnisListe writes.
                datenordner.load(optionen, abschnitt, i, flagRemote)

                ' A duplicate key is rejected by Collection.Add. That error is caught inside
                ' doAddVerzeichnisListe, so the duplicate is skipped and loading continues.
                doAddVerzeichnisListe(liste, datenordner)


            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' speichern der Liste
    ''' </summary>    
    Public Sub doSaveVerzeichnisListe(ByVal liste As Collection, ByVal abschnitt As String)

        Dim cnt As Integer = 1

        Try

            Dim optionen As New ClassApplOptions(actOptionsAllgemein)

            For Each datenordnerPfad As ClassDatenOrdnerPfad In liste

                datenordnerPfad.save(optionen, abschnitt, cnt)

                cnt += 1

            Next

            ' Count is written after the entries. If five entries were stored before and three
            ' now, entries 4 and 5 are not rewritten here, but loading stops at index 3.
            actOptionsAllgemein.setOption(abschnitt, "Count", dbFeldTyp.typGanzeZahl, liste.Count)


        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


    Public Sub doDelVerzeichnisListeEintrag(ByVal liste As Collection, ByVal datenordner As ClassDatenOrdnerPfad)
        Try
            If datenordner Is Nothing Then Exit Sub

            ' Keys of a Visual Basic Collection are compared case-insensitively, so Contains and
            ' Remove match the key regardless of case.
            Dim key As String = datenordner.getKey

            If Not liste.Contains(key) Then Exit Sub

            liste.Remove(key)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Hinzufügen eines Verzeichnisnamen
    ''' </summary>
    ''' <param name="datenordner">neuer Datenorder</param>
    Public Sub doAddVerzeichnisListe(ByVal liste As Collection, ByVal datenordner As ClassDatenOrdnerPfad)

        Try

            If datenordner Is Nothing Then Exit Sub

            ' Adding an existing key throws an ArgumentException, which is caught and reported,
            ' and the entry is not added.
            liste.Add(datenordner, datenordner.getKey())

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub


    Public Sub doInsertVerzeichnisListe(ByVal liste As Collection, ByVal datenordner As ClassDatenOrdnerPfad)
        Try

            If datenordner Is Nothing Then Exit Sub

            ' Removing any entry with the same key first moves a re-inserted folder to the end
            ' instead of failing on the duplicate key.
            doDelVerzeichnisListeEintrag(liste, datenordner)

            'auf Maximum begrenzen
            While liste.Count >= 10
                ' Oldest entries at position 1 are dropped until fewer than 10 remain, so after
                ' the add the list holds at most 10. For example, with 10 entries and a new key,
                ' one is removed and the new one becomes the 10th.
                liste.Remove(1)
            End While

            doAddVerzeichnisListe(liste, datenordner)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Sub setLastDatenordner(datenordner As ClassDatenOrdnerPfad)

        Try
            ' These two values are what getStartDatenordner reads back to find the last used
            ' folder. A Nothing argument throws and is caught by showError.
            actOptionsAllgemein.setOption("System", "LastDataPath", dbFeldTyp.typText, datenordner.actPfad)

            actOptionsAllgemein.setOption("System", "LastDataPathTyp", dbFeldTyp.typGanzeZahl, datenordner.actTyp)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub


    ''' <summary>
    ''' The command line takes precedence. Otherwise the stored last path and type are matched
    ''' against the list, and Nothing is returned when no entry matches.
    ''' </summary>
    Public Function getStartDatenordner(verzeichnisListe As ClassVerzeichnisListe) As ClassDatenOrdnerPfad

        Try
            'Kommandozeile ?
            Dim datenordner = getDatenordnerCmdLine()
            If datenordner IsNot Nothing Then Return datenordner

            If verzeichnisListe Is Nothing Then
                'verzeichnisliste laden
                verzeichnisListe = loadVerzeichnisliste()
                If verzeichnisListe Is Nothing Then Exit Function
            End If

            Dim pfad As String = nzStr(actOptionsAllgemein.getOption("System", "LastDataPath", dbFeldTyp.typText, ""))
            Dim typ As typDatenordnerpfad = CInt(actOptionsAllgemein.getOption("System", "LastDataPathTyp", dbFeldTyp.typGanzeZahl, typDatenordnerpfad.datenpfadLokal))

            Dim liste As Collection
            ' Remote types are searched in actListeRemote, and every other type in actListeDirekt.
            If typ = typDatenordnerpfad.vollversionRemote Or typ = typDatenordnerpfad.demoRemote Then
                liste = verzeichnisListe.actListeRemote
            Else
                liste = verzeichnisListe.actListeDirekt
            End If


            For Each eintrag As ClassDatenOrdnerPfad In liste
                ' Both type and path must match, and the path comparison ignores case under Option
                ' Compare Text.
                If eintrag.actTyp = typ And eintrag.actPfad = pfad Then
                    Return eintrag
                End If
            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return Nothing

    End Function
    ''' <summary>
    ''' liest die Commandozeile Pfad/Server aus
    ''' </summary>
    ''' <returns>null falls Fehler oder nicht gefunden</returns>
    Public Function getDatenordnerCmdLine() As ClassDatenOrdnerPfad

        ' Returns Nothing on a missing data path, a missing login file, an unhandled type or any
        ' error.
        Try

            'example to start dialog: -cmd:openDataDlg -serverAnmeldung:"dialog anmeldung.abr"

            'wenn Anmeledaten als ABR-Datei hinterlegt
            Dim serverAnmeldung = getOption(getCmdLine(), "serverAnmeldung")
            If serverAnmeldung <> "" Then
                ' A name is treated as rooted when it has a drive colon as its second character or
                ' starts with "\\"; otherwise it is placed under InstallPfad(False). For example,
                ' "dialog anmeldung" becomes InstallPfad & "\dialog anmeldung.abr". Under Option
                ' Compare Text, "X.ABR" is not suffixed again.
                If Mid(serverAnmeldung, 2, 1) <> ":" And Left(serverAnmeldung, 2) <> "\\" Then serverAnmeldung = InstallPfad(False) & "\" & serverAnmeldung
                If Right(serverAnmeldung, 4) <> ".abr" Then serverAnmeldung = serverAnmeldung & ".abr"
                If Not existDatei(serverAnmeldung) Then
                    aBMsgBox("Datei '{Info1}' mit Remote-Anmeldedaten nicht gefunden", serverAnmeldung, "", "", False, System.Windows.MessageBoxImage.None, False)
                    Exit Function
                End If
                Return loadDatenordnerPfad(serverAnmeldung)
            End If
            'Kommandozeile auslesen
            Dim pfad As String = getCmdDataPath()
            ' Without data_path, no folder is built, even if a server address is given.
            If pfad = "" Then Exit Function

            Dim sTyp = getOption(getCmdLine(), "datenordnerTyp")
            Dim serverAdress = getOption(getCmdLine(), "serverAddress")

            Dim typ As typDatenordnerpfad
            ' An explicit datenordnerTyp wins. Otherwise a server address means vollversionRemote
            ' and its absence means datenpfadLokal. A non-numeric datenordnerTyp makes CInt throw,
            ' which is caught and yields Nothing.
            If sTyp = "" Then
                If serverAdress <> "" Then
                    typ = typDatenordnerpfad.vollversionRemote
                Else
                    typ = typDatenordnerpfad.datenpfadLokal
                End If
            Else
                typ = CInt(sTyp)
            End If

            Dim datenordnerInfo = getOption(getCmdLine(), "datenordnerInfo")

            Select Case typ
                Case typDatenordnerpfad.datenpfadLokal, typDatenordnerpfad.datenpfadLokal

                    Return New ClassDatenOrdnerPfad(pfad)

                Case typDatenordnerpfad.vollversionRemote

                    Dim serverPort = CIntX(getOption(getCmdLine(), "serverPort"))
                    ' The HTTP port flag is set only when serverPortHttp is exactly "1".
                    Dim httpPort = getOption(getCmdLine(), "serverPortHttp") = "1"
                    Dim modulpasswort = getOption(getCmdLine(), "modulePassword")


                    Dim serverBenutzer = getOption(getCmdLine(), "serverUser")
                    Dim serverPasswort = getOption(getCmdLine(), "serverPassword")
                    Dim serverDomain = getOption(getCmdLine(), "serverDomain")
                    Return New ClassDatenOrdnerPfad(pfad, serverAdress, serverPort, httpPort, modulpasswort, serverBenutzer, serverPasswort, serverDomain, datenordnerInfo)


                Case typDatenordnerpfad.demoRemote

                    ' The demo folder is built from datenordnerInfo and DemoMail, and the data
                    ' path read above is not passed in.
                    Dim demoMail = getOption(getCmdLine(), "DemoMail")
                    'demo ordner
                    Return New ClassDatenOrdnerPfad(datenordnerInfo, demoMail)


            End Select

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' liest den Datenpfad aus der Kommandozeile
    ''' </summary>
    Public Function getCmdDataPath() As String

        Dim pfad As String = ""

        Try

            ' The data_path option is passed through checkPfadOrdnername, and any error leaves the
            ' result as "".
            pfad = checkPfadOrdnername(getOption(getCmdLine(), "data_path"))

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return pfad

    End Function

End Module
