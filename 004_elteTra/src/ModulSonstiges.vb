' Shared helpers that work out where updates are downloaded from, convert version numbers and
' amounts between text and Double, move data between delimited strings, arrays and Collections,
' and wrap the WPF and Windows Forms file, folder, font, colour and input dialogs. Apart from
' sleep, each routine catches its own exceptions, hands them to showError and returns a neutral
' value (empty string, 0, False or Nothing), so callers must check the result instead of catching.
' Option Compare Text makes every = comparison, Select Case and InStr below case-insensitive. Open
' and multi-select requests from ModulDialoge go through ClassOpenFileDialog, whose WithEvents
' field lets its FileOk check run while the dialog is open.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Reflection

Public Module ModulSonstiges

    ''' <summary>
    ''' Fixed names for the setup settings file, its section and keys, plus the blog addresses kept
    ''' next to them.
    ''' </summary>
    Public Const actSetupIniDatei As String = "Setup.ini"
    Public Const actSetupIniAbschnitt As String = "Setup"
    Public Const actSetupIniStartDateiFeld As String = "StartDatei"
    Public Const actSetupIniBlogUrlFeld As String = "BlogURL"
    Public Const actBlogUrlUpdate As String = "http://blog.vendor.example/topics/update"
    Public Const actBlogUrl As String = "http://blog.vendor.example"

#Region "Update"
    ''' <summary>
    ''' Builds the download folder address for setup files from the customer number. The number
    ''' comes from the command line option first and from the first license file in the install
    ''' folder only when that option is empty.
    ''' </summary>
    Public Function getDownloadOrdner() As String
        Dim res As String = ""

        Try

            Dim kn As String = getOption(getCmdLine(), "kundennummer")
            If kn = "" Then kn = getKundennummerFirstLizenz(InstallPfad(False))
            Dim ordnerName As String
            ' Case-insensitive because of Option Compare Text, so "Entwicklung" also selects the
            ' RC folder; any other value, including an empty number, falls back to the fx folder.
            Select Case kn
                Case "entwicklung", "11188"
                    ordnerName = "setup-dateien_RC"
                Case Else
                    ordnerName = "setup-dateien_fx"
            End Select
            res = "http://www.vendor.example/" & ordnerName

        Catch ex As Exception
            ' On failure the error is shown and an empty address is returned, so callers must
            ' handle "".
            showError(ex, 0, "")
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Reads the customer number from the Lizenzdaten section of a license file in the given
    ''' folder, without searching subfolders. Only the first entry of the listing is read; no
    ''' license file gives "".
    ''' </summary>
    Public Function getKundennummerFirstLizenz(ordner As String) As String
        Dim res As String = ""

        Try

            Dim dateiListe As Collections.ObjectModel.ReadOnlyCollection(Of String) = FileIO.FileSystem.GetFiles(ordner, FileIO.SearchOption.SearchTopLevelOnly, "*.liz")
            If dateiListe.Count > 0 Then
                Dim initext As String = loadText(dateiListe(0), True)
                Dim para As New ClassParameter(initext, "")
                res = nzStr(para.getPara("Lizenzdaten", "Kundennummer", dbFeldTyp.typText, ""))
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Gives "/" for a source that isInternetDownload accepts and "\" for local or network paths,
    ''' so callers can join folder and file names for either kind of source.
    ''' </summary>
    Public Function getOrdnerTrennzeichen(sourceOrdner As String) As String
        Dim res As String = ""

        Try

            If isInternetDownload(sourceOrdner) Then
                res = "/"
            Else
                res = "\"
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return res
    End Function
#End Region

