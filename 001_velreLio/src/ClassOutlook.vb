' Wraps one Outlook automation session. getApplication creates the Outlook.Application on first
' use and caches it; init then gets the MAPI namespace, which most other methods read from
' actOutlookNamespace, so init must succeed before lookups, folder searches or user queries.
' Folders are found by entry ID, by FolderPath through a depth-first walk over every store root,
' or by default item type through a recursive collector that skips the default Deleted Items
' subtree. Each method catches its errors, hands them to showError and returns Nothing, False or
' an empty string instead of rethrowing. Option Compare Text makes the = and <> string comparisons
' here case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports elteTra.ModulMeldung
Imports elteTra.ModulDatentypenSystem

Public Class ClassOutlook
    ''' <summary>
    ''' Created once by getApplication and reused after that; close only drops the reference.
    ''' </summary>
    Private actApplication As Outlook.Application
    ''' <summary>
    ''' Stays Nothing until init succeeds. Any method that uses it while it is Nothing fails inside
    ''' its own Try and reports through showError.
    ''' </summary>
    Private actOutlookNamespace As Outlook.Namespace
    ''' <summary>
    ''' Returns True only when both the application object and the MAPI namespace were obtained. A
    ''' second call reuses the cached application.
    ''' </summary>
    Public Function init() As Boolean
        init = False
        Try
            getApplication()
            If actApplication IsNot Nothing Then
                Dim sessionTyp As String = actApplication.Session.Type
                actOutlookNamespace = actApplication.GetNamespace("MAPI")
                init = actOutlookNamespace IsNot Nothing
            End If
        Catch ex As COMException
            ' A COMException whose message contains "keine Verbindung" (case-insensitive here) is
            ' swallowed, so init just returns False with no message. Any other COM error is shown.
            If InStr(ex.Message, "keine Verbindung", CompareMethod.Text) = 0 Then
                showError(ex)
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Sub close()
        Try
            ' Only the references are cleared and no Quit is sent, so a running Outlook process is
            ' left as it is. init must run again before any call that uses the namespace.
            actOutlookNamespace = Nothing
            actApplication = Nothing
        Catch ex As Exception
            showError(ex)
        End Try
    End Sub

    Public Function getApplication() As Outlook.Application
        getApplication = Nothing
        Try
            ' If creating the application throws, actApplication stays Nothing and the next call
            ' tries again.
            If actApplication Is Nothing Then
                actApplication = New Outlook.Application
            End If
            getApplication = actApplication
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getNamespace() As Outlook.Namespace
        getNamespace = Nothing
        Try
            ' Returns Nothing until init has succeeded.
            getNamespace = actOutlookNamespace
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    'gibt alle Elemente im AktPrm übergebenen Ordner zurück, die der AktPrm übergebenen Filterdefinition entsprechen
    Public Function getItems(folder As Outlook.MAPIFolder, filter As String, Optional sortierung As String = "", Optional absteigendSortieren As Boolean = False) As Outlook.Items
        getItems = Nothing
        Try
            ' An empty folder or an empty filter returns the unfiltered Items. No sort is applied
            ' in that branch, even when sortierung is given.
            If folder.Items.Count = 0 Or filter = "" Then
                getItems = folder.Items
            Else
                ' Restrict returns a new filtered collection, so the Sort and IncludeRecurrences
                ' settings below apply to that collection and not to folder.Items.
                getItems = folder.Items.Restrict(filter)
                ' Sorting is skipped when the restriction matched nothing.
                If sortierung <> "" And getItems.Count > 0 Then
                    getItems.Sort(sortierung, absteigendSortieren)
                End If
            End If
            getItems.IncludeRecurrences = False
        Catch ex As COMException
            ' On COM errors the filter string is shown as well, so the restriction that failed can
            ' be seen.
            showError(ex)
            aBMsgBox("Filter: " & filter)
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getItemFromID(ByVal entryID As String) As Object
        getItemFromID = Nothing
        Try
            If entryID = "" Then Exit Function 'sonst ist der Rückgabewert Nothing
            ' While the namespace is still Nothing this throws, the error is reported and the
            ' result stays Nothing.
            getItemFromID = actOutlookNamespace.GetItemFromID(entryID)
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getFolderFromID(ByVal entryID As String) As Outlook.MAPIFolder
        getFolderFromID = Nothing
        Try
            If entryID = "" Then Exit Function
            getFolderFromID = actOutlookNamespace.GetFolderFromID(entryID)
        Catch ex As COMException
            ' The COM error starting with "Das Element konnte nicht geöffnet werden." is
            ' suppressed, so that case returns Nothing with no message. StartsWith is a String
            ' method, so Option Compare Text does not apply to it.
            If Not ex.Message.StartsWith("Das Element konnte nicht geöffnet werden.") Then
                showError(ex)
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    'versucht den Outlook-Ordner  zu ermitteln, der dem AktPrm-übergebenen Pfad entspricht
    Public Function getFolderFromPath(ByVal path As String) As Outlook.MAPIFolder
        getFolderFromPath = Nothing
        Dim folder As Outlook.MAPIFolder = Nothing
        Try
            If path = "" Then Exit Function
            ' The store roots are searched in order and the first match wins. If two stores hold
            ' the same FolderPath, the folder from the earlier store is returned. Example:
            ' "\\Store\Kontakte\Kunden" is tested against a root, then against each of that root's
            ' subfolders, depth first.
            For Each obj As Outlook.MAPIFolder In actOutlookNamespace.Folders
                folder = doGetFolderFromPath(obj, path)
                If folder IsNot Nothing Then Exit For
            Next
            getFolderFromPath = folder
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    'liefert den AktPrm-übergebenen Folder zurück, wenn dieser path entprchend FolderPath der gesuchten entspricht
    'liefert andernfalls rekursiv das Ergebnis von den Unterordnern des übergebenen Folder zurück
    Private Function doGetFolderFromPath(folder As Outlook.MAPIFolder, path As String) As Outlook.MAPIFolder
        doGetFolderFromPath = Nothing
        Dim folder2 As Outlook.MAPIFolder = Nothing
        Try
            ' Pre-order test: the folder itself is checked before its children. Under Option
            ' Compare Text the path match ignores case.
            If folder.FolderPath = path Then
                doGetFolderFromPath = folder
                Exit Function
            Else
                ' The first child result that is not Nothing ends the loop. If a subtree throws,
                ' that level reports the error and returns Nothing, and the caller's loop moves on
                ' to the next sibling.
                For Each obj As Outlook.MAPIFolder In folder.Folders
                    folder2 = doGetFolderFromPath(obj, path)
                    If folder2 IsNot Nothing Then Exit For
                Next
            End If
            doGetFolderFromPath = folder2
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    'liefert alle Aufgaben-, Kontakt- und Termin- bzw. Journal- und Notiz-Ordner zurück,
    'die unterhalb der Root-Ordner in Outlook enthalten sind (außer dem Ordner Gelöschte Objekte}
    Function getFolders(defaultItemType As Outlook.OlItemType) As Collection
        Dim folders As New Collection
        getFolders = Nothing
        Try
            ' Only the Deleted Items folder of the default store is excluded. Deleted Items
            ' folders in other stores have other entry IDs and are walked normally.
            Dim deletedItemsFolder As Outlook.MAPIFolder = actOutlookNamespace.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderDeletedItems)
            For Each folder As Outlook.MAPIFolder In actOutlookNamespace.Folders  'Outlook-Rootverzeichnis
                ' If the walk of a root returns False, the function exits with Nothing instead of
                ' a partial collection.
                If Not doGetFolders(folders, folder, defaultItemType, deletedItemsFolder.EntryID) Then Exit Function
            Next
            getFolders = folders
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    'fügt im übergebenen Folder alle Unterordner, die den defaultItemType enthalten (also Aufgaben, Kontakt oder Termin-Ordner)
    'recursiv hinzu, wenn diese noch nicht in collection enthalten sind
    Private Function doGetFolders(folders As Collection, folder As Outlook.MAPIFolder, defaultItemType As Outlook.OlItemType,
                                  entryIDDeletedItemsFolder As String) As Boolean
        doGetFolders = False
        Try
            ' Returning True before the recursion skips the whole subtree, so nothing below
            ' Deleted Items or below a folder that fails checkFolderZugriff is collected.
            If Not checkFolderZugriff(folder) OrElse folder.EntryID = entryIDDeletedItemsFolder Then
                doGetFolders = True
                Exit Function
            End If
            ' Folders whose name contains "Vorgeschlagene Kontakte" are left out of the result,
            ' but their subfolders are still visited. Contains is a String method and is
            ' case-sensitive.
            If folder.DefaultItemType = defaultItemType And
                    Not nzStr(folder.Name).Contains("Vorgeschlagene Kontakte") Then
                ' The Collection is keyed by EntryID. Adding an existing key would throw, so this
                ' check keeps each folder only once.
                If Not folders.Contains(folder.EntryID) Then
                    folders.Add(folder, folder.EntryID)
                End If
            End If
            If folder.Folders IsNot Nothing Then
                For Each folder2 As Outlook.MAPIFolder In folder.Folders
                    ' The child's return value is not checked. A failing subfolder is reported by
                    ' its own call, and the loop continues with its siblings.
                    doGetFolders(folders, folder2, defaultItemType, entryIDDeletedItemsFolder)
                Next
            End If
            doGetFolders = True
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getDefaultFolder(folderType As Outlook.OlDefaultFolders) As Outlook.MAPIFolder
        getDefaultFolder = Nothing
        Try
            getDefaultFolder = actOutlookNamespace.GetDefaultFolder(folderType)
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getItem(folder As Outlook.MAPIFolder, filter As String) As Object
        getItem = Nothing
        Try
            ' Find returns the first matching item, or Nothing when no item matches.
            getItem = folder.Items.Find(filter)
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function createItem(type As Outlook.OlItemType) As Object
        createItem = Nothing
        Try
            createItem = actApplication.CreateItem(type)
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function createItem(folder As Outlook.MAPIFolder) As Object
        createItem = Nothing
        Try
            ' Items.Add without a type argument creates an item of the folder's default item type.
            ' The item is not saved here.
            createItem = folder.Items.Add
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    'AktPrm-übergebendes Window holt den Fokus zurück
    Public Function pickFolder(Optional wnd As Windows.Window = Nothing) As Outlook.MAPIFolder
        pickFolder = Nothing
        Try
            'Outlook-Focus setzen, da sonst Definitionsdialogbox nicht sichtbar !!!
            Dim explorer As Outlook.Explorer = getApplication.ActiveExplorer
            ' When no explorer window is open, the activation step is skipped.
            If explorer IsNot Nothing Then
                explorer.Activate()
            End If

            ' Returns Nothing when the user cancels the dialog.
            pickFolder = actOutlookNamespace.PickFolder

            If wnd IsNot Nothing Then
                ' Runs after the dialog has closed, so focus returns to the caller's window
                ' whether or not a folder was picked.
                wnd.Activate()
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Function

    Public Function getBenutzer(ohneLeerzeichen As Boolean) As String
        getBenutzer = ""
        Try
            getBenutzer = actOutlookNamespace.CurrentUser.Name
            If ohneLeerzeichen Then
                ' Example: "First Last" becomes "FirstLast". ClassOutlookImExportOptions uses this
                ' form as a key suffix.
                getBenutzer = Replace(getBenutzer, " ", "")
            End If
        Catch ex As Exception
            showError(ex)
        End Try
    End Function
End Class
