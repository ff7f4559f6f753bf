' Keeps two lists of data folders, one for direct and one for remote folders, and persists each
' under its own option key, DatabaseList and DatabaseListRemote. Insert and delete route a folder
' to one list by its isRemote flag and ignore Nothing.
Imports elteTra

Public Class ClassVerzeichnisListe
    ''' <summary>
    ''' Both lists are public, so callers can change them directly; changes persist only through
    ''' saveVerzeichnisliste.
    ''' </summary>
    Public actListeDirekt As New Collection
    Public actListeRemote As New Collection

    Public Sub saveVerzeichnisliste()
        Try
            doSaveVerzeichnisListe(actListeDirekt, "DatabaseList")
            doSaveVerzeichnisListe(actListeRemote, "DatabaseListRemote")

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Public Sub loadVerzeichnisliste()
        Try
            doLoadVerzeichnisliste(actListeDirekt, "DatabaseList", False)
            doLoadVerzeichnisliste(actListeRemote, "DatabaseListRemote", True)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' After the insert, both lists are saved, not only the one that changed.
    ''' </summary>
    Public Sub insertAndSaveVerzeichnisListe(ByVal datenordner As ClassDatenOrdnerPfad)
        Try
            insertVerzeichnisliste(datenordner)
            saveVerzeichnisliste()

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    Private Sub insertVerzeichnisliste(ByVal datenordner As ClassDatenOrdnerPfad)
        Try
            If datenordner Is Nothing Then Exit Sub
            If datenordner.isRemote Then
                doInsertVerzeichnisListe(actListeRemote, datenordner)
            Else
                doInsertVerzeichnisListe(actListeDirekt, datenordner)
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub

    ''' <summary>
    ''' Changes only the in-memory list; saveVerzeichnisliste must be called to persist the removal.
    ''' </summary>
    Public Sub delVerzeichnislisteEintrag(ByVal datenordner As ClassDatenOrdnerPfad)
        Try
            If datenordner Is Nothing Then Exit Sub
            If datenordner.isRemote Then
                doDelVerzeichnisListeEintrag(actListeRemote, datenordner)
            Else
                doDelVerzeichnisListeEintrag(actListeDirekt, datenordner)
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Sub


End Class
