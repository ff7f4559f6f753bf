' Models one placeholder cell that either belongs to a record row and one of its properties, or
' holds a fixed value with a data type. Every accessor checks actZeile to pick the mode: a bound
' cell reads, writes and formats through the row with its property. A value cell returns its
' stored value, formats it with dataToString and refuses changes with a message.
Imports System.Windows
Imports elteTra
Public Class ClassPlatzhalterZelle
    '***********************************************************
    'Klasse definiert eine Platzhalter-Zelle entweder
    '- fuer Programmwerte oder fuer
    '- Objekt-Eigenschaftswerte
    '***********************************************************
    Public actZeile As ClassObjektRecord
    Public actEigenschaft As elteTra.ClassObjektEigenschaft
    Public actDatentyp As elteTra.ModulDatentypen.dbFeldTyp
    Private actWert As Object

    ''' <summary>
    ''' Bound cell; eigenschaft must be set, since its user data type is read at once, and a Nothing
    ''' eigenschaft ends in the shown error.
    ''' </summary>
    Public Sub New(ByVal zeile As ClassObjektRecord, ByVal eigenschaft As elteTra.ClassObjektEigenschaft)
        Try
            Me.actZeile = zeile
            Me.actEigenschaft = eigenschaft
            Me.actDatentyp = Me.actEigenschaft.actDatentypUser
            If zeile Is Nothing Then
                ' With no row, the cell acts as a value cell that starts with the type's initial
                ' value.
                Me.actWert = elteTra.ModulDatentypen.initData(Me.actDatentyp)
            Else
                Me.actWert = Nothing
            End If

        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Value cell with no row and no property, so it can be read but not changed.
    ''' </summary>
    Public Sub New(ByVal wert As Object, ByVal datentyp As elteTra.ModulDatentypen.dbFeldTyp)
        Try
            actZeile = Nothing
            actEigenschaft = Nothing
            Me.actWert = wert
            Me.actDatentyp = datentyp
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Public Function getValue() As Object
        Dim functionReturnValue As Object = Nothing

        Try
            If Me.actZeile Is Nothing Then
                functionReturnValue = Me.actWert
            Else
                functionReturnValue = Me.actZeile.getValue(Me.actEigenschaft)
            End If
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' For a bound cell the third argument True is passed on to the row's setValue.
    ''' </summary>
    Public Sub setValue(ByVal wert As Object)
        Try
            If Me.actZeile Is Nothing Then
                ' Value cells only show this message and keep their value.
                elteTra.ModulMeldung.aBMsgBox("Wert kann nicht geändert werden", "", "", "", False, MessageBoxImage.None, False)
                Exit Sub
            Else
                Me.actZeile.setValue(Me.actEigenschaft, wert, True)
            End If
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Public Function getText() As String
        Dim functionReturnValue As String = ""

        Try
            If Me.actZeile Is Nothing Then
                ' Formats the stored value by its own data type, since there is no property to
                ' ask.
                functionReturnValue = elteTra.ModulDatentypen.dataToString(Me.actWert, Me.actDatentyp, True, False)
            Else
                functionReturnValue = Me.actZeile.getText(Me.actEigenschaft, False)
            End If
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' For a bound cell, asks the row for the record this property points to, limited to active
    ''' records; returns Nothing for a value cell.
    ''' </summary>
    Public Function getObjektZeile(Optional inclMeldung As Boolean = True) As ClassObjektRecord
        Dim functionReturnValue As ClassObjektRecord = Nothing
        Try
            If Me.actZeile Is Nothing Then
                Exit Function
            End If
            functionReturnValue = Me.actZeile.getObjektZeile(Me.actEigenschaft, True, inclMeldung, False, elteTra.ModulObjTypConst.deleteAuswahl.nurAktive)
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return functionReturnValue
    End Function

    ''' <summary>
    ''' True only for a property of type Bild; value cells have no property and always give False.
    ''' </summary>
    Public Function istBild() As Boolean
        Dim functionReturnValue As Boolean = False

        Try
            If actEigenschaft Is Nothing Then
                Exit Function
            End If
            functionReturnValue = (actEigenschaft.actTyp = elteTra.ModulObjTypConst.eigenschaftTyp.Bild)
        Catch ex As Exception
            elteTra.ModulMeldung.showError(ex, 0, "")
        End Try
        Return functionReturnValue
    End Function

End Class
