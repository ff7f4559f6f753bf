' Helpers shared by the statistic classes: the date grouping kinds, color lightening, the color
' stepping used by ClassStatistikFarbe, and the two entry points that build a statistic.
' createStatistik computes the values behind a wait window and only then draws the chart; it
' returns Nothing when the calculation fails. getStatistikPanel puts the finished statistic into a
' DockPanel, below an optional expander showing the query's selection conditions.
Imports System.Windows
Imports System.Windows.Controls
Imports dalteVio
Imports elteTra
Imports elteTra.ModulMeldung

Public Module ModulStatistik
    Public Enum statDatumTyp
        tag = 1
        monat = 2
        jahr = 3
    End Enum

    ''' <summary>
    ''' Lightens each channel toward white by the same percentage and returns an opaque color.
    ''' </summary>
    Public Function farbeHelligkeit(farbe As Windows.Media.Color, prozent As Integer) As Windows.Media.Color
        Dim farbeR As Integer
        Dim farbeG As Integer
        Dim farbeB As Integer
        '
        Try
            farbeR = farbe.R
            farbeG = farbe.G
            farbeB = farbe.B
            farbeR = farbwertHelligkeit(farbeR, prozent)
            farbeG = farbwertHelligkeit(farbeG, prozent)
            farbeB = farbwertHelligkeit(farbeB, prozent)
            Return Windows.Media.Color.FromArgb(255, CByte(farbeR), CByte(farbeG), CByte(farbeB))
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Public Function farbwertHelligkeit(farbwert As Integer, prozent As Integer) As Integer
        '
        Try
            ' prozent 100 keeps the value and 0 gives white; for example, channel 0 at 50 gives
            ' 255 - 127.5, which CInt rounds to even as 128. For prozent from 0 to 100, the result
            ' stays within 0 to 255.
            Return CInt(255 - (255 - farbwert) * prozent / 100)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Public Sub nextColor(ByRef zustand As Integer, ByRef farbAnteil As Integer, richtung As Integer)
        ' Sixteen steps of 16 cover one channel.
        Dim inkrement As Integer = 16 '256 / 16 = 16

        Try
            Select Case richtung
                Case -1
                    ' A start at 255 is treated as 256, so decrements land on 240, 224 and so on,
                    ' ending exactly at 0, which advances the phase.
                    If farbAnteil = 255 Then farbAnteil = 256
                    farbAnteil -= inkrement
                    If farbAnteil = 0 Then zustand += 1
                Case 1
                    farbAnteil += inkrement
                    ' Increments from 0 reach 256 after 16 steps; the value is then clamped to 255
                    ' and the phase advances.
                    If farbAnteil = 256 Then
                        farbAnteil = 255
                        zustand += 1
                    End If
            End Select
            ' After phase 6 the cycle starts again at phase 1. A richtung other than 1 or -1
            ' leaves the channel unchanged.
            If zustand >= 7 Then zustand = 1
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Sub

    Public Function createStatistik(vaterWindow As Windows.Window, ByVal applikationUI As ClassApplikationUI, abfrage As ClassAbfrage, Optional datumTyp As statDatumTyp = ModulStatistik.statDatumTyp.jahr) As ClassStatistik
        Dim statistik As ClassStatistik = Nothing
        '
        Try
            statistik = New ClassStatistik(applikationUI, abfrage, datumTyp)
            Dim frm As FormularWait = openWait(vaterWindow, "Statistik berechnen", 0)
            Dim berechnet As Boolean
            ' The wait form closes before the result is checked, so it also closes when the
            ' calculation returns False. It also closes if calcWerte throws.
            Try
                berechnet = statistik.calcWerte(frm.actFortschritt)
            Finally
                frm.closeWait()
            End Try
            ' If the calculation reports failure, no chart is built and the function returns
            ' Nothing.
            If Not berechnet Then Exit Function
            statistik.createGrafik()
            createStatistik = statistik
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Public Function getStatistikPanel(applikationUI As ClassApplikationUI, statistik As ClassStatistik, ByRef statistikSelektionsTabelle As ClassStatistikSelektion) As DockPanel
        Dim panel As New DockPanel()
        Dim selektionsExp As ClassExpander
        Dim expander As ClassExpander
        Dim def As ClassObjektDefinition
        '
        Try
            def = statistik.getDef()
            statistikSelektionsTabelle = New ClassStatistikSelektion(applikationUI, def, statistik.actAbfrage.actSelektion.actBedingungen)
            ' The selection expander is added only when at least one condition row exists, but the
            ' table is returned through the ByRef parameter either way.
            If statistikSelektionsTabelle.actZeilen.Count > 0 Then
                selektionsExp = New ClassExpander(applikationUI.actStyleset, "Statistik-Selektion", def.actBildIndex, Nothing, True, Nothing, 0, HorizontalAlignment.Left, Nothing, True, True)
                selektionsExp.content = statistikSelektionsTabelle
                selektionsExp.Margin = New Thickness(0, 0, 0, 2)
                ' Docked at the top. The statistic expander is added last, so with the DockPanel
                ' default LastChildFill it takes the remaining space.
                DockPanel.SetDock(selektionsExp, Dock.Top)
                panel.Children.Add(selektionsExp)
            End If
            statistik.HorizontalAlignment = HorizontalAlignment.Stretch
            expander = New ClassExpander(applikationUI.actStyleset, statistik.actAbfrage.getInfo(), def.actBildIndex, Nothing, True, Nothing, 0, HorizontalAlignment.Left, Nothing, True, True)
            expander.content = statistik
            panel.Children.Add(expander)
            getStatistikPanel = panel
        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function
End Module
