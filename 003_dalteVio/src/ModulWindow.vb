' Window helpers for the application. openHelp opens a help document, optionally through an
' external PDF viewer that jumps to a named destination. checkWindowSize stores and restores a WPF
' window's position, size and state in actOptionsAllgemein under a key built from the window name
' and the PC name. setZoom and getZoomFaktor scale window content by a stored percentage. On the
' restore path, checkWindowSize applies the zoom first and, for a stored maximized state,
' registers window_SourceInitialized so that the window is maximized once its handle exists. On
' the save path, a maximized state is encoded as -1 and a minimized state as -2 in dx/dy.
Option Compare Text

Imports System.Windows

Imports elteTra.ModulDatei
Imports elteTra.ModulDatentypen
Imports elteTra.ModulDatentypenSystem
Imports elteTra.ModulMeldung
Imports elteTra.ModulSystem

Public Module ModulWindow

    ''' <summary>
    ''' A helpFile without a backslash is taken relative to InstallPfad(). A non-empty thema
    ''' triggers a viewer lookup so that the page can be targeted.
    ''' </summary>
    Public Sub openHelp(ByVal helpFile As String, thema As String)
        Dim bIsWin64 As Boolean = False

        Try
            Dim hilfeDatei As String = helpFile
            If hilfeDatei = "" Then
                aBMsgBox("Keine Hilfe vorhanden")
                Exit Sub
            End If
            ' Example: "hilfe.pdf" becomes InstallPfad() & "\hilfe.pdf", while "C:\x\h.pdf" is
            ' used unchanged.
            If InStr(hilfeDatei, "\") = 0 Then
                hilfeDatei = InstallPfad() & "\" & hilfeDatei
            End If
            If Not existDatei(hilfeDatei) Then
                aBMsgBox("Hilfedatei '{Info1}' nicht gefunden", hilfeDatei)
                Exit Sub
            End If

            Dim acroReader As String
            ' Without thema, no viewer is searched and the document itself goes to
            ' openDokumentShell.
            If thema = "" Then
                acroReader = ""
            Else
                acroReader = nzStr(actOptionsAllgemein.getOption("System", "AdobeAcrobat", dbFeldTyp.typText, ""))
                ' When the configured path is empty or points at a missing file, fixed locations
                ' under the program files folder are tried.
                If acroReader = "" Or (Not existDatei(acroReader)) Then
                    Dim acrobat As String
                    Dim programmPfad As String
                    Dim architektur As String = ""
                    Dim sprache As ModulSystemEx.osLanguage = ModulSystemEx.osLanguage.other
                    Dim version As String = ""
                    ModulSystemEx.getOSInfos(architektur, sprache, bIsWin64, version)
                    ' On a 64-bit system the search uses the programfiles(x86) folder.
                    If bIsWin64 Then
                        programmPfad = System.Environment.GetEnvironmentVariable("programfiles(x86)")
                    Else
                        programmPfad = System.Environment.GetEnvironmentVariable("programfiles")
                    End If
                    Dim reader As String = programmPfad & "\Adobe\Reader 10.0\Reader\AcroRd32.exe"
                    acrobat = programmPfad & "\Adobe\Acrobat 10.0\Acrobat\Acrobat.exe"

                    ' The reader path is tried first, then the acrobat path; acroReader stays
                    ' empty when neither exists.
                    acroReader = reader
                    If Not existDatei(acroReader) Then
                        acroReader = acrobat
                        If Not existDatei(acroReader) Then acroReader = ""
                    End If
                End If
            End If
            ' With a thema but no viewer found, the user gets a hint and the whole file is opened
            ' without the jump.
            If acroReader = "" Then
                If thema <> "" Then
                    aBMsgBox("Bitte wählen Sie zur korrekten Anzeige der Hilfe-Seite im Menü 'Datei' unter 'Arbeitsplatz-Einstellungen' den Pfad von Adobe-Acrobat aus (Pfad von 'AcroRd32.exe' oder 'Acrobat.exe').")
                End If
                openDokumentShell(hilfeDatei)
            Else
                ' Example: thema "Kap1" and file "C:\h.pdf" give the arguments /A "nameddest=Kap1"
                ' "C:\h.pdf".
                openDokumentShell(acroReader, , "/A ""nameddest=" & thema & """ """ & hilfeDatei & """")
            End If

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' restore=True applies stored values and restore=False saves the current ones. Example key:
    ''' bezeichnung "Main" on PC "PC1" gives "Window-Main-PC1", so each computer keeps its own
    ''' layout. WindowStartupLocation only takes effect before the window is shown.
    ''' </summary>
    Public Sub checkWindowSize(ByVal frm As Windows.Window, ByVal bezeichnung As String, ByVal restore As Boolean,
            Optional ByVal setSize As Boolean = True, Optional dxDefault As Double = 0)
        Try
            Dim key As String = "Window-" & bezeichnung & "-" & getPcName()
            If restore Then
                ' Zoom 0 makes setZoom use the stored factor from getZoomFaktor.
                setZoom(CType(frm.Content, FrameworkElement), 0)
                Dim x, y As Integer
                x = CInt(actOptionsAllgemein.getOption(key, "x", dbFeldTyp.typGanzeZahl, 0))
                y = CInt(actOptionsAllgemein.getOption(key, "y", dbFeldTyp.typGanzeZahl, 0))
                ' Both coordinates 0 (the default when nothing is stored) centre the window on the
                ' screen or on its owner.
                If x = 0 And y = 0 Then
                    If frm.Owner Is Nothing Then
                        frm.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen
                    Else
                        frm.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
                    End If
                ElseIf x >= SystemParameters.VirtualScreenLeft And x < SystemParameters.VirtualScreenWidth Then
                    If y < SystemParameters.VirtualScreenHeight Then
                        frm.Left = x
                        frm.Top = y
                    End If
                End If

                If setSize Then
                    Dim dx, dy As Double
                    ' dxDefault only applies when no width is stored; the height defaults to 0.
                    dx = nzDbl(actOptionsAllgemein.getOption(key, "dx", dbFeldTyp.typDezimalzahl, dxDefault))
                    dy = nzDbl(actOptionsAllgemein.getOption(key, "dy", dbFeldTyp.typDezimalzahl, 0))
                    ' -1 marks a maximized window. The handler maximizes it once its native handle
                    ' is created and then unregisters itself.
                    If dx = -1 Then
                        AddHandler frm.SourceInitialized, AddressOf window_SourceInitialized
                    ElseIf dx = -2 Then
                        frm.WindowState = Windows.WindowState.Normal
                    ElseIf dx <> 0 Then
                        If dx < frm.MinWidth Then dx = frm.MinWidth
                        If dy < frm.MinHeight Then dy = frm.MinHeight
                        If dx > frm.MaxWidth Then dx = frm.MaxWidth
                        If dy > frm.MaxHeight Then dy = frm.MaxHeight
                        frm.Width = dx
                        frm.Height = dy
                    End If
                End If
            Else
                ' Hidden windows are not saved, so closing an invisible window keeps the earlier
                ' values.
                If frm.Visibility = Visibility.Visible Then
                    Dim x, y As Integer
                    x = CInt(frm.Left)
                    y = CInt(frm.Top)
                    Dim dx, dy As Double
                    Select Case frm.WindowState
                        Case Windows.WindowState.Minimized
                            dx = -2 : dy = -2
                        Case Windows.WindowState.Maximized
                            dx = -1 : dy = -1
                        Case Else
                            dx = nzDbl(frm.ActualWidth)
                            dy = nzDbl(frm.ActualHeight)
                    End Select

                    ' For a minimized window the coordinates are skipped, keeping the previously
                    ' stored position.
                    If dx <> -2 Then actOptionsAllgemein.setOption(key, "x", dbFeldTyp.typGanzeZahl, x)
                    If dy <> -2 Then actOptionsAllgemein.setOption(key, "y", dbFeldTyp.typGanzeZahl, y)

                    ' With setSize False only the position is stored.
                    If setSize Then
                        actOptionsAllgemein.setOption(key, "dx", dbFeldTyp.typDezimalzahl, dx)
                        actOptionsAllgemein.setOption(key, "dy", dbFeldTyp.typDezimalzahl, dy)
                    End If
                End If
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes its own registration, so each AddHandler from checkWindowSize maximizes the window
    ''' only once.
    ''' </summary>
    Private Sub window_SourceInitialized(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim frm As Windows.Window = CType(sender, Windows.Window)
            frm.WindowState = Windows.WindowState.Maximized
            RemoveHandler frm.SourceInitialized, AddressOf window_SourceInitialized
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' zoom is a percentage, so 125 becomes a ScaleTransform of 1.25. Assigning LayoutTransform
    ''' replaces any earlier scale instead of compounding it, and it makes the layout measure the
    ''' scaled size.
    ''' </summary>
    Public Sub setZoom(ByVal ctl As FrameworkElement, Optional ByVal zoom As Double = 0)
        Try
            If ctl Is Nothing Then Exit Try

            If zoom = 0 Then zoom = getZoomFaktor()
            zoom /= 100
            ctl.LayoutTransform = New System.Windows.Media.ScaleTransform(zoom, zoom)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Falls back to 100 percent when the option is missing or the read fails. nzInt keeps the
    ''' value a whole percent.
    ''' </summary>
    Public Function getZoomFaktor() As Double
        Dim ret As Double = 100
        Try
            ret = nzInt(actOptionsAllgemein.getOption("System", "ZoomFactorFx", dbFeldTyp.typGanzeZahl, 100))
        Catch ex As Exception
            showError(ex)
        End Try
        Return ret
    End Function

End Module
