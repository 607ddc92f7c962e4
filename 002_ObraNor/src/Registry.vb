#Region "Imports directives"
Imports Microsoft.Win32
#End Region

'''<summary>Represents several registry definitions, constants and utilities that use PropertyFile.
'''<para>Define default settings path in registry:
'''"Software\ObraNor".</para>
'''</summary>
Public Class Registry

    ''' <summary>
    ''' Joins key path segments. Every path built here is parent &amp; REG_SEPARATOR &amp; child,
    ''' e.g. "Software" &amp; "\" &amp; "ObraNor" gives "Software\ObraNor".
    ''' </summary>
    Friend Const REG_SEPARATOR As String = "\"
    Private Const OBRANOR_SETTINGS As String = "Software" & REG_SEPARATOR & "ObraNor"

    ''' <summary>
    ''' Hive used by every overload that takes no RegistryHive argument.
    ''' </summary>
    Private Const DEFAULT_HIVE As RegistryHive = RegistryHive.CurrentUser

#Region "Key Manipulations"

    '''<summary>Creates a subkey under the CurrentUser base key.</summary>
    '''<param name="fullPathInCurrentUserHive">The name or path of the subkey to add.
    '''<para>The key name is not case-sensitive.</para></param>
    '''<returns>True if the key is created, False otherwise.</returns>
    Public Shared Function CreateKey(ByVal fullPathInCurrentUserHive As String) As Boolean

        Return CreateKey(DEFAULT_HIVE, fullPathInCurrentUserHive)
    End Function

    '''<summary>Creates a subkey under hive.</summary>
    '''<param name="hive">Base key or RegistryHive.</param>
    '''<param name="fullPath">The name or path of the subkey to add.
    '''<para>The key name is not case-sensitive.</para></param>
    '''<returns>True if the key is created, False otherwise.</returns>
    Public Shared Function CreateKey(ByVal hive As RegistryHive, ByVal fullPath As String) As Boolean

        Dim key As RegistryKey = Nothing
        Try
            ' HiveToKey returns Nothing for an unmapped hive. The resulting NullReferenceException
            ' is caught and reported as False, as in every method below that calls it inside Try.
            key = HiveToKey(hive)
            ' CreateSubKey opens the key when it already exists, so an existing path also returns
            ' True. Missing intermediate keys of a multi-segment path are created too.
            Dim subKey As RegistryKey = key.CreateSubKey(fullPath)
            If Not subKey Is Nothing Then subKey.Close()
        Catch ex As Exception
            Return False
        Finally
            If Not key Is Nothing Then key.Close()
        End Try

        ' Reached only when no exception occurred, because the Catch returns False first.
        Return True
    End Function

    '''<summary>Deletes a key from about the CurrentUser base key.</summary>
    '''<param name="fullPathInCurrentUserHive">The name or path of the subkey to delete.</param>
    '''<param name="recursive">Whether delete recursively or not.</param>
    '''<returns>True if the key if the key was deleted.</returns>
    Public Shared Function DeleteKey(ByVal fullPathInCurrentUserHive As String, Optional ByVal recursive As Boolean = False) As Boolean

        Return DeleteKey(DEFAULT_HIVE, fullPathInCurrentUserHive, recursive)
    End Function

    '''<summary>Deletes a key from hive.</summary>
    '''<param name="hive">Base key or RegistryHive.</param>
    '''<param name="fullPath">The name or path of the subkey to delete.</param>
    '''<param name="recursive">Whether delete recursively or not.</param>
    '''<returns>True if the key if the key was deleted.</returns>
    Public Shared Function DeleteKey(ByVal hive As RegistryHive, ByVal fullPath As String, _
                                     Optional ByVal recursive As Boolean = False) As Boolean

        Dim key As RegistryKey = Nothing
        Try
            key = HiveToKey(hive)
            If recursive Then
                ' Removes the key together with all its subkeys and values.
                key.DeleteSubKeyTree(fullPath)
            Else
                ' DeleteSubKey throws when the key still has subkeys or does not exist, so a
                ' non-empty or missing key yields False instead of being removed.
                key.DeleteSubKey(fullPath)
            End If
            Return True
        Catch ex As Exception
            Return False
        Finally
            If Not key Is Nothing Then key.Close()
        End Try
    End Function

    '''<summary>Gets the names of all the subkeys for a specified key about the user hive current user.</summary>
    '''<param name="fullPathInCurrentUserHive">The name or path of the subkey to obtain.
    '''<para>The key name is not case-sensitive.</para></param>
    '''<param name="fullPathKeys">The paths key full paths.</param>
    '''<returns>The number of key names writed in fullPathKeys.</returns>
    Public Shared Function GetKeys(ByVal fullPathInCurrentUserHive As String, ByRef fullPathKeys() As String) As Integer

        Return GetKeys(DEFAULT_HIVE, fullPathInCurrentUserHive, fullPathKeys)
    End Function

    '''<summary>Gets the names of all the subkeys for a specified key about a hive.</summary>
    '''<param name="hive">Base key or RegistryHive.</param>
    '''<param name="fullPath">The name or path of the subkey to obtain.
    '''<para>The key name is not case-sensitive.</para></param>
    '''<param name="fullPathKeys">The key full path names.</param>
    '''<returns>The number of key names writed in fullPathKeys.</returns>
    Public Shared Function GetKeys(ByVal hive As RegistryHive, ByVal fullPath As String, _
                                    ByRef fullPathKeys() As String) As Integer

        Dim key As RegistryKey = Nothing
        Dim i As Integer
        Try
            ' Read-only open. A missing key gives Nothing and the next line throws. The method
            ' then returns 0 and leaves fullPathKeys as passed in.
            key = HiveToKey(hive).OpenSubKey(fullPath, False)

            ' At this point the entries are bare child names. They become full paths in the
            ' Finally block.
            fullPathKeys = key.GetSubKeyNames()
            ' Length is evaluated before Finally runs, so the count is right even though the array
            ' is rewritten afterwards. The caller gets the prefixed paths because fullPathKeys is
            ' ByRef.
            Return fullPathKeys.Length

        Catch ex As Exception
            Return 0
        Finally
            If Not key Is Nothing Then
                key.Close()
                ' Turns each child name into a path relative to the hive, e.g. fullPath
                ' "Software\ObraNor" and child "App" give "Software\ObraNor\App". The recursive
                ' searches rely on this to pass entries straight back in as fullPath.
                For i = 0 To fullPathKeys.Length - 1
                    fullPathKeys(i) = fullPath & REG_SEPARATOR & fullPathKeys(i)
                Next
            End If
        End Try
    End Function

    '''<summary>Searchs for a first key recursively from a key and subkeys in the user hive.</summary>
    '''<param name="fullPathInCurrentUserHive">Key where the search begins.
    '''<para>This is searched recursively if recursive is True.</para></param>
    '''<param name="searchingKey">Name of the searched key.</param>
    '''<param name="fullPathFoundKey">Found key full path.</param>
    '''<param name="wholeWord">If True the search returns true only if the word searched and the value's key package are totally equal.</param>
    '''<param name="recursive">Whether search recursively or not.</param>
    '''<returns>True if the key is found.</returns>
    Public Shared Function SearchKey(ByVal fullPathInCurrentUserHive As String, ByVal searchingKey As String, _
                                    ByRef fullPathFoundKey As String, Optional ByVal wholeWord As Boolean = True, _
                                    Optional ByVal recursive As Boolean = True) As Boolean

        Return SearchKey(DEFAULT_HIVE, fullPathInCurrentUserHive, searchingKey, fullPathFoundKey, wholeWord, recursive)
    End Function

    '''<summary>Searchs for a first key recursively from a key and subkeys in a user hive.</summary>
    '''<param name="hive">Base key or RegistryHive.</param>
    '''<param name="fullPath">Key where the search begins.
    '''<para>This is searched recursively if recursive is True.</para></param>
    '''<param name="searchingKey">Name of the searched key.</param>
    '''<param name="fullPathFoundKey">Found key full path.</param>
    '''<param name="wholeWord">If True the search returns true only if the word searched and the value's key package are totally equal.</param>
    '''<param name="recursive">Whether search recursively or not.</param>
    '''<returns>True if the key is found.</returns>
    Public Shared Function SearchKey(ByVal hive As RegistryHive, ByVal fullPath As String, _
                                     ByVal searchingKey As String, ByRef fullPathFoundKey As String, _
                                     Optional ByVal wholeWord As Boolean = True, _
                                     Optional ByVal recursive As Boolean = True) As Boolean

        Dim nKeys As Integer, i As Integer
        Dim keys() As String = Nothing
        Dim lenPath As Integer

        nKeys = GetKeys(hive, fullPath, keys)
        ' This is the length of the "fullPath\" prefix that GetKeys puts on every entry. E.g.
        ' "Software\ObraNor" (17) plus 1 gives 18, and Substring(18) leaves the bare child name.
        ' The comparisons below therefore never match against the parent path.
        lenPath = fullPath.Length + REG_SEPARATOR.Length

        'whole word
        If wholeWord Then
            For i = 0 To nKeys - 1
                ' Case-insensitive exact match (CompareMethod.Text).
                If StrComp(keys(i).Substring(lenPath), searchingKey, CompareMethod.Text) = 0 Then
                    fullPathFoundKey = keys(i)
                    Return True
                End If
            Next
        Else
            For i = 0 To nKeys - 1
                ' InStr returns the 1-based position of the match or 0, and any nonzero result
                ' converts to True. This is a case-insensitive substring test.
                If InStr(keys(i).Substring(lenPath), searchingKey, CompareMethod.Text) Then
                    fullPathFoundKey = keys(i)
                    Return True
                End If
            Next
        End If

        'recursive
        If recursive Then
            For i = 0 To nKeys - 1
                If SearchKey(hive, keys(i), searchingKey, fullPathFoundKey, wholeWord, recursive) Then
                    Return True
                End If
            Next
        End If

        ' fullPathFoundKey is not assigned when nothing matches.
        Return False
    End Function

#End Region

#Region "Value Manipulations"

    '''<summary>Gets a value.</summary>
    '''<param name="fullPathInCurrentUserHive">Key package of a value.</param>
    '''<param name="valueName">The name of the value to get.</param>
    '''<param name="data">Data returned.</param>
    '''<returns>True if value is detected.</returns>
    Public Shared Function GetValue(ByVal fullPathInCurrentUserHive As String, ByVal valueName As String, ByRef data As String) As Boolean

        Return GetValue(DEFAULT_HIVE, fullPathInCurrentUserHive, valueName, data)
    End Function

    '''<summary>Gets a value.</summary>
    '''<param name="fullPathInCurrentUserHive">Key package of a value.</param>
    '''<param name="valueName">The name of the value to get.</param>
    '''<param name="data">Data returned.</param>
    '''<returns>True if value is detected.</returns>
    Public Shared Function GetValue(ByVal fullPathInCurrentUserHive As String, ByVal valueName As String, ByRef data As Object) As Boolean

        Return GetValue(DEFAULT_HIVE, fullPathInCurrentUserHive, valueName, data)
    End Function

    '''<summary>Gets a value from a key package.</summary>
    '''<param name="hive">Base key or RegistryHive.</param>
    '''<param name="fullPath">Key package of the value.</param>
    '''<param name="valueName">The name of the value to get.</param>
    '''<param name="data">Data returned.</param>
    '''<returns>True if value is detected.</returns>
    Public Shared Function GetValue(ByVal hive As RegistryHive, ByVal fullPath As String, ByVal valueName As String, ByRef data As String) As Boolean

        Dim dat As Object
        Dim key As RegistryKey = Nothing
        Try
            key = HiveToKey(hive).OpenSubKey(fullPath, False)
            ' GetValue returns Nothing for a missing value name. This String overload reports that
            ' as False, with data set to "".
            dat = key.GetValue(valueName)
            If dat Is Nothing Then
                data = ""
                Return False
            End If
            ' Non-string data is converted with ToString. A DWORD comes back as its decimal text;
            ' a multi-string or binary value comes back as the array's type name.
            data = dat.ToString()
            Return True
        Catch ex As Exception
            Return False
        Finally
            If Not key Is Nothing Then key.Close()
        End Try
    End Function

    '''<summary>Gets a value from a key package.</summary>
    '''<param name="hive">Base key or RegistryHive.</param>
    '''<param name="fullPath">Key package of the value.</param>
    '''<param name="valueName">The name of the value to get.</param>
    '''<param name="data">Data returned.</param>
    '''<returns>True if value is detected.</returns>
    Public Shared Function GetValue(ByVal hive As RegistryHive, ByVal fullPath As String, ByVal valueName As String, ByRef data As Object) As Boolean

        Dim key As RegistryKey = Nothing
        Try
            key = HiveToKey(hive).OpenSubKey(fullPath, False)
            ' Unlike the String overload, a missing value name still returns True, with data set
            ' to Nothing. Only a missing key or an access error returns False.
            data = key.GetValue(valueName)
            Return True
        Catch ex As Exception
            Return False
        Finally
            If Not key Is Nothing Then key.Close()
        End Try
    End Function

    '''<summary>Creates or modifies a value.</summary>
    '''<param name="fullPathInCurrentUserHive">Key package of an existent value or parent key package of a new value.</param>
    '''<param name="valueName">The name of the value to create or modify.</param>
    '''<param name="data">Value data.</param>
    '''<returns>True if created or modified successfully.</returns>
    Public Shared Function SetValue(ByVal fullPathInCurrentUserHive As String, ByVal valueName As String, ByVal data As String) As Boolean

        Return SetValue(DEFAULT_HIVE, fullPathInCurrentUserHive, valueName, data)
    End Function

    '''<summary>Creates or modifies a value.</summary>
    '''<param name="fullPathInCurrentUserHive">Key package of an existent value or parent key package of a new value.</param>
    '''<param name="valueName">The name of the value to create or modify.</param>
    '''<param name="data">Value data.</param>
    '''<returns>True if created or modified successfully.</returns>
    Public Shared Function SetValue(ByVal fullPathInCurrentUserHive As String, ByVal valueName As String, ByVal data As Object) As Boolean

        Return SetValue(DEFAULT_HIVE, fullPathInCurrentUserHive, valueName, data)
    End Function

    '''<summary>Creates or modifies a value.</summary>
    '''<param name="hive">Base key or RegistryHive.</param>
    '''<param name="fullPath">Key package of an existent value or parent key package of a new value.</param>
    '''<param name="valueName">The name of the value to create or modify.</param>
    '''<param name="data">Value data.</param>
    '''<returns>True if created or modified successfully.</returns>
    Public Shared Function SetValue(ByVal hive As RegistryHive, ByVal fullPath As String, _
                                    ByVal valueName As String, ByVal data As String) As Boolean

        Dim key As RegistryKey = Nothing
        Try
            ' Opened writable, because SetValue throws on a key opened read-only.
            key = HiveToKey(hive).OpenSubKey(fullPath, True)
            ' For a missing key, the full path is created and then opened again writable, because
            ' CreateKey does not hand back the key it created.
            If key Is Nothing Then
                If CreateKey(hive, fullPath) Then
                    key = HiveToKey(hive).OpenSubKey(fullPath, True)
                Else
                    Return False
                End If
            End If
            ' A string is stored as REG_SZ.
            key.SetValue(valueName, data)
            Return True
        Catch ex As Exception
            Return False
        Finally
            If Not key Is Nothing Then key.Close()
        End Try
    End Function

    '''<summary>Creates or modifies a value.</summary>
    '''<param name="hive">Base key or RegistryHive.</param>
    '''<param name="fullPath">Key package of an existent value or parent key package of a new value.</param>
    '''<param name="valueName">The name of the value to create or modify.</param>
    '''<param name="data">Value data.</param>
    '''<returns>True if created or modified successfully.</returns>
    Public Shared Function SetValue(ByVal hive As RegistryHive, ByVal fullPath As String, _
                                    ByVal valueName As String, ByVal data As Object) As Boolean

        Dim key As RegistryKey = Nothing
        Try
            key = HiveToKey(hive).OpenSubKey(fullPath, True)
            If key Is Nothing Then
                If CreateKey(hive, fullPath) Then
                    key = HiveToKey(hive).OpenSubKey(fullPath, True)
                Else
                    Return False
                End If
            End If
            ' The registry kind is inferred from the runtime type of data: Integer becomes
            ' REG_DWORD, a String array REG_MULTI_SZ and a Byte array REG_BINARY. Other non-array
            ' types are stored as their string form.
            key.SetValue(valueName, data)
            Return True
        Catch ex As Exception
            Return False
        Finally
            If Not key Is Nothing Then key.Close()
        End Try
    End Function

    '''<summary>Deletes a value.</summary>
    '''<param name="fullPathInCurrentUserHive">Key package of a value.</param>
    '''<param name="valueName">The name of the value to delete.</param>
    '''<returns>True if the value is deleted.</returns>
    Public Shared Function DeleteValue(ByVal fullPathInCurrentUserHive As String, ByVal valueName As String) As Boolean

        Return DeleteValue(DEFAULT_HIVE, fullPathInCurrentUserHive, valueName)
    End Function

    '''<summary>Deletes a value from a key package.</summary>
    '''<param name="hive">Base key or RegistryHive.</param>
    '''<param name="fullPath">Key package of a value.</param>
    '''<param name="valueName">The name of the value to delete.</param>
    '''<returns>True if the value is deleted.</returns>
    Public Shared Function DeleteValue(ByVal hive As RegistryHive, ByVal fullPath As String, _
                                        ByVal valueName As String) As Boolean

        Dim key As RegistryKey = Nothing
        Try
            ' A missing key gives Nothing here, and a missing value name makes DeleteValue throw.
            ' Both cases end as False.
            key = HiveToKey(hive).OpenSubKey(fullPath, True)

            key.DeleteValue(valueName)
            Return True
        Catch ex As Exception
            Return False
        Finally
            If Not key Is Nothing Then key.Close()
        End Try
    End Function

    '''<summary>Gets the value names for a key.</summary>
    '''<param name="fullPathInCurrentUserHive">Key path.</param>
    '''<param name="valueNames">The value names allocated in the key.</param>
    '''<returns>The number of value names writed.</returns>
    Public Shared Function GetValueNames(ByVal fullPathInCurrentUserHive As String, ByRef valueNames() As String) As Integer

        Return GetValueNames(DEFAULT_HIVE, fullPathInCurrentUserHive, valueNames)
    End Function

    '''<summary>Gets the value names for a key.</summary>
    '''<param name="hive">Base key or RegistryHive.</param>
    '''<param name="fullPath">Key path.</param>
    '''<param name="valueNames">The value names allocated in the key.</param>
    '''<returns>The number of value names writed.</returns>
    Public Shared Function GetValueNames(ByVal hive As RegistryHive, ByVal fullPath As String, _
                                        ByRef valueNames() As String) As Integer

        Dim key As RegistryKey = Nothing
        Try
            key = HiveToKey(hive).OpenSubKey(fullPath, False)
            ' Only the values directly in this key, not those in subkeys.
            valueNames = key.GetValueNames()
            Return valueNames.Length
        Catch ex As Exception
            Return 0
        Finally
            If Not key Is Nothing Then key.Close()
        End Try
    End Function

    '''<summary>Searchs for a first value name from a key and subkeys in a hive.</summary>
    '''<param name="fullPathInCurrentUserHive">Key where the search begins.
    '''<para>This is searched recursively if recursive is True.</para></param>
    '''<param name="searchingValueName">Name of the searched value.</param>
    '''<param name="fullPathFoundKey">Found key full path.</param>
    '''<param name="foundValueName">Found value name.</param>
    '''<param name="woleWord">If True the search returns true only if the word searched and the value's key package are totally equal.</param>
    '''<param name="recursive">Whether search recursively or not.</param>
    '''<returns>True if the key is found.</returns>
    Public Shared Function SearchFirstValueName(ByVal fullPathInCurrentUserHive As String, _
                                                ByVal searchingValueName As String, _
                                                ByRef fullPathFoundKey As String, ByRef foundValueName As String, _
                                                Optional ByVal woleWord As Boolean = True, _
                                                Optional ByVal recursive As Boolean = True) As Boolean

        Return SearchFirstValueName(DEFAULT_HIVE, fullPathInCurrentUserHive, searchingValueName, _
                                    fullPathFoundKey, foundValueName, woleWord, recursive)
    End Function

    '''<summary>Searchs for a first value name from a key and subkeys in a user hive.</summary>
    '''<param name="hive">Base key or RegistryHive.</param>
    '''<param name="fullPath">Key where the search begins.
    '''<para>This is searched recursively if recursive is True.</para></param>
    '''<param name="searchingValueName">Name of the searched value.</param>
    '''<param name="fullPathFoundKey">Found key full path.</param>
    '''<param name="foundValueName">Found value name.</param>
    '''<param name="woleWord">If True the search returns true only if the word searched and the value's key package are totally equal.</param>
    '''<param name="recursive">Whether search recursively or not.</param>
    '''<returns>True if the key is found.</returns>
    Public Shared Function SearchFirstValueName(ByVal hive As RegistryHive, ByVal fullPath As String, _
                                                ByVal searchingValueName As String, _
                                                ByRef fullPathFoundKey As String, ByRef foundValueName As String, _
                                                Optional ByVal woleWord As Boolean = True, _
                                                Optional ByVal recursive As Boolean = True) As Boolean

        Dim nValueNames As Integer, i As Integer
        Dim valueNames() As String = Nothing
        Dim keyPaths() As String = Nothing
        ' The values of the start key are checked before any subkey is visited.
        nValueNames = GetValueNames(hive, fullPath, valueNames)
        If woleWord Then
            For i = 0 To nValueNames - 1
                If StrComp(valueNames(i), searchingValueName, CompareMethod.Text) = 0 Then
                    ' The reported path is the one passed in at this recursion level, which
                    ' GetKeys built relative to the hive.
                    fullPathFoundKey = fullPath
                    foundValueName = valueNames(i)
                    Return True
                End If
            Next
        Else
            For i = 0 To nValueNames - 1
                If InStr(valueNames(i), searchingValueName, CompareMethod.Text) Then
                    fullPathFoundKey = fullPath
                    foundValueName = valueNames(i)
                    Return True
                End If
            Next
        End If

        'recursive
        If recursive Then
            ' nValueNames is reused here to hold the subkey count.
            nValueNames = GetKeys(hive, fullPath, keyPaths)
            For i = 0 To nValueNames - 1
                ' Depth-first, in the order GetSubKeyNames returns. The first hit anywhere below
                ' ends the whole search.
                If SearchFirstValueName(hive, keyPaths(i), searchingValueName, fullPathFoundKey, foundValueName, _
                                        woleWord, recursive) Then
                    Return True
                End If
            Next
        End If

        Return False
    End Function

    '''<summary>Searchs recursively for all value names similar to a value name from a key and subkeys in a user hive.</summary>
    '''<param name="fullPathInCurrentUserHive">Key where the search begins.
    '''<para>This is searched recursively if recursive is True.</para></param>
    '''<param name="searchingValueName">Name of the searched value.</param>
    '''<param name="fullPathFoundKeys">Found key full paths.</param>
    '''<param name="foundValueNames">Found value names.</param>
    '''<param name="woleWord">If True the search returns true only if the word searched and the value's key package are totally equal.</param>
    '''<returns>Number of value names found if true, 0 otherwise.</returns>
    Public Shared Function SearchAllValueNames(ByVal fullPathInCurrentUserHive As String, _
                                                ByVal searchingValueName As String, _
                                                ByRef fullPathFoundKeys() As String, ByRef foundValueNames() As String, _
                                                Optional ByVal woleWord As Boolean = True) As Integer

        Return SearchAllValueNames(DEFAULT_HIVE, fullPathInCurrentUserHive, searchingValueName, _
                                    fullPathFoundKeys, foundValueNames, woleWord)
    End Function

    '''<summary>Searchs recursively for all value names similar to a value name from a key and subkeys in a user hive.</summary>
    '''<param name="hive">Base key or RegistryHive.</param>
    '''<param name="fullPath">Key where the search begins.
    '''<para>This is searched recursively if recursive is True.</para></param>
    '''<param name="searchingValueName">Name of the searched value.</param>
    '''<param name="fullPathFoundKeys">Found key full paths.</param>
    '''<param name="foundValueNames">Found value names.</param>
    '''<param name="woleWord">If True the search returns true only if the word searched and the value's key package are totally equal.</param>
    '''<returns>Number of value names found if true, 0 otherwise.</returns>
    Public Shared Function SearchAllValueNames(ByVal hive As RegistryHive, ByVal fullPath As String, _
                                                ByVal searchingValueName As String, _
                                                ByRef fullPathFoundKeys() As String, ByRef foundValueNames() As String, _
                                                Optional ByVal woleWord As Boolean = True) As Integer

        ' Starts with empty, non-null arrays, because SearchRecursiveAllValueNames reads .Length
        ' on them before its first append. Any contents passed in are discarded.
        ReDim fullPathFoundKeys(-1)
        ReDim foundValueNames(-1)
        Return SearchRecursiveAllValueNames(hive, fullPath, searchingValueName, fullPathFoundKeys, foundValueNames, woleWord)
    End Function

    '''<summary>Searchs for a first value from a key and subkeys in a user hive.</summary>
    '''<param name="fullPathInCurrentUserHive">Key where the search begins.
    '''<para>This is searched recursively if recursive is True.</para></param>
    '''<param name="searchingValueName">Name of the searched value.</param>
    '''<param name="fullPathFoundKey">Found key full path.</param>
    '''<param name="foundValueName">Found value name.</param>
    '''<param name="foundValue">Found value.</param>
    '''<param name="woleWord">If True the search returns true only if the word searched and the value's key package are totally equal.</param>
    '''<param name="recursive">Whether search recursively or not.</param>
    '''<returns>True if the key is found.</returns>
    Public Shared Function SearchFirstValue(ByVal fullPathInCurrentUserHive As String, _
                                            ByVal searchingValueName As String, _
                                            ByRef fullPathFoundKey As String, ByRef foundValueName As String, _
                                            ByRef foundValue As String, _
                                            Optional ByVal woleWord As Boolean = True, _
                                            Optional ByVal recursive As Boolean = True) As Boolean

        Return SearchFirstValue(DEFAULT_HIVE, fullPathInCurrentUserHive, searchingValueName, _
                                    fullPathFoundKey, foundValueName, foundValue, woleWord, recursive)
    End Function

    '''<summary>Searchs for a first value from a key and subkeys in a user hive.</summary>
    '''<param name="fullPathInCurrentUserHive">Key where the search begins.
    '''<para>This is searched recursively if recursive is True.</para></param>
    '''<param name="searchingValueName">Name of the searched value.</param>
    '''<param name="fullPathFoundKey">Found key full path.</param>
    '''<param name="foundValueName">Found value name.</param>
    '''<param name="foundValue">Found value.</param>
    '''<param name="woleWord">If True the search returns true only if the word searched and the value's key package are totally equal.</param>
    '''<param name="recursive">Whether search recursively or not.</param>
    '''<returns>True if the key is found.</returns>
    Public Shared Function SearchFirstValue(ByVal fullPathInCurrentUserHive As String, _
                                            ByVal searchingValueName As String, _
                                            ByRef fullPathFoundKey As String, ByRef foundValueName As String, _
                                            ByRef foundValue As Object, _
                                            Optional ByVal woleWord As Boolean = True, _
                                            Optional ByVal recursive As Boolean = True) As Boolean

        Return SearchFirstValue(DEFAULT_HIVE, fullPathInCurrentUserHive, searchingValueName, _
                                    fullPathFoundKey, foundValueName, foundValue, woleWord, recursive)
    End Function

    '''<summary>Searchs for a first value from a key and subkeys in a user hive.</summary>
    '''<param name="hive">Base key or RegistryHive.</param>
    '''<param name="fullPath">Key where the search begins.
    '''<para>This is searched recursively if recursive is True.</para></param>
    '''<param name="searchingValueName">Name of the searched value.</param>
    '''<param name="fullPathFoundKey">Found key full path.</param>
    '''<param name="foundValueName">Found value name.</param>
    '''<param name="foundValue">Found value.</param>
    '''<param name="woleWord">If True the search returns true only if the word searched and the value's key package are totally equal.</param>
    '''<param name="recursive">Whether search recursively or not.</param>
    '''<returns>True if the key is found.</returns>
    Public Shared Function SearchFirstValue(ByVal hive As RegistryHive, ByVal fullPath As String, _
                                            ByVal searchingValueName As String, _
                                            ByRef fullPathFoundKey As String, ByRef foundValueName As String, _
                                            ByRef foundValue As String, _
                                            Optional ByVal woleWord As Boolean = True, _
                                            Optional ByVal recursive As Boolean = True) As Boolean

        ' Finds the name first, then reads its data by opening the found key a second time. When
        ' no name matches, the function ends without an explicit Return and yields False, leaving
        ' foundValue unchanged.
        If SearchFirstValueName(hive, fullPath, searchingValueName, fullPathFoundKey, foundValueName, _
                                woleWord, recursive) Then

            ' Can still return False if the value disappears or becomes unreadable between the
            ' search and this read.
            Return GetValue(hive, fullPathFoundKey, foundValueName, foundValue)
        End If
    End Function

    '''<summary>Searchs for a first value from a key and subkeys in a user hive.</summary>
    '''<param name="hive">Base key or RegistryHive.</param>
    '''<param name="fullPath">Key where the search begins.
    '''<para>This is searched recursively if recursive is True.</para></param>
    '''<param name="searchingValueName">Name of the searched value.</param>
    '''<param name="fullPathFoundKey">Found key full path.</param>
    '''<param name="foundValueName">Found value name.</param>
    '''<param name="foundValue">Found value.</param>
    '''<param name="woleWord">If True the search returns true only if the word searched and the value's key package are totally equal.</param>
    '''<param name="recursive">Whether search recursively or not.</param>
    '''<returns>True if the key is found.</returns>
    Public Shared Function SearchFirstValue(ByVal hive As RegistryHive, ByVal fullPath As String, _
                                            ByVal searchingValueName As String, _
                                            ByRef fullPathFoundKey As String, ByRef foundValueName As String, _
                                            ByRef foundValue As Object, _
                                            Optional ByVal woleWord As Boolean = True, _
                                            Optional ByVal recursive As Boolean = True) As Boolean

        If SearchFirstValueName(hive, fullPath, searchingValueName, fullPathFoundKey, foundValueName, _
                                woleWord, recursive) Then

            ' The Object GetValue returns True whenever the key opens. This overload therefore
            ' reports True even if the value vanished after the search, with foundValue set to
            ' Nothing.
            Return GetValue(hive, fullPathFoundKey, foundValueName, foundValue)
        End If
    End Function

    '''<summary>Searchs recursively for all value names similar to a value name from a key and subkeys in a user hive.</summary>
    '''<param name="fullPathInCurrentUserHive">Key where the search begins.
    '''<para>This is searched recursively if recursive is True.</para></param>
    '''<param name="searchingValueName">Name of the searched value.</param>
    '''<param name="fullPathFoundKeys">Found key full paths.</param>
    '''<param name="foundValueNames">Found value names.</param>
    '''<param name="foundValues">Found values.</param>
    '''<param name="woleWord">If True the search returns true only if the word searched and the value's key package are totally equal.</param>
    '''<returns>Number of value names found if true, 0 otherwise.</returns>
    Public Shared Function SearchAllValues(ByVal fullPathInCurrentUserHive As String, _
                                            ByVal searchingValueName As String, _
                                            ByRef fullPathFoundKeys() As String, ByRef foundValueNames() As String, _
                                            ByRef foundValues() As String, _
                                            Optional ByVal woleWord As Boolean = True) As Integer

        Return SearchAllValues(DEFAULT_HIVE, fullPathInCurrentUserHive, searchingValueName, _
                                    fullPathFoundKeys, foundValueNames, foundValues, woleWord)
    End Function

    '''<summary>Searchs recursively for all value names similar to a value name from a key and subkeys in a user hive.</summary>
    '''<param name="fullPathInCurrentUserHive">Key where the search begins.
    '''<para>This is searched recursively if recursive is True.</para></param>
    '''<param name="searchingValueName">Name of the searched value.</param>
    '''<param name="fullPathFoundKeys">Found key full paths.</param>
    '''<param name="foundValueNames">Found value names.</param>
    '''<param name="foundValues">Found values.</param>
    '''<param name="woleWord">If True the search returns true only if the word searched and the value's key package are totally equal.</param>
    '''<returns>Number of value names found if true, 0 otherwise.</returns>
    Public Shared Function SearchAllValues(ByVal fullPathInCurrentUserHive As String, _
                                            ByVal searchingValueName As String, _
                                            ByRef fullPathFoundKeys() As String, ByRef foundValueNames() As String, _
                                            ByRef foundValues() As Object, _
                                            Optional ByVal woleWord As Boolean = True) As Integer

        Return SearchAllValues(DEFAULT_HIVE, fullPathInCurrentUserHive, searchingValueName, _
                                    fullPathFoundKeys, foundValueNames, foundValues, woleWord)
    End Function

    '''<summary>Searchs recursively for all value names similar to a value name from a key and subkeys in a user hive.</summary>
    '''<param name="hive">Base key or RegistryHive.</param>
    '''<param name="fullPath">Key where the search begins.
    '''<para>This is searched recursively if recursive is True.</para></param>
    '''<param name="searchingValueName">Name of the searched value.</param>
    '''<param name="fullPathFoundKeys">Found key full paths.</param>
    '''<param name="foundValueNames">Found value names.</param>
    '''<param name="foundValues">Found values.</param>
    '''<param name="woleWord">If True the search returns true only if the word searched and the value's key package are totally equal.</param>
    '''<returns>Number of value names found if true, 0 otherwise.</returns>
    Public Shared Function SearchAllValues(ByVal hive As RegistryHive, ByVal fullPath As String, _
                                            ByVal searchingValueName As String, _
                                            ByRef fullPathFoundKeys() As String, ByRef foundValueNames() As String, _
                                            ByRef foundValues() As String, _
                                            Optional ByVal woleWord As Boolean = True) As Integer

        Dim nValues As Integer, i As Integer
        Dim keyTmp As String = Nothing
        Dim key As RegistryKey = Nothing
        ' Names and key paths come back as parallel arrays: entry i of foundValueNames lives in
        ' key fullPathFoundKeys(i).
        nValues = SearchAllValueNames(hive, fullPath, searchingValueName, fullPathFoundKeys, foundValueNames, woleWord)
        If nValues = 0 Then
            ' Empty result array on no match, so callers can use Length without a null check.
            ReDim foundValues(-1)
            Return 0
        End If
        ' Same upper bound as foundValueNames, keeping the three arrays index-aligned.
        ReDim foundValues(UBound(foundValueNames))
        For i = 0 To foundValueNames.Length - 1
            ' Matches from one key are contiguous, so the key is reopened only when the path
            ' changes. The first iteration always opens a key.
            If i = 0 OrElse keyTmp <> fullPathFoundKeys(i) Then
                'load new key package
                If Not key Is Nothing Then
                    key.Close()
                    key = Nothing
                End If
                keyTmp = fullPathFoundKeys(i)
                key = HiveToKey(hive).OpenSubKey(keyTmp, False)
            End If
            ' Converted to text the same way as in the String GetValue overload.
            foundValues(i) = key.GetValue(foundValueNames(i)).ToString()
        Next
        ' Closes the last key opened in the loop. Earlier keys were closed when the path changed.
        key.Close()
        key = Nothing
        Return foundValues.Length
    End Function

    '''<summary>Searchs recursively for all value names similar to a value name from a key and subkeys in a user hive.</summary>
    '''<param name="hive">Base key or RegistryHive.</param>
    '''<param name="fullPath">Key where the search begins.
    '''<para>This is searched recursively if recursive is True.</para></param>
    '''<param name="searchingValueName">Name of the searched value.</param>
    '''<param name="fullPathFoundKeys">Found key full paths.</param>
    '''<param name="foundValueNames">Found value names.</param>
    '''<param name="foundValues">Found values.</param>
    '''<param name="woleWord">If True the search returns true only if the word searched and the value's key package are totally equal.</param>
    '''<returns>Number of value names found if true, 0 otherwise.</returns>
    Public Shared Function SearchAllValues(ByVal hive As RegistryHive, ByVal fullPath As String, _
                                            ByVal searchingValueName As String, _
                                            ByRef fullPathFoundKeys() As String, ByRef foundValueNames() As String, _
                                            ByRef foundValues() As Object, _
                                            Optional ByVal woleWord As Boolean = True) As Integer

        Dim nValues As Integer, i As Integer
        Dim keyTmp As String = Nothing
        Dim key As RegistryKey = Nothing
        nValues = SearchAllValueNames(hive, fullPath, searchingValueName, fullPathFoundKeys, foundValueNames, woleWord)
        If nValues = 0 Then
            ' Empty result on no match, as in the String overload.
            foundValues = New String(-1) {}
            Return 0
        End If
        ReDim foundValues(UBound(foundValueNames))
        For i = 0 To foundValueNames.Length - 1
            If i = 0 OrElse keyTmp <> fullPathFoundKeys(i) Then
                'load new key package
                If Not key Is Nothing Then
                    key.Close()
                    key = Nothing
                End If
                keyTmp = fullPathFoundKeys(i)
                key = HiveToKey(hive).OpenSubKey(keyTmp, False)
            End If
            ' Raw data object, whose type depends on the registry kind of the value.
            foundValues(i) = key.GetValue(foundValueNames(i))
        Next
        key.Close()
        key = Nothing
        Return foundValues.Length
    End Function

#End Region

#Region "Utilities"

    '''<summary>Map RegistryHive hive constants in RegistryKeys.</summary>
    '''<param name="hive">hive key to be mapped.</param>
    '''<returns>RegistryKey.</returns>
    Private Shared Function HiveToKey(ByVal hive As RegistryHive) As RegistryKey

        ' Maps the enum to the shared static root key for that hive. The root key is not opened
        ' per call.
        Select Case hive

            Case RegistryHive.CurrentConfig
                Return Microsoft.Win32.Registry.CurrentConfig

            Case RegistryHive.CurrentUser
                Return Microsoft.Win32.Registry.CurrentUser

            Case RegistryHive.ClassesRoot
                Return Microsoft.Win32.Registry.ClassesRoot

            Case RegistryHive.LocalMachine
                Return Microsoft.Win32.Registry.LocalMachine

            Case RegistryHive.PerformanceData
                Return Microsoft.Win32.Registry.PerformanceData

            Case RegistryHive.Users
                Return Microsoft.Win32.Registry.Users

            Case Else
                ' Any other enum value yields Nothing. Callers then fail inside their Try and
                ' report False or 0.
                Return Nothing

        End Select
    End Function

