' Shows a vertical stack of sub-pages, of a form kind and a list kind, inside a scroll viewer
' whose content is a single StackPanel. Callers add sub-pages at the top or bottom, remove them,
' and look them up by record, by kind or by position. clear calls free on each sub-page before
' emptying the panel. doSelectUnterseite deselects the sub-page held in actUnterseite, selects the
' given one and raises selectionChanged. Most methods catch exceptions and pass them to showError
' instead of letting them propagate.
Imports System.Windows.Controls
Imports elteTra
Imports dalteVio

Public Class ClassFormularSeite
    Inherits ClassScrollViewer

    Public actApplikationUI As ClassApplikationUI
    Public actHideLeereDatenfelder As Boolean
    Public actSchreibschutz As Boolean
    Public actMarkiereÄnderungenAb As Object
    ''' <summary>
    ''' Declared WithEvents so that its RequestBringIntoView event can be handled at the end of the
    ''' class; the constructor makes it the viewer's Content.
    ''' </summary>
    Public WithEvents actDatenPanel As New StackPanel
    ''' <summary>
    ''' Sub-page that doSelectUnterseite compares against and deselects; clear always resets it to
    ''' Nothing, and remove resets it when the removed sub-page is this one.
    ''' </summary>
    Public actUnterseite As ClassUnterseiteBasis = Nothing

    Public Event selectionChanged()
    Public Event afterInsertFormularFeld(ByVal feld As ClassFormularFeld)
    Public Event checkFeldFormatierung(ByVal formatierung As ClassTextelementFormatierung, ByVal record As ClassObjektRecord)

    Public Sub New(ByVal applikationUI As ClassApplikationUI, ByVal hideLeereDatenfelder As Boolean, ByVal schreibschutz As Boolean, ByVal markiereÄnderungenAb As Object)

        Try
            actApplikationUI = applikationUI
            actHideLeereDatenfelder = hideLeereDatenfelder
            actSchreibschutz = schreibschutz
            actMarkiereÄnderungenAb = markiereÄnderungenAb

            VerticalContentAlignment = VerticalAlignment.Top
            ' The vertical scrollbar stays shown even when the stacked sub-pages fit in the view.
            VerticalScrollBarVisibility = ScrollBarVisibility.Visible

            Content = actDatenPanel
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Public Sub free()

        Try
            clear()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Public Sub clear()

        Try
            ' Every child is read as a ClassUnterseiteBasis. free is called through the concrete
            ' type chosen by actTyp, and a child of any other kind is detached without free.
            For Each unterseite As ClassUnterseiteBasis In actDatenPanel.Children
                Select Case unterseite.actTyp
                    Case ClassUnterseiteBasis.typUnterseite.formular
                        CType(unterseite, ClassUnterseiteFormular).free()
                    Case ClassUnterseiteBasis.typUnterseite.liste
                        CType(unterseite, ClassUnterseiteListe).free()
                End Select
            Next

            ' Children are detached only after the loop, because the collection cannot change
            ' while For Each walks it.
            actDatenPanel.Children.Clear()
            actUnterseite = Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' With flagPrev True the sub-page goes in at index 0 and appears above all others; with False
    ''' it is appended at the bottom.
    ''' </summary>
    Public Sub add(ByVal unterseite As ClassUnterseiteBasis, ByVal flagPrev As Boolean)

        Try
            If flagPrev Then
                actDatenPanel.Children.Insert(0, unterseite)
            Else
                actDatenPanel.Children.Add(unterseite)
            End If
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Public Sub remove(ByVal unterseite As ClassUnterseiteBasis)

        Try
            actDatenPanel.Children.Remove(unterseite)

            ' Stops the selection from pointing at a sub-page that is no longer in the panel.
            If actUnterseite Is unterseite Then actUnterseite = Nothing
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first form sub-page whose actZeile is the very same record object as zeile
    ''' (reference test with Is, not equality), or Nothing if none matches.
    ''' </summary>
    Public Function findUnterseiteFormularTV(ByVal zeile As ClassObjektRecord) As ClassUnterseiteFormular

        Dim ergebnis As ClassUnterseiteFormular = Nothing

        Try
            For Each unterseite As ClassUnterseiteBasis In actDatenPanel.Children
                If unterseite.actTyp <> ClassUnterseiteBasis.typUnterseite.formular Then Continue For

                Dim form As ClassUnterseiteFormular = unterseite
                If form.actZeile Is zeile Then
                    ergebnis = form
                    Exit For
                End If
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergebnis
    End Function

    ''' <summary>
    ''' Scans from the last child backwards, so the bottom-most list sub-page wins: for children
    ''' [form, list A, form, list B] it returns list B. Returns Nothing when there is no list.
    ''' </summary>
    Public Function findUnterseiteListeTV() As ClassUnterseiteListe

        Dim ergebnis As ClassUnterseiteListe = Nothing

        Try
            For i As Integer = actDatenPanel.Children.Count - 1 To 0 Step -1
                Dim unterseite As ClassUnterseiteBasis = actDatenPanel.Children(i)
                If unterseite.actTyp <> ClassUnterseiteBasis.typUnterseite.liste Then Continue For

                ergebnis = unterseite
                Exit For
            Next
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergebnis
    End Function

    Public Sub doSelectUnterseite(ByVal unterseite As ClassUnterseiteBasis)

        Try
            ' Reselecting the current sub-page returns early and raises no event. Passing Nothing
            ' deselects the current one and still raises selectionChanged.
            If actUnterseite Is unterseite Then Exit Sub

            If actUnterseite IsNot Nothing Then actUnterseite.doSelected(False)
            If unterseite IsNot Nothing Then unterseite.doSelected(True)
            RaiseEvent selectionChanged()
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Public Sub raiseAfterInsertFormularFeld(ByVal feld As ClassFormularFeld)

        Try
            RaiseEvent afterInsertFormularFeld(feld)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Public Sub raiseCheckFeldformatierung(ByVal formatierung As ClassTextelementFormatierung, ByVal record As ClassObjektRecord)

        Try
            RaiseEvent checkFeldFormatierung(formatierung, record)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Public Function getFirstUnterseite() As ClassUnterseiteBasis

        Dim ergebnis As ClassUnterseiteBasis = Nothing

        Try
            ergebnis = getUnterseite(False)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergebnis
    End Function

    Function getLastUnterseite() As ClassUnterseiteBasis

        Dim ergebnis As ClassUnterseiteBasis = Nothing

        Try
            ergebnis = getUnterseite(True)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergebnis
    End Function

    Private Function getUnterseite(ByVal flagLast As Boolean) As ClassUnterseiteBasis

        Dim ergebnis As ClassUnterseiteBasis = Nothing

        Try
            ' An empty panel yields Nothing before any index is read.
            If actDatenPanel.Children.Count = 0 Then Return ergebnis

            ' zeile is a 1-based position. With 3 children, flagLast gives 3 and therefore index
            ' 2; otherwise it gives 1 and index 0.
            Dim zeile As Integer = If(flagLast, actDatenPanel.Children.Count, 1)

            ergebnis = actDatenPanel.Children(zeile - 1)
        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return ergebnis
    End Function

    Private Sub actDatenPanel_RequestBringIntoView(sender As Object, e As System.Windows.RequestBringIntoViewEventArgs) Handles actDatenPanel.RequestBringIntoView
        ' Marking the request as handled keeps it from reaching the scroll viewer, so focus
        ' changes inside a sub-page do not scroll the page on their own.
        e.Handled = True
    End Sub

End Class
