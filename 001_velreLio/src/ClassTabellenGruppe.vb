' Implements a collapsible group header row for the table, plus a footer row type. The image
' mouse-down handler, open and close all route through doOpenClose. doOpenClose sets the height of
' the non-group rows that follow this group, refreshes the default image and has the table rebuild
' its visible rows. Option Compare Text makes the string tests in this file, such as the
' empty-index checks, case-insensitive.
Option Compare Text
Imports System.Windows
Imports elteTra

Public Class ClassTabellenGruppe
    Inherits ClassTabellenZeileBasis

    'Class which handles a ClassTabellenZelle
    '************************************************************
    'erstellt am 09.07.2013 ======================================
    '************************************************************

    Private actIsOpen As Boolean = True
    ''' <summary>
    ''' An empty index makes updateImage choose one of two fixed images from actIsOpen; a non-empty
    ''' index is shown whatever the open state.
    ''' </summary>
    Public actBildindex As String 'Wenn "", dann dreieck
    ''' <summary>
    ''' Declared WithEvents so that each new image assigned in updateImage has the PreviewMouseDown
    ''' handler attached to it.
    ''' </summary>
    Public WithEvents actImage As ClassImage 'nur create
    Public actGruppeText As String

    '------------------------------------------------------------------------------------------------------------
    'Initialize
    '------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal tabelle As ClassTabelle, ByVal gruppeText As String, Optional ByVal bildIndex As String = "", Optional ByVal isOpen As Boolean = True)

        ' Group rows pass no marke info and are not discardable; their open state is kept here in
        ' actIsOpen rather than passed to the base.
        MyBase.New(typZeile.gruppe, tabelle, "", False)

        actGruppeText = gruppeText

        actIsOpen = isOpen
        actBildindex = bildIndex

    End Sub

    '------------------------------------------------------------------------------------------------------------
    'open Zeile
    '------------------------------------------------------------------------------------------------------------

    Private Sub actImage_PreviewMouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles actImage.PreviewMouseDown
        Try

            ' A click on the image flips the current state, so repeated clicks alternate between
            ' open and closed.
            doOpenClose(Not actIsOpen)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub open()
        Try

            doOpenClose(True)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub close()
        Try

            doOpenClose(False)

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Private Sub doOpenClose(ByVal flagOpen As Boolean)
        Try

            ' An unchanged state returns at once, so no heights change and the visible rows are
            ' not rebuilt.
            If boolIsEqual(actIsOpen, flagOpen) Then Exit Sub

            actIsOpen = flagOpen
            'Alle row in Gruppe verstecken
            Dim i As Integer
            ' Walks the rows after this group up to the next group row; e.g. a group at position 3
            ' followed by rows 4 and 5 and a group at 6 changes only rows 4 and 5, and footer rows
            ' count as members since they are not of group type.
            For i = actInterneZeilenNr + 1 To actTabelle.actZeilen.Count
                Dim zeileBasis As ClassTabellenZeileBasis = actTabelle.actZeilen.Item(i)
                If zeileBasis.actTyp = typZeile.gruppe Then Exit For
                zeileBasis.setHeight(actIsOpen)
            Next i

            ' Only the default image depends on the state; a custom index keeps its picture.
            If actBildindex = "" Then updateImage()

            ' Runs after all heights are set, so the rebuild sees the group's final state.
            actTabelle.createSichtbareZeilen()


        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Sub updateImage()
        Try

            'Bildindex
            Dim bildindexTmp As String = actBildindex
            If bildindexTmp = "" Then
                If actIsOpen Then
                    bildindexTmp = "55"
                Else
                    bildindexTmp = "122"
                End If
            End If

            ' Each call builds a fresh 16 by 16 image and places it as the centred content of the
            ' label, which createLabel supplies.
            actImage = New ClassImage(bildindexTmp, 16, 16, True)

            createLabel()
            actLabel.HorizontalContentAlignment = HorizontalAlignment.Center
            actLabel.Content = actImage

        Catch ex As Exception
            showError(ex)
        End Try
    End Sub
End Class

Public Class ClassTabellenFuss
    Inherits ClassTabellenZeileBasis
    'Creat and open
    Public Sub New(tabelle As ClassTabelle, Optional isOpen As Boolean = True)
        ' Unlike the group, the footer passes its open state through to the base constructor.
        MyBase.New(typZeile.fuss, tabelle, "", False, isOpen)
    End Sub
End Class