#Region "Version"
    ''' <summary>
    ''' Interpretiert einen String, der eine Version enthält in einen Double
    ''' Version muss mindestens 3 Stellen haben.
    ''' beachtet Dezimaltrennzeichen de: ,  /  us: .
    ''' </summary>
    ''' <param name="vers">Versionsstring</param>
    ''' <returns></returns>
    Public Function versionToDbl(vers As String) As Double
        Dim res As Double = 0

        Try

            If vers = "" Then Exit Try
            ' The version text always uses "." but CDbl follows the current culture, so the dot is
            ' swapped for the local decimal sign first: under a German culture "2.5" becomes "2,5"
            ' and then 2.5.
            vers = textErsetzen(vers, ".", getDezimalKommaZeichen(), CompareMethod.Text)
            ' If the text cannot be converted, the exception is reported and 0 is returned, the
            ' same value as for an empty string.
            res = CDbl(vers)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Wandelt den Double-Wert vers in einen String um, der als Version taugt und in dem
    ''' immer ein Dezimalpunkt enthalten ist
    ''' </summary>
    ''' <param name="vers"></param>
    ''' <returns></returns>
    Public Function dblToVersion(vers As Double) As String
        Dim res As String = ""

        Try

            ' CStr uses the current culture, so 2.5 gives "2,5" under German settings; the swap
            ' below turns it back into "2.5".
            res = CStr(vers)
            res = textErsetzen(res, getDezimalKommaZeichen(), ".", CompareMethod.Text)
            ' Whole numbers carry no decimal sign, so 3 becomes "3.0" and the result always holds
            ' a dot that versionToDbl can read again.
            If InStr(res, ".") = 0 Then res = res & ".0"

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Rundet auf den Betrag wird nicht verändert
    ''' </summary>
    ''' <param name="zahl"></param>
    ''' <returns></returns>
    Public Function betragRunden(zahl As Double) As Double
        Dim res As Double = 0

        Try

            ' Rounding goes through Decimal so the value is cut at exactly two places, and
            ' Math.Round on Decimal rounds halves to even: 2.345 gives 2.34, 2.355 gives 2.36.
            ' Values too large for Decimal throw, and 0 is returned.
            res = CDbl(Math.Round(CDec(zahl), 2))

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return res
    End Function
#End Region

#Region "Collections"
    ''' <summary>
    ''' gibt eine Liste mit trennzeichen-getrennten Einträgen zurück.
    ''' </summary>
    ''' <param name="liste"></param>
    ''' <param name="trennzeichen"></param>
    ''' <param name="duplikate"></param>
    ''' <returns></returns>
    Public Function listeToCollection(liste As String, Optional trennzeichen As String = ";", Optional duplikate As Boolean = False,
                               Optional datentyp As dbFeldTyp = dbFeldTyp.typText, Optional leereEinträgeverwerfen As Boolean = True) As Collection
        Dim res As New Collection
        Dim obj As Object = Nothing

        Try

            ' An empty input gives an empty Collection, never Nothing.
            If liste = "" Then Exit Try

            Dim split As StringSplitOptions
            If leereEinträgeverwerfen = True Then
                split = StringSplitOptions.RemoveEmptyEntries
            Else
                split = StringSplitOptions.None
            End If

            ' With leereEinträgeverwerfen set, "a;;b" yields two entries; otherwise the empty
            ' middle entry is converted and added too.
            For Each eins As String In liste.Split(New String() {trennzeichen}, split)
                ' Each piece is converted to datentyp and the result is left in obj, which is then
                ' added to the Collection.
                stringToData(eins, datentyp, obj)

                If duplikate = True Then
                    res.Add(obj)
                Else
                    ' Duplicates are judged by the raw text, which also becomes the key;
                    ' Collection keys ignore case, so "A;a" keeps only the first entry.
                    If res.Contains(eins) = False Then
                        res.Add(obj, eins)
                    End If
                End If
            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return res
    End Function


    Public Function collectionToListe(col As Collection, Optional trennzeichen As String = ";",
                                      Optional datentyp As dbFeldTyp = dbFeldTyp.typText) As String
        Dim res As String = ""

        Try

            If col Is Nothing Then Exit Try

            ' The separator goes only between items, so a single item gives no separator and an
            ' empty Collection gives "".
            For Each eins In col
                Dim item As String = dataToString(eins, datentyp, True, False)
                If res <> "" Then res = res & trennzeichen
                res = res & item
            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return res
    End Function


    Public Function arrayToListe(array As Array, Optional trennzeichen As String = ";",
                                      Optional datentyp As dbFeldTyp = dbFeldTyp.typText) As String
        Dim res As String = ""

        Try

            If array Is Nothing Then Exit Try

            ' For Each visits every element of the Array, and multi-dimensional arrays are walked
            ' row by row into one flat list.
            For Each eins In array
                Dim item As String = dataToString(eins, datentyp, True, False)
                If res <> "" Then res = res & trennzeichen
                res = res & item
            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Copies every item into a typed list. If any item cannot be cast to T, or coll is Nothing,
    ''' the exception is reported and Nothing is returned rather than a partial list.
    ''' </summary>
    Public Function collectionToTypListe(Of T)(coll As Collection) As List(Of T)
        Dim res As List(Of T) = Nothing
        Dim l As New List(Of T)

        Try

            For Each eins As T In coll
                l.Add(eins)
            Next
            res = l

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Stores daten under the lowercased key so that findCollection, which lowercases too, finds
    ''' it. A key that is already present raises ArgumentException, which is shown together with the
    ''' key, and the Collection is left unchanged.
    ''' </summary>
    Public Sub addCollection(liste As Collection, daten As Object, key As String)

        Try

            liste.Add(daten, LCase(key))

        Catch ex As ArgumentException
            showError(ex, 0, "Schlüssel: " & key)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Returns Nothing for an empty key or one that is not present, so a missing entry is not
    ''' reported as an error.
    ''' </summary>
    Public Function findCollection(liste As Collection, key As String) As Object
        Dim res As Object = Nothing

        Try

            If key = "" Then Exit Try
            key = LCase(key)
            If liste.Contains(key) = False Then Exit Try

            res = liste.Item(key)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return res
    End Function