#End Region

#Region "Support"

    '''<summary>Searchs recursively for all value names similar to a value name from a key and subkeys in a user hive.</summary>
    '''<param name="hive">Base key or RegistryHive.</param>
    '''<param name="fullPath">Key where the search begins.
    '''<para>This is searched recursively if recursive is True.</para></param>
    '''<param name="searchingValueName">Name of the searched value.</param>
    '''<param name="fullPathFoundKeys">Found key full paths.</param>
    '''<param name="foundValueNames">Found value names.</param>
    '''<param name="woleWord">If True the search returns true only if the word searched and the value's key package are totally equal.</param>
    '''<returns>Number of value names found.</returns>
    Private Shared Function SearchRecursiveAllValueNames(ByVal hive As RegistryHive, ByVal fullPath As String, _
                                                        ByVal searchingValueName As String, _
                                                        ByRef fullPathFoundKeys() As String, _
                                                        ByRef foundValueNames() As String, _
                                                        ByVal woleWord As Boolean) As Integer

        Dim added As Boolean

        Dim nValueNames As Integer, i As Integer
        Dim valueNames() As String = Nothing
        Dim keyPaths() As String = Nothing
        ' Unlike SearchFirstValueName, this always recurses through every subkey; there is no
        ' recursive flag.
        nValueNames = GetValueNames(hive, fullPath, valueNames)
        For i = 0 To nValueNames - 1
            added = False
            If woleWord Then
                If StrComp(valueNames(i), searchingValueName, CompareMethod.Text) = 0 Then
                    added = True
                End If
            Else
                If InStr(valueNames(i), searchingValueName, CompareMethod.Text) Then
                    added = True
                End If
            End If

            If added Then
                'Add new values to arrays
                If fullPathFoundKeys.Length = 0 Then
                    ReDim fullPathFoundKeys(0)
                    ReDim foundValueNames(0)
                Else
                    ReDim Preserve fullPathFoundKeys(UBound(fullPathFoundKeys) + 1)
                    ReDim Preserve foundValueNames(UBound(foundValueNames) + 1)
                End If
                ' Stores the path of the key where the value was found, not the start path.
                fullPathFoundKeys(UBound(fullPathFoundKeys)) = fullPath
                foundValueNames(UBound(foundValueNames)) = valueNames(i)
            End If
        Next

        'recursive
        nValueNames = GetKeys(hive, fullPath, keyPaths)
        ' A key's own matches are appended before descending, so all entries for one key are
        ' contiguous; SearchAllValues relies on this. The return value of the recursive call is
        ' ignored because the ByRef arrays grow in place.
        For i = 0 To nValueNames - 1
            SearchRecursiveAllValueNames(hive, keyPaths(i), searchingValueName, fullPathFoundKeys, _
                                            foundValueNames, woleWord)
        Next

        ' Running total across the whole search, including matches from earlier branches, not just
        ' this subtree.
        Return foundValueNames.Length
    End Function

#End Region

End Class
