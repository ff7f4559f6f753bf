Option Compare Text
Imports elteTra

Public Module ModulSelektion
    Function saveAbfragePara(abfrage As ClassAbfrage, ByRef para As ClassParameter) As Boolean
        Dim erg As Boolean = False
        Try
            Dim bedingungenVersion As Integer = abfrage.actSelektion.actBedingungen.getVersion
            Dim gruppe As String
            para = New ClassParameter("", "")
            gruppe = "General"
            para.setPara(gruppe, "kennung", dbFeldTyp.String, ClassAbfrage.abfrageKennung)
            para.setPara(gruppe, "version", dbFeldTyp.Zahl, bedingungenVersion)
            para.setPara(gruppe, "typ", dbFeldTyp.Zahl, abfrage.actTyp)      '### damit alte Versionen die Abfrage nicht öffnen können
            para.setPara(gruppe, "sortierung", dbFeldTyp.String, abfrage.actSortierung)
            para.setPara(gruppe, "userSortierung", dbFeldTyp.String, abfrage.actUserSortierung)
            para.setPara(gruppe, "gruppe", dbFeldTyp.String, abfrage.actGruppe)
            para.setPara(gruppe, "IDObjekt", dbFeldTyp.String, abfrage.actIDObjekt)
            para.setPara(gruppe, "kennwort", dbFeldTyp.String, abfrage.actKennwort)
            para.setPara(gruppe, "StatistikFeld", dbFeldTyp.String, abfrage.actStatistikFeld)
            para.setPara(gruppe, "SummenFeld", dbFeldTyp.String, abfrage.actSummenFeld)
            para.setPara(gruppe, "StatistikSortierung", dbFeldTyp.Zahl, abfrage.actStatistikSortierung)
            para.setPara(gruppe, "StatistikSortierungAbsteigend", dbFeldTyp.Boolean, abfrage.actStatistikSortierungAbsteigend)
            para.setPara(gruppe, "keinAutoStart", dbFeldTyp.Boolean, abfrage.actKeinAutoStart)
            para.setPara(gruppe, "autoUpdate", dbFeldTyp.Boolean, abfrage.actAutoUpdate)
            para.setPara(gruppe, "leereListenEinblenden", dbFeldTyp.Boolean, abfrage.actLeereListenEinblenden)
            para.setPara(gruppe, "benutzerListe", dbFeldTyp.String, collectionToListe(abfrage.actBenutzerListe, ";", dbFeldTyp.String))
            para.setPara(gruppe, "Bemerkungen", dbFeldTyp.Memo, abfrage.actBemerkungen)
            para.setPara(gruppe, "DeleteAuswahl", dbFeldTyp.Zahl, abfrage.actSelektion.actDelAuswahl)
            abfrage.actSelektion.actBedingungen.bedingungenToText(para, gruppe, abfrage.actTyp = ClassAbfrage.abfrageTyp.Ersetzung)
            erg = True
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return erg
    End Function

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
            If nzStr(para.getPara(gruppe, "kennung", dbFeldTyp.String, "")) <> ClassAbfrage.abfrageKennung Then
                aBMsgBox("Bei '{Info1}' handelt es sich um keine Abfrage", datei, "", "", False, System.Windows.MessageBoxImage.None, False)
                Exit Function
            End If
            If nzInt(para.getPara(gruppe, "version", dbFeldTyp.Zahl, 14)) > 15 Then
                If versionMeldung Then aBMsgBox("Die Abfrage '{Info1}' wurde mit einer neueren Version erstellt und kann daher nicht geöffnet werden.", datei, "", "", False, System.Windows.MessageBoxImage.None, False)
                Exit Function
            End If
            kennwort = nzStr(para.getPara(gruppe, "kennwort", dbFeldTyp.String, ""))
            If kennwort <> "" Then
                eingabeKennwort = InputBox("Kennwort", datei)
                If eingabeKennwort = "" Then Exit Function
                If eingabeKennwort <> kennwort Then
                    aBMsgBox("Ungültiges Kennwort", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                    Exit Function
                End If
            End If
            objektID = nzStr(para.getPara(gruppe, "IDObjekt", dbFeldTyp.String, ""))
            typ = para.getPara(gruppe, "typ", dbFeldTyp.Zahl, ClassAbfrage.abfrageTyp.Selektion)
            abfrage = New ClassAbfrage(objektID, "", "", "", typ, "", ModulObjTypConst.deleteAuswahl.auchGelöschteAnzeigen, "")
            abfrage.actDatei = datei
            abfrage.actSortierung = nzStr(para.getPara(gruppe, "sortierung", dbFeldTyp.String, ""))
            abfrage.actUserSortierung = nzStr(para.getPara(gruppe, "userSortierung", dbFeldTyp.String, ""))
            abfrage.actGruppe = nzStr(para.getPara(gruppe, "gruppe", dbFeldTyp.String, ""))
            abfrage.actKennwort = kennwort
            abfrage.actStatistikFeld = nzStr(para.getPara(gruppe, "StatistikFeld", dbFeldTyp.String, ""))
            abfrage.actSummenFeld = nzStr(para.getPara(gruppe, "SummenFeld", dbFeldTyp.String, ""))
            abfrage.actStatistikSortierung = para.getPara(gruppe, "StatistikSortierung", dbFeldTyp.Zahl, ClassAbfrage.typStatistikSortierung.Statistikfeld)
            abfrage.actStatistikSortierungAbsteigend = para.getPara(gruppe, "StatistikSortierungAbsteigend", dbFeldTyp.Boolean, False)
            abfrage.actKeinAutoStart = para.getPara(gruppe, "keinAutoStart", dbFeldTyp.Boolean, False)
            abfrage.actAutoUpdate = para.getPara(gruppe, "autoUpdate", dbFeldTyp.Boolean, False)
            abfrage.actLeereListenEinblenden = para.getPara(gruppe, "leereListenEinblenden", dbFeldTyp.Boolean, False)
            abfrage.actBemerkungen = nzStr(para.getPara(gruppe, "Bemerkungen", dbFeldTyp.Memo, ""))
            abfrage.actBenutzerListe = listeToCollection(nzStr(para.getPara(gruppe, "benutzerListe", dbFeldTyp.String, "")), ";", False, dbFeldTyp.String, True)
            abfrage.actSelektion.actGrundSelektion = "" 'zurzeit nicht verwendet
            abfrage.actSelektion.actDelAuswahl = para.getPara(gruppe, "DeleteAuswahl", dbFeldTyp.Zahl, ModulObjTypConst.deleteAuswahl.auchGelöschteAnzeigen)
            Dim objektDef As ClassObjektDefinition = datenordnerZugriff.actMasken.getObjektDefinition(objektID, True, "")
            If objektDef Is Nothing Then Exit Function
            If abfrage.actSelektion.actBedingungen.textToBedingungen(objektDef, para, gruppe, abfrage.actTyp = ClassAbfrage.abfrageTyp.Ersetzung) = False Then Exit Function
            erg = abfrage
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return erg
    End Function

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


    Function getSelektionsartFromWert(ByRef wertStr As String, Optional standardArt As ClassBedingung.selektionsArt = ClassBedingung.selektionsArt.prefix) As ClassBedingung.selektionsArt
        Dim erg As ClassBedingung.selektionsArt = ClassBedingung.selektionsArt.keineSelektion
        Try
            wertStr = Trim(wertStr)
            wertStr = textErsetzen(wertStr, "*", "%", CompareMethod.Text)     'ab v16 ist "%" nur für LIKE reserviert.  "*" wird weiter akzeptiert.
            If InStr(wertStr, "%") Then
                If wertStr.StartsWith("%") And wertStr.EndsWith("%") And wertStr.Length >= 2 Then
                    erg = ClassBedingung.selektionsArt.teilausdruck
                    wertStr = Mid(wertStr, 2, Len(wertStr) - 2)
                ElseIf wertStr.StartsWith("%") Then
                    erg = ClassBedingung.selektionsArt.suffix
                    wertStr = Mid(wertStr, 2)
                Else
                    erg = ClassBedingung.selektionsArt.prefix
                    wertStr = Mid(wertStr, 1, Len(wertStr) - 1)
                End If
            Else
                erg = standardArt
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
        Return erg
    End Function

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
