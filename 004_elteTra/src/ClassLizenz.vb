Option Compare Text
#Region "Imports"
Imports System.Windows
#End Region

''' <summary>
''' Holds one license. The constructor parses the license text into public fields and a keyed
''' collection of module entries. The check functions evaluate those fields, and updateLizenzPara
''' plus saveLizenz write them back. Option Compare Text makes every = and &lt;&gt; string
''' comparison in this class case-insensitive, including the application-ID check and the
''' empty-string tests.
''' </summary>
Public Class ClassLizenz
#Region "Eigenschaften"

    ''' <summary>
    ''' Parsed form of the license text. The constructor reads every field from it, and each setPara
    ''' call writes into it. Its string is the only thing saveLizenz persists, so a field change
    ''' reaches the file only after it has been pushed here.
    ''' </summary>
    Public actLizenzPara As ClassParameter
    '-----------------------------------------------------------
    'Adressdaten
    '-----------------------------------------------------------
    Public actAnrede As String
    Public actName As String
    Public actVorname As String
    Public actZusatz1 As String
    Public actZusatz2 As String
    Public actStraße As String
    Public actPLZ As String
    Public actOrt As String
    Public actLand As String
    Public actTelefon As String
    Public actTelefax As String
    Public acteMail As String
    '-----------------------------------------------------------
    'Bankverbindung
    '-----------------------------------------------------------
    Public actBank As String
    Public actBLZ As String
    Public actKonto As String
    Public actKontoinhaber As String
    '-----------------------------------------------------------
    'Support-Firma
    '-----------------------------------------------------------
    Public actSupport As New ClassSupport
    '-----------------------------------------------------------
    'Lizenzdaten
    '-----------------------------------------------------------
    Public actVersion As Double                 'brimeVex-Version zum Aktualitätsstand der Lizenz
    ''' <summary>
    ''' Version the license was created for. checkLizenzDaten refuses non-SQL licenses below 14.
    ''' Both version fields go through versionToDbl on load and dblToVersion on save.
    ''' </summary>
    Public actVersionBeiErstellung As Double
    ''' <summary>
    ''' checkLizenzDaten treats an empty value as an invalid license date and requests an update.
    ''' </summary>
    Public actKopiertAm As String               'brimeVex-Lizenz
    ''' <summary>
    ''' Defaults to True when the key is missing, so a license without this entry counts as locked
    ''' once it has expired.
    ''' </summary>
    Public actGesperrt As Boolean
    Public actErstelltAm As Date
    Public actBeginn As Date
    ''' <summary>
    ''' Nothing means the license has no end date. hatAktiveWartung then reports active maintenance,
    ''' and initModule and checkLizenzDaten skip the comparisons that need it.
    ''' </summary>
    Public actAblauf As Date?
    Public actSeriennummer As String            'Seriennummer aus dem Verkaufs-Schlüssel
    Public actKundennummer As String            'Kundennummer aus dem Verkaufs-Schlüssel

    ''' <summary>
    ''' Total workstation count including the base workstation. It is computed after initModule,
    ''' either from the modules or from the legacy field.
    ''' </summary>
    Public actArbeitsplätze As Integer
    Public actArbeitsplätzeTouch As Integer

    ''' <summary>
    ''' When False, existiertModul and getMehrfachModulAnzahl report nothing licensed. The
    ''' constructor then also sets LimitedCount to 40 if it is zero.
    ''' </summary>
    Public actOriginal As Boolean
    Public actLimitedObject As String
    Public actLimitedCount As Integer
    Public actReadOnly As Boolean

    Public actOnlyRemote As Boolean

    ''' <summary>
    ''' Written by setWartungALT but never read inside this class. updateLizenzPara writes
    ''' hatAktiveWartung() instead of this field.
    ''' </summary>
    Private actWartungALT As Boolean     'obsolet

    ''' <summary>
    ''' Legacy rental flag. initModule uses it to resolve an unknown purchase type, and
    ''' istMietLizenz falls back to it when no module is loaded.
    ''' </summary>
    Private actMieteALT As Boolean
    Public actLetzteAktivierung As String
    ''' <summary>
    ''' Days left before reactivation is required. -1 disables the check, and 0 means reactivation
    ''' is due now.
    ''' </summary>
    Public actResttageNeuaktivierung As Integer
    Public actIDApplikation As String
    Public actIsSQL As Boolean
    Public actMasterBestand As Boolean
    ''' <summary>
    ''' This class never reads it from or writes it to the license text.
    ''' </summary>
    Public actValraNor As Boolean               'kein Eintrag der Lizenzdatei
    Public actTypKundenportal As ModulObjTypConst.typKundenportal
    '-----------------------------------------------------------
    'Module
    '-----------------------------------------------------------
    Private actLizenzModule As Collection
#End Region

