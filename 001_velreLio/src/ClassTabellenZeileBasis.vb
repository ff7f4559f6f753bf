' Builds and tears down one row of a two-grid table, for a plain row, a group header or a footer.
' A label for row numbers and group titles goes in the marker grid, and the cells go in the row
' grid. Both grids use the same row index, actInterneZeilenNr, and get equal heights. The cells
' are built in createZellen, which calls createLabel and then either makes one group cell or
' raises eventCreate so handlers can add cells through addZelle. remove reverses this and shifts
' the later rows up by one. Option Compare Text makes the binding lookup in getZelle(gebundenAn)
' case-insensitive.
Option Compare Text

Imports System.Drawing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports elteTra

Public Class ClassTabellenZeileBasis

    ''' <summary>
    ''' The value picks how the row treats itself: as ClassTabellenZeile for zeile and as
    ''' ClassTabellenGruppe for gruppe, so actTyp must match the object's runtime class or the casts
    ''' below fail and are reported through showError.
    ''' </summary>
    Enum typZeile
        zeile = 1
        gruppe = 2
        fuss = 3
    End Enum

    Event eventCreate()
    Event eventFree()
    Protected Event labelErstellt()


    Public actTabelle As ClassTabelle
    Public actTyp As typZeile
    Public actIstVerwerfbar As Boolean = False
    ''' <summary>
    ''' One row definition in the marker grid and one in the row grid; setHeight always gives both
    ''' the same GridLength, so the two grids stay lined up.
    ''' </summary>
    Public actRowDefMarkierer As New RowDefinition
    Public actRowDefZeilen As New RowDefinition

    Public actLabel As Label
    Public actLabelNr As Label
    ''' <summary>
    ''' Grid row index used in both grids and in getTextStyle for alternating styles; 0 means the
    ''' row has not been inserted yet, which addZelle refuses.
    ''' </summary>
    Public actInterneZeilenNr As Integer = 0

    ''' <summary>
    ''' Zero-based storage for one-based column numbers: column n lives in slot n-1.
    ''' </summary>
    Public actZellenx() As ClassTabellenZelle
    ''' <summary>
    ''' Guards createZellen against building twice; clear resets it so the cells can be rebuilt.
    ''' </summary>
    Public actCtlAngelegt As Boolean = False
    Public actIstSichtbar As Boolean = False

    Public actLabelInfo As String

    Public Sub New(ByVal typ As typZeile, ByVal tabelle As ClassTabelle, ByVal info As String, ByVal istVerwerfbar As Boolean, Optional ByVal isOpen As Boolean = True)

        Try

            actTabelle = tabelle
            actTyp = typ
            actIstVerwerfbar = istVerwerfbar
            actLabelInfo = info
            actZellenx = Nothing
            ' isOpen defaults to True, so a new row gets the table's standard height unless
            ' created collapsed.
            Me.setHeight(isOpen)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A closed row gets height 0, which collapses it in both grids without removing anything.
    ''' </summary>
    Public Sub setHeight(ByVal isOpen As Boolean)
        Try
            Dim dy As Double

            If isOpen Then
                dy = actTabelle.actZeileDy
            Else
                dy = 0
            End If
            Me.setHeight(dy)

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Public Sub setHeight(ByVal dy As Double)
        Try
            Dim gL As New GridLength(dy)
            actRowDefMarkierer.Height = gL
            actRowDefZeilen.Height = gL
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Public Sub createLabel()
        Try
            Dim s As String

            ' Footers never get a label, and an existing label is kept rather than rebuilt.
            If actLabel IsNot Nothing Or actTyp = typZeile.fuss Then Exit Sub

            Dim tS As ClassTextStyle
            Dim style As ClassStyleSet.typTextStyles

            If actTyp = typZeile.gruppe Then
                style = ClassStyleSet.typTextStyles.styleGruppeTitel
            Else
                style = ClassStyleSet.typTextStyles.styleNummerierung
            End If

            tS = actTabelle.actApplikationUI.actStyleset.getTextStylex(style)


            actLabel = New Label
            actLabel.Background = tS.actBackgroundBrush
            actLabel.Margin = New Thickness(0, 0, 2, 0)
            actLabel.Padding = New Thickness(2, 0, 2, 0)
            actLabel.VerticalContentAlignment = VerticalAlignment.Center

            Select Case actTyp
                Case typZeile.zeile
                    Dim zeile As ClassTabellenZeile = Me

                    actLabel.Focusable = True

                    ' With checkboxes, the number sits in a separate label inside the checkbox
                    ' inside actLabel; without them, actLabelNr is actLabel itself, so the
                    ' formatting below works in both cases.
                    If actTabelle.actShowCheckboxes Then
                        Dim cb As CheckBox

                        actLabel.VerticalContentAlignment = VerticalAlignment.Stretch
                        actLabelNr = New Label
                        actLabelNr.Padding = New Thickness(0)

                        cb = New CheckBox
                        cb.IsEnabled = zeile.markeEnabled
                        cb.IsChecked = zeile.actMarke
                        cb.Content = actLabelNr
                        cb.Padding = New Thickness(0)
                        cb.HorizontalContentAlignment = HorizontalAlignment.Stretch
                        zeile.actCheckBox = cb

                        actLabel.Content = zeile.actCheckBox
                        actLabel.HorizontalContentAlignment = HorizontalAlignment.Stretch

                    Else
                        actLabelNr = actLabel
                    End If

                    ' With auto-numbering, row 3 shows "3."; otherwise the info text from the
                    ' constructor is shown.
                    If actTabelle.actAutoNummerierung Then
                        s = zeile.actZeilenNr & "."
                    Else
                        s = actLabelInfo
                    End If

                    setTextFormat(actLabelNr, actTabelle.actMarkeAusrichtung, tS, tS.actSchriftBrush)
                    actLabelNr.FontWeight = FontWeights.Bold
                    actLabelNr.Content = s

                Case typZeile.gruppe
                    Dim gruppe As ClassTabellenGruppe = Me
                    gruppe.updateImage()

                Case typZeile.fuss
            End Select


            ' Goes in column 1 of the marker grid, in the same row index as this row's cells.
            insertGridItem(actTabelle.actMarkierer.actGrid, actLabel, actInterneZeilenNr, 1)

            RaiseEvent labelErstellt()

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Only drops the references to the label, checkbox and group image and raises eventFree;
    ''' remove takes the label out of the grid before calling this.
    ''' </summary>
    Public Sub free()
        Try

            actLabel = Nothing


            Select Case actTyp
                Case typZeile.zeile
                    Dim zeile As ClassTabellenZeile = Me
                    zeile.actCheckBox = Nothing

                Case typZeile.gruppe
                    Dim gruppe As ClassTabellenGruppe = Me
                    gruppe.actImage = Nothing

                Case typZeile.fuss
            End Select

            RaiseEvent eventFree()

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Sub

    Public Sub clear()
        Try
            Dim z As ClassTabellenZelle

            ' actZellenx stays Nothing until createZellen allocates it.
            If actZellenx IsNot Nothing Then
                ' Runs through columns 1..Count with the one-based accessors, removing each filled
                ' cell from the row grid and emptying its slot.
                For x As Integer = 1 To actZellenx.Count
                    z = getZelle(x)
                    If z IsNot Nothing Then
                        actTabelle.actZeilenCtl.actGrid.Children.Remove(z)
                        setZelle(x, Nothing)
                    End If
                Next
            End If

            actCtlAngelegt = False
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Public Sub createZellen()
        Try

            ' The lock together with the actCtlAngelegt check makes repeated or concurrent calls
            ' build the cells at most once.
            SyncLock Me
                If actCtlAngelegt Then Exit Sub

                Me.createLabel()

                If actTyp = typZeile.gruppe Then
                    Dim gruppe As ClassTabellenGruppe = Me
                    ' A group row has one slot: one disabled cell in column 1 that holds the group
                    ' text and spans all columns.
                    ReDim actZellenx(0)
                    Dim tZ As New ClassTabellenZelle(Me, 1, actTabelle.actGruppeFormatierung, Nothing, gruppe.actGruppeText, "")
                    tZ.IsEnabled = False
                    gruppe.addZelle(tZ, , actTabelle.actColumns.Count)
                Else
                    ' One slot per table column; with 4 columns, ReDim(3) gives slots 0..3 for
                    ' columns 1..4, which eventCreate handlers fill.
                    ReDim actZellenx(actTabelle.actColumns.Count - 1)

                    RaiseEvent eventCreate()

                    ' Rebuilding the selected row reapplies its selection look to the new
                    ' controls.
                    If actTabelle.actTabellenZeile Is Me Then actTabelle.actTabellenZeile.updateSelektion()
                End If


                actCtlAngelegt = True

            End SyncLock

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Public Sub addZelle(ByVal zelle As ClassTabellenZelle, Optional ByVal textStyle As ClassTextStyle = Nothing, Optional ByVal stretchSpalten As Integer = 1, Optional ByVal hintergrund As Media.Brush = Nothing)
        Try
            If Me.actInterneZeilenNr = 0 Then
                ModulMeldung.aBMsgBox("Zeile muss zuerst eingefügt werden")
                Exit Sub
            End If

            zelle.Margin = New Thickness(0, 0, 2, 0)

            Me.setZelle(zelle.actSpaltenNr, zelle)


            ' The cell takes column actSpaltenNr of row actInterneZeilenNr and spans
            ' stretchSpalten columns, which is how the group cell covers the whole row.
            insertGridItem(actTabelle.actZeilenCtl.actGrid, zelle, actInterneZeilenNr, zelle.actSpaltenNr, stretchSpalten)


            ' Without an explicit style, the row-type style from getTextStyle applies.
            If textStyle Is Nothing Then textStyle = Me.getTextStyle()

            zelle.setBackground(hintergrund, textStyle)


        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Public Function getTextStyle() As ClassTextStyle
        Dim tL As ClassTextStyle = Nothing

        Try

            Dim textStyleKey As ClassStyleSet.typTextStyles

            Select Case actTyp
                Case typZeile.gruppe
                    textStyleKey = ClassStyleSet.typTextStyles.styleGruppeTitel
                Case typZeile.fuss
                    textStyleKey = ClassStyleSet.typTextStyles.styleSpaltenFuß
                Case typZeile.zeile
                    ' Rows alternate by internal number: row 4 gets styleGeradeZeile and row 5
                    ' gets styleUngeradeZeile.
                    If Me.actInterneZeilenNr Mod 2 = 0 Then
                        textStyleKey = ClassStyleSet.typTextStyles.styleGeradeZeile
                    Else
                        textStyleKey = ClassStyleSet.typTextStyles.styleUngeradeZeile
                    End If
            End Select

            tL = actTabelle.actApplikationUI.actStyleset.getTextStylex(textStyleKey)

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        ' Returns Nothing if the style lookup throws.
        Return tL
    End Function

    Public Function getZelle(ByVal spaltenIndex As Integer) As ClassTabellenZelle
        Dim z As ClassTabellenZelle = Nothing
        Try
            ' One-based; an index outside 1..Count throws, is reported, and yields Nothing.
            z = actZellenx(spaltenIndex - 1)
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return z
    End Function

    Public Function getZelle(ByVal gebundenAn As String) As ClassTabellenZelle
        Dim z As ClassTabellenZelle = Nothing
        Dim tz As ClassTabellenZelle


        Try
            ' Returns the first cell whose binding matches, ignoring case. A Nothing array, or an
            ' empty slot reached before a match, throws; this is reported, and the result is
            ' Nothing.
            For Each tz In actZellenx
                If tz.actFormatierung.actGebundenAn = gebundenAn Then
                    z = tz
                    Exit For
                End If

            Next
        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        Return z
    End Function


    Public Sub setZelle(ByVal spaltenIndex As Integer, zelle As ClassTabellenZelle)
        Try

            If zelle IsNot Nothing Then
                ' Sets the cell's back reference to this row before storing it; passing Nothing
                ' just empties the slot.
                zelle.actTabellenZeile = Me
            End If


            actZellenx(spaltenIndex - 1) = zelle

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

    Public Sub remove()
        Try
            ' If this row is selected, the selection moves to the next row, else to the previous
            ' one, else to none, while this row is still in the table.
            If actTabelle.actTabellenZeile Is Me Then

                Dim z As ClassTabellenZeile = actTabelle.actTabellenZeile.getNextZeile
                If z Is Nothing Then z = actTabelle.actTabellenZeile.getPrevZeile()
                If z IsNot Nothing Then
                    z.selectZeile()
                Else
                    actTabelle.doSelectZeile(Nothing)
                End If

            End If


            Me.clear()


            If Me.actLabel IsNot Nothing Then
                actTabelle.actMarkierer.actGrid.Children.Remove(Me.actLabel)
                Me.actLabel = Nothing
            End If
            actTabelle.actMarkierer.actGrid.RowDefinitions.Remove(Me.actRowDefMarkierer)
            actTabelle.actZeilenCtl.actGrid.RowDefinitions.Remove(Me.actRowDefZeilen)

            Me.free()

            ' Every row after this one moves up one index; removing row 3 of 5 calls moveZeilen(4,
            ' 5, -1), and this row's own number stays the same for the removal below.
            If Me.actInterneZeilenNr < actTabelle.actZeilen.Count Then
                actTabelle.moveZeilen(Me.actInterneZeilenNr + 1, actTabelle.actZeilen.Count, -1)
            End If

            actTabelle.actZeilen.Remove(Me.actInterneZeilenNr)

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try
    End Sub

End Class
