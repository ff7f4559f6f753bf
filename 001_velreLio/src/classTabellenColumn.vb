Imports System.Windows.Controls.Primitives
Imports dalteVio

Imports elteTra
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media

Public Class ClassTabellenColumn

    ''' <summary>
    ''' Zugehörige Tabelle
    ''' </summary>
    ''' <remarks></remarks>
    Public actTabelle As ClassTabelle

    ''' <summary>
    ''' Bezeichnung des Feldes
    ''' </summary>
    ''' <remarks></remarks>
    Public actBezeichnung As String

#Region "Grid"
    ''' <summary>
    ''' Automatisch bei Start des Programms die Spalten an die Länge des Inhalts anpassen
    ''' </summary>
    ''' <remarks></remarks>
    Public actAutoSizeOnStart As Boolean

    ''' <summary>
    ''' ColumnDefinition für Überschrift
    ''' </summary>
    ''' <remarks></remarks>
    Public actColDefTitle As ColumnDefinition

    ''' <summary>
    ''' ColumnDefinition für Inhalt
    ''' </summary>
    ''' <remarks></remarks>
    Public actColDefZeilen As ColumnDefinition

    ''' <summary>
    ''' Title-Element im TitleGrid
    ''' </summary>
    ''' <remarks></remarks>
    Public WithEvents actLabel As ClassColLabel

    ''' <summary>
    ''' Splitter
    ''' </summary>
    ''' <remarks></remarks>
    Public WithEvents actSplitter As New GridSplitter
#End Region

    ''' <summary>
    ''' Event wird ausgelöst, wenn sich die Spaltenbreite einer Column ändert
    ''' </summary>
    ''' <remarks></remarks>
    Public Event sizeChanged()


    

#Region "Formatierung"
    ''' <summary>
    ''' Formatierung der Zellen der Spalte (Break-Columns)
    ''' </summary>
    ''' <remarks></remarks>
    Public actFormatierung As ClassTextelementFormatierung

    ''' <summary>
    ''' Formatierung der Fuß-Zeile
    ''' </summary>
    ''' <remarks></remarks>
    Public actFussFormatierung As ClassTextelementFormatierung

#End Region

    ''' <summary>
    ''' Spaltenbreite
    ''' </summary>
    ''' <remarks></remarks>
    Public actDx As Double

    ''' <summary>
    ''' Spaltenindex
    ''' </summary>
    ''' <remarks></remarks>
    Public actSpaltenNr As Integer = 0

    ''' <summary>
    ''' Soll die Spaltenbreite nach Einstellung durch den Nutzer gespeichert werden?
    ''' </summary>
    ''' <remarks></remarks>
    Private actSpaltenbreiteSpeichern As Boolean

    ''' <summary>
    ''' Welcher Eintrag soll beim Speichern der Spaltenbreite der Register-Gruppe zugeordnet werden?
    ''' </summary>
    ''' <remarks></remarks>
    Private actRegisterAbschnittSpaltenbreite As String

