' Hosts the page sequence for editing one query. The constructor builds the top-level form from
' the query's object definition and its condition list, then adds it as the first page. Going back
' is allowed only after the most recently added page saves successfully, because beforeBack
' cancels the navigation when saving fails.
Imports elteTra

Public Class ClassAbfrageFormularListe
    Inherits ClassPages

    Public actAbfrage As dalteVio.ClassAbfrage

    Public Sub New(ByVal applikationUI As ClassApplikationUI, ByVal alleFelder As Boolean, ByVal abfrage As dalteVio.ClassAbfrage)
        MyBase.New()

        Dim abfrageFormular As ClassAbfrageFormular
        Dim def As elteTra.ClassObjektDefinition

        Try
            actAbfrage = abfrage
            def = dalteVio.ModulApplikationExt.getAbfrageDef(applikationUI.actApplikation, abfrage)

            ' Replacement mode is passed on when the query's type is a replacement query. The
            ' condition list is handed over directly, so the form edits the query's own
            ' conditions.
            abfrageFormular = New ClassAbfrageFormular(applikationUI, Nothing, Me, alleFelder, def, actAbfrage.actSelektion.actBedingungen, actAbfrage.actTyp = dalteVio.ClassAbfrage.abfrageTyp.Ersetzung, ModulAbfrageFormular.AbfrageTyp.Main)
            addPage(abfrageFormular)

        Catch excp As Exception
            showError(excp, 0, "")
        End Try
    End Sub

    Private Sub ClassAbfrageFormularListe_Zurück(ByRef abbruch As Boolean) Handles Me.beforeBack
        Try
            abbruch = Not saveActAbfrageFormular()
        Catch excp As Exception
            showError(excp, 0, "")
        End Try
    End Sub

    Public Function saveActAbfrageFormular() As Boolean
        Dim rtc As Boolean = False
        Try
            ' getCount is used as a page index, so only the most recently added page is saved
            ' here.
            rtc = savePagex(getCount)
        Catch excp As Exception
            showError(excp, 0, "")
        End Try
        Return rtc
    End Function

    Public Function savePagex(ByVal seite As Integer) As Boolean
        Dim rtc As Boolean = False

        Try
            ' Index 0 returns False without calling getPage, so an empty list counts as a failed
            ' save and blocks going back. Any page saved here must be a ClassAbfrageFormular.
            If Not seite = 0 AndAlso CType(Me.getPage(seite), ClassAbfrageFormular).save Then
                rtc = True
            End If

        Catch excp As Exception
            showError(excp, 0, "")
        End Try

        Return rtc
    End Function

End Class
