' Shows a list of values as a ListBox of editable ClassDataCollectionItem entries that always ends
' in one blank entry for a new value. The constructor fills the entries from a Collection and then
' appends the blank entry via addNew; the entries call addNew again when the blank one is edited.
' getListe reads the values back through the 1-based getEintrag and leaves out that trailing blank
' entry.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports elteTra

''' <summary>
''' Ein ContainerControl für Mehrfachwerte.
''' </summary>
Public Class ClassDataCollectionCtl
    Inherits ListBox

    Public actapplikationUI As ClassApplikationUI
    Public actFormatierung As ClassTextelementFormatierung

    Public Sub New(ByVal applikationUI As ClassApplikationUI, ByVal liste As Collection, ByVal formatierung As ClassTextelementFormatierung)

        Try

            actapplikationUI = applikationUI
            actFormatierung = formatierung

            Me.Padding = New Thickness(-1, -1, 0, 0)
            Me.BorderThickness = New Thickness(0)
            Me.HorizontalContentAlignment = HorizontalAlignment.Stretch

            Call insertListe(liste)

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' A Nothing list still yields the trailing blank entry.
    ''' </summary>
    Private Sub insertListe(ByVal liste As Collection)
        Dim objekt As Object
        Dim item As ClassDataCollectionItem

        Try

            If liste Is Nothing = False Then
                For Each objekt In liste
                    item = New ClassDataCollectionItem(Me, objekt)
                    Call Me.Items.Add(item)
                Next
            End If

            Call addNew()

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Sub

    Public Sub addNew()
        Dim item As ClassDataCollectionItem

        Try

            ' Passing True as showAlwaysControl marks the blank entry; the item clears that flag
            ' once it is edited.
            item = New ClassDataCollectionItem(Me, Nothing, True)
            Call Me.Items.Add(item)

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

    End Sub

    Public Function getListe() As Collection
        Dim item As ClassDataCollectionItem
        Dim i As Integer
        Dim liste As New Collection

        Try

            ' Starts at 1 and stops one short of Count, skipping the trailing blank entry: with
            ' two values plus the blank one (Count 3), i runs 1 to 2 and reads items 0 and 1; with
            ' only the blank entry the loop does not run and an empty Collection is returned.
            For i = 1 To Me.Items.Count - 1
                item = getEintrag(i)
                Call liste.Add(item.getValueX)
            Next

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        getListe = liste

    End Function

    Public Function getEintrag(ByVal index As Integer) As ClassDataCollectionItem
        Dim eintrag As ClassDataCollectionItem = Nothing

        Try

            ' Index 1 is the first item. An out-of-range index or an item of another type is
            ' reported through showError, and Nothing is returned.
            eintrag = CType(Me.Items.Item(index - 1), ClassDataCollectionItem)

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        getEintrag = eintrag

    End Function

    Private Function contains(ByVal wert As Object) As Boolean
        Dim ok As Boolean = False

        Try

            For Each w As ClassDataCollectionItem In Me.Items
                ' Values are compared as strings via nzStr, and the trailing blank entry takes
                ' part in the comparison too.
                If ModulDatentypenSystem.nzStr(w.getValueX()) = ModulDatentypenSystem.nzStr(wert) Then
                    ok = True
                    Exit For
                End If
            Next

        Catch ex As Exception
            ModulMeldung.showError(ex)
        End Try

        contains = ok

    End Function

End Class