#Region "Initialisierung"

    ''' <summary>
    ''' Order matters here. actMieteALT must be set before initModule, which uses it for modules
    ''' without a purchase type, and the workstation counts need the finished module collection. An
    ''' exception ends parsing at that step and is only reported, so every field after the failing
    ''' step keeps its default value.
    ''' </summary>
    Public Sub New(ByVal lizenzString As String)
        Try
            'Die Objekte anlegen
            actLizenzPara = New ClassParameter(lizenzString, "")

            Dim abschnitt As String = "Anschrift"
            '============================================================
            'Adresse
            '============================================================
            actAnrede = nzStr(actLizenzPara.getPara(abschnitt, "Anrede", ModulDatentypen.dbFeldTyp.typText, ""))
            actName = nzStr(actLizenzPara.getPara(abschnitt, "Name", ModulDatentypen.dbFeldTyp.typText, ""))
            actVorname = nzStr(actLizenzPara.getPara(abschnitt, "Vorname", ModulDatentypen.dbFeldTyp.typText, ""))
            actZusatz1 = nzStr(actLizenzPara.getPara(abschnitt, "Zusatz1", ModulDatentypen.dbFeldTyp.typText, ""))
            actZusatz2 = nzStr(actLizenzPara.getPara(abschnitt, "Zusatz2", ModulDatentypen.dbFeldTyp.typText, ""))
            actStraße = nzStr(actLizenzPara.getPara(abschnitt, "Straße", ModulDatentypen.dbFeldTyp.typText, ""))
            actPLZ = nzStr(actLizenzPara.getPara(abschnitt, "PLZ", ModulDatentypen.dbFeldTyp.typText, ""))
            actOrt = nzStr(actLizenzPara.getPara(abschnitt, "Ort", ModulDatentypen.dbFeldTyp.typText, ""))
            actTelefon = nzStr(actLizenzPara.getPara(abschnitt, "Telefon", ModulDatentypen.dbFeldTyp.typText, ""))
            actTelefax = nzStr(actLizenzPara.getPara(abschnitt, "Telefax", ModulDatentypen.dbFeldTyp.typText, ""))
            acteMail = nzStr(actLizenzPara.getPara(abschnitt, "eMail", ModulDatentypen.dbFeldTyp.typText, ""))
            actLand = nzStr(actLizenzPara.getPara(abschnitt, "Land", ModulDatentypen.dbFeldTyp.typText, ""))
            '============================================================
            'Bankverbindung
            '============================================================
            abschnitt = "Bankverbindung"
            actBank = nzStr(actLizenzPara.getPara(abschnitt, "Bank", ModulDatentypen.dbFeldTyp.typText, ""))
            actBLZ = nzStr(actLizenzPara.getPara(abschnitt, "BLZ", ModulDatentypen.dbFeldTyp.typText, ""))
            actKonto = nzStr(actLizenzPara.getPara(abschnitt, "Konto", ModulDatentypen.dbFeldTyp.typText, ""))
            actKontoinhaber = nzStr(actLizenzPara.getPara(abschnitt, "Kontoinhaber", ModulDatentypen.dbFeldTyp.typText, ""))
            '============================================================
            'Lizenzdaten
            '============================================================
            abschnitt = "Lizenzdaten"
            ' A missing version becomes versionToDbl of an empty string, whereas the creation
            ' version below falls back to "0".
            actVersion = versionToDbl(nzStr(actLizenzPara.getPara(abschnitt, "brimeVexVersion", ModulDatentypen.dbFeldTyp.typText, "")))
            actVersionBeiErstellung = versionToDbl(nzStr(actLizenzPara.getPara(abschnitt, "brimeVexVersionBeiErstellung", ModulDatentypen.dbFeldTyp.typText, "0")))
            actKopiertAm = nzStr(actLizenzPara.getPara(abschnitt, "KopiertAm", ModulDatentypen.dbFeldTyp.typText, ""))
            ' A missing key yields True, so an expired license without this entry is rejected as
            ' locked in checkLizenzDaten.
            actGesperrt = actLizenzPara.getPara(abschnitt, "Gesperrt", ModulDatentypen.dbFeldTyp.typJaNein, True)
            actErstelltAm = actLizenzPara.getPara(abschnitt, "ErstelltAm", ModulDatentypen.dbFeldTyp.typDatum, Nothing)
            actBeginn = actLizenzPara.getPara(abschnitt, "Beginn", ModulDatentypen.dbFeldTyp.typDatum, "1.1.2007")
            actAblauf = actLizenzPara.getPara(abschnitt, "Ablauf", ModulDatentypen.dbFeldTyp.typDatum, Nothing)
            actSeriennummer = nzStr(actLizenzPara.getPara(abschnitt, "Seriennummer", ModulDatentypen.dbFeldTyp.typText, ""))
            actKundennummer = nzStr(actLizenzPara.getPara(abschnitt, "Kundennummer", ModulDatentypen.dbFeldTyp.typText, ""))
            actWartungALT = actLizenzPara.getPara(abschnitt, "Wartung", ModulDatentypen.dbFeldTyp.typJaNein, False)
            actOriginal = actLizenzPara.getPara(abschnitt, "Original", ModulDatentypen.dbFeldTyp.typJaNein, False)
            actLimitedObject = nzStr(actLizenzPara.getPara(abschnitt, "LimitedObject", ModulDatentypen.dbFeldTyp.typText, ""))
            actLimitedCount = nzInt(actLizenzPara.getPara(abschnitt, "LimitedCount", ModulDatentypen.dbFeldTyp.typGanzeZahl, 0))
            actReadOnly = actLizenzPara.getPara(abschnitt, "LimitedReadOnly", ModulDatentypen.dbFeldTyp.typJaNein, False)
            actOnlyRemote = actLizenzPara.getPara(abschnitt, "OnlyRemote", ModulDatentypen.dbFeldTyp.typJaNein, False)
            actMieteALT = actLizenzPara.getPara(abschnitt, "Miete", ModulDatentypen.dbFeldTyp.typJaNein, False)
            actLetzteAktivierung = nzStr(actLizenzPara.getPara(abschnitt, "LetzteAktivierung", ModulDatentypen.dbFeldTyp.typText, ""))
            actResttageNeuaktivierung = nzInt(actLizenzPara.getPara(abschnitt, "ResttageNeuaktivierung", ModulDatentypen.dbFeldTyp.typGanzeZahl, -1))
            actIDApplikation = nzStr(actLizenzPara.getPara(abschnitt, "Applikation", ModulDatentypen.dbFeldTyp.typText, ""))
            actIsSQL = actLizenzPara.getPara(abschnitt, "SpezialDbFormat", ModulDatentypen.dbFeldTyp.typJaNein, False)
            ' A missing key yields True, which makes getProduktArt classify the license as a main
            ' or computing-centre license.
            actMasterBestand = actLizenzPara.getPara(abschnitt, "MasterBestand", ModulDatentypen.dbFeldTyp.typJaNein, True)

            ' Non-original licenses with no limit get 40 as their object limit. An explicit
            ' nonzero count is kept as it is.
            If Not actOriginal And actLimitedCount = 0 Then
                actLimitedCount = 40
            End If
            '============================================================
            'Kundenportal
            '============================================================
            abschnitt = "Kundenportal"
            actTypKundenportal = actLizenzPara.getPara(abschnitt, "Typ", ModulDatentypen.dbFeldTyp.typGanzeZahl, ModulObjTypConst.typKundenportal.kein)
            '============================================================
            Call initModule()

            ' The legacy field counts all workstations, so the offset -1 and the +1 cancel:
            ' Arbeitsplätze=3 gives 3-1+1=3. Modules count only the extra workstations:
            ' weitereAPs1 with anzahl 2 and weitereAPs2 with anzahl 1 give 3+1=4. A non-original
            ' license gets 0+1=1. An original license with neither modules nor the legacy key gets
            ' 0-1+1=0.
            actArbeitsplätze = getMehrfachModulAnzahl("weitereAPs", "Arbeitsplätze", -1) + 1

            ' Touch workstations have no base unit, so there is no offset, and a non-original
            ' license yields 0.
            actArbeitsplätzeTouch = getMehrfachModulAnzahl("APsTouch", "ArbeitsplätzeTouch", 0)
        Catch e As Exception
            Call showError(e, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Each call replaces actLizenzModule with a new collection, so the method can be rerun. It
    ''' reads actAblauf and actMieteALT, which must already be set.
    ''' </summary>
    Public Sub initModule()
        Try
            Dim lizenzModul As ClassLizenzModul
            Dim moduleObj As Collection
            Dim moduleAbschnitt As String
            Dim modul As String
            Dim kauftyp As modulKaufTyp
            Dim beginn As Date?
            Dim ablauf As Date?
            Dim limited As Boolean
            Dim anzahl As Integer

            actLizenzModule = New Collection

            ' Each returned section name is expected to begin with the six characters "Modul:".
            ' Substring(6) removes them and Trim drops the spaces, so "Modul: brimeVex" gives the
            ' key "brimeVex".
            moduleObj = actLizenzPara.getAbschnitte("Modul:")
            For Each moduleAbschnitt In moduleObj
                modul = Trim(moduleAbschnitt.Substring(6))
                kauftyp = actLizenzPara.getPara(moduleAbschnitt, "kauftyp", ModulDatentypen.dbFeldTyp.typGanzeZahl, modulKaufTyp.unbekannt)
                beginn = actLizenzPara.getPara(moduleAbschnitt, "beginn", ModulDatentypen.dbFeldTyp.typDatum, Nothing)
                ablauf = actLizenzPara.getPara(moduleAbschnitt, "ablauf", ModulDatentypen.dbFeldTyp.typDatum, Nothing)
                limited = nzBool(actLizenzPara.getPara(moduleAbschnitt, "limited", ModulDatentypen.dbFeldTyp.typJaNein, False))
                anzahl = nzInt(actLizenzPara.getPara(moduleAbschnitt, "anzahl", ModulDatentypen.dbFeldTyp.typGanzeZahl, 1))
                '------------------------------------------------------------------------------------------------
                If kauftyp = modulKaufTyp.unbekannt Then
                    ' An unknown purchase type is resolved from the legacy flag: rental if the
                    ' whole license was marked as rental, purchase otherwise.
                    If actMieteALT Then
                        kauftyp = modulKaufTyp.miete
                    Else
                        kauftyp = modulKaufTyp.kauf
                    End If
                End If

                ' Decides whether the module is loaded at all. For a skipped module,
                ' existiertModul falls back to the "Module" section, while istMietLizenz and
                ' getModulAblauf behave as if the module did not exist.
                Select Case kauftyp
                    Case modulKaufTyp.kauf, modulKaufTyp.Kostenlos
                        ' Purchased and free modules with an end date: if the license also has an
                        ' end date, a module ending before it is dropped. A module ending on or
                        ' after it is kept even if that date has passed. Example: license end
                        ' 31.3. and module end 28.2. drops the module; module end 31.3. keeps it.
                        If ablauf.HasValue Then
                            If actAblauf.HasValue Then
                                If ablauf < actAblauf Then
                                    Continue For
                                End If
                            End If

                            ' Without a license end date only the module's own end date counts,
                            ' and a module ending today or earlier is dropped.
                            If Not actAblauf.HasValue Then
                                '-----------------------------------------------------------
                                'hier galt früher das Ablaufdatum der Lizenz, wenn das Modulablaufdatum noch in der Wartungszeit /Wartung abgelaufen)
                                'lag, sonst das Modulablaufdatum
                                'Nun muss aber immer nur das Modulablaufdatum gelten
                                '-----------------------------------------------------------
                                If ablauf <= Today Then
                                    Continue For
                                End If
                            End If
                        End If
                    ' Rental modules are dropped once their end date is today or in the past.
                    ' Without an end date they are always kept.
                    Case modulKaufTyp.miete, modulKaufTyp.mieteBefristet
                        If ablauf.HasValue Then
                            If ablauf <= Today Then
                                Continue For
                            End If
                        End If
                End Select
                '------------------------------------------------------------------------------------------------

                lizenzModul = New ClassLizenzModul(modul, kauftyp, beginn, ablauf, limited, anzahl)

                ' The module name is the key, and Collection keys compare case-insensitively. A
                ' second section with the same name makes Add throw; the loop then ends in the
                ' handler and later modules stay unloaded.
                actLizenzModule.Add(lizenzModul, modul)
            Next
        Catch e As Exception
            Call showError(e, 0, "")
        End Try
    End Sub
#End Region

#Region "Properties (Functions)"
    ''' <summary>
    ''' Runs the checks in a fixed order and stops at the first failure, returning False.
    ''' startUpdate and updateInfo are reset first, so callers read them only after a False result.
    ''' An application mismatch or an exception returns False with startUpdate still at keinUpdate.
    ''' checkKaufAblauf=True makes an expired purchase license fail too. An empty IDApplikation or
    ''' checkIDApplikation=False skips the application comparison.
    ''' </summary>
    Public Function checkLizenzDaten(ByVal IDApplikation As String, ByRef startUpdate As ModulObjTypConst.startUpdateTyp, ByRef updateInfo As String, Optional ByVal checkKaufAblauf As Boolean = False, Optional checkIDApplikation As Boolean = True) As Boolean
        Dim lizenzOK As Boolean = False
        Try
            startUpdate = ModulObjTypConst.startUpdateTyp.keinUpdate
            updateInfo = ""

            If checkIDApplikation Then
                If IDApplikation <> "" Then
                    ' Case-insensitive under Option Compare Text. A mismatch shows a message box
                    ' and exits with no update request.
                    If IDApplikation <> Me.actIDApplikation Then
                        Call aBMsgBoxX("Unerwartete Applikation.", MessageBoxButton.OK, MessageBoxResult.OK, "", "", "", "", False, MessageBoxImage.None, False)
                        Exit Function
                    End If
                End If
            End If

            ' Licenses not marked as SQL format and created before version 14 are refused,
            ' whatever their other data says.
            If Not actIsSQL And actVersionBeiErstellung < 14 Then
                updateInfo = "Alte Access-Lizenz. Bitte mit dem Hersteller in Verbindung setzen."
                startUpdate = ModulObjTypConst.startUpdateTyp.updateErforderlich
                Exit Function
            End If

            If actKopiertAm = "" Then
                updateInfo = "Ungültiges Lizenz-Datum."
                startUpdate = ModulObjTypConst.startUpdateTyp.updateErforderlich
                Exit Function
            End If

            ' Any license whose stored version converts to less than 17 is sent to the update, and
            ' its version is named in the message.
            If actVersion < 17 Then
                updateInfo = "Alte Lizenz für die Version " & dblToVersion(actVersion) & " gefunden. " &
                                "Erwarte neue Lizenz für die Version " & dblToVersion(17) & "."
                startUpdate = ModulObjTypConst.startUpdateTyp.updateErforderlich
                Exit Function
            End If

            Dim ablauf As Date?

            ' The main product module's end date takes precedence over the license end date. The
            ' key lookup ignores case, so it matches the module however its section name is
            ' written.
            ablauf = getModulAblauf("brimevex")
            If Not ablauf.HasValue Then ablauf = actAblauf
            If ablauf.HasValue Then
                ' An expiry date of today already counts as expired. Locked licenses fail first,
                ' then rental licenses, and purchase licenses only when checkKaufAblauf is set. An
                ' expired unlocked purchase license therefore passes.
                If ablauf <= Today Then
                    If actGesperrt Then
                        updateInfo = "Die Produkt-Lizenz ist gesperrt."
                        startUpdate = ModulObjTypConst.startUpdateTyp.updateErforderlich
                        Exit Function
                    End If

                    If istMietLizenz() Or checkKaufAblauf Then
                        updateInfo = "Die Produkt-Lizenz ist abgelaufen."
                        startUpdate = ModulObjTypConst.startUpdateTyp.updateErforderlich
                        Exit Function
                    Else
                        '----------------------------------------------
                        'OK, kein Miet-Modul --> Updates erlaubt
                        '----------------------------------------------
                    End If
                End If
            End If

            ' Reached only when no check above has exited.
            lizenzOK = True
        Catch e As Exception
            Call showError(e, 0, "")
        End Try
        Return lizenzOK
    End Function

    ''' <summary>
    ''' Returns Nothing when no module is loaded or the name is absent. checkLizenzDaten treats that
    ''' as "no module end date" and falls back to actAblauf.
    ''' </summary>
    Private Function getModulAblauf(ByVal lizenzFeld As String) As Date?
        getModulAblauf = Nothing

        Try
            If actLizenzModule.Count = 0 Then Exit Function
            If Not actLizenzModule.Contains(lizenzFeld) Then Exit Function

            getModulAblauf = CType(actLizenzModule.Item(lizenzFeld), ClassLizenzModul).actAblauf
        Catch e As Exception
            Call showError(e, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' With no loaded module the legacy flag decides. Otherwise the result is True as soon as one
    ''' module is both active and rental by ClassLizenzModul, and False if none is. In that case the
    ''' legacy flag is ignored even when it is True.
    ''' </summary>
    Public Function istMietLizenz() As Boolean
        Dim lizenzModul As ClassLizenzModul
        istMietLizenz = False
        Try
            If actLizenzModule.Count = 0 Then
                istMietLizenz = actMieteALT
            Else
                For Each lizenzModul In actLizenzModule
                    If lizenzModul.istAktiv() Then
                        If lizenzModul.istMiete() Then
                            istMietLizenz = True
                            Exit Function
                        End If
                    End If
                    '-----------------------------------------------------------------
                Next
            End If
        Catch e As Exception
            Call showError(e, 0, "")
        End Try
    End Function

    Public Function hatAktiveWartung() As Boolean
        hatAktiveWartung = False
        Try
            ' No license end date counts as active maintenance. Otherwise the end date must lie
            ' after today, so an end date of today counts as expired.
            hatAktiveWartung = Not actAblauf.HasValue OrElse actAblauf.Value > Today
        Catch e As Exception
            Call showError(e, 0, "")
        End Try
    End Function

    Public Function getLizenzInfo() As String
        ' Builds "Vorname Name, Ort", dropping the first name and its space when the first name is
        ' empty. With an empty Ort the result ends in ", ".
        getLizenzInfo = actName
        Try
            If actVorname <> "" Then getLizenzInfo = actVorname & " " & getLizenzInfo
            getLizenzInfo &= ", " & actOrt
        Catch e As Exception
            Call showError(e, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 for non-original licenses. If a module named prefix plus "1" is loaded, it sums
    ''' actAnzahl over all loaded modules whose field starts with the prefix. Otherwise it reads the
    ''' legacy integer from Lizenzdaten and adds the offset. Numbering must start at 1: modules
    ''' numbered only from 2 upward are ignored in favour of the legacy field.
    ''' </summary>
    Private Function getMehrfachModulAnzahl(ByVal modulVorsatz As String, ByVal alterFeldname As String, Optional ByVal alterAnzahlOffset As Integer = 0) As Integer
        Dim zusatzAP As ClassLizenzModul
        getMehrfachModulAnzahl = 0
        Try
            If Not actOriginal Then Exit Function

            If actLizenzModule.Contains(modulVorsatz & "1") Then
                For Each zusatzAP In actLizenzModule
                    ' StartsWith is a .NET string method, so unlike the = comparisons it is
                    ' case-sensitive. It also matches longer numbers such as prefix plus "10".
                    If zusatzAP.actLizenzfeld.StartsWith(modulVorsatz) Then
                        getMehrfachModulAnzahl += zusatzAP.actAnzahl
                    End If
                Next
            Else
                getMehrfachModulAnzahl = nzInt(actLizenzPara.getPara("Lizenzdaten", alterFeldname, ModulDatentypen.dbFeldTyp.typGanzeZahl, 0)) + alterAnzahlOffset
            End If

        Catch e As Exception
            Call showError(e, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' An empty field name needs no license and returns True, even for non-original licenses.
    ''' Otherwise non-original licenses get False. A loaded module exists when its count is nonzero,
    ''' and it reports its limited flag through the ByRef argument. A module that is not loaded is
    ''' looked up as a Ja/Nein flag in section "Module", and limited stays unchanged on that path.
    ''' </summary>
    Public Function existiertModul(ByVal lizenzFeld As String, Optional ByRef limited As Boolean = False) As Boolean
        existiertModul = False
        Try
            If lizenzFeld = "" Then
                existiertModul = True
                Exit Function
            End If

            If Not actOriginal Then Exit Function

            If actLizenzModule.Count > 0 AndAlso actLizenzModule.Contains(lizenzFeld) Then
                Dim lizenzModul As ClassLizenzModul
                lizenzModul = actLizenzModule.Item(lizenzFeld)
                limited = lizenzModul.actLimited
                existiertModul = (lizenzModul.actAnzahl <> 0)
            Else
                existiertModul = actLizenzPara.getPara("Module", lizenzFeld, ModulDatentypen.dbFeldTyp.typJaNein, False)
            End If
        Catch e As Exception
            Call showError(e, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Returns True when no reactivation is needed now. -1 disables the check, and a check already
    ''' recorded today in the general options skips the rest. Otherwise the remaining days are
    ''' reduced by the days since the last activation and saved to datei. Then 0 forces an update
    ''' and 1 to 10 ask the user. A False result with keinUpdate means the clock lies before the
    ''' last activation or saving failed.
    ''' </summary>
    Public Function checkAktivierung(ByVal datei As String, ByRef startUpdate As ModulObjTypConst.startUpdateTyp, ByRef updateInfo As String) As Boolean
        Dim resttage As Integer
        Dim vergangeneTage As Integer

        checkAktivierung = False
        Try
            startUpdate = ModulObjTypConst.startUpdateTyp.keinUpdate
            updateInfo = ""

            Dim letzterCheck As Date?

            letzterCheck = ModulSystem.actOptionsAllgemein.getOption("System", "LetzterAktivierungsCheck", ModulDatentypen.dbFeldTyp.typDatum, Nothing)

            If actResttageNeuaktivierung = -1 Then
                checkAktivierung = True
                Exit Function
            End If

            If letzterCheck.HasValue Then
                If letzterCheck.Value = Today Then
                    checkAktivierung = True
                    Exit Function
                End If
            End If

            If actResttageNeuaktivierung > 0 Then
                Dim datumLetzteAktivierung As Date
                ' CDate parses with the current culture, matching the ToShortDateString format
                ' that updateAktivierung writes. An empty or unparsable value throws and ends in
                ' the handler with False.
                datumLetzteAktivierung = CDate(actLetzteAktivierung)
                If datumLetzteAktivierung > Today Then
                    Call aBMsgBox("Das Rechner-Datum liegt vor dem Datum der letzten Lizenz-Aktivierung.{Info1}Kontrollieren Sie Ihre Datum und Uhrzeit Einstellungen!",
                                  vbCrLf, "", "", False, MessageBoxImage.None, False)
                    checkAktivierung = False
                    Exit Function

                ElseIf datumLetzteAktivierung < Today Then
                    ' Example: 30 days left and the last activation 12 days ago gives 18.
                    ' updateAktivierung stamps today as the new activation date, so a check on the
                    ' following day subtracts only 1 more day. Negative results are clamped to 0.
                    Dim tsSeitLetztenAktivierung As TimeSpan
                    tsSeitLetztenAktivierung = Today.Subtract(CDate(actLetzteAktivierung))
                    vergangeneTage = Math.Abs(tsSeitLetztenAktivierung.Days)
                    resttage = actResttageNeuaktivierung - vergangeneTage
                    If resttage < 0 Then resttage = 0
                    ' updateAktivierung may lower the value further to the days left until the
                    ' license end. The file is rewritten right away, and a failed save returns
                    ' False.
                    Call updateAktivierung(resttage)
                    If Not saveLizenz(datei) Then Exit Function
                End If
            End If

            ' Evaluates the value as updated above. -1 never gets here, so the second case covers
            ' 1 to 10.
            Select Case actResttageNeuaktivierung
                Case 0
                    updateInfo = "Ihre Lizenz muss neu aktiviert werden!"
                    startUpdate = ModulObjTypConst.startUpdateTyp.updateErforderlich
                    Exit Function
                Case Is <= 10
                    Dim zeitraum As String

                    If actResttageNeuaktivierung = 1 Then
                        zeitraum = "Tag"
                    Else
                        zeitraum = "Tagen"
                    End If

                    ' Answering No falls through to True. Yes requests the update and returns
                    ' False with an empty updateInfo.
                    If aBMsgBoxX("Ihre Lizenz muss spätestens in {Info1} {Info2} neu aktiviert werden! " &
                                "Soll das Online-Update gestartet werden?", MessageBoxButton.YesNo, MessageBoxResult.No,
                                 "", nzStr(actResttageNeuaktivierung), zeitraum, "", False, MessageBoxImage.None, False) = MessageBoxResult.Yes Then
                        startUpdate = ModulObjTypConst.startUpdateTyp.updateErforderlich
                        updateInfo = ""
                        Exit Function
                    End If
            End Select

            checkAktivierung = True
        Catch e As Exception
            Call showError(e, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Caps the given days at the days left until actAblauf, clamped to at least 0, unless the
    ''' value is -1. Example: 30 requested and a license ending in 7 days gives 7; -1 passes
    ''' unchanged. The method then stamps today as the last activation and writes both Lizenzdaten
    ''' entries into actLizenzPara. Writing the file is left to saveLizenz.
    ''' </summary>
    Public Sub updateAktivierung(ByVal ResttageNeuaktivierung As Integer)
        Try
            If actAblauf.HasValue And Not (ResttageNeuaktivierung = -1) Then
                Dim resttage As Integer
                resttage = actAblauf.Value.Subtract(Today).Days
                If resttage < 0 Then resttage = 0
                If ResttageNeuaktivierung > resttage Then ResttageNeuaktivierung = resttage
            End If

            actLetzteAktivierung = Today.ToShortDateString
            actResttageNeuaktivierung = ResttageNeuaktivierung

            Dim abschnitt As String = "Lizenzdaten"
            actLizenzPara.setPara(abschnitt, "LetzteAktivierung", ModulDatentypen.dbFeldTyp.typText, actLetzteAktivierung)
            actLizenzPara.setPara(abschnitt, "ResttageNeuaktivierung", ModulDatentypen.dbFeldTyp.typGanzeZahl, actResttageNeuaktivierung)
        Catch e As Exception
            Call showError(e, 0, "")
        End Try
    End Sub
#End Region

#Region "Subs"
    ''' <summary>
    ''' Stores the derived rental status in the legacy flag. With no loaded module, istMietLizenz
    ''' returns that same flag, so nothing changes. Later initModule calls use the stored value for
    ''' modules with an unknown purchase type.
    ''' </summary>
    Public Sub setMieteALT()
        Try
            actMieteALT = istMietLizenz()
        Catch e As Exception
            Call showError(e, 0, "")
        End Try
    End Sub
    ''' <summary>
    ''' Only stores the derived maintenance status. No code in this class reads the stored value
    ''' afterwards.
    ''' </summary>
    Public Sub setWartungALT()
        Try
            actWartungALT = hatAktiveWartung()
        Catch e As Exception
            Call showError(e, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' The master data flag decides first: read-only gives Rechenzentrum, otherwise Hauptlizenz.
    ''' Without master data, exactly one workstation gives a single-user type, InternetAP if
    ''' remote-only and Notebook otherwise. Any other count, including 0, gives a branch type.
    ''' </summary>
    Public Function getProduktArt() As programmTyp
        getProduktArt = programmTyp.keine
        Try
            If actMasterBestand Then
                If actReadOnly Then
                    getProduktArt = programmTyp.Rechenzentrum
                Else
                    getProduktArt = programmTyp.Hauptlizenz
                End If
            ElseIf actArbeitsplätze = 1 Then
                If actOnlyRemote Then
                    getProduktArt = programmTyp.InternetAP
                Else
                    getProduktArt = programmTyp.Notebook
                End If
            Else
                If actOnlyRemote Then
                    getProduktArt = programmTyp.InternetFiliale
                Else
                    getProduktArt = programmTyp.Filiale
                End If
            End If


        Catch e As Exception
            Call showError(e, 0, "")
        End Try
    End Function

    ''' <summary>
    ''' Copies every field back into actLizenzPara so that saveLizenz can write them. It must run
    ''' before saveLizenz after any field change. Module sections are not written here and remain as
    ''' parsed, including those initModule skipped. The support data comes from actSupport, which
    ''' the constructor does not fill from the text.
    ''' </summary>
    Public Sub updateLizenzPara()
        Dim abschnitt As String
        Try
            abschnitt = "Anschrift"
            actLizenzPara.setPara(abschnitt, "Anrede", ModulDatentypen.dbFeldTyp.typText, actAnrede)
            actLizenzPara.setPara(abschnitt, "Name", ModulDatentypen.dbFeldTyp.typText, actName)
            actLizenzPara.setPara(abschnitt, "Vorname", ModulDatentypen.dbFeldTyp.typText, actVorname)
            actLizenzPara.setPara(abschnitt, "Zusatz1", ModulDatentypen.dbFeldTyp.typText, actZusatz1)
            actLizenzPara.setPara(abschnitt, "Zusatz2", ModulDatentypen.dbFeldTyp.typText, actZusatz2)
            actLizenzPara.setPara(abschnitt, "Straße", ModulDatentypen.dbFeldTyp.typText, actStraße)
            actLizenzPara.setPara(abschnitt, "PLZ", ModulDatentypen.dbFeldTyp.typText, actPLZ)
            actLizenzPara.setPara(abschnitt, "Ort", ModulDatentypen.dbFeldTyp.typText, actOrt)
            actLizenzPara.setPara(abschnitt, "Telefon", ModulDatentypen.dbFeldTyp.typText, actTelefon)
            actLizenzPara.setPara(abschnitt, "Telefax", ModulDatentypen.dbFeldTyp.typText, actTelefax)
            actLizenzPara.setPara(abschnitt, "eMail", ModulDatentypen.dbFeldTyp.typText, acteMail)
            actLizenzPara.setPara(abschnitt, "Land", ModulDatentypen.dbFeldTyp.typText, actLand)

            abschnitt = "Bankverbindung"
            actLizenzPara.setPara(abschnitt, "Bank", ModulDatentypen.dbFeldTyp.typText, actBank)
            actLizenzPara.setPara(abschnitt, "BLZ", ModulDatentypen.dbFeldTyp.typText, actBLZ)
            actLizenzPara.setPara(abschnitt, "Konto", ModulDatentypen.dbFeldTyp.typText, actKonto)
            actLizenzPara.setPara(abschnitt, "Kontoinhaber", ModulDatentypen.dbFeldTyp.typText, actKontoinhaber)

            abschnitt = "Support-Firma"
            actLizenzPara.setPara(abschnitt, "SupportFirma", ModulDatentypen.dbFeldTyp.typText, actSupport.actFirma)
            actLizenzPara.setPara(abschnitt, "SupportHomepage", ModulDatentypen.dbFeldTyp.typText, actSupport.actInternet)
            actLizenzPara.setPara(abschnitt, "SupportEMail", ModulDatentypen.dbFeldTyp.typText, actSupport.actEMail)
            actLizenzPara.setPara(abschnitt, "SupportTelefon", ModulDatentypen.dbFeldTyp.typText, actSupport.actTelefon)
            actLizenzPara.setPara(abschnitt, "SupportTelefax", ModulDatentypen.dbFeldTyp.typText, actSupport.actTelefax)

            abschnitt = "Lizenzdaten"
            actLizenzPara.setPara(abschnitt, "brimeVexVersion", ModulDatentypen.dbFeldTyp.typText, dblToVersion(actVersion))
            actLizenzPara.setPara(abschnitt, "brimeVexVersionBeiErstellung", ModulDatentypen.dbFeldTyp.typText, dblToVersion(actVersionBeiErstellung))
            actLizenzPara.setPara(abschnitt, "KopiertAm", ModulDatentypen.dbFeldTyp.typText, actKopiertAm)
            actLizenzPara.setPara(abschnitt, "Gesperrt", ModulDatentypen.dbFeldTyp.typJaNein, actGesperrt)
            actLizenzPara.setPara(abschnitt, "ErstelltAm", ModulDatentypen.dbFeldTyp.typDatum, actErstelltAm)
            actLizenzPara.setPara(abschnitt, "Beginn", ModulDatentypen.dbFeldTyp.typDatum, actBeginn)
            actLizenzPara.setPara(abschnitt, "Ablauf", ModulDatentypen.dbFeldTyp.typDatum, actAblauf)
            actLizenzPara.setPara(abschnitt, "Seriennummer", ModulDatentypen.dbFeldTyp.typText, actSeriennummer)
            actLizenzPara.setPara(abschnitt, "Kundennummer", ModulDatentypen.dbFeldTyp.typText, actKundennummer)
            ' Stored as the total count. A reload through the legacy path reproduces the same
            ' number because the -1 and +1 cancel, unless a weitereAPs1 module is present.
            actLizenzPara.setPara(abschnitt, "Arbeitsplätze", ModulDatentypen.dbFeldTyp.typGanzeZahl, actArbeitsplätze)
            actLizenzPara.setPara(abschnitt, "ArbeitsplätzeTouch", ModulDatentypen.dbFeldTyp.typGanzeZahl, actArbeitsplätzeTouch)
            ' Wartung and Miete are written from the computed functions, not from the legacy
            ' fields.
            actLizenzPara.setPara(abschnitt, "Wartung", ModulDatentypen.dbFeldTyp.typJaNein, hatAktiveWartung())
            actLizenzPara.setPara(abschnitt, "Original", ModulDatentypen.dbFeldTyp.typJaNein, actOriginal)
            actLizenzPara.setPara(abschnitt, "LimitedObject", ModulDatentypen.dbFeldTyp.typText, actLimitedObject)
            actLizenzPara.setPara(abschnitt, "LimitedCount", ModulDatentypen.dbFeldTyp.typGanzeZahl, actLimitedCount)
            actLizenzPara.setPara(abschnitt, "LimitedReadOnly", ModulDatentypen.dbFeldTyp.typJaNein, actReadOnly)
            actLizenzPara.setPara(abschnitt, "OnlyRemote", ModulDatentypen.dbFeldTyp.typJaNein, actOnlyRemote)
            actLizenzPara.setPara(abschnitt, "Miete", ModulDatentypen.dbFeldTyp.typJaNein, istMietLizenz())
            actLizenzPara.setPara(abschnitt, "LetzteAktivierung", ModulDatentypen.dbFeldTyp.typText, actLetzteAktivierung)
            actLizenzPara.setPara(abschnitt, "ResttageNeuaktivierung", ModulDatentypen.dbFeldTyp.typGanzeZahl, actResttageNeuaktivierung)
            actLizenzPara.setPara(abschnitt, "Applikation", ModulDatentypen.dbFeldTyp.typText, actIDApplikation)
            actLizenzPara.setPara(abschnitt, "SpezialDbFormat", ModulDatentypen.dbFeldTyp.typJaNein, actIsSQL)
            actLizenzPara.setPara(abschnitt, "MasterBestand", ModulDatentypen.dbFeldTyp.typJaNein, actMasterBestand)

            abschnitt = "Kundenportal"
            actLizenzPara.setPara(abschnitt, "Typ", ModulDatentypen.dbFeldTyp.typGanzeZahl, actTypKundenportal)
        Catch e As Exception
            Call showError(e, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the current text of actLizenzPara. It does not call updateLizenzPara, so field
    ''' changes that have not been pushed with setPara are not saved. Returns False when saveText
    ''' fails or throws.
    ''' </summary>
    Public Function saveLizenz(ByVal datei As String) As Boolean
        saveLizenz = False
        Try
            If Not saveText(datei, actLizenzPara.getParaString, True) Then Exit Function

            saveLizenz = True
        Catch e As Exception
            Call showError(e, 0, "")
        End Try
    End Function
#End Region

End Class
