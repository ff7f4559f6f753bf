Option Compare Text
Imports System.Windows.Forms
Imports System.Net

''' <summary>
''' Reads license files into ClassLizenz objects, fetches a current copy from the license server and
''' derives activation days and per-module license flags. loadLizenzEx is the main path. It loads
''' the local file through loadLizenz and, for a customer license that has not expired and was not
''' stamped today, downloads a new copy with lizenzVomWebServerLaden. webLizenzAnpassen stamps that
''' copy, getResttageNeuaktivierung sets its activation days, and it is saved over the local file.
''' loadLizenzEx then checks the license data and the activation. Exceptions are reported with
''' showError, and the function returns its default result.
''' </summary>
Public Module ModulLizenz

    ''' <summary>
    ''' The numbers are given explicitly and 3 is not used, so values must be compared by their
    ''' exact number.
    ''' </summary>
    Public Enum programmTyp
        keine = 0
        Hauptlizenz = 1
        Notebook = 2
        Filiale = 4
        InternetAP = 5
        InternetFiliale = 6
        Rechenzentrum = 7
    End Enum

    Public Enum typZugriffsArt
        standard = 0
        nurOnlineHauptversion = 1
    End Enum

    ''' <summary>
    ''' The numbers are given explicitly and 4 is not used.
    ''' </summary>
    Public Enum modulKaufTyp
        unbekannt = 0
        kauf = 1
        miete = 2
        Kostenlos = 3
        mieteBefristet = 5
    End Enum

    Public Enum limitedZugriffsArt
        Vollversion
        nurLesen
    End Enum

    ' ####### CONSTANTEN #########

    ' --------------------------------------------------------------------
    ' Basis-Adresse des Lizenz-Servers
    ' --------------------------------------------------------------------
    Public Const remoteUri As String = "http://www.lizenz-server.example"


    '-^*
    '-^**************************************
    '-^* Lizenz aus Ordner laden
    '-^**************************************
    '-^
    Public Function getFirstLizenz(ByVal ordner As String) As ClassLizenz

        ' Nothing is returned when the folder has no .liz file or when the first one cannot be
        ' loaded.
        Dim erg As ClassLizenz = Nothing

        Try

            ' --------------------------------------------------------
            ' Alle *.liz-Dateien im Ordner ermitteln 
            ' --------------------------------------------------------
            Dim listAll As Collection = getDateiList(ordner & "\*.liz", "", False, False, FileIO.SearchOption.SearchTopLevelOnly, False)

            ' ------------------------------------------------------
            ' Ist so nicht zu erwarten,
            ' Aber damit einfach nur mal abgewiesen 
            ' ------------------------------------------------------
            If listAll.Count > 0 Then

                ' The Collection is 1-based, so listAll(1) is the first entry in the order
                ' getDateiList returns. That entry is appended to the folder after a backslash, so
                ' it is used as a bare file name. Only this one file is tried, and other .liz
                ' files are ignored even if it fails to load.
                Dim liz As ClassLizenz = loadLizenz(ordner & "\" & nzStr(listAll(1)))

                If liz IsNot Nothing Then

                    erg = liz

                End If

            End If

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

        Return erg

    End Function


    '-^*
    '-^**************************************
    '-^* Lizenz-Datei laden 
    '-^**************************************
    '-^
    Public Function loadLizenz(ByVal datei As String) As ClassLizenz

        Dim erg As ClassLizenz = Nothing

        Try

            ' Both failure cases show a message with datei as the value for {Info1} and return
            ' Nothing; a missing file and an unreadable or empty file get different texts.
            If Not existDatei(datei) Then

                aBMsgBox("Lizenz-Datei '{Info1}' nicht gefunden.", datei, "", "", False, System.Windows.MessageBoxImage.None, False)

                '-> Kein Text
                Exit Function

            End If

            Dim text = loadText(datei, True)

            ' Empty text is rejected before parsing, so the ClassLizenz constructor never receives
            ' an empty string from here.
            If text = "" Then

                aBMsgBox("Lizenz-Datei '{Info1}' konnte nicht geladen werden.", datei, "", "", False, System.Windows.MessageBoxImage.None, False)

                '-> Kein Text
                Exit Function

            End If


            ' -----------------------------------------------
            ' Daten einlesen
            ' -----------------------------------------------
            erg = New ClassLizenz(text)

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

        Return erg

    End Function

    '-^*
    '-^**************************************
    '-^* Lizenz-Daten werden vom Webserver geladen
    '-^**************************************
    '-^
    Public Function lizenzVomWebServerLaden(ByVal proxy As IWebProxy,
                                            ByVal downloadOrdner As String,
                                            ByVal kundennummer As String,
                                            ByVal seriennummer As String,
                                            Optional ByVal fortschritt As ClassFortschritt = Nothing,
                                            Optional ByVal inklMeldung As Boolean = True,
                                            Optional demoLizenzDatei As String = "") As String

        ' Returns the full path of the downloaded file, or "" on any failure or when loading is
        ' switched off.
        Dim erg As String = ""

        Try

            ' --------------------------------------------------------
            ' Lizenzdaten laden unterdrückt?
            ' --------------------------------------------------------
            If getOption(getCmdLine(), "lizenzNichtLaden") = "1" Then

                ' The command-line option lizenzNichtLaden=1 skips the download quietly, with no
                ' message even when inklMeldung is True.
                Exit Function

            End If

            ' -------------------------------------------------------------
            ' Url zusammen bauen
            ' -------------------------------------------------------------
            Dim url = remoteUri & "/programm/lizenzen"

            Dim lizenzDatei As String

            If kundennummer <> "" Then

                ' Only the last character of the customer number selects the server subfolder. For
                ' example, kundennummer "12345" with seriennummer "A7" gives the URL ending
                ' "/programm/lizenzen/Liz5" and the file name "12345_A7.liz".
                url = url & "/Liz" & Right(kundennummer, 1)

                lizenzDatei = kundennummer & "_" & seriennummer & ".liz"

            Else

                ' Without a customer number the URL stays at the base folder and the caller's demo
                ' file name is used unchanged.
                lizenzDatei = demoLizenzDatei

            End If

            If fortschritt IsNot Nothing Then

                fortschritt.update(0, "Lizenz-Daten laden ...", 0)

            End If


            ' ---------------------------------------------------------
            ' Datei runterladen 
            ' (Nur wenn es eine Verbindung zur Webseite bzw. die 
            ' Datei gibt) 
            ' ---------------------------------------------------------
            If Not httpDownload(url, proxy, lizenzDatei, downloadOrdner, fortschritt, 0, True, False, False, inklMeldung) Then
                ' The message is optional, so loadLizenzEx, which passes False, can fail without
                ' disturbing the user.
                If inklMeldung Then
                    aBMsgBox("Die Lizenz-Informationen konnten nicht geladen werden. Entweder " &
                             "sind die Lizenzdaten ungültig, das Programm wurde noch nicht freigeschaltet " &
                             "oder Sie haben keine Internet-Verbindung. " &
                             "Prüfen Sie die Lizenz-Angaben und Ihre Internet-Verbindung. Sollten das Problem damit nicht " &
                             "behoben sein, setzen Sie sich mit dem Hersteller in Verbindung.", "", "", "", False, System.Windows.MessageBoxImage.None, False)
                End If
                '-> Dateiname 
                Exit Function

            End If

            ' httpDownload receives only the bare name; the full path is built here and is the
            ' value the function returns.
            lizenzDatei = downloadOrdner & "\" & lizenzDatei

            ' ---------------------------------------------------------
            ' Daten laden 
            ' ---------------------------------------------------------
            Dim text = loadText(lizenzDatei, True)

            ' ---------------------------------------------------------
            ' Kundennummer ermitteln 
            ' ---------------------------------------------------------
            Dim lizenzDownload As New ClassLizenz(text)

            ' A downloaded file whose text yields no customer number is treated like a failed
            ' download, so only a file that parses into a customer license is returned.
            If lizenzDownload.actKundennummer = "" Then

                If inklMeldung Then

                    aBMsgBox("Die Lizenz-Informationen konnten nicht geladen werden. Entweder " &
                             "sind die Lizenzdaten ungültig, das Programm wurde noch nicht freigeschaltet " &
                             "oder Sie haben keine Internet-Verbindung. " &
                             "Prüfen Sie die Lizenz-Angaben und Ihre Internet-Verbindung. Sollten das Problem damit nicht " &
                             "behoben sein, setzen Sie sich mit dem Hersteller in Verbindung.", "", "", "", False, System.Windows.MessageBoxImage.None, False)


                End If

                '-> KEine Kundennummer ermittelt
                Exit Function

            End If

            erg = lizenzDatei


        Catch ex As Exception

            showError(ex, 0, "")

        End Try


        Return erg

    End Function

    '-^*
    '-^**************************************
    '-^* Lizenz-Modul-Liste für ein Update erstellen
    '-^**************************************
    '-^
    Public Function getlizenzmodullist(db As ClassDatenbank,
                                        lizenz As ClassLizenz,
                                        appllist As String) As ClassDbRecordList

        Dim erg As ClassDbRecordList = Nothing

        Try

            ' ------------------------------------------------------------
            ' Liste aller möglichen Module
            ' ------------------------------------------------------------
            Dim ausgabeFelder = "name, licence_field"
            ' "NOT hide" is joined with AND to the customer- and application-specific filter from
            ' getModulZusatzFilter, and appllist is passed through unchanged.
            Dim filter = appendBedingung("NOT hide",
                                         getModulZusatzFilter(lizenz.actKundennummer,
                                                              appllist, True), "AND")


            ' Only name and licence_field are read, and the rows are sorted by name.
            erg = db.loadRecords("additional_modules",
                                 filter, ausgabeFelder, "name", 0)

            ' --------------------------------------------------------------
            ' Gibts die Liste nicht, dann ist ein Fehler aufgetreten
            ' --------------------------------------------------------------
            If erg Is Nothing Then

                Exit Function

            End If

            ' -------------------------------------------------------------
            ' Ist für jedes Modul die Lizenz vorhanden?
            ' -------------------------------------------------------------
            For Each rec As ClassDbRecord In erg

                Dim licenceField As String = nzStr(rec.getValue("licence_field", True))

                ' Each record gets an extra field hatlizenz holding existiertModul's result for
                ' its licence_field, so the caller receives module names and license state in one
                ' list.
                rec.add("hatlizenz", lizenz.existiertModul(licenceField, False))

            Next

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

        ' Nothing is returned only when loading failed; an exception in the loop still returns the
        ' list, with only the records before it flagged.
        Return erg

    End Function


    '-^*
    '-^**************************************
    '-^* Lizenz-Datei laden 
    '-^**************************************
    '-^
    Public Function loadLizenzEx(ByVal IDApplikation As String,
                                 ByRef startUpdate As startUpdateTyp,
                                 ByRef updateInfo As String,
                                 Optional ByVal lizenzPfad As String = "",
                                 Optional ByVal lizenzDatei As String = "",
                                 Optional ByVal checkIDApplikation As Boolean = True) As ClassLizenz

        Dim erg As ClassLizenz = Nothing

        Try

            ' The ByRef outputs are reset first, so exits before checkLizenzDaten hand back
            ' keinUpdate and an empty updateInfo.
            startUpdate = startUpdateTyp.keinUpdate
            updateInfo = ""

            ' -------------------------------------------------------------------
            ' Keine Lizenzdaten gesetzt,
            ' Dann lizenzinformationen mit Default-Werten setzen
            ' --------------------------------------------------------------------
            If lizenzPfad = "" Then

                lizenzPfad = InstallPfad(False)

            End If

            If lizenzDatei = "" Then

                ' The default name is built from the application ID, e.g. "7" gives
                ' "aBLicence7.liz" in the install folder.
                lizenzDatei = "aBLicence" & IDApplikation & ".liz"

            End If


            ' ------------------------------------------------------------
            ' Datei vorhanden?
            ' ------------------------------------------------------------
            Dim datei = lizenzPfad & "\" & lizenzDatei

            If Not existDatei(datei) Then

                ' Checking here gives a shorter message than loadLizenz would show, and Nothing is
                ' returned.
                aBMsgBox("Lizenzdatei nicht vorhanden", "", "", "", False, System.Windows.MessageBoxImage.None, False)

                '-> Lizenzdatei nicht vorhanden 
                Exit Function

            End If

            ' -----------------------------------------------
            ' Lizenz laden 
            ' -----------------------------------------------
            Dim liz As ClassLizenz = loadLizenz(datei)

            ' The web refresh below runs only for a license that has no expiry date or expires
            ' after today, whose copy date is not today, and whose customer number is neither ""
            ' nor "0". After a successful refresh the saved file carries today's date, so later
            ' calls on the same day use the local file.
            If liz Is Nothing Then

                '-> Eger ist nichts geworden
                Exit Function

            End If

            ' ------------------------------------------------------------------------------------------
            ' Ist die Lizenz noch nicht abgelaufen, heute noch nicht kopiert worden
            ' und die Kundennummer gesetzt, dann versuchen, die aktuelle
            ' Lizenz-Version aus dem Web zu laden
            ' ------------------------------------------------------------------------------------------
            If (Not liz.actAblauf.HasValue OrElse liz.actAblauf.Value > Today) And
               CDate(liz.actKopiertAm) <> Today And
               liz.actKundennummer <> "" And
               liz.actKundennummer <> "0" Then

                ' ------------------------------------------------------------------
                ' Lizenz laden, falls schon heruntergeladen, dann wird Pfad zurueck
                ' gegeben 
                ' -------------------------------------------------------------------
                Dim lizenzDatei1 As String = lizenzVomWebServerLaden(Nothing, getTempOrdnerSystem,
                                                                     liz.actKundennummer,
                                                                     liz.actSeriennummer, Nothing, False, "")


                ' ------------------------------------------------------------------
                ' Falls eintrag gefunden, Liz.datei zurueck geben 
                ' -------------------------------------------------------------------
                If lizenzDatei1 <> "" Then

                    ' The download goes to the system temp folder without messages; lizenzDatei1
                    ' is "" when it failed, and the local license is then kept.
                    Dim liz1 As ClassLizenz = loadLizenz(lizenzDatei1)

                    If liz1 IsNot Nothing Then

                        ' webLizenzAnpassen accepts only a copy that carries no copy date yet and
                        ' then stamps it with today; if it rejects the copy, the local license
                        ' stays in use.
                        If webLizenzAnpassen(liz1, True) Then

                            ' ----------------------------------------------------------------
                            ' Lizenz hat noch gültige Aktivierung - Tage ermitteln
                            ' -----------------------------------------------------------------
                            Dim lt As Integer = getResttageNeuaktivierung(liz1, False)

                            ' ----------------------------------------------------------------
                            ' Wieviel Tage noch ???
                            ' -----------------------------------------------------------------
                            liz1.updateAktivierung(lt)

                            ' The refreshed license overwrites the local file at datei, not the
                            ' temp copy, and then replaces liz for the checks below.
                            liz1.saveLizenz(datei)

                            liz = liz1

                        End If

                    End If

                End If

            End If


            ' ------------------------------------------------------------
            ' Alle lizenz-abhängigen Parameter werden nun 
            ' ausgewertet
            ' Durch Change-Info erfährt der Aufrufer, ob die lokalen
            ' Parameter geändert wurden ob sie geändert wurden
            ' ------------------------------------------------------------
            If Not liz.checkLizenzDaten(IDApplikation, startUpdate, updateInfo, False, checkIDApplikation) Then

                ' Whatever checkLizenzDaten wrote into startUpdate and updateInfo reaches the
                ' caller even when Nothing is returned here.
                Exit Function

            End If


            ' ------------------------------------------------------------------------------
            ' Optionale Aktivierung 
            ' ------------------------------------------------------------------------------
            If Not liz.checkAktivierung(datei, startUpdate, updateInfo) Then

                '-> Im Falle einer Aktivierung 
                Exit Function

            End If

            ' Only a license that passed both checks is returned.
            erg = liz

        Catch ex As Exception

            showError(ex, 0, "")

        End Try


        Return erg

    End Function

    '-^*
    '-^**************************************
    '-^* Web-Lizenz anpassen 
    '-^**************************************
    '-^
    Public Function webLizenzAnpassen(lizenz As ClassLizenz,
                                       Optional inklMeldung As Boolean = True) As Boolean

        Dim erg As Boolean = False

        Try

            ' A non-empty actKopiertAm means the file has already been stamped once, so it is
            ' rejected with False; only an unstamped download passes.
            If lizenz.actKopiertAm <> "" Then

                If inklMeldung Then

                    aBMsgBox("Ungültige Lizenzdatei", "", "", "", False, System.Windows.MessageBoxImage.None, False)

                End If

                '-> Evtl. Betrugsversuch, da die Datei schon einmal da war
                Exit Function

            End If

            ' ------------------------------------------------------------------------
            ' Daten aktualisieren 
            ' ------------------------------------------------------------------------
            lizenz.actKopiertAm = Today.ToShortDateString
            ' Sets the fixed version value 17, which is written below in the form produced by
            ' dblToVersion.
            lizenz.actVersion = 17

            Const gruppeLizenzDaten$ = "Lizenzdaten"

            ' Both values go as text into the parameter group "Lizenzdaten". The copy date is
            ' today's short date string in the current culture, which loadLizenzEx later reads
            ' back with CDate and compares to Today.
            lizenz.actLizenzPara.setPara(gruppeLizenzDaten, "KopiertAm", dbFeldTyp.typText, lizenz.actKopiertAm)
            lizenz.actLizenzPara.setPara(gruppeLizenzDaten, "brimeVexVersion", dbFeldTyp.typText, dblToVersion(lizenz.actVersion))

            erg = True

        Catch ex As Exception

            showError(ex, 0, "")

        End Try

        Return erg

    End Function

    Public Const actAktivierungTageVorlauf As Integer = 10
    ''' <summary>
    ''' Purchase licenses start from this many days, reduced by the days elapsed since actBeginn.
    ''' </summary>
    Public Const actAktivierungTageKauf As Integer = 130
    ''' <summary>
    ''' Rental licenses always get this many days, however long ago they began.
    ''' </summary>
    Public Const actAktivierungTageMiete As Integer = 40


    Public Function getResttageNeuaktivierung(lizenz As ClassLizenz,
                                              Optional inklMeldung As Boolean = True) As Integer

        ' Stays 0 only when an exception occurs; the other results are 40, a value from 11 to 130,
        ' or -1.
        Dim erg As Integer = 0

        Try

            If lizenz.istMietLizenz Then

                erg = actAktivierungTageMiete

            Else


                ' -------------------------------------------------------------
                ' bis ablauf noch wieviel Zeit ????
                ' ------------------------------------------------------------
                Dim zeitvergangen As Integer = Today().Subtract(lizenz.actBeginn).Days

                ' A start date in the future counts as zero days, which gives the full 130.
                If zeitvergangen < 0 Then zeitvergangen = 0

                Dim ablauf As DateTime? = lizenz.actAblauf

                ' The cutoff at 120 makes purchase results run from 130 down to 11 and then jump
                ' to -1. For example, a start 30 days ago gives 100, 119 days gives 11, and 120
                ' days gives -1. Equal start and expiry dates give -1 whatever the elapsed time.
                If zeitvergangen >= 120 OrElse (ablauf.HasValue AndAlso lizenz.actBeginn = ablauf.Value) Then

                    ' --------------------------------------------------------
                    ' Zeit zu Ende 
                    ' ----------------------------------------------------------
                    erg = -1

                Else

                    ' -----------------------------------------------------------
                    '  Wieviel Zeit noch uebrig????
                    ' -------------------------------------------------------------
                    erg = actAktivierungTageKauf - zeitvergangen

                End If

            End If

        Catch ex As Exception

            showError(ex, 0, "")

        End Try


        ' loadLizenzEx passes this value, including -1, directly to updateAktivierung.
        Return erg

    End Function


End Module
