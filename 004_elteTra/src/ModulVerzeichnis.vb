' Lists, creates, copies and deletes folders on the file system. Exceptions are reported through
' ModulMeldung.showError, and the caller gets whatever result was built so far instead of an
' exception. Paths passed to the listing, copy and delete routines carry wildcards in their last
' segment: getWildcardList splits that segment on semicolons, getDateiList and getSubdirListX
' search the folder in front of it, and a second search removes whatever matches the exclusion
' wildcards. verzeichnisCopy and verzeichnisDel handle the files of one level and then recurse
' into each subfolder with the same last segment appended. Option Compare Text makes the = and <>
' string tests here ignore case.
Option Compare Text

Imports System.IO
Imports System.Windows

Public Module ModulVerzeichnis
    ''' <summary>
    ''' Splits suchPfad into a folder and a last segment of semicolon-separated wildcards, so
    ''' "C:\Daten\A*" lists the subfolders of C:\Daten whose names start with A. It returns bare
    ''' names, or full paths when inklPfad is set. A missing folder or any exception yields an empty
    ''' collection.
    ''' </summary>
    Public Function getSubdirListX(suchPfad As String, Optional ausschlussWildcards As String = "", Optional inklPfad As Boolean = False) As Collection
        'returns a list with exactly one item per subdir, no doublets
        Dim ordnerListe As IEnumerable(Of String)
        Dim ordner As String
        Dim dirKey As String
        Dim ordnerListeAusschluss As ObjectModel.ReadOnlyCollection(Of String)
        Dim wildcardList As String()
        Dim erg As Collection
        Dim sortedList As New ClassSortedList

        erg = New Collection
        Try
            wildcardList = getWildcardList(ModulDatei.getName(suchPfad, "\"))
            suchPfad = ModulDatei.cutName(suchPfad, "\")
            ' GetDirectories throws on a missing path, so the folder is checked first, and erg
            ' stays empty when it is absent.
            If existOrdner(suchPfad) Then
                ordnerListe = FileIO.FileSystem.GetDirectories _
                              (suchPfad, FileIO.SearchOption.SearchTopLevelOnly, wildcardList)
                If ausschlussWildcards <> "" Then
                    'Ausschlußlist ermitteln
                    wildcardList = getWildcardList(ausschlussWildcards)
                    ordnerListeAusschluss = FileIO.FileSystem.GetDirectories _
                                                  (suchPfad, FileIO.SearchOption.SearchTopLevelOnly, wildcardList)

                    'Aus der ersten Liste entfernen, was in der zweiten ist
                    ordnerListe = ordnerListe.Except(ordnerListeAusschluss)
                End If

                For Each ordner In ordnerListe
                    If inklPfad Then
                        dirKey = ordner
                    Else
                        dirKey = ModulDatei.getName(ordner, "\")
                    End If
                    ' Name and value are the same string, and the result is read back in
                    ' sortedList's enumeration order, so that class decides the ordering and how
                    ' repeated keys are treated.
                    sortedList.addx(dirKey, dirKey)
                Next

                For Each kvp As KeyValuePair(Of String, Object) In sortedList
                    dirKey = ModulDatentypenSystem.nzStr(kvp.Value)
                    erg.Add(dirKey)
                Next kvp
            End If

        Catch ex As Exception
            ' Errors are shown, not rethrown, so the caller receives whatever erg held at that
            ' point.
            ModulMeldung.showError(ex, 0, "")
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' filters the filelist more severe than System.IO.Directory.GetFiles
    ''' </summary>
    ''' <param name="suchPfad"></param>
    ''' <param name="ausschlussDateiEndungen"></param>
    ''' <param name="inklPfad"></param>
    ''' <param name="inklVersteckteDateien"></param>
    ''' <param name="searchOption"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getDateiList(suchPfad As String, Optional ausschlussDateiEndungen As String = "", Optional inklPfad As Boolean = False, Optional inklVersteckteDateien As Boolean = False, Optional searchOption As FileIO.SearchOption = FileIO.SearchOption.SearchTopLevelOnly, Optional listeInklKey As Boolean = False) As Collection
        ' Works like getSubdirListX but for files: the last segment of suchPfad holds the include
        ' wildcards, and ausschlussDateiEndungen holds exclusion wildcards in the same form, such
        ' as "*.bak;*.tmp". searchOption can widen the search to all subfolders.
        Dim dateiListe As ObjectModel.ReadOnlyCollection(Of String)
        Dim sortierteDateiListe As New ClassSortedList
        Dim datei As String
        Dim listenEintrag As String
        Dim fileKvP As KeyValuePair(Of String, Object)
        Dim wildcardList As String()
        Dim dateiListeAusschluss As ObjectModel.ReadOnlyCollection(Of String)
        Dim ergListe As Collection
        Dim fileKey As String = Nothing
        Dim dateiList() As String
        Dim finfo As FileInfo

        ergListe = New Collection
        Try
            wildcardList = getWildcardList(ModulDatei.getName(suchPfad, "\"))
            suchPfad = ModulDatei.cutName(suchPfad, "\")
            If existOrdner(suchPfad) Then
                dateiListe = FileIO.FileSystem.GetFiles _
                                    (suchPfad, searchOption, wildcardList)
                If ausschlussDateiEndungen = "" Then
                    dateiList = dateiListe.ToArray
                Else
                    'Ausschlußlist ermitteln
                    wildcardList = getWildcardList(ausschlussDateiEndungen)
                    dateiListeAusschluss = FileIO.FileSystem.GetFiles _
                                                    (suchPfad, searchOption, wildcardList)

                    'Aus der ersten Liste entfernen, was in der zweiten ist
                    dateiList = dateiListe.Except(dateiListeAusschluss).ToArray
                End If

                For Each datei In dateiList
                    'Ausschluss bei versteckten und Systemdateien, etc.
                    finfo = New FileInfo(datei)
                    ' And binds tighter than OrElse, so a file passes when inklVersteckteDateien
                    ' is set or when it is neither hidden nor system.
                    If inklVersteckteDateien OrElse
                       ((finfo.Attributes And FileAttributes.Hidden) <> FileAttributes.Hidden) And
                       ((finfo.Attributes And FileAttributes.System) <> FileAttributes.System) Then
                        ' A recursive search always keeps full paths, because bare names from
                        ' different subfolders could coincide and would lose their folder.
                        If inklPfad Or searchOption <> FileIO.SearchOption.SearchTopLevelOnly Then
                            listenEintrag = datei
                        Else
                            listenEintrag = ModulDatei.getName(datei, "\")
                        End If
                        sortierteDateiListe.addx(listenEintrag, listenEintrag)
                    End If
                Next


                For Each fileKvP In sortierteDateiListe
                    datei = ModulDatentypenSystem.nzStr(fileKvP.Value)
                    If listeInklKey Then fileKey = datei
                    ' fileKey stays Nothing unless listeInklKey is set, and then the item is added
                    ' without a key. Collection keys ignore case, and a repeated key throws, which
                    ' ends the loop in the Catch.
                    ergListe.Add(item:=datei, key:=fileKey)
                Next
            End If

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

        Return ergListe
    End Function

    ''' <summary>
    ''' returns a wildcardList
    ''' </summary>
    ''' <param name="wildcardList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getWildcardList(wildcardList As String) As String()
        ' erg starts as {"*.*"}, so an empty input returns the match-all pattern; the first ReDim
        ' Preserve keeps size one and overwrites that element.
        Dim erg() As String = {"*.*"}
        Dim wildcard As String
        Dim i As Integer = 0

        ' Assigning the function name first means an exception returns {"*.*"} rather than a
        ' partial list.
        getWildcardList = {"*.*"}
        Try
            Do While wildcardList <> ""
                ' For "*.txt;*.log" InStr returns 6, Left takes "*.txt" and Mid continues with
                ' "*.log", which becomes the last element. A trailing semicolon adds nothing,
                ' because the remainder is then empty.
                Dim semicolonIndex As Integer = InStr(wildcardList, ";")
                If semicolonIndex = 0 Then
                    wildcard = wildcardList
                    wildcardList = ""
                Else
                    wildcard = Left(wildcardList, semicolonIndex - 1)
                    wildcardList = Mid(wildcardList, semicolonIndex + 1)
                End If

                ReDim Preserve erg(i)
                erg(i) = wildcard
                i = i + 1
            Loop

            getWildcardList = erg
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try
    End Function

    Public Function existOrdner(ordner As String) As Boolean
        Dim erg As Boolean = False

        Try
            ' An empty name gives False without asking the file system.
            If ordner = "" Then Exit Try
            erg = System.IO.Directory.Exists(ordner)
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Returns True when the folder already exists or has been made. With inclVäter the parent from
    ''' cutName is created first, recursively, so missing ancestors are made from the top down. An
    ''' empty name counts as success, which lets that recursion end.
    ''' </summary>
    Public Function createOrdner(ordner As String, Optional inclVäter As Boolean = False) As Boolean
        Dim erg As Boolean = False

        Try
            If ordner = "" Then
                erg = True
                Exit Try
            End If

            If existOrdner(ordner) = False Then
                If inclVäter Then
                    If createOrdner(ModulDatei.cutName(ordner, "\"), True) = False Then Exit Try
                End If

                If doCreateOrdner(ordner) = False Then Exit Try
            End If

            erg = True
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Creates one folder and turns any exception into a shown message and False.
    ''' </summary>
    Public Function doCreateOrdner(ordner As String) As Boolean
        Dim erg As Boolean = False

        Try
            Directory.CreateDirectory(ordner)
            erg = True
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

        Return erg
    End Function
    ''' <summary>
    ''' Hinweis! ACHTUNG! Löscht Ordner + Dateien INKL. Unterverzeichnisse!
    ''' </summary>
    ''' <param name="ordner"></param>
    ''' <param name="inclMeldung"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function deleteOrdner(ordner As String, Optional inclMeldung As Boolean = True) As Boolean
        'ACHTUNG! Löscht Ordner + Dateien INKL. Unterverzeichnisse!
        Dim erg As Boolean = False

        Try
            ' The True flag removes the folder's files and subfolders with it. With inclMeldung
            ' False a failure returns False silently, which verzeichnisDel uses.
            Directory.Delete(ordner, True)
            erg = True
        Catch ex As Exception
            If inclMeldung Then ModulMeldung.showError(ex, 0, "")
        End Try

        Return erg
    End Function

    Public Function isFolderEmpty(suchPfad As String) As Boolean
        Dim erg As Boolean = False

        Try
            If existOrdner(suchPfad) Then
                ' A missing folder counts as not empty. Only the top level is inspected, which is
                ' enough because any subfolder already makes the folder non-empty.
                erg = System.IO.Directory.GetFiles(suchPfad).Length = 0 And System.IO.Directory.GetDirectories(suchPfad).Length = 0
            End If
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

        Return erg
    End Function

    Public Function checkPfadOrdnername(pfadOderOrdnername As String) As String
        Dim erg As String = pfadOderOrdnername

        Try
            ' Removes one leading backslash or slash but keeps a leading "\\", so "\Daten\"
            ' becomes "Daten" and "\\server\share\" becomes "\\server\share".
            If (erg.StartsWith("\") And Not erg.StartsWith("\\")) _
               Or erg.StartsWith("/") Then
                erg = Mid(erg, 2)
            End If

            'Slash am Ende weg
            If erg.EndsWith("\") Or erg.EndsWith("/") Then erg = Left(erg, erg.Length - 1)
            ' Trim runs after the trailing-slash check, so a slash followed by spaces stays.
            erg = Trim(erg)

        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Copies the files matching the last segment of vonAuswahl into nach, then recurses into each
    ''' matching subfolder with nach plus that subfolder's name. It returns False on cancellation, a
    ''' declined prompt or a failure without permission to continue. A False from any nested call
    ''' stops the whole copy.
    ''' </summary>
    Public Function verzeichnisCopy(vonAuswahl As String, nach As String,
                                    nurFallsNeuer As Boolean, Backup As Boolean, ohneBaks As Boolean,
                                    fortschritt As ClassFortschritt,
                                    Optional ausschlussWildcards As String = "",
                                    Optional setSchreibschutz As Boolean = False,
                                    Optional fortfahrenErlaubt As Boolean = False,
                                    Optional nachDateien As Collection = Nothing,
                                    Optional info As String = "") As Boolean
        Dim erg As Boolean = False
        Dim vonDatei As String
        Dim dateiliste As Collection
        Dim dateiname As String
        Dim pfadOhneName As String
        Dim nameOhnePfad As String
        Dim ordnerliste As Collection
        Dim nachDatei As String
        Dim indFortschritt As Integer = 0

        Try
            'Zerlege Auswahl in Ordner und Dateiname
            pfadOhneName = ModulDatei.cutName(vonAuswahl, "\")
            nameOhnePfad = ModulDatei.getName(vonAuswahl, "\")

            'Ordner anlegen, falls noch nicht vorhanden
            If existOrdner(nach) = False Then
                ' If the target cannot be created, the result is False, or the user's Yes when
                ' fortfahrenErlaubt is set. Either way nothing is copied at this level or below.
                If createOrdner(nach, False) = False Then
                    If fortfahrenErlaubt Then erg = (ModulMeldung.aBMsgBoxX("Der Ordner '{Info1}' kann nicht angelegt werden! Fortfahren?", MessageBoxButton.YesNo,
                                        MessageBoxResult.Yes, "", nach, "", "", False, MessageBoxImage.None, False) = MessageBoxResult.Yes)
                    Exit Try
                Else
                    ' A freshly created target holds no files, so there is nothing to compare with
                    ' or back up.
                    nurFallsNeuer = False
                    Backup = False
                End If
            End If

            'Dateiliste durchlaufen, IMMER nur Ordner ohne Unterordner
            dateiliste = getDateiList(vonAuswahl, ausschlussWildcards, , , FileIO.SearchOption.SearchTopLevelOnly)

            'Fortschritt setzen
            If Not fortschritt Is Nothing Then fortschritt.setCount(dateiliste.Count)

            ' setCount runs again at each recursion level, so the progress count refers to the
            ' current folder's files only.
            For Each dateiname In dateiliste

                'Quelldatei
                vonDatei = pfadOhneName & "\" & dateiname
                'Zieldatei
                nachDatei = nach & "\" & dateiname

                'Fortschritt updaten
                If Not fortschritt Is Nothing Then
                    indFortschritt += 1
                    Dim strUpdate As String = "Prüfe/Kopiere"
                    If info <> "" Then strUpdate = strUpdate & " (" & info & ")"
                    strUpdate = strUpdate & ": "

                    ' A False from update counts as cancellation: this level returns False, and
                    ' the parent calls pass that upward.
                    If fortschritt.update(indFortschritt, strUpdate & ModulDatei.getName(vonDatei, "\"), 0) = False Then Exit Try
                End If

                ' Under Option Compare Text the "bak" test ignores case, so ".BAK" files are
                ' skipped as well.
                If ohneBaks = False Or ModulDatei.getExtension(dateiname) <> "bak" Then
                    ' Any answer other than No skips just this file, and No ends the copy. This
                    ' prompt appears whatever fortfahrenErlaubt says.
                    If nachDatei.Length > 260 Then
                        If ModulMeldung.aBMsgBoxX("Die Datei kann nicht nach '{Info1}' kopiert werden, da der Pfad zu lang ist! Fortfahren?", MessageBoxButton.YesNo,
                                            MessageBoxResult.Yes, "", nachDatei, "", "", False, MessageBoxImage.None, False) <> MessageBoxResult.No Then Continue For
                        Exit Try
                    End If

                    'Datei kopieren
                    If (ModulDatei.dateiKopieren(vonDatei, nachDatei, nurFallsNeuer, Backup, setSchreibschutz)) = False Then
                        ' Without fortfahrenErlaubt a failed copy ends the run at once; with it
                        ' the user chooses between skipping the file and stopping.
                        If fortfahrenErlaubt = False Then Exit Try
                        If ModulMeldung.aBMsgBoxX("Die Datei '{Info1}' konnte nicht kopiert werden! Fortfahren?", MessageBoxButton.YesNo,
                                            MessageBoxResult.Yes, "", vonDatei, "", "", False, MessageBoxImage.None, False) <> MessageBoxResult.No Then Continue For
                        Exit Try
                    End If

                    'Zur Liste hinzufügen, NUR wenn nötig! sonst lohnt es sich im Performance nicht! 
                    If nachDateien IsNot Nothing Then nachDateien.Add(key:=nachDatei, item:=nachDatei)

                End If
            Next

            'Unterordnerliste durchlaufen, IMMER nur Ordner ohne Unterordner
            ordnerliste = getSubdirListX(vonAuswahl, ausschlussWildcards)
            ' Passing vonAuswahl means subfolder names are filtered by the same last-segment
            ' wildcards and exclusions as the files.
            For Each dateiname In ordnerliste

                ' Appending nameOhnePfad rebuilds the wildcard segment under the subfolder:
                ' "C:\A\*.*" with subfolder "B" gives "C:\A\B\*.*".
                vonDatei = pfadOhneName & "\" & dateiname & "\" & nameOhnePfad

                If verzeichnisCopy(vonDatei, nach & "\" & dateiname, nurFallsNeuer,
                                  Backup, ohneBaks, fortschritt, ausschlussWildcards,
                                  setSchreibschutz, fortfahrenErlaubt, nachDateien, info) = False Then
                    Exit Try
                End If

            Next

            erg = True
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

        Return erg
    End Function

    ''' <summary>
    ''' Deletes the files matching the last segment of auswahl, then each matching subfolder tree,
    ''' then the folder itself when inclOrdnerSelbst is set. The first failed deletion or a
    ''' cancellation returns False and leaves the rest in place.
    ''' </summary>
    Public Function verzeichnisDel(auswahl As String, Optional inclOrdnerSelbst As Boolean = True, Optional inclSchreibschutz As Boolean = False,
                                   Optional fortschritt As ClassFortschritt = Nothing,
                                   Optional ausschlussWildcards As String = "") As Boolean
        Dim erg As Boolean = False

        Try
            'Zerlege Auswahl in Ordner und Dateiname
            Dim pfadOhneName As String = ModulDatei.cutName(auswahl, "\")
            Dim nameOhnePfad As String = ModulDatei.getName(auswahl, "\")
            Dim nameOhne As String
            Dim name As String
            ' Default options apply, so only top-level files that are neither hidden nor system
            ' are deleted one by one.
            Dim dateiliste = getDateiList(auswahl, ausschlussWildcards)
            Dim ordnerliste As Collection

            For Each name In dateiliste
                nameOhne = pfadOhneName & "\" & name

                If fortschritt IsNot Nothing Then
                    ' Index 0 is passed because no count is set; only the text changes, and a
                    ' False from update cancels.
                    If fortschritt.update(0, "Lösche: " & ModulDatei.getName(nameOhne, "\"), 0) = False Then Exit Try
                End If

                'Schreibschutz entfernen
                If inclSchreibschutz Then ModulDatei.setSchreibschutz(nameOhne, False)

                'Bei Zugriffsverdacht keine Exceptions auslösen
                If ModulDatei.deleteFile(nameOhne, False, False) = False Then Exit Try
            Next

            'Unterverzeichnisse löschen
            ordnerliste = getSubdirListX(auswahl, ausschlussWildcards)
            For Each name In ordnerliste
                nameOhne = pfadOhneName & "\" & name & "\" & nameOhnePfad
                ' Nested calls always delete their own folder and get no exclusion wildcards, so
                ' exclusions apply only at the top level.
                If verzeichnisDel(nameOhne, True, inclSchreibschutz, fortschritt, Nothing) = False Then Exit Try
            Next

            'Vater ebenfalls löschen
            If inclOrdnerSelbst Then
                ' The recursive Directory.Delete also removes what the listing skipped, such as
                ' hidden files. Its message is suppressed, so a failure shows only as False.
                If deleteOrdner(pfadOhneName, False) = False Then Exit Try
            End If

            erg = True
        Catch ex As Exception
            ModulMeldung.showError(ex, 0, "")
        End Try

        Return erg
    End Function

End Module
