' Holds database records as maps from field name to value, marked for serialization through data
' contracts. A record keys its fields by the lowercased binding name, so every lookup, add and
' remove lowercases the name first. ClassDbRecordList holds such records and reads them by a
' 1-based number. On a record not flagged as new, reading or writing a missing field shows a
' message box; a new record accepts any name. Most methods catch their own exceptions, pass them
' to showError and then return their default result.
Option Compare Text

Imports System.Runtime.Serialization
Imports System.ServiceModel

Imports MarkupConverter
Imports aBConst.ClassSystem

<DataContract> Public Class ClassDbFeld
    <DataMember> Public actGebundenAn As String
    <DataMember> Public actWert As Object

    Public Sub New(ByVal gebundenAn As String, ByVal wert As Object)
        ' The name is lowercased here and again in add, so the stored name and the dictionary key
        ' agree. A Nothing name makes ToLower throw.
        actGebundenAn = gebundenAn.ToLower
        actWert = wert
    End Sub


End Class

<CollectionDataContract> Public Class ClassDbRecordList
    Inherits Generic.List(Of ClassDbRecord)

    Public Function getRecord(ByVal nr As Integer) As ClassDbRecord
        Dim daten As ClassDbRecord = Nothing

        Try

            ' Numbers are 1-based, so nr 1 returns the item at index 0. Zero, negative numbers and
            ' anything above Count give Nothing without an error.
            If nr < 1 Or nr > Count Then GoTo exiast
            daten = Me(nr - 1)
            Return daten

exiast:
            Exit Function

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return daten
    End Function

End Class

<DataContract> Public Class ClassDbRecord
    ''' <summary>
    ''' When true, the record counts as not yet stored: missing fields are created silently or read
    ''' as Nothing, and no message is shown.
    ''' </summary>
    <DataMember> Public actIstNeu As Boolean
    ''' <summary>
    ''' The dictionary compares keys case-sensitively no matter what Option Compare Text says, which
    ''' is why names are lowercased explicitly before every access.
    ''' </summary>
    <DataMember> Public actFelder As Generic.Dictionary(Of String, ClassDbFeld)

    Public Sub New(ByVal istNeu As Boolean)
        actFelder = New Generic.Dictionary(Of String, ClassDbFeld)
        actIstNeu = istNeu
    End Sub

    Overloads Sub add(ByVal feld As ClassDbFeld)

        Try

            ' A second field with the same lowercased name makes Dictionary.Add throw. The handler
            ' reports it, and the existing field stays unchanged.
            actFelder.Add(feld.actGebundenAn.ToLower, feld)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    Overloads Sub add(ByVal gebundenAn As String, ByVal wert As Object)

        Try

            add(New ClassDbFeld(gebundenAn, wert))

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Returns Nothing both for a missing field and for a field that holds Nothing. Passing
    ''' checkExist as False suppresses the message on stored records.
    ''' </summary>
    Function getValue(ByVal gebundenAn As String, Optional ByVal checkExist As Boolean = True) As Object
        Dim daten As Object = Nothing

        Try

            Dim feld As ClassDbFeld = findFeldx(gebundenAn)

            If feld Is Nothing Then
                If Not actIstNeu And checkExist Then
                    aBMsgBox("Feld '{Info1}' nicht gefunden", gebundenAn, "", "", False, System.Windows.MessageBoxImage.None, False)
                End If
                GoTo exiast
            End If

            daten = feld.actWert

exiast:
            Return daten

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return daten
    End Function

    Function setValue(ByVal gebundenAn As String, ByVal wert As Object, Optional checkVorhanden As Boolean = True) As ClassDbFeld
        Dim result As ClassDbFeld = Nothing

        Try

            If wert IsNot Nothing Then
                Dim wertType As Type = wert.GetType
                ' Enum values are stored as their Integer value, so a field set from an enum reads
                ' back as Integer, not as the enum type.
                If wertType.IsEnum Then
                    wert = CInt(wert)
                End If
            End If
            result = findFeldx(gebundenAn)
            If result Is Nothing Then
                ' On a stored record with checking on, an unknown name is reported and Nothing is
                ' returned without creating the field. In every other case a missing field is
                ' added.
                If checkVorhanden And Not actIstNeu Then
                    aBMsgBox("Feld '{Info1}' nicht gefunden", gebundenAn, "", "", False, System.Windows.MessageBoxImage.None, False)
                    GoTo exiast
                End If
                result = New ClassDbFeld(gebundenAn, wert)
                add(result)
            Else
                result.actWert = wert
            End If

exiast:
            Return result

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Calls setValue with checking off, so an unknown name is always added, even on a stored
    ''' record.
    ''' </summary>
    Function setValueEx(ByVal gebundenAn As String, ByVal wert As Object) As ClassDbFeld

        Return setValue(gebundenAn, wert, False)

    End Function

    Function findFeldx(ByVal gebundenAn As String) As ClassDbFeld
        Dim feld As ClassDbFeld = Nothing

        Try

            ' A Nothing name also compares equal to the empty string here, so it returns Nothing
            ' too.
            If gebundenAn = "" Then GoTo exiast
            gebundenAn = gebundenAn.ToLower
            If Not existFeld(gebundenAn) Then GoTo exiast
            feld = actFelder.Item(gebundenAn)

exiast:
            Return feld

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return feld
    End Function

    Function existFeld(ByVal gebundenAn As String) As Boolean
        existFeld = Nothing

        Try

            existFeld = actFelder.ContainsKey(gebundenAn.ToLower)
            Exit Function

        Catch ex As Exception
            showError(ex, 0, "")
        End Try
    End Function

    Sub removeFeld(ByVal gebundenAn As String)

        Try

            ' Removing a name that is not present does nothing, because Dictionary.Remove just
            ' returns False.
            actFelder.Remove(gebundenAn.ToLower)

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

    End Sub

    ''' <summary>
    ''' Builds new field objects with the same names, values and new-flag. A value of a reference
    ''' type ends up shared by both records.
    ''' </summary>
    Function copy() As ClassDbRecord
        Dim result As ClassDbRecord = Nothing

        Try
            result = New ClassDbRecord(actIstNeu)

            Dim feld As ClassDbFeld
            For Each item As KeyValuePair(Of String, ClassDbFeld) In actFelder
                feld = item.Value
                result.add(feld.actGebundenAn, feld.actWert)
            Next

        Catch ex As Exception
            showError(ex, 0, "")
        End Try

        Return result
    End Function

End Class
