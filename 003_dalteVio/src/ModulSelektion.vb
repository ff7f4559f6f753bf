Option Compare Text
Imports elteTra

Public Module ModulSelektion
    ''' <summary>
    ''' Serialises a query into a new ClassParameter, with all values under the group "General",
    ''' then lets the conditions add their own entries. Returns True only when every step finished;
    ''' after an exception it returns False and para may be half filled.
    ''' </summary>
    Function saveAbfragePara(abfrage As ClassAbfrage, ByRef para As ClassParameter) As Boolean
        Dim erg As Boolean = False
        Try
            ' The version comes from the conditions object. loadAbfragePara refuses any file whose
            ' version is above 15.
            Dim bedingungenVersion As Integer = abfrage.actSelektion.actBedingungen.getVersion
            Dim gruppe As String
            ' para is ByRef and replaced by a new object, so any parameter object the caller
            ' passed in is discarded.
            para = New ClassParameter("", "")
            gruppe = "General"
            para.setPara(gruppe, "kennung", dbFeldTyp.typText, ClassAbfrage.abfrageKennung)
            para.setPara(gruppe, "version", dbFeldTyp.typGanzeZahl, bedingungenVersion)
            para.setPara(gruppe, "typ", dbFeldTyp.typGanzeZahl, abfrage.actTyp)      '### damit alte Versionen die Abfrage nicht öffnen können
            para.setPara(gruppe, "sortierung", dbFeldTyp.typText, abfrage.actSortierung)
            para.setPara(gruppe, "userSortierung", dbFeldTyp.typText, abfrage.actUserSortierung)
            para.setPara(gruppe, "gruppe", dbFeldTyp.typText, abfrage.actGruppe)
            para.setPara(gruppe, "IDObjekt", dbFeldTyp.typText, abfrage.actIDObjekt)
            para.setPara(gruppe, "kennwort", dbFeldTyp.typText, abfrage.actKennwort)
            para.setPara(gruppe, "StatistikFeld", dbFeldTyp.typText, abfrage.actStatistikFeld)
            para.setPara(gruppe, "SummenFeld", dbFeldTyp.typText, abfrage.actSummenFeld)
            para.setPara(gruppe, "StatistikSortierung", dbFeldTyp.typGanzeZahl, abfrage.actStatistikSortierung)
            para.setPara(gruppe, "StatistikSortierungAbsteigend", dbFeldTyp.typJaNein, abfrage.actStatistikSortierungAbsteigend)
            para.setPara(gruppe, "keinAutoStart", dbFeldTyp.typJaNein, abfrage.actKeinAutoStart)
            para.setPara(gruppe, "autoUpdate", dbFeldTyp.typJaNein, abfrage.actAutoUpdate)
            para.setPara(gruppe, "leereListenEinblenden", dbFeldTyp.typJaNein, abfrage.actLeereListenEinblenden)
            ' The user names are joined with ";" into one text, and loadAbfragePara splits on the
            ' same separator.
            para.setPara(gruppe, "benutzerListe", dbFeldTyp.typText, collectionToListe(abfrage.actBenutzerListe, ";", dbFeldTyp.typText))
            para.setPara(gruppe, "Bemerkungen", dbFeldTyp.typMemo, abfrage.actBemerkungen)
            para.setPara(gruppe, "DeleteAuswahl", dbFeldTyp.typGanzeZahl, abfrage.actSelektion.actDelAuswahl)
            ' Runs after all General keys and receives the same group. The Ersetzung flag is
            ' passed on exactly as textToBedingungen receives it on load.
            abfrage.actSelektion.actBedingungen.bedingungenToText(para, gruppe, abfrage.actTyp = ClassAbfrage.abfrageTyp.Ersetzung)
            erg = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Rebuilds a query from saved text. The checks run in order (identifier, version, password),
    ''' and each failure returns Nothing. The result is only assigned at the very end, so the caller
    ''' gets either a fully loaded query or Nothing, never a partly filled one.
    ''' </summary>
    Function loadAbfragePara(datenordnerZugriff As ClassDatenordnerZugriff, paraStr As String, datei As String, Optional versionMeldung As Boolean = True) As ClassAbfrage
        Dim erg As ClassAbfrage = Nothing
        Try
            Dim abfrage As ClassAbfrage
            Dim gruppe As String
            Dim objektID As String
            Dim typ As ClassAbfrage.abfrageTyp
            Dim kennwort, eingabeKennwort As String

            Dim para As New ClassParameter(paraStr, "")
            gruppe = "General"
            ' Under Option Compare Text this comparison ignores case.
            If nzStr(para.getPara(gruppe, "kennung", dbFeldTyp.typText, "")) <> ClassAbfrage.abfrageKennung Then
                aBMsgBox("Bei '{Info1}' handelt es sich um keine Abfrage", datei, "", "", False, System.Windows.MessageBoxImage.None, False)
                Exit Function
            End If
            ' A missing version reads as 14, so older files without this key pass. Only values
            ' above 15 are refused; versionMeldung controls just whether the message is shown.
            If nzInt(para.getPara(gruppe, "version", dbFeldTyp.typGanzeZahl, 14)) > 15 Then
                If versionMeldung Then aBMsgBox("Die Abfrage '{Info1}' wurde mit einer neueren Version erstellt und kann daher nicht geöffnet werden.", datei, "", "", False, System.Windows.MessageBoxImage.None, False)
                Exit Function
            End If
            kennwort = nzStr(para.getPara(gruppe, "kennwort", dbFeldTyp.typText, ""))
            If kennwort <> "" Then
                ' An empty input, which is also what cancelling the box returns, ends loading
                ' silently without an error message.
                eingabeKennwort = InputBox("Kennwort", datei)
                If eingabeKennwort = "" Then Exit Function
                If eingabeKennwort <> kennwort Then
                    aBMsgBox("Ungültiges Kennwort", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                    Exit Function
                End If
            End If
            objektID = nzStr(para.getPara(gruppe, "IDObjekt", dbFeldTyp.typText, ""))
            ' The stored integer is converted implicitly to the enum, and a missing key gives
            ' Selektion.
            typ = para.getPara(gruppe, "typ", dbFeldTyp.typGanzeZahl, ClassAbfrage.abfrageTyp.Selektion)
            ' Created with empty info, so getInfo later falls back to the file name set on the
            ' next line.
            abfrage = New ClassAbfrage(objektID, "", "", "", typ, "", ModulObjTypConst.deleteAuswahl.alle, "")
            abfrage.actDatei = datei
            abfrage.actSortierung = nzStr(para.getPara(gruppe, "sortierung", dbFeldTyp.typText, ""))
            abfrage.actUserSortierung = nzStr(para.getPara(gruppe, "userSortierung", dbFeldTyp.typText, ""))
            abfrage.actGruppe = nzStr(para.getPara(gruppe, "gruppe", dbFeldTyp.typText, ""))
            abfrage.actKennwort = kennwort
            abfrage.actStatistikFeld = nzStr(para.getPara(gruppe, "StatistikFeld", dbFeldTyp.typText, ""))
            abfrage.actSummenFeld = nzStr(para.getPara(gruppe, "SummenFeld", dbFeldTyp.typText, ""))
            abfrage.actStatistikSortierung = para.getPara(gruppe, "StatistikSortierung", dbFeldTyp.typGanzeZahl, ClassAbfrage.typStatistikSortierung.Statistikfeld)
            abfrage.actStatistikSortierungAbsteigend = para.getPara(gruppe, "StatistikSortierungAbsteigend", dbFeldTyp.typJaNein, False)
            abfrage.actKeinAutoStart = para.getPara(gruppe, "keinAutoStart", dbFeldTyp.typJaNein, False)
            abfrage.actAutoUpdate = para.getPara(gruppe, "autoUpdate", dbFeldTyp.typJaNein, False)
            abfrage.actLeereListenEinblenden = para.getPara(gruppe, "leereListenEinblenden", dbFeldTyp.typJaNein, False)
            abfrage.actBemerkungen = nzStr(para.getPara(gruppe, "Bemerkungen", dbFeldTyp.typMemo, ""))
            ' Splits the ";" list written by saveAbfragePara back into a collection.
            abfrage.actBenutzerListe = listeToCollection(nzStr(para.getPara(gruppe, "benutzerListe", dbFeldTyp.typText, "")), ";", False, dbFeldTyp.typText, True)
            abfrage.actSelektion.actGrundSelektion = "" 'zurzeit nicht verwendet
            abfrage.actSelektion.actDelAuswahl = para.getPara(gruppe, "DeleteAuswahl", dbFeldTyp.typGanzeZahl, ModulObjTypConst.deleteAuswahl.alle)
            ' The object definition for the saved ID is needed to rebuild the conditions. If it is
            ' not found, loading stops with Nothing.
            Dim objektDef As ClassObjektDefinition = datenordnerZugriff.actMasken.getObjektDefinition(objektID, True, "")
            If objektDef Is Nothing Then Exit Function
            If abfrage.actSelektion.actBedingungen.textToBedingungen(objektDef, para, gruppe, abfrage.actTyp = ClassAbfrage.abfrageTyp.Ersetzung) = False Then Exit Function
            erg = abfrage
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Copies the user names into a new Collection without keys, so duplicates are kept and the
    ''' copy can change independently. Nothing gives Nothing back, and an empty list gives an empty
    ''' collection.
    ''' </summary>
    Function kopieBenutzerListe(benutzerListe As Collection) As Collection
        Dim erg As Collection = Nothing
        Try
            If benutzerListe Is Nothing Then Exit Function
            erg = New Collection
            For Each userName As String In benutzerListe
                erg.Add(userName)
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return erg
    End Function


    ''' <summary>
    ''' Reads a search value typed with wildcards, strips them and returns the matching art. wertStr
    ''' is ByRef and comes back trimmed, with "*" turned into "%" and the stripped end wildcards
    ''' removed. Examples: "*abc*" gives teilausdruck and "abc", "abc*" gives prefix and "abc",
    ''' "*abc" gives suffix and "abc". "ab*c" keeps "ab%c" with standardArt, and a value without
    ''' wildcards gets standardArt, which is prefix by default.
    ''' </summary>
    Function getSelektionsartFromWert(ByRef wertStr As String, Optional standardArt As ClassBedingung.selektionsArt = ClassBedingung.selektionsArt.prefix) As ClassBedingung.selektionsArt
        Dim erg As ClassBedingung.selektionsArt = ClassBedingung.selektionsArt.keineSelektion
        Try
            wertStr = Trim(wertStr)
            wertStr = textErsetzen(wertStr, "*", "%", CompareMethod.Text)     'ab v16 ist "%" nur für LIKE reserviert.  "*" wird weiter akzeptiert.
            ' InStr returns a position, and any non-zero position counts as True.
            If InStr(wertStr, "%") Then
                ' The length check keeps a lone "%" out of this branch. It then falls to suffix
                ' and leaves an empty value.
                If wertStr.StartsWith("%") And wertStr.EndsWith("%") And wertStr.Length >= 2 Then
                    erg = ClassBedingung.selektionsArt.teilausdruck
                    wertStr = Mid(wertStr, 2, Len(wertStr) - 2)
                ElseIf wertStr.StartsWith("%") Then
                    erg = ClassBedingung.selektionsArt.suffix
                    wertStr = Mid(wertStr, 2)
                ElseIf wertStr.EndsWith("%") Then
                    erg = ClassBedingung.selektionsArt.prefix
                    wertStr = Mid(wertStr, 1, Len(wertStr) - 1)
                Else
                    erg = standardArt
                End If
            Else
                erg = standardArt
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Reverse of getSelektionsartFromWert: adds "*" for suffix, prefix and teilausdruck. ("abc",
    ''' teilausdruck) becomes "*abc*", which reads back as teilausdruck and "abc". Every other art
    ''' returns the value unchanged.
    ''' </summary>
    Function getWertFromSelektionsart(wertStr As String, art As ClassBedingung.selektionsArt) As String
        Dim erg As String = wertStr
        Try
            Select Case art
                Case ClassBedingung.selektionsArt.suffix
                    erg = "*" & wertStr
                Case ClassBedingung.selektionsArt.prefix
                    erg = wertStr & "*"
                Case ClassBedingung.selektionsArt.teilausdruck
                    erg = "*" & wertStr & "*"
            End Select
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return erg
    End Function

    ''' <summary>
    ''' Returns True only for inListe and nichtInListe; all other arts, including keineSelektion,
    ''' give False.
    ''' </summary>
    Function vonIstCollection(art As ClassBedingung.selektionsArt) As Boolean
        Dim erg As Boolean = False
        Try
            Select Case art
                Case ClassBedingung.selektionsArt.inListe, ClassBedingung.selektionsArt.nichtInListe
                    erg = True
            End Select
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return erg
    End Function

End Module
