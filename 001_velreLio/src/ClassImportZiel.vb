' Holds an import target's object definition and its field assignments, and derives two keyed
' lists of matching fields from them. The constructor stores both inputs and builds the lists at
' once; getAbgleichFelder then hands out one of them. The internal list holds every flagged field,
' while the other leaves out reference-type fields. Errors go to showError rather than to the
' caller.
Imports elteTra

Public Class ClassImportZiel
    Public actDefinition As ClassObjektDefinition
    Public actFelder As Collection
    Private actAbgleichFelder As Collection
    Private actAbgleichFelderIntern As Collection

    Public Sub New(ByVal def As ClassObjektDefinition, ByVal felder As Collection)
        Try
            actDefinition = def
            actFelder = felder
            setAbgleichFelder()
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces both lists with new collections before filling them, so calling this again after
    ''' actFelder changes rebuilds them rather than adding to them.
    ''' </summary>
    Public Sub setAbgleichFelder()
        Dim retAbgleichFelder As New Collection
        Dim feldZuordnung As ClassFeldZuordnung


        Try
            actAbgleichFelder = New Collection
            actAbgleichFelderIntern = New Collection

            For Each feldZuordnung In actFelder
                ' Only fields flagged for matching count, keyed by field name; a name already in
                ' the internal list is skipped.
                If feldZuordnung.actAbgleichFeld And Not actAbgleichFelderIntern.Contains(feldZuordnung.actFeld) Then
                    ' Reference-type fields go only into the internal list. For example, flagged A
                    ' (plain) and B (verweis) plus unflagged C give external {A} and internal {A,
                    ' B}.
                    If feldZuordnung.actTyp <> ClassFeldZuordnung.feldTyp.verweis Then
                        actAbgleichFelder.Add(feldZuordnung, feldZuordnung.actFeld)
                    End If
                    ' Adding here, after the external list, makes the internal list the duplicate
                    ' check for both lists.
                    actAbgleichFelderIntern.Add(feldZuordnung, feldZuordnung.actFeld)
                End If
            Next
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the stored collection itself, so changes a caller makes to it change this instance's
    ''' lists.
    ''' </summary>
    Public Function getAbgleichFelder(ByVal interneAblgeichFelder As Boolean) As Collection
        Dim retAbgleichFelder As Collection = Nothing

        Try
            If interneAblgeichFelder Then
                retAbgleichFelder = actAbgleichFelderIntern
            Else
                retAbgleichFelder = actAbgleichFelder
            End If
        Catch ex As Exception
            showError(ex)
        End Try

        Return retAbgleichFelder
    End Function
End Class
