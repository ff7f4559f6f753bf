' Creates and removes Windows shortcut (.lnk) files in the desktop or programs-menu folder of all
' users or of the current user. verknüpfungAnlegen and verknüpfungLöschen both resolve the target
' folder through getSpezialOrdner and append "\" & bezeichnung & ".lnk". Creation then goes
' through CreateLink, which drives the WScript.Shell COM object, and removal deletes the file.
' Every routine reports exceptions through showError and returns a neutral value (False or "")
' instead of throwing.
Option Compare Text

Imports elteTra.ModulDatei
Imports elteTra.ModulVerzeichnis
Imports elteTra.ModulMeldung

Public Module ModulVerknuepfungen

    ''' <summary>
    ''' Each value maps to one WScript.Shell special-folder name in getSpezialOrdner; any other
    ''' number resolves to an empty folder.
    ''' </summary>
    Public Enum typOrdner
        ordnerAllUsersProgramm = 1
        ordnerAllUsersDesktop = 2
        ordnerCurrentUsersProgramm = 3
        ordnerCurrentUsersDesktop = 4
    End Enum

    ''' <summary>
    ''' Example: ordnerCurrentUsersDesktop with bezeichnung "Tool" gives "&lt;Desktop&gt;\Tool.lnk".
    ''' The result is True only when CreateLink saved the shortcut.
    ''' </summary>
    Public Function verknüpfungAnlegen(ByVal typ As typOrdner, ByVal bezeichnung As String, ByVal datei As String,
            Optional parameter As String = "", Optional ByVal iconLocation As String = "") As Boolean
        Dim ret As Boolean = False
        Try
            Dim s As String = getSpezialOrdner(typ)
            ' An unresolved folder leaves ret False without showing a message.
            If s = "" Then Exit Try

            s &= "\" & bezeichnung & ".lnk"
            ' Comment, working directory and hotkey are passed empty here.
            ret = CreateLink(datei, s, parameter, , , , iconLocation)

        Catch ex As Exception
            showError(ex)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' WshShell and oLink are late-bound Objects, so member names such as CreateShortcut and
    ''' TargetPath are resolved only at run time.
    ''' </summary>
    Public Function CreateLink(ByVal sFile As String,
                               ByVal sLinkName As String,
                               Optional ByVal sParameter As String = "",
                               Optional ByVal sComment As String = "",
                               Optional ByVal sWorkingDir As String = "",
                               Optional ByVal sHotKey As String = "",
                               Optional ByVal iconLocation As String = "") As Boolean
        Dim ret As Boolean = False
        Try
            Dim WshShell As Object, oLink As Object

            WshShell = CreateObject("WScript.Shell")
            Dim folder As String = cutName(sLinkName, "\")
            ' The folder that cutName derives from the link path is created first when existOrdner
            ' reports it missing.
            If Not existOrdner(folder) Then createOrdner(folder)
            ' CreateShortcut returns an object for a new or existing link; nothing is written to
            ' disk until Save.
            oLink = WshShell.CreateShortcut(sLinkName)
            With oLink
                .TargetPath = sFile
                .WorkingDirectory = sWorkingDir
                .Arguments = sParameter
                .Description = sComment
                .HotKey = sHotKey 'unter Windows 2003 + XP keine HotKey möglich, da Löschen der Datei erforderlich
                ' An empty iconLocation leaves the shortcut's icon setting untouched.
                If iconLocation <> "" Then .IconLocation = iconLocation
                .Save()
            End With
            ret = True
        Catch ex As Exception
            showError(ex)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns True even when no such link existed. False results only from an unresolved folder or
    ''' an exception.
    ''' </summary>
    Public Function verknüpfungLöschen(ByVal typ As typOrdner, ByVal bezeichnung As String) As Boolean
        Dim ret As Boolean = False
        Try
            Dim s As String = getSpezialOrdner(typ)
            If s = "" Then Exit Try

            s &= "\" & bezeichnung & ".lnk"
            If existDatei(s) Then
                deleteFile(s)
            End If

            ret = True
        Catch ex As Exception
            showError(ex)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns "" for a typ outside the four cases or when the COM call fails.
    ''' </summary>
    Public Function getSpezialOrdner(ByVal typ As typOrdner) As String
        Dim ret As String = ""
        Try
            ret = ""

            Dim WshShell As Object : WshShell = CreateObject("WScript.Shell")
            Select Case typ
                Case typOrdner.ordnerAllUsersDesktop
                    ret = WshShell.SpecialFolders("AllUsersDesktop")
                Case typOrdner.ordnerAllUsersProgramm
                    ret = WshShell.SpecialFolders("AllUsersPrograms")
                Case typOrdner.ordnerCurrentUsersDesktop
                    ret = WshShell.SpecialFolders("Desktop")
                Case typOrdner.ordnerCurrentUsersProgramm
                    ret = WshShell.SpecialFolders("Programs")
            End Select
            WshShell = Nothing
        Catch ex As Exception
            showError(ex)
        End Try
        Return ret
    End Function

End Module