#End Region

    ''' <summary>
    ''' wartet die angegebene Anzahl Sekunden
    ''' </summary>
    Public Sub sleep(ByVal sekunden As Integer)
        ' Seconds are turned into milliseconds; negative values other than the infinite wait are
        ' rejected by Thread.Sleep, and this routine has no handler of its own.
        Threading.Thread.Sleep(sekunden * 1000)
    End Sub

End Module

''' <summary>
''' Wraps the WPF open dialog so that a chosen .bak file can be questioned before the dialog closes.
''' </summary>
Public Class ClassOpenFileDialog

    ''' <summary>
    ''' Declared WithEvents so actDialogOpen_FileOk is wired to each dialog created here; it is set
    ''' at the start of each call and cleared in Finally.
    ''' </summary>
    Private WithEvents actDialogOpen As Microsoft.Win32.OpenFileDialog
    Public Function open(vaterFrm As Windows.Window,
                          titel As String,
                          verzeichnis As String,
                          dateiName As String,
                          dialogfilter As String,
                          ByRef filterIndex As Integer) As String
        Dim res As String = ""

        Try

            actDialogOpen = New Microsoft.Win32.OpenFileDialog()
            actDialogOpen.Title = titel
            actDialogOpen.RestoreDirectory = False
            ' The start folder is only set when it exists, so a stale path does not get passed to
            ' the dialog.
            If existOrdner(verzeichnis) = True Then
                actDialogOpen.InitialDirectory = verzeichnis
            End If
            actDialogOpen.FileName = dateiName
            If dialogfilter <> "" Then actDialogOpen.Filter = dialogfilter
            ' filterIndex is used in both directions but only when the caller passed a non-zero
            ' value; 0 leaves the dialog's default filter and is returned unchanged.
            If filterIndex <> 0 Then actDialogOpen.FilterIndex = filterIndex
            Dim flag As Nullable(Of Boolean)
            If vaterFrm Is Nothing Then
                flag = actDialogOpen.ShowDialog
            Else
                flag = actDialogOpen.ShowDialog(vaterFrm)
            End If

            ' A cancelled dialog leaves the result "", which callers treat as no selection.
            If flag <> True Then Exit Try
            res = actDialogOpen.FileName
            If filterIndex <> 0 Then filterIndex = actDialogOpen.FilterIndex

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            actDialogOpen = Nothing
        End Try

        Return res
    End Function

    Public Function multiOpen(vaterFrm As Windows.Window,
                              titel As String,
                              verzeichnis As String,
                              dialogfilter As String,
                              ByRef filterIndex As Integer) As Collection
        Dim res As Collection = Nothing

        Try

            actDialogOpen = New Microsoft.Win32.OpenFileDialog()
            actDialogOpen.Title = titel
            actDialogOpen.RestoreDirectory = False
            ' Unlike open, the start folder is passed on without checking that it exists.
            actDialogOpen.InitialDirectory = verzeichnis
            actDialogOpen.Multiselect = True
            If dialogfilter <> "" Then actDialogOpen.Filter = dialogfilter
            If filterIndex <> 0 Then actDialogOpen.FilterIndex = filterIndex
            Dim flag As Nullable(Of Boolean)
            If vaterFrm Is Nothing Then
                flag = actDialogOpen.ShowDialog
            Else
                flag = actDialogOpen.ShowDialog(vaterFrm)
            End If
            ' On cancel Nothing is returned, not an empty Collection, so callers must test for
            ' Nothing first.
            If flag <> True Then Exit Try
            res = New Collection
            For Each eins As String In actDialogOpen.FileNames
                res.Add(eins)
            Next
            If filterIndex <> 0 Then filterIndex = actDialogOpen.FilterIndex

        Catch ex As Exception
            showError(ex, 0, "")
        Finally
            actDialogOpen = Nothing
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Runs while the dialog is still open. With multi-select only FileName is checked, which is
    ''' the first selected file.
    ''' </summary>
    Private Sub actDialogOpen_FileOk(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles actDialogOpen.FileOk
        '=== Mehrfachdateiauswahl-Objekt

        Try

            If getExtension(actDialogOpen.FileName) = "bak" Then
                ' Answering No sets e.Cancel, which keeps the dialog open so the user can pick
                ' another file.
                If aBMsgBoxX("Sie haben eine bak-Datei ausgewählt. Hierbei handelt es sich typischerweise um Sicherungsdateien. Dennoch fortfahren?",
                            System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxResult.Yes, "", "", "", "", False,
                            System.Windows.MessageBoxImage.None, False) = System.Windows.MessageBoxResult.No Then e.Cancel = True
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub


End Class

Public Module ModulDialoge

    ''' <summary>
    ''' Shows the Windows Forms font dialog and hands the chosen family name and point size back
    ''' through the ByRef parameters. It returns True only when the dialog is confirmed.
    ''' </summary>
    Public Function SchriftAuswahl(frm As Windows.Window,
                                   ByRef schrift As String,
                                   ByRef size As Single) As Boolean
        Dim dialFont As New System.Windows.Forms.FontDialog
        SchriftAuswahl = False

        Try
            ' A preset is only made when at least one value is given, and the missing one is
            ' filled in (Arial or 12). These defaults are written back to the caller even if the
            ' dialog is then cancelled.
            If schrift <> "" Or size <> 0 Then
                If schrift = "" Then
                    schrift = "Arial"
                End If
                If size = 0 Then
                    size = 12
                End If
                dialFont.Font = New System.Drawing.Font(schrift, size,
                       System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
            End If
            dialFont.ShowEffects = False

            If dialFont.ShowDialog = System.Windows.Forms.DialogResult.Cancel Then Exit Function
            schrift = dialFont.Font.FontFamily.Name
            size = dialFont.Font.Size
            SchriftAuswahl = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' Shows the colour dialog primed with farbe and the optional custom colours, and returns True
    ''' only on confirmation, when both ByRef values are updated.
    ''' </summary>
    Public Function FarbAuswahl(frm As Windows.Window,
                                ByRef farbe As Windows.Media.Color,
                                Optional ByRef customColors As Integer() = Nothing) As Boolean
        FarbAuswahl = False

        Try

            Dim dialFarb As New System.Windows.Forms.ColorDialog
            dialFarb.SolidColorOnly = True
            dialFarb.CustomColors = customColors 'Optionale Angabe der Benutzerdefinierten Farben
            'alte Farbe übernehmen
            Dim meinFarb As System.Drawing.Color = System.Drawing.Color.FromArgb(farbe.R, farbe.G, farbe.B)
            dialFarb.Color = meinFarb

            ' Cancel leaves farbe and customColors as passed in.
            If dialFarb.ShowDialog = System.Windows.Forms.DialogResult.Cancel Then Exit Try

            customColors = dialFarb.CustomColors
            meinFarb = dialFarb.Color
            farbe = Windows.Media.Color.FromRgb(meinFarb.R, meinFarb.G, meinFarb.B)
            FarbAuswahl = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Function


    ''' <summary>
    ''' Gibt den Pfad des ausgewählten Dokuments zurück
    ''' </summary>
    ''' <param name="flagSave">Wenn True, dann Speicherdialog, ansonsten OpenDialog</param>
    ''' <returns></returns>
    Public Function DateiAuswahl(flagSave As Boolean, title As String,
                                 verzeichnis As String, dateiName As String,
                                 Optional DialogFilter As String = "",
                                 Optional ByRef filterIndex As Integer = 0,
                                 Optional OverwritePrompt As Boolean = True, Optional frm As Windows.Window = Nothing) As String
        Dim res As String = ""

        Try

            ' The save branch sets up its own SaveFileDialog. The open branch goes through
            ' ClassOpenFileDialog so it gets the .bak check and the folder existence check.
            If flagSave = True Then
                'Speicher-Dialog
                Dim dialogSave As New Microsoft.Win32.SaveFileDialog()
                dialogSave.Title = title
                dialogSave.RestoreDirectory = False
                dialogSave.InitialDirectory = verzeichnis
                dialogSave.FileName = dateiName
                dialogSave.OverwritePrompt = OverwritePrompt
                If DialogFilter <> "" Then dialogSave.Filter = DialogFilter
                If filterIndex <> 0 Then dialogSave.FilterIndex = filterIndex
                Dim flag As Nullable(Of Boolean)
                If frm Is Nothing Then
                    flag = dialogSave.ShowDialog
                Else
                    flag = dialogSave.ShowDialog(frm)
                End If
                ' Cancelling returns ""; as in ClassOpenFileDialog, filterIndex is only written
                ' back when it was non-zero to begin with.
                If flag <> True Then Exit Try
                res = dialogSave.FileName
                If filterIndex <> 0 Then filterIndex = dialogSave.FilterIndex

            Else
                '==== Dateiauswahl-Dialog
                Dim dialogOpen As New ClassOpenFileDialog
                res = dialogOpen.open(frm, title, verzeichnis, dateiName, DialogFilter, filterIndex)

            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Gibt die Pfade aller ausgewählten Dokumente oder Nothing zurück
    ''' </summary>
    ''' <returns></returns>
    Public Function multiDateiAuswahl(title As String,
                                 verzeichnis As String,
                                 Optional DialogFilter As String = "",
                                 Optional ByRef filterIndex As Integer = 0,
                                 Optional frm As Windows.Window = Nothing) As Collection
        ' Stays Nothing when the dialog is cancelled, passing on the result of multiOpen.
        Dim res As Collection = Nothing

        Try

            Dim dialogSave As New ClassOpenFileDialog
            res = dialogSave.multiOpen(frm, title, verzeichnis, DialogFilter, filterIndex)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return res
    End Function

    Public Function getFolder(frm As Windows.Window,
                              title As String,
                              Optional defaultFolder As String = "") As String
        Dim dialog As New System.Windows.Forms.FolderBrowserDialog
        getFolder = ""

        Try

            dialog.Description = title
            If defaultFolder <> "" Then dialog.SelectedPath = defaultFolder

            If dialog.ShowDialog = System.Windows.Forms.DialogResult.Cancel Then Exit Try
            Dim path As String = dialog.SelectedPath
            ' The trailing backslash is removed so callers can add "\" and a name themselves; a
            ' drive root such as "C:\" becomes "C:".
            If Right(path, 1) = "\" Then path = Left(path, path.Length - 1)
            getFolder = path

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return getFolder
    End Function

    Public Function aBInputBoxX(bezeichnung As String,
                               Optional Title As String = "",
                               Optional DefaultResponse As String = "",
                               Optional XPos As Integer = -1,
                               Optional YPos As Integer = -1) As String
        Dim res As String = ""

        Try
            ' InputBox returns "" when cancelled, so cancelling and an empty entry look the same;
            ' -1 for the positions keeps the default placement.
            res = InputBox(bezeichnung, Title, DefaultResponse, XPos, YPos)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Öffnen das frm Fenster und gibt DialogResult zurück
    ''' </summary>
    ''' <param name="frm">das zu öffnende Fenster</param>
    ''' <param name="owner">Vaterfenster</param>
    ''' <param name="modal">Formular modal öffnen: true</param>
    ''' <returns>Dialogresult, wenn modal = false, dann wird True zurückgegeben</returns>
    Public Function openForm(frm As Windows.Window, Optional owner As Windows.Window = Nothing, Optional modal As Boolean = True) As Nullable(Of Boolean)
        ' Starts as False, so a failure while showing the window also reports False.
        Dim res As Nullable(Of Boolean) = False

        Try
            If owner IsNot Nothing Then
                ' The owner is set before showing so the window is placed and minimised together
                ' with its parent.
                frm.Owner = owner
            End If
            If modal = True Then
                res = frm.ShowDialog
            Else
                frm.Show()
                ' A modeless window returns straight away, so True only means the window was
                ' shown, not that the user confirmed anything.
                res = True
            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return res
    End Function

End Module