#Region "Konstruktor"

    ''' <summary>
    ''' Create new Tabellen-Column, Formatierung wird erstellt
    ''' </summary>
    ''' <param name="tabelle"></param>
    ''' <param name="bezeichnung"></param>
    ''' <param name="standardBreite"></param>
    ''' <param name="autoSizeOnStart"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal tabelle As ClassTabelle, ByVal bezeichnung As String, ByVal standardBreite As Double, _
                   ByVal autoSizeOnStart As Boolean, _
                   Optional ByVal datentyp As ModulDatentypen.dbFeldTyp = dbFeldTyp.typText, _
                   Optional ByVal spaltenBreiteSpeichern As Boolean = False, _
                   Optional ByVal registerAbschnittSpaltenbreite As String = "")


        Try
            actTabelle = tabelle

            ' If any step in this block throws, the error is only shown and the constructor
            ' returns. Fields assigned later, such as the column definitions or the footer
            ' formatting, then stay Nothing.
            Dim actTextStyle As ClassTextStyle = tabelle.actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleDatenfeld)

            'initialisiert die standard-Formatierung
            actFormatierung = New ClassTextelementFormatierung(tabelle.actApplikationUI, _
                                                               actTextStyle, _
                                                               datentyp)

            actBezeichnung = bezeichnung

            'Label für Title
            actLabel = New ClassColLabel(tabelle, actBezeichnung)
            'auf focusable setzen, dann ist actLabel bei Tabbing erreichbar 
            actLabel.Focusable = True

            ' These two must be set before getSpaltenBreite below, which reads them together with
            ' actFormatierung.
            actSpaltenbreiteSpeichern = spaltenBreiteSpeichern
            actRegisterAbschnittSpaltenbreite = registerAbschnittSpaltenbreite

            'Spaltenbreite ermitteln
            actDx = getSpaltenBreite(standardBreite)

            actAutoSizeOnStart = autoSizeOnStart


            'ColumnDefinitions für die Column
            actColDefTitle = New ColumnDefinition
            ' The content width set two lines below is replaced by the binding right after. Only
            ' the title column's width matters from here on.
            actColDefTitle.Width = New GridLength(actDx)
            actColDefZeilen = New ColumnDefinition
            actColDefZeilen.Width = New GridLength(actDx)

            'Binding einrichten damit die ColumnDefinition Width mit dem Title gleich ist
            setBindingSpaltenbreite()

            'Splitter konfigurieren
            actSplitter.Width = 4

            ' A transparent brush keeps the splitter hit-testable for the mouse. With no
            ' background it would not receive clicks or drags.
            actSplitter.Background = Brushes.Transparent
            ' The splitter stays out of the tab order. Keyboard focus goes to the focusable label
            ' instead.
            actSplitter.IsTabStop = False
            actSplitter.Focusable = False

            'Formatierung der Fuß-Zelle
            actTextStyle = tabelle.actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleSpaltenFuß)
            actFussFormatierung = New ClassTextelementFormatierung(tabelle.actApplikationUI, _
                                                                   actTextStyle, _
                                                                   datentyp)
            ' The footer is right-aligned and read-only for every data type.
            actFussFormatierung.actAusrichtung = HorizontalAlignment.Right
            actFussFormatierung.actSchreibschutz = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Public Sub New(ByVal tabelle As ClassTabelle, ByVal datenFormatierung As ClassTextelementFormatierung, ByVal standardBreite As Double, ByVal autoSizeOnStart As Boolean, _
                   Optional ByVal spaltenBreiteSpeichern As Boolean = False, Optional ByVal registerAbschnittSpaltenbreite As String = "")


        Try
            actTabelle = tabelle

            'initialisiert Formatierung
            actFormatierung = datenFormatierung
            ' The title text comes from the passed formatting, not from a separate parameter.
            actBezeichnung = datenFormatierung.actBezeichnung


            'Label für Title
            actLabel = New ClassColLabel(tabelle, actBezeichnung)
            'auf focusable setzen, dann ist actLabel bei Tabbing erreichbar 
            actLabel.Focusable = True

            ' These two must be set before getSpaltenBreite below, which reads them together with
            ' actFormatierung.
            actSpaltenbreiteSpeichern = spaltenBreiteSpeichern
            actRegisterAbschnittSpaltenbreite = registerAbschnittSpaltenbreite

            'Spaltenbreite ermitteln
            actDx = getSpaltenBreite(standardBreite)

            actAutoSizeOnStart = autoSizeOnStart

            'ColumnDefinitions für die Column
            actColDefTitle = New ColumnDefinition
            actColDefTitle.Width = New GridLength(actDx)
            actColDefZeilen = New ColumnDefinition
            actColDefZeilen.Width = New GridLength(actDx)

            'Binding einrichten damit die ColumnDefinition Width mit dem Title gleich ist
            setBindingSpaltenbreite()

            'Splitter konfigurieren
            actSplitter.Width = 4

            actSplitter.Background = Brushes.Transparent
            actSplitter.IsTabStop = False
            actSplitter.Focusable = False


            'Formatierung der Fuß-Zelle
            Dim actTextStyle As ClassTextStyle = tabelle.actApplikationUI.actStyleset.getTextStylex(ClassStyleSet.typTextStyles.styleSpaltenFuß)
            actFussFormatierung = New ClassTextelementFormatierung(tabelle.actApplikationUI, _
                                                                   actTextStyle, _
                                                                   datenFormatierung.actDatentyp)
            actFussFormatierung.actAusrichtung = HorizontalAlignment.Right
            actFussFormatierung.actSchreibschutz = True

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Bestimmt die Spaltenbreite
    ''' </summary>
    ''' <param name="standardBreite">Standardbreite ohne Spaltenbreite-Speicherung</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getSpaltenBreite(ByVal standardBreite As Double) As Double

        ' If saving is off or the lookup throws, the caller's default width is returned. The
        ' stored value is read as a double, with standardBreite as its default.
        Dim ergebnis As Double = standardBreite

        Try

            If actSpaltenbreiteSpeichern Then

                'Spaltenbreite aus global User-Optionen; Standardwert soll als zuerst zu verwendendes Datenformat gesetzt werden und dann abgepasst werden auf den letzten Typ 
                ergebnis = nzDbl(actTabelle.actApplikationUI.actApplikation.getGlobalUserOption(actRegisterAbschnittSpaltenbreite, actFormatierung.actGebundenAn, _
                                                                                     ModulDatentypen.dbFeldTyp.typDezimalzahl, _
                                                                                     standardBreite, False))

            End If

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergebnis

    End Function

    ''' <summary>
    ''' Methode richtet Binging auf die Width der ColDefTitle ein, dann nimmt die ColDefZeilen automatisch die Breite der ColDefTitle an
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub setBindingSpaltenbreite()
        Try
            Dim b As New Binding("Width")
            ' The title column drives the content column. Assigning actColDefZeilen.Width directly
            ' afterwards replaces this binding, and the two columns would no longer move together.
            b.Mode = BindingMode.OneWay
            b.Source = Me.actColDefTitle

            actColDefZeilen.SetBinding(ColumnDefinition.WidthProperty, b)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Hebt die Referenzierungen jeglicher Rahmen on den Zellen auf
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub clear()
        Try

            ' Setting the WithEvents fields to Nothing also detaches their handlers. Afterwards
            ' setDx and initSpaltenBreite fail and only report the error.
            actLabel = Nothing
            actSplitter = Nothing

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Nimmt die eingestellte Spaltenbreite vom Splitter
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub actSplitter_DragDelta(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles actSplitter.DragDelta
        Try
            ' The drag resizes the title column, and the content column follows through the
            ' binding. actDx only mirrors the title width so DragCompleted can save it.
            actDx = actColDefTitle.Width.Value
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Nimmt die eingestellte Spaltenbreite und speichert Sie für den user falls Spaltenbreite gespeichert werden soll
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub actSplitter_DragCompleted(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragCompletedEventArgs) Handles actSplitter.DragCompleted
        Try
            
            If actSpaltenbreiteSpeichern Then
                ' The value is saved under the same section and key (actGebundenAn) that
                ' getSpaltenBreite reads. A width saved here is picked up the next time a column
                ' with the same formatting is built.
                actTabelle.actApplikationUI.actApplikation.setGlobalUserOption(actRegisterAbschnittSpaltenbreite, actFormatierung.actGebundenAn, ModulDatentypen.dbFeldTyp.typDezimalzahl, actDx)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Splitter soll mit Maximalbreite der Spaltenelement aller Zeilen einstellen
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub actSplitter_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles actSplitter.MouseDoubleClick
        Try
            initSpaltenBreite()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Setzt die Breite auf die Breite des größten Textelementes
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub initSpaltenBreite()

        Try

            ' The label text width is the minimum. Only data rows whose controls already exist are
            ' measured, and rows without a cell for this column are skipped. setDx then adds the
            ' splitter padding.
            actDx = getTextWidth(actLabel, actLabel.getText())

            For Each tabellenZeileBasis As ClassTabellenZeileBasis In actTabelle.actZeilen

                If tabellenZeileBasis.actTyp = ClassTabellenZeileBasis.typZeile.zeile Then

                    Dim tabellenZeile As ClassTabellenZeile = CType(tabellenZeileBasis, ClassTabellenZeile)

                    If tabellenZeile.actCtlAngelegt Then

                        Dim zelle As ClassTabellenZelle = tabellenZeile.getZelle(Me.actSpaltenNr)

                        If Not zelle Is Nothing Then
                            Dim dx As Double = zelle.getTextDx
                            If dx > actDx Then
                                actDx = dx
                            End If
                        End If
                    End If

                End If

            Next

            setDx(actDx)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Versehentliches anhängen der Column an die GridColumnDefinition-Liste im SplitterBereich löschen
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub actSplitter_PreviewMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles actSplitter.PreviewMouseDown
        Try
            ' actDummyCol belongs to the table, so only the first press on any splitter of that
            ' table adds the zero-width column. Later presses on any column skip it.
            If actTabelle.actDummyCol Then Exit Sub

            actTabelle.actDummyCol = True

            Dim colDef As New ColumnDefinition
            colDef.Width = New GridLength(0)

            ' The dummy column is appended to the header grid of the table's column control.
            actTabelle.actColumnsCtl.actGrid.ColumnDefinitions.Add(colDef)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Sub setDx(ByVal dx As Double)
        Try
            ' The splitter width plus 2 is added to the given width, and actDx keeps the padded
            ' value. For example, a text width of 80 with the 4-wide splitter gives 86. This
            ' method stores nothing in the user options. After clear() has run, actSplitter is
            ' Nothing, so the call fails here and the error is only shown.
            dx += actSplitter.Width + 2
            actDx = dx
            actColDefTitle.Width = New GridLength(dx)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actLabel_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles actLabel.MouseDown
        Try

            ' IsDescendantOf is also true for the label itself, so clicks directly on the label
            ' still take focus.
            If Not (CType(e.OriginalSource, FrameworkElement)).IsDescendantOf(CType(Me.actLabel, FrameworkElement)) Then 'Drag-Ereignis darf nicht ausgelöst werden
                Exit Sub
            End If

            actLabel.Focus()

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

  

    Private Sub actLabel_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles actLabel.GotFocus
        Try
            ' The table's current column is set only while this label has focus. LostFocus resets
            ' it to Nothing.
            Me.actTabelle.actColumn = Me
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Private Sub actLabel_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles actLabel.LostFocus
        Try
            Me.actTabelle.actColumn = Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub
End Class
