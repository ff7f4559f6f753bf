' Caches database options for a ClassDatenordnerZugriff, which does the actual reading, writing
' and deleting through doGetOption, doSetOption and doDelOption. Keys are built as <main
' folder>\<section>\<field>. Each public get, set and delete overload ends in a version that locks
' this instance, so the cache and the store change together. Reads fill the cache on a miss, while
' writes and deletes touch the cache only after the store reports success.
Option Compare Text
''' <summary>
''' Die Option hat den Key feld
''' </summary>
''' <remarks></remarks>
Public Class ClassDbOptions
    Private actDatenordnerzugriff As ClassDatenordnerZugriff
    Private actHauptOrdner As String
    ''' <summary>
    ''' Keyed by the full option key. Holds the last value read or written, including a default
    ''' returned by doGetOption.
    ''' </summary>
    Private actOptionsCache As New Collection

    Public Sub New(datenordnerzugriff As ClassDatenordnerZugriff, hauptOrdner As String)
        Try
            actDatenordnerzugriff = datenordnerzugriff
            actHauptOrdner = hauptOrdner
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Function getOption(abschnitt As String, feld As String, typ As dbFeldTyp, standard As Object, Optional immerNeuLaden As Boolean = False) As Object
        getOption = getOption(getKey(abschnitt, feld), typ, standard, immerNeuLaden)
    End Function

    ''' <summary>
    ''' On a miss, the value from doGetOption is cached even when it is the standard default, so
    ''' later calls return it without asking the store. immerNeuLaden drops the entry first to force
    ''' a reload.
    ''' </summary>
    Public Function getOption(key As String, typ As dbFeldTyp, standard As Object, Optional immerNeuLaden As Boolean = False) As Object
        Try
            SyncLock (Me)
                getOption = standard
                If immerNeuLaden Then
                    delOptionCache(key)
                End If
                If Not findOptionCache(key, getOption) Then

                    getOption = actDatenordnerzugriff.doGetOption(key, typ, standard)
                    insertOptionCache(key, getOption)
                End If
            End SyncLock
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function setOption(abschnitt As String, feld As String, typ As dbFeldTyp, daten As Object) As Boolean
        setOption = setOption(getKey(abschnitt, feld), typ, daten)
    End Function

    ''' <summary>
    ''' The store is written first. If doSetOption fails, the function returns False, the cache
    ''' keeps its old value, and leaving the SyncLock releases the lock. On success the cached entry
    ''' is replaced by the written data, not reloaded.
    ''' </summary>
    Public Function setOption(key As String, typ As dbFeldTyp, daten As Object) As Boolean
        Try
            SyncLock (Me)

                If Not actDatenordnerzugriff.doSetOption(key, typ, daten) Then
                    Exit Function
                End If
                delOptionCache(key)
                insertOptionCache(key, daten)
            End SyncLock
            setOption = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function delOption(abschnitt As String, feld As String) As Boolean
        delOption = delOption(getKey(abschnitt, feld))
    End Function

    ''' <summary>
    ''' Deletes from the store and then from the cache, so the next getOption reloads the value
    ''' through doGetOption.
    ''' </summary>
    Public Function delOption(key As String) As Boolean
        Try
            SyncLock (Me)
                If Not actDatenordnerzugriff.doDelOption(key) Then
                    Exit Function
                End If
                delOptionCache(key)
            End SyncLock
            delOption = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Private Sub delOptionCache(key As String)
        Try
            If key = "" Then Exit Sub
            If Not actOptionsCache.Contains(key) Then Exit Sub
            actOptionsCache.Remove(key)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An empty key is never looked up. Returns True and sets daten only on a hit; otherwise the
    ''' caller's default stays in place.
    ''' </summary>
    Private Function findOptionCache(key As String, ByRef daten As Object) As Boolean
        Try
            If key = "" Then Exit Function
            If Not actOptionsCache.Contains(key) Then Exit Function
            daten = actOptionsCache(key)

            findOptionCache = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
    ''' <summary>
    ''' Collection.Add raises an error for an existing key, so callers reach this only after a miss
    ''' or after delOptionCache.
    ''' </summary>
    Private Sub insertOptionCache(key As String, daten As Object)
        Try
            actOptionsCache.Add(daten, key)
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Main folder "H", section "Archiv" and field "X" give "H\Archiv\X". With no main folder and
    ''' no section the key is just the field.
    ''' </summary>
    Public Function getKey(abschnitt As String, feld As String) As String
        Try
            getKey = feld
            abschnitt = getAbschnittInclHauptordner(abschnitt)
            If abschnitt <> "" Then getKey = abschnitt & "\" & getKey
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getAbschnittInclHauptordner(abschnitt As String) As String
        Try
            getAbschnittInclHauptordner = abschnitt
            If actHauptOrdner <> "" Then getAbschnittInclHauptordner = actHauptOrdner & "\" & getAbschnittInclHauptordner
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
End Class
