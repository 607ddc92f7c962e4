' Finds accounting firm folders under each drive's SELVELIO folder, keeps a current firm, year and
' invoice index, and reads that selection's DBF tables to answer queries about invoices,
' customers, VAT codes and FPA_CU entries. The constructor runs SearchFirms, which scans the
' drives listed in CONF_USR.DBF or else all drives, then AssertFirm picks a year and rebuilds the
' index, customer and activity code lists in that order. The CurrentFirm, CurrentYear and
' CurrentIndex setters rerun the parts of that chain that depend on what changed. Every table read
' goes through GetTableFile, which builds root\SELVELIO\firm\year\table from the current
' selection. GetInvoiceText lays out a fixed-width preview with DistributeTexts and PadText, and
' GetVATInfo groups the rows of one document by CODIVA.
Imports System.IO

Public Class DatabaseManager

#Region "Constants"
    Friend Const SHOW_DEBUG_MSGBOXES As Boolean = False
    Private Const SEARCH_USING_CONF_USR_DB As Boolean = True
    ''' <summary>
    ''' AssertFolders appends this name to each drive root, while the other paths spell "\SELVELIO"
    ''' literally, so the two must stay the same.
    ''' </summary>
    Private Const SELVELIO_FOLDER_NAME As String = "SELVELIO"
    ''' <summary>
    ''' When filterAt is True, GetInvoiceRows drops rows whose CODART starts with this character, so
    ''' those rows also stay out of the GetVATInfo totals and out of the preview.
    ''' </summary>
    Private Const SPECIALROW_AT_CHAR As String = "@"
#End Region

#Region "Embedded classes / nested classes"
    ''' <summary>
    ''' Alignment used by PadText. Left pads or cuts on the right, Right pads or cuts on the left,
    ''' and Center splits the difference between both sides.
    ''' </summary>
    Private Enum PadAlignmentCodes
        Left
        Center
        Justify
        Right
    End Enum

    ''' <summary>
    ''' Ordinals of the RIGFAT fields printed in the preview, from CODART to SCONTO.
    ''' </summary>
    Private Enum DataColumnIndex
        ''' <summary>
        ''' The members after CODART count on from 3, so SCONTO is 10. GetInvoiceRowText therefore
        ''' reads eight consecutive ordinals, 3 to 10, into its eight-slot array.
        ''' </summary>
        CODART = 3
        DESC
        QTA
        PREZZO
        IMPONIB
        CODIVA
        TOTALE
        SCONTO
    End Enum

    ''' <summary>
    ''' RootFolder is a drive such as "C:", and Firm is a folder name under its SELVELIO folder.
    ''' Contains compares both fields by value.
    ''' </summary>
    Private Structure FirmPath
        Dim RootFolder As String
        Dim Firm As String
    End Structure

    ''' <summary>
    ''' One CODIVA group filled by GetVATInfo. Imponibile is the sum of the rows' IMPONIB, Imposta
    ''' is Imponibile * Percentage / 100, and TipoIVA and Description come from TABIVA.DBF.
    ''' </summary>
    Public Structure VATGroup
        Public CodIVA As String
        Public Imponibile As Double
        Public Percentage As Double
        Public Imposta As Double
        Public TipoIVA As Integer
        Public Description As String
        Public Natura As String
        Public RiferimentoNormativo As String
        Public EsigibilitaIVA As String
        Public Rows As DataRow()
    End Structure
#End Region

#Region "Properties"
    ''' <summary>
    ''' Holds the firms found by the last drive scan and stays Nothing until a scan has run.
    ''' GetTableFile returns a path only for a FirmPath contained here, so every table read needs a
    ''' firm taken from this list.
    ''' </summary>
    Private _firmPaths() As FirmPath
    ''' <summary>
    ''' Used only to locate CONF_USR.DBF. Firm tables are found under each scanned drive's SELVELIO
    ''' folder.
    ''' </summary>
    Private _selvelioPath As String = DriveRoot("C:") & "\SELVELIO"
    ''' <summary>
    ''' Holds the numeric subfolder names of the current firm in directory-listing order, not
    ''' sorted, and the CurrentYear setter accepts only these.
    ''' </summary>
    Private _firmYears() As Integer
    ''' <summary>
    ''' This array and _firmCustomerNames are parallel, are sorted together by customer code, and
    ''' are rebuilt together by CollectYearCustomers.
    ''' </summary>
    Private _firmCustomers() As String
    Private _firmCustomerNames() As String
    ''' <summary>
    ''' Holds the distinct CODATT values of the current index's invoices, in ascending order.
    ''' </summary>
    Private _firmCodAtts() As Integer
    ''' <summary>
    ''' Holds the names of the *.fat folders in the current year folder, passed through
    ''' GetExtensionRemovedPath. GetInvoices and GetInvoiceRows append ".FAT" to them again.
    ''' </summary>
    Private _firmIndexes() As String

    ''' <summary>
    ''' Every table read depends on this selection, so each change to it is followed by a rebuild of
    ''' the lists that were derived from it.
    ''' </summary>
    Private _currentFirmPath As FirmPath
    Private _currentYear As Integer
    Private _currentIndex As String
    Private _currentCodAtt As Integer
#End Region

#Region "Constructors / shared constructors"
    ''' <summary>
    ''' Firms are scanned and the first one selected before any public member runs. The preview
    ''' width then starts at 150 characters.
    ''' </summary>
    Sub New()
        SearchFirms()
        _nChars = 150
    End Sub
#End Region

#Region "Searching/scanning of dbf folder structure"
    ''' <summary>
    ''' The drives named in the configuration file are tried first. A warning box and a scan of all
    ''' drives follow only when that read reports failure, and the first firm of the resulting list
    ''' becomes current.
    ''' </summary>
    Private Sub SearchFirms()
        Dim done As Boolean = SearchOnConfUsr()
        If done = False Then MsgBox("File di configurazione delle aziende di Selvelio non trovato!", MsgBoxStyle.Exclamation)
        If done = False Then SearchOnDrives()
        If _firmPaths IsNot Nothing AndAlso _firmPaths.Length > 0 Then
            AssertFirm(_firmPaths(0))
        End If
    End Sub

    Private Sub SearchOnDrives()
        Dim driveNames As String() = Nothing
        ObraNor.Path.SearchAllDrives(driveNames)
        SearchOnDrives(driveNames)
    End Sub

    ''' <summary>
    ''' Rebuilds _firmPaths from scratch and appends each drive's firms in drive order. Any
    ''' exception ends the scan silently and keeps the firms gathered up to that point.
    ''' </summary>
    Private Sub SearchOnDrives(ByVal driveNames As String())
        Dim i As Integer, d As String
        Dim newFirms As FirmPath() = Nothing, k As Integer

        Try
            _firmPaths = New FirmPath() {}
            For Each d In driveNames
                ' AssertFolders leaves its ByRef array unchanged when the drive has no SELVELIO
                ' folder. Without this reset, the previous drive's firms would be appended a
                ' second time.
                newFirms = Nothing
                ' Accepts bare letters such as "D" from CONF_USR.DBF as well as "D:".
                If d.EndsWith(":") = False Then
                    d += ":"
                End If
                d = DriveRoot(d)

                If AssertFolders(d, newFirms) Then
                    i = _firmPaths.Length
                    ' For example, 2 stored firms and 3 new ones give an upper bound of 2 + 3 - 1
                    ' = 4, and the copy fills slots 2 to 4.
                    ReDim Preserve _firmPaths(_firmPaths.Length + newFirms.Length - 1)
                    For k = 0 To newFirms.Length - 1
                        _firmPaths(i) = newFirms(k)
                        i += 1
                    Next
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads the drive letters from the first row of CONF_USR.DBF and scans only those drives. True
    ''' means a scan assigned _firmPaths, possibly with an empty array. False means the file was
    ''' absent or failed to read before any scan started.
    ''' </summary>
    Private Function SearchOnConfUsr() As Boolean
        Dim readData As DataTable
        ' This path is fixed under the folder that DriveRoot gives for "C:", whatever drives the
        ' firms themselves are on.
        Dim fileNameConfUsr As String = _selvelioPath & "\user.usr\CONF_USR.DBF"
        Dim drives As String(), nDrives As Integer

        Try
            If ObraNor.Path.IsFile(fileNameConfUsr) Then
                readData = DBFReader.ReadDBF(fileNameConfUsr)
                If readData IsNot Nothing AndAlso readData.Rows IsNot Nothing AndAlso readData.Rows.Count > 0 Then
                    Dim row As DataRow, sDrives As String
                    row = readData.Rows(0)
                    sDrives = row("Drives")
                    sDrives = Trim(sDrives)

                    ' Each character is one drive, so a trimmed value "CDE" gives "C", "D" and
                    ' "E". An empty value gives an empty array and a scan of no drives.
                    nDrives = sDrives.Length
                    ReDim drives(nDrives - 1)
                    For i = 0 To nDrives - 1
                        drives(i) = sDrives(i)
                    Next

                    SearchOnDrives(drives)
                End If
            End If
        Catch ex As Exception
        End Try

        If _firmPaths Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' A folder counts as a firm when its name has at most 8 characters and no dot, and it holds
    ''' BANCHE.DBF, BENAMM.DBF and PAGAME.DBF. It also needs a year folder with a *.fat subfolder
    ''' whose FATTUR.DBF has at least one row. Exceptions are swallowed and the flag as set so far
    ''' is returned.
    ''' </summary>
    Private Function IsValidFirm(ByVal folder As String) As Boolean
        Dim year As String, readData As DataTable,
            aFAT As IO.DirectoryInfo(), faFAT As IO.DirectoryInfo, s As String, fi As Boolean = False,
            d As IO.DirectoryInfo

        Try
            d = New IO.DirectoryInfo(folder)
            If d.Name.Length > 8 Then Return False
            If d.Name.IndexOf(".") >= 0 Then Return False

            If Not File.Exists(folder & "\BANCHE.DBF") Then Return False
            If Not File.Exists(folder & "\BENAMM.DBF") Then Return False
            If Not File.Exists(folder & "\PAGAME.DBF") Then Return False

            year = Now.Date.Year.ToString()
            ' Checks 21 year folders, newest first, and stops at the first non-empty invoice
            ' table, so older years are read only when the recent ones have no invoices.
            For j = Now.Date.Year To Now.Date.Year - 20 Step -1
                d = New IO.DirectoryInfo(folder & "\" & j.ToString())
                If d.Exists Then
                    aFAT = d.GetDirectories("*.fat")
                    If aFAT IsNot Nothing Then
                        For Each faFAT In aFAT
                            s = faFAT.FullName & "\FATTUR.DBF"
                            If ObraNor.Path.IsFile(s) Then
                                readData = DBFReader.ReadDBF(s)

                                If readData IsNot Nothing AndAlso readData.Rows IsNot Nothing Then
                                    If readData.Rows.Count > 0 Then fi = True
                                    ' The table is read only to count its rows, and this runs for
                                    ' every candidate folder on every scanned drive.
                                    readData.Dispose()
                                End If

                                If fi Then Exit For
                            End If
                        Next
                    End If
                End If

                If fi Then Exit For
            Next
        Catch ex As Exception
        End Try

        Return fi
    End Function

    ''' <summary>
    ''' Returns True only when the drive's SELVELIO folder has at least one valid firm.
    ''' </summary>
    Private Function AssertFolders(ByVal rootFolder As String, ByRef firms() As FirmPath) As Boolean
        If IsValidFolder(rootFolder) Then
            Dim key() As String, i As Integer, folder As String

            ' Handles a root such as "C:" as well as a root that already ends in "\".
            If rootFolder.EndsWith("\") Then
                folder = rootFolder & SELVELIO_FOLDER_NAME
            Else
                folder = rootFolder & "\" & SELVELIO_FOLDER_NAME
            End If

            ' Each key is a firm folder name. Storing it with the same root lets GetTableFile
            ' rebuild the full path later.
            key = CollectFirmKeys(folder)

            If key IsNot Nothing AndAlso key.Count > 0 Then
                ReDim firms(key.Length - 1)
                For i = 0 To key.Length - 1
                    firms(i).RootFolder = rootFolder
                    firms(i).Firm = key(i)
                Next
            Else
                ' Clearing firms here is what makes the function return False.
                firms = Nothing
            End If
        End If

        Return (firms IsNot Nothing)
    End Function

    ''' <summary>
    ''' Makes firm current and rebuilds everything that depends on it. The year is the current
    ''' calendar year when the firm has that folder, otherwise the last year in listing order, or 0
    ''' when the list is empty.
    ''' </summary>
    Private Sub AssertFirm(ByVal firm As FirmPath)
        Dim y As Integer, has As Boolean

        _currentFirmPath = firm

        If firm.Firm IsNot Nothing Then
            _firmYears = CollectFirmYears(firm)
            _currentYear = _firmYears(0)
        Else
            _firmYears = New Integer() {}
        End If

        For Each y In _firmYears
            If y = Now.Date.Year Then
                _currentYear = y
                has = True
                Exit For
            End If
        Next

        If has = False Then
            If _firmYears.Length > 0 Then
                _currentYear = _firmYears(_firmYears.Count - 1)
            Else
                _currentYear = 0
            End If
        End If

        ' Indexes must come first, because AssertCodAtts reads FATTUR.DBF through _currentIndex.
        ' Customers and activity codes both read their tables from the year just chosen.
        AssertIndexes()
        AssertCustomers()
        AssertCodAtts()
    End Sub

    ''' <summary>
    ''' True when the current year folder holds FPA_CU.DBF. If GetTableFile returns Nothing,
    ''' File.Exists returns False.
    ''' </summary>
    Public Function HasFPACU() As Boolean
        Dim path As String, onlyFPACU As Boolean

        path = GetTableFile(_currentFirmPath, _currentYear, "FPA_CU.DBF")
        onlyFPACU = File.Exists(path)

        Return onlyFPACU
    End Function

    ''' <summary>
    ''' When FPA_CU.DBF exists, only customers listed in it are kept. Otherwise every client in
    ''' CLIENT.DBF is listed.
    ''' </summary>
    Private Sub AssertCustomers()
        Dim onlyFPACU As Boolean

        onlyFPACU = HasFPACU()
        CollectYearCustomers(_currentFirmPath, _currentYear, onlyFPACU, _currentIndex, _firmCustomers, _firmCustomerNames)
    End Sub

    ''' <summary>
    ''' Lists the *.fat folders of the current year folder. That folder must exist, because
    ''' DirectoryInfo.GetDirectories throws when it does not, for example when _currentYear is 0.
    ''' </summary>
    Private Sub AssertIndexes()
        Dim s As DirectoryInfo, path As String, aFat As DirectoryInfo(), f As DirectoryInfo, items() As String = {}
        path = _currentFirmPath.RootFolder & "\SELVELIO\" & _currentFirmPath.Firm & "\" & _currentYear.ToString()
        f = New DirectoryInfo(path)
        aFat = f.GetDirectories("*.fat")

        For Each s In aFat
            ' items starts empty, so each pass adds one slot and fills it.
            ReDim Preserve items(items.Length)
            items(items.Length - 1) = ObraNor.Path.GetExtensionRemovedPath(s.Name)
        Next

        ReDim _firmIndexes(items.Length - 1)
        items.CopyTo(_firmIndexes, 0)

        If _firmIndexes.Length > 0 Then
            ' The previous index is kept when the new year has a folder of the same name. With no
            ' folders at all, the old value is left as it is.
            If _currentIndex Is Nothing OrElse Not _firmIndexes.Contains(_currentIndex) Then
                _currentIndex = _firmIndexes(0)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Collects the activity codes used by invoices of the current index and ignores rows with
    ''' TIPOFAT "X". The Hashtable keys make the values distinct, so CODATT 2, 1, 2 yields 1, 2
    ''' after the sort.
    ''' </summary>
    Private Sub AssertCodAtts()
        Dim hash As New Hashtable()
        Dim invoices As DataTable = GetInvoices(), invoice As DataRow, codAtt As Integer, tipoDoc As String

        If invoices IsNot Nothing Then
            For Each invoice In invoices.Rows
                tipoDoc = CStr(invoice("TIPOFAT"))
                If tipoDoc <> "X" Then
                    codAtt = CInt(invoice("CODATT"))
                    hash(codAtt) = True
                End If
            Next
        End If

        ' With no table or no invoices the upper bound is -1, which gives an empty array.
        ReDim _firmCodAtts(hash.Keys.Count - 1)
        hash.Keys.CopyTo(_firmCodAtts, 0)
        Array.Sort(_firmCodAtts)
    End Sub
#End Region

#Region "Public properties"
    Private _nChars As Integer
    Public Property NChars() As Integer
        Get
            Return _nChars
        End Get
        Set(ByVal value As Integer)
            ' Values outside 1 to 9999 are ignored silently and the old width is kept.
            If value >= 1 AndAlso value < 10000 Then
                _nChars = value
            End If
        End Set
    End Property

    Public Property CurrentFirm() As String
        Get
            Return _currentFirmPath.Firm
        End Get
        Set(ByVal value As String)
            ' When two drives hold firms with the same name, the first one in _firmPaths is taken.
            ' An unknown name changes nothing.
            If String.Compare(_currentFirmPath.Firm, value) <> 0 Then
                For Each firm As FirmPath In _firmPaths
                    If firm.Firm = value Then
                        _currentFirmPath = firm
                        AssertFirm(_currentFirmPath)
                        Exit For
                    End If
                Next
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns a copy, so callers cannot reorder the array that has to stay parallel to
    ''' _firmCustomerNames.
    ''' </summary>
    Public ReadOnly Property CustomerKeys() As String()
        Get
            Dim keys() As String
            If _firmCustomers IsNot Nothing Then
                ReDim keys(_firmCustomers.Length - 1)
                _firmCustomers.CopyTo(keys, 0)
            Else
                keys = {}
            End If
            Return keys
        End Get
    End Property

    ''' <summary>
    ''' Only stores the value. No list is derived from it, so nothing is reloaded.
    ''' </summary>
    Public Property CurrentCodAtt() As Integer
        Get
            Return _currentCodAtt
        End Get
        Set(ByVal value As Integer)
            If _currentCodAtt <> value Then
                _currentCodAtt = value
            End If
        End Set
    End Property

    Public ReadOnly Property CustomerNames() As String()
        Get
            Dim names() As String
            If _firmCustomerNames IsNot Nothing Then
                ReDim names(_firmCustomerNames.Length - 1)
                _firmCustomerNames.CopyTo(names, 0)
            Else
                names = {}
            End If
            Return names
        End Get
    End Property

    ''' <summary>
    ''' Years missing from Years are ignored. A new year can have different *.fat folders, so
    ''' indexes are rebuilt before customers and activity codes.
    ''' </summary>
    Public Property CurrentYear() As Integer
        Get
            Return _currentYear
        End Get
        Set(ByVal value As Integer)
            If _currentYear <> value AndAlso Years.Contains(value) Then
                _currentYear = value
                AssertIndexes()
                AssertCustomers()
                AssertCodAtts()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only names in Indexes are accepted. The index list of the year does not change, so only
    ''' customers and activity codes are reloaded.
    ''' </summary>
    Public Property CurrentIndex() As String
        Get
            Return _currentIndex
        End Get
        Set(ByVal value As String)
            If String.Compare(_currentIndex, value) <> 0 AndAlso Indexes.Contains(value) Then
                _currentIndex = value
                AssertCustomers()
                AssertCodAtts()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Needs _firmPaths to have been assigned by a scan. Keys follow scan order and repeat when two
    ''' drives hold firms with the same name.
    ''' </summary>
    Public ReadOnly Property FirmKeys() As String()
        Get
            Dim keys(_firmPaths.Count - 1) As String
            For i = 0 To _firmPaths.Length - 1
                keys(i) = _firmPaths(i).Firm
            Next
            Return keys
        End Get
    End Property

    Public ReadOnly Property CodAtts() As Integer()
        Get
            Dim codAttsCopy() As Integer
            If _firmCodAtts Is Nothing = False Then
                ReDim codAttsCopy(_firmCodAtts.Count - 1)
                _firmCodAtts.CopyTo(codAttsCopy, 0)
            Else
                codAttsCopy = {}
            End If
            Return codAttsCopy
        End Get
    End Property

    ''' <summary>
    ''' Each read allocates a fresh copy, and the CurrentYear setter reads it once per assignment.
    ''' </summary>
    Public ReadOnly Property Years() As Integer()
        Get
            Dim yearsCopy() As Integer

            If _firmYears IsNot Nothing Then
                ReDim yearsCopy(_firmYears.Count - 1)
                _firmYears.CopyTo(yearsCopy, 0)
            Else
                yearsCopy = {}
            End If

            Return yearsCopy
        End Get
    End Property

    Public ReadOnly Property Indexes() As String()
        Get
            Dim indexesCopy() As String

            If _firmIndexes IsNot Nothing Then
                ReDim indexesCopy(_firmIndexes.Count - 1)
                _firmIndexes.CopyTo(indexesCopy, 0)
            Else
                indexesCopy = {}
            End If

            Return indexesCopy
        End Get
    End Property
#End Region

#Region "Helper methods"
    ''' <summary>
    ''' Converts a field value with the invariant culture in force, so the string "1234.50" reads as
    ''' 1234.5 in any locale. Double and Decimal values are converted directly, and the caller's
    ''' culture is put back afterwards.
    ''' </summary>
    Private Function CDouble(ByVal value As Object) As Double
        Dim info As Globalization.CultureInfo

        info = System.Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        If TypeOf value Is Double Then
            CDouble = DirectCast(value, Double)
        ElseIf TypeOf value Is Decimal Then
            CDouble = Convert.ToDouble(CDec(value))
        Else
            CDouble = CDbl(value)
        End If
        Threading.Thread.CurrentThread.CurrentCulture = info
    End Function

    ''' <summary>
    ''' The folder that stands for a drive such as "C:": the drive itself, or the subfolder named
    ''' as its letter of the folder that the setting DrivesFolder names.
    ''' </summary>
    Private Shared Function DriveRoot(ByVal drive As String) As String
        ' With DrivesFolder set to "drives", "C:" becomes the folder "C" inside the full path of
        ' "drives", resolved against the working directory. With no setting, "C:" comes back
        ' unchanged.
        If String.IsNullOrEmpty(My.Settings.DrivesFolder) Then Return drive
        Return IO.Path.Combine(IO.Path.GetFullPath(My.Settings.DrivesFolder), drive.TrimEnd(":"c))
    End Function

    ''' <summary>
    ''' A drive root counts only when its SELVELIO folder holds at least one firm that passes
    ''' IsValidFirm.
    ''' </summary>
    Private Function IsValidFolder(ByVal folder As String) As Boolean
        Dim d As New IO.DirectoryInfo(folder)
        If d.Exists = False Then Return False
        ' For a drive such as "C:", this gives "C:\SELVELIO".
        folder &= "\SELVELIO"
        Dim keys() As String = CollectFirmKeys(folder)
        Return (keys.Length > 0)
    End Function
#End Region

#Region "Collectors"
    ''' <summary>
    ''' Returns the names of the direct subfolders that pass IsValidFirm. When folder does not exist
    ''' the result is an empty array, never Nothing.
    ''' </summary>
    Private Function CollectFirmKeys(ByVal folder As String) As String()
        Dim aFirm As IO.DirectoryInfo(), firm As IO.DirectoryInfo,
            found As New List(Of String)
        firm = New IO.DirectoryInfo(folder)
        If firm.Exists Then
            aFirm = firm.GetDirectories()
            If aFirm.Count > 0 Then
                For Each firm In aFirm
                    If IsValidFirm(firm.FullName) Then found.Add(firm.Name)
                Next
            End If
        End If
        Return found.ToArray()
    End Function

    ''' <summary>
    ''' Fills two parallel arrays, codes and names, from CLIENT.DBF of the current firm and year.
    ''' With onlyFPACU set, only codes that also appear in FPA_CU.DBF are kept, each once. The
    ''' arrays are sized for all clients, then trimmed to the number filled and sorted together by
    ''' code.
    ''' </summary>
    Private Function CollectYearCustomers(ByVal firmKey As FirmPath, ByVal year As Integer,
        ByVal onlyFPACU As Boolean, ByVal currentIndex As String, ByRef customerKeys() As String,
        ByRef customerNames() As String) As Boolean
        Dim found As New List(Of Integer), hashNames As New Hashtable,
            codCli As String, name As String, customers As DataTable,
            custRow As DataRow, i As Integer, fpaCU As DataTable

        customers = GetTable("CLIENT.DBF")
        If customers IsNot Nothing AndAlso customers.Rows IsNot Nothing Then
            For Each custRow In customers.Rows
                codCli = CStr(custRow("CODCLI"))
                name = CStr(custRow("RA1CLI"))
                ' A later row with the same CODCLI overwrites the earlier name, so each code
                ' appears once.
                hashNames(codCli) = name
            Next
        End If

        ReDim customerKeys(hashNames.Keys.Count - 1)
        ReDim customerNames(hashNames.Keys.Count - 1)

        If onlyFPACU Then
            Dim hash As New Hashtable

            fpaCU = GetTable("FPA_CU.DBF")
            If fpaCU IsNot Nothing Then
                If fpaCU IsNot Nothing AndAlso fpaCU.Rows IsNot Nothing Then
                    For Each custRow In fpaCU.Rows
                        codCli = CStr(custRow("CODCLI"))
                        name = DirectCast(hashNames(codCli), String)
                        ' A code can appear on several FPA_CU.DBF rows. The second Hashtable keeps
                        ' its first occurrence only, and codes missing from CLIENT.DBF are
                        ' skipped.
                        If hashNames.Contains(codCli) AndAlso Not hash.Contains(codCli) Then
                            customerKeys(i) = codCli
                            customerNames(i) = name
                            hash(codCli) = True
                            i += 1
                        End If
                    Next
                End If
            End If
        Else
            For Each codCli In hashNames.Keys
                name = DirectCast(hashNames(codCli), String)
                customerKeys(i) = codCli
                customerNames(i) = name
                i += 1
            Next
        End If

        ' If 10 clients sized the arrays but only 4 matched, both arrays shrink to 4 entries. With
        ' 0 matches the bound -1 leaves them empty.
        If i < customerKeys.Length Then
            ReDim Preserve customerKeys(i - 1), customerNames(i - 1)
        End If

        ' Sorts the keys and moves each name along with its key, so the pairs stay aligned.
        Array.Sort(customerKeys, customerNames)

        Return (customerKeys IsNot Nothing)
    End Function

    ''' <summary>
    ''' A year is any subfolder whose name parses as an integer from 1900 to 9999, so folders named
    ''' "ARCH" or "99" are skipped. The order follows GetDirectories.
    ''' </summary>
    Private Function CollectFirmYears(ByVal firmKey As FirmPath) As Integer()
        Dim years As New List(Of Integer),
            firm As IO.DirectoryInfo, aFirm As IO.DirectoryInfo(), year As Integer
        firm = New IO.DirectoryInfo(firmKey.RootFolder & "\SELVELIO\" & firmKey.Firm)
        If firm.Exists Then
            aFirm = firm.GetDirectories()
            If aFirm.Count > 0 Then
                For Each firm In aFirm
                    If Integer.TryParse(firm.Name, year) AndAlso year >= 1900 AndAlso year <= 9999 Then
                        years.Add(year)
                    End If
                Next
            End If
        End If
        Return years.ToArray()
    End Function
#End Region

#Region "Access to database tables"
    ''' <summary>
    ''' Builds root\SELVELIO\firm\year\tableKey, for example a CLIENT.DBF path inside the year
    ''' folder of firm "AZ01" on "C:". Returns Nothing for a firm missing from _firmPaths, and
    ''' Contains compares FirmPath values field by field.
    ''' </summary>
    Private Function GetTableFile(ByVal firm As FirmPath, ByVal year As Integer, ByVal tableKey As String) As String
        Dim path As String = Nothing
        If _firmPaths IsNot Nothing AndAlso _firmPaths.Contains(firm) Then
            path = firm.RootFolder & "\SELVELIO\" & firm.Firm & "\" & year.ToString() & "\" & tableKey
        End If
        Return path
    End Function

    ''' <summary>
    ''' Returns Nothing when the firm is unknown or the file is absent, so callers check for Nothing
    ''' instead of catching exceptions.
    ''' </summary>
    Private Function GetTable(ByVal firm As FirmPath, ByVal year As Integer, ByVal tableKey As String) As DataTable
        Dim path As String, table As DataTable = Nothing

        If _firmPaths.Contains(firm) Then
            path = GetTableFile(firm, year, tableKey)
            If File.Exists(path) Then
                table = DBFReader.ReadDBF(path)
            End If
        End If

        Return table
    End Function

    Private Function GetTable(ByVal tableKey As String) As DataTable
        Return GetTable(_currentFirmPath, _currentYear, tableKey)
    End Function

    ''' <summary>
    ''' Reads FATTUR.DBF of the current index, so an index "ABC" reads "ABC.FAT\FATTUR.DBF" inside
    ''' the year folder.
    ''' </summary>
    Public Function GetInvoices() As DataTable
        Dim tableKey As String = _currentIndex & ".FAT\FATTUR.DBF"
        Return GetTable(tableKey)
    End Function

    ''' <summary>
    ''' Scans linearly and returns the first row with the given activity code, type and number. Rows
    ''' typed "X" are never returned, so asking for type "X" always gives Nothing.
    ''' </summary>
    Public Function GetInvoice(ByVal codAtt As Integer, ByVal tipoDoc As String, ByVal id As Integer) As DataRow
        Dim table As DataTable = GetInvoices(), valID As Integer, tipoDocLine As String
        If table IsNot Nothing AndAlso table.Rows IsNot Nothing Then
            For Each row As DataRow In table.Rows
                Dim codAttLine As Integer
                tipoDocLine = row("TIPOFAT").ToString()
                valID = CInt(row("NUMFAT"))
                codAttLine = CInt(row("CODATT"))
                If tipoDocLine <> "X" AndAlso tipoDoc = tipoDocLine AndAlso codAttLine = codAtt AndAlso valID = id Then
                    Return row
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks in SERIE.DBF for the row of codAtt with NUMERAZ 0. It returns that row's trimmed
    ''' SUFFIX_NC for "N", and SUFFIX_FT for "F", "S", "C", "X" and "R". Without a matching row the
    ''' result is "", and an unknown tipoDoc throws only when such a row exists.
    ''' </summary>
    Public Function GetInvoiceSuffix(ByVal codAtt As Integer, ByVal tipoDoc As String) As String
        Dim datTable As DataTable, suffixFT As String, suffixNC As String, datCodAtt As Integer, datNumeraz As Integer

        datTable = GetTable("SERIE.DBF")
        If datTable IsNot Nothing AndAlso datTable.Rows IsNot Nothing Then
            For Each datRow As DataRow In datTable.Rows
                datCodAtt = CInt(datRow("CODATT"))
                datNumeraz = CInt(datRow("NUMERAZ"))
                suffixFT = Trim(CStr(datRow("SUFFIX_FT")))
                suffixNC = Trim(CStr(datRow("SUFFIX_NC")))

                If datCodAtt = codAtt AndAlso datNumeraz = 0 Then
                    Select Case tipoDoc
                        Case "F"
                            Return suffixFT
                        Case "S"
                            Return suffixFT
                        Case "N"
                            Return suffixNC
                        Case "C"
                            Return suffixFT
                        Case "X", "R"
                            Return suffixFT
                        Case Else
                            Throw New NotSupportedException("Caso non previsto di fattura")
                    End Select
                End If
            Next
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Id 27 with suffix "A" gives "27/A". A Nothing or empty suffix gives "27".
    ''' </summary>
    Public Shared Function GetInvoiceIDStr(ByVal id As Integer, ByVal suffix As String) As String
        Dim str As String = id.ToString()
        If suffix IsNot Nothing AndAlso suffix.Length > 0 Then str &= "/" & suffix
        Return str
    End Function

    ''' <summary>
    ''' False when no invoice matches, and also when the invoice's type is "X" or "R".
    ''' </summary>
    Public Function GetInvoiceInfo(ByVal codAtt As Integer, ByVal tipoDoc As String, ByVal id As Integer, ByRef info As InvoiceInfo) As Boolean
        Dim row As DataRow = GetInvoice(codAtt, tipoDoc, id)
        Return GetInvoiceInfo(codAtt, tipoDoc, id, row, info)
    End Function

    ''' <summary>
    ''' Maps TIPOFAT "F" to TD01, "S" to TD02, and "N" and "C" to TD04. Types "X" and "R" leave info
    ''' as a fresh unfilled object and return False, and any other type throws. Null amounts become
    ''' 0.
    ''' </summary>
    Private Function GetInvoiceInfo(ByVal codAtt As Integer, ByVal tipoDoc As String, ByVal id As Integer, ByVal row As DataRow, ByRef info As InvoiceInfo) As Boolean
        Dim found As Boolean, skip As Boolean, bType As String

        If row IsNot Nothing Then
            info = New InvoiceInfo()

            skip = False
            bType = CStr(row("TIPOFAT"))
            Select Case bType
                Case "F" : info.fatTipo = "TD01"
                Case "S" : info.fatTipo = "TD02"

                Case "N" : info.fatTipo = "TD04" ' note di variazione / note di credito
                Case "C" : info.fatTipo = "TD04"

                Case "X", "R" : skip = True

                Case Else : Throw New NotSupportedException("Caso non previsto di fattura")
            End Select

            If skip = False Then
                ' The suffix is looked up with the caller's tipoDoc, which GetInvoice has already
                ' matched against TIPOFAT.
                Dim suffix As String = GetInvoiceSuffix(codAtt, tipoDoc)

                info.idStr = GetInvoiceIDStr(id, suffix)
                info.dateDoc = CDate(row("DATFAT"))

                If row.IsNull("SCO_CHIU") = False Then
                    info.scontoTot = CDouble(row("SCO_CHIU"))
                Else
                    info.scontoTot = 0
                End If

                If row.IsNull("TOT_TRASP") = False Then
                    info.totTrasp = CDouble(row("TOT_TRASP"))
                Else
                    info.totTrasp = 0
                End If

                If row.IsNull("TOT_VAR") = False Then
                    info.totVarie = CDouble(row("TOT_VAR"))
                Else
                    info.totVarie = 0
                End If

                If row.IsNull("ART15") = False Then
                    info.totArt15 = CDouble(row("ART15"))
                Else
                    info.totArt15 = 0
                End If

                If row.IsNull("TOTALE") = False Then
                    info.totale = CDouble(row("TOTALE"))
                Else
                    info.totale = 0
                End If

                ' Columns.Contains guards tables that have no FPA_CU column, because IsNull throws
                ' for an unknown column name.
                If row.Table.Columns.Contains("FPA_CU") AndAlso row.IsNull("FPA_CU") = False Then
                    info.fpaCU = CStr(row("FPA_CU"))
                Else
                    info.fpaCU = ""
                End If

                found = True
            End If
        End If

        Return found
    End Function

    ''' <summary>
    ''' Takes the invoice's CODCLI and copies that client's fields from CLIENT.DBF into the ByRef
    ''' arguments. The loop does not stop at a match, so the last row with that code wins. With no
    ''' match the arguments are left untouched and the result is False.
    ''' </summary>
    Public Function GetInvoiceCustomer(ByVal codAtt As Integer, ByVal tipoDoc As String, ByVal id As Integer,
        ByRef codCliente As String, ByRef ragSoc1 As String, ByRef ragSoc2 As String, ByRef address As String,
        ByRef town As String, ByRef prov As String, ByRef zip As String, ByRef partitaIVA As String,
        ByRef fiscalCode As String) As Boolean
        Dim invoice As DataRow, custs As DataTable = Nothing, ok As Boolean,
            thisCodCli As String, row As DataRow, cliCode As String = Nothing

        invoice = GetInvoice(codAtt, tipoDoc, id)
        If invoice IsNot Nothing Then
            cliCode = invoice("CODCLI").ToString()
            If cliCode Is Nothing = False Then
                custs = GetTable("CLIENT.DBF")
            End If
        End If

        If custs IsNot Nothing AndAlso custs.Rows IsNot Nothing Then
            For Each row In custs.Rows
                thisCodCli = CStr(row("CODCLI"))
                If String.Compare(thisCodCli, cliCode) = 0 Then
                    codCliente = cliCode
                    ragSoc1 = CStr(row("RA1CLI"))
                    ragSoc2 = CStr(row("RA2CLI"))
                    address = CStr(row("INDCLI"))
                    town = CStr(row("CITCLI"))
                    prov = CStr(row("PROCLI"))
                    zip = CStr(row("CAPCLI"))
                    partitaIVA = CStr(row("IVACLI"))
                    fiscalCode = CStr(row("FISCLI"))

                    ok = True
                End If
            Next
        End If

        If custs IsNot Nothing Then custs.Dispose()
        Return ok
    End Function

    ''' <summary>
    ''' CODART is checked for null by name but read by ordinal 3, as in DataColumnIndex.CODART. A
    ''' null or empty code never counts as special.
    ''' </summary>
    Private Function HasSpecialCharAtStart(ByVal row As DataRow, ByVal specialChar As String) As Boolean
        Dim codArt As String = ""
        If row("CODART") IsNot Nothing AndAlso row.IsNull("CODART") = False Then
            codArt = CStr(row(3))
        End If
        Return codArt.StartsWith(specialChar)
    End Function

    ''' <summary>
    ''' Returns the rows of one document from the current index's RIGFAT.DBF, in table order: same
    ''' CODATT, TIPOFAT and NUMFAT, never type "X". With filterAt set, rows whose CODART starts with
    ''' "@" are left out. The result is an empty array, not Nothing, when nothing matches or the
    ''' table is absent.
    ''' </summary>
    Public Function GetInvoiceRows(ByVal codAtt As Integer, ByVal tipoDoc As String, ByVal id As Integer, ByVal filterAt As Boolean) As DataRow()
        Dim valCodAtt As Integer,
            valTipoDoc As String, valID As Integer, list As New List(Of DataRow), isSpecial As Boolean

        Const specialChar As String = SPECIALROW_AT_CHAR

        Dim table As DataTable = GetTable(_currentIndex & ".FAT\RIGFAT.DBF")
        If table IsNot Nothing Then
            If table IsNot Nothing Then
                For Each row As DataRow In table.Rows
                    isSpecial = HasSpecialCharAtStart(row, specialChar)
                    If Not (isSpecial AndAlso filterAt) Then
                        valCodAtt = CInt(row("CODATT"))
                        valTipoDoc = CStr(row("TIPOFAT"))
                        valID = CInt(row("NUMFAT"))
                        If valTipoDoc <> "X" AndAlso valCodAtt = codAtt AndAlso valTipoDoc = tipoDoc AndAlso valID = id Then
                            list.Add(row)
                        End If
                    End If
                Next
            End If
        End If
        Return list.ToArray()
    End Function
#End Region

#Region "Codici Univoci"
    ''' <summary>
    ''' Lists every FPA_CU.DBF entry of the client.
    ''' </summary>
    Public Function GetCodUnivociFPA(ByVal codCli As String, ByRef entries() As FPACUEntry) As Boolean
        Return GetCodUnivociFPA(codCli, False, Nothing, entries)
    End Function

    ''' <summary>
    ''' Lists only the client's entries whose FPA_CU equals codUnivoco.
    ''' </summary>
    Public Function GetCodUnivociFPA(ByVal codCli As String, ByVal codUnivoco As String, ByRef entries() As FPACUEntry) As Boolean
        Return GetCodUnivociFPA(codCli, True, codUnivoco, entries)
    End Function

    ''' <summary>
    ''' Collects the FPA_CU.DBF rows whose CODCLI equals codCli, optionally also matching
    ''' codUnivoco, in table order. Null FPA_CU or DESC values become "". Split is True only for an
    ''' FPA_SPLIT of "S" in either case. When the table is absent, entries keeps the caller's value
    ''' and the result is based on that value.
    ''' </summary>
    Private Function GetCodUnivociFPA(ByVal codCli As String, ByVal usesCodUnivoco As Boolean, ByVal codUnivoco As String, ByRef entries() As FPACUEntry) As Boolean
        Dim entry As FPACUEntry, tmpCodUni As String, product As DataRow, tmpCodCli As String,
            tmpSplit As String
        Dim table As DataTable = GetTable("FPA_CU.DBF"), tmpList() As FPACUEntry = Nothing

        If table IsNot Nothing Then
            For Each product In table.Rows
                tmpCodCli = product("CODCLI")
                tmpCodUni = product("FPA_CU").ToString()

                If tmpCodCli = codCli Then
                    If usesCodUnivoco = False OrElse codUnivoco = tmpCodUni Then
                        If tmpList Is Nothing Then
                            ReDim tmpList(0)
                        Else
                            ' Grows the array by one slot for each matching row.
                            ReDim Preserve tmpList(tmpList.Length)
                        End If

                        entry = New FPACUEntry()

                        entry.CodCli = codCli

                        If product.IsNull("FPA_CU") = False Then
                            entry.CodUnivoco = CStr(product("FPA_CU"))
                        Else
                            entry.CodUnivoco = ""
                        End If

                        If product.IsNull("DESC") = False Then
                            entry.Description = CStr(product("DESC"))
                        Else
                            entry.Description = ""
                        End If

                        If product.IsNull("FPA_SPLIT") = False Then
                            tmpSplit = CStr(product("FPA_SPLIT"))
                            entry.Split = False
                            If String.Compare(tmpSplit, "S", True) = 0 Then entry.Split = True
                        End If

                        tmpList(tmpList.Length - 1) = entry
                    End If
                End If
            Next

            entries = tmpList
        End If

        If entries Is Nothing OrElse entries.Length <= 0 Then
            Return False
        Else
            Return True
        End If
    End Function
#End Region

#Region "Calcolazioni"
    ''' <summary>
    ''' Groups the document's priced rows by CODIVA, sums IMPONIB per group, looks up the rate in
    ''' TABIVA.DBF, and returns the total of taxable amount plus tax. For example, rows of 100 and
    ''' 50 at 22% give Imponibile 150 and Imposta 33, and add 183 to the result.
    ''' </summary>
    Public Function GetVATInfo(ByVal invoiceCodAtt As Integer, ByVal invoiceTipoDoc As String, ByVal invoiceID As Integer, ByVal filterAt As Boolean, ByRef result() As VATGroup) As Double
        Dim key As String, infolinee As IDictionary = CalculateDettagliLinee(invoiceCodAtt, invoiceTipoDoc, invoiceID, filterAt), accumulo As Double, listaRows() As DataRow,
            imponibile As Double, percentuale As Double, imposta As Double, descIVA As String = "", i As Integer, j As Integer, gruppoTemp As VATGroup, tipoIVA As Integer

        GetVATInfo = 0
        If infolinee IsNot Nothing Then
            ReDim result(infolinee.Count - 1)

            accumulo = 0
            For Each key In infolinee.Keys
                listaRows = CType(infolinee(key), DataRow())

                imponibile = 0
                For Each row In listaRows
                    If row.IsNull("IMPONIB") = False Then
                        imponibile += CDbl(row("IMPONIB"))
                    End If
                Next

                percentuale = 0 : descIVA = "" : tipoIVA = 0
                ' An unknown code leaves the rate at 0, so its group adds no tax.
                GetCodIva(key, percentuale, descIVA, tipoIVA)
                imposta = imponibile * percentuale / 100

                accumulo += imponibile + imposta

                result(i).CodIVA = key
                result(i).Imponibile = imponibile
                result(i).Percentage = percentuale
                result(i).Imposta = imposta
                result(i).TipoIVA = tipoIVA
                result(i).Description = descIVA
                result(i).Natura = ""
                result(i).RiferimentoNormativo = ""
                result(i).EsigibilitaIVA = "I"

                i += 1
            Next

            ' Hashtable order is arbitrary, so an exchange sort puts the groups in CodIVA order,
            ' for example "04", "10", "22".
            For i = 0 To result.Length - 2
                For j = i + 1 To result.Length - 1
                    If String.Compare(result(i).CodIVA, result(j).CodIVA) > 0 Then
                        gruppoTemp = result(i)
                        result(i) = result(j)
                        result(j) = gruppoTemp
                    End If
                Next
            Next

            GetVATInfo = accumulo
        Else
            GetVATInfo = 0

        End If
    End Function

    ''' <summary>
    ''' A zero rate always gives N4. Otherwise TIPO 2, 3, 4 and 5 give N3, N2, N1 and N6, and any
    ''' other TIPO gives "".
    ''' </summary>
    Private Function GetDefaultNatura(ByVal percIVA As Double, ByVal tipoIVA As Integer) As String
        Dim codNatura As String = ""
        If percIVA = 0 Then
            codNatura = "N4"
        Else
            Select Case tipoIVA
                Case 2
                    codNatura = "N3"
                Case 3
                    codNatura = "N2"
                Case 4
                    codNatura = "N1"
                Case 5
                    codNatura = "N6"
            End Select
        End If
        Return codNatura
    End Function

    ''' <summary>
    ''' Lists the Natura codes allowed for a TABIVA TIPO. TIPO 1 allows only N4 and only at a zero
    ''' rate, while 5 and 6 allow all six codes. Every other combination returns Nothing rather than
    ''' an empty array.
    ''' </summary>
    Public Shared Function GetNaturaValues(ByVal percIVA As Double, ByVal tipoIVA As Integer) As String()
        Select Case tipoIVA
            Case 1
                If percIVA = 0 Then Return {"N4"}
            Case 2
                Return {"N3", "N6"}
            Case 3
                Return {"N4", "N6"}
            Case 4
                Return {"N1", "N2"}
            Case 5
                Return {"N1", "N2", "N3", "N4", "N5", "N6"}
            Case 6
                Return {"N1", "N2", "N3", "N4", "N5", "N6"}
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Only rows with a non-null, non-zero PREZZO take part. The result maps each CODIVA text to
    ''' the DataRow array of its rows.
    ''' </summary>
    Private Function CalculateDettagliLinee(ByVal invoiceCodAtt As Integer, ByVal invoiceTipoDoc As String,
                                            ByVal invoiceID As Integer, ByVal filterAt As Boolean) As IDictionary
        Dim infoLinee As New Hashtable, lista() As DataRow = GetInvoiceRows(invoiceCodAtt, invoiceTipoDoc, invoiceID, filterAt),
            i As Integer, prezzo As Double, codice As Integer = 0

        For i = 0 To lista.Count - 1
            If lista(i).IsNull("PREZZO") = False Then
                prezzo = CType(lista(i)("PREZZO"), Double)
                If prezzo <> 0 Then
                    codice += 1
                    CalculateDettagliLinea(infoLinee, codice, lista(i))
                End If
            End If
        Next

        Return infoLinee
    End Function

    ''' <summary>
    ''' Appends row to the array stored under its CODIVA and creates that array on first use. The
    ''' array is copied one slot larger per row, which keeps table order within each group.
    ''' </summary>
    Private Function CalculateDettagliLinea(ByVal dict As Hashtable, ByVal index As Integer, ByVal row As DataRow) As Boolean
        Dim descIva As String = "", codIVA As String, percIVA As Double, hiddenDesc As String = "",
            tipoIVA As Integer, discIVA As String, aDatiLinea() As DataRow

        discIVA = FEBuilder.DBToString(row, "SCONTO")
        codIVA = FEBuilder.DBToString(row, "CODIVA")
        GetCodIva(codIVA, percIVA, hiddenDesc, tipoIVA)

        If dict.ContainsKey(codIVA) Then
            aDatiLinea = CType(dict(codIVA), DataRow())
        Else
            aDatiLinea = New DataRow() {}
        End If

        ReDim Preserve aDatiLinea(aDatiLinea.Length)
        aDatiLinea(aDatiLinea.Length - 1) = row
        dict(codIVA) = aDatiLinea
        Return True
    End Function

    ''' <summary>
    ''' Returns the first TABIVA.DBF row whose CODIVA compares equal to codIVA under a
    ''' case-sensitive compare, or Nothing when no row matches.
    ''' </summary>
    Public Function GetCodIva(ByVal codIVA As String) As DataRow
        Dim table As DataTable = GetTable("TABIVA.DBF")

        If table IsNot Nothing AndAlso table.Rows IsNot Nothing Then
            For Each row As DataRow In table.Rows
                Dim key As String = CStr(row("CODIVA"))
                If String.Compare(key, codIVA) = 0 Then
                    Return row
                End If
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Fills the rate, description and TIPO for codIVA and returns True when the code is found.
    ''' Otherwise the ByRef values are left as they were. The rate text is parsed under the
    ''' invariant culture, so "22.00" gives 22 in any locale, and text that fails to parse gives 0.
    ''' </summary>
    Private Function GetCodIva(ByVal codIVA As String, ByRef perc As Double, ByRef desc As String, ByRef tipo As Integer) As Boolean
        Dim found As Boolean = False, info As System.Globalization.CultureInfo, row As DataRow,
            sValue As String, dValue As Double
        info = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture

        row = GetCodIva(codIVA)
        If row IsNot Nothing Then
            desc = FEBuilder.DBToString(row, "DESC")
            sValue = FEBuilder.DBToString(row, "PERC")
            If Double.TryParse(sValue, dValue) Then
                perc = dValue
            Else
                perc = 0
            End If

            tipo = CInt(row("TIPO"))
            found = True
        End If

        System.Threading.Thread.CurrentThread.CurrentCulture = info

        Return found
    End Function
#End Region

#Region "Helper methods"
    ''' <summary>
    ''' The rule is _nChars dashes long.
    ''' </summary>
    Private Function GetHorizontalSeparator() As String
        Return New String("-"c, _nChars)
    End Function
#End Region

#Region "Formattazioe del testo"
    ''' <summary>
    ''' Turns one RIGFAT row into a fixed-width line. Ordinals 3 to 10 fill fieldTexts 0 to 7,
    ''' IMPONIB and TOTALE go through CurrencyToString, other fields appear as stored, and nulls
    ''' become blank columns.
    ''' </summary>
    Private Function GetInvoiceRowText(ByVal fatRow As DataRow, ByVal nChars As Integer) As String
        Dim text As String = Nothing, i As Integer
        Dim fieldTexts(7) As String, j As Integer

        For j = DataColumnIndex.CODART To DataColumnIndex.SCONTO
            Try
                If fatRow(j) IsNot Nothing AndAlso fatRow.IsNull(j) = False Then
                    Select Case j
                        Case DataColumnIndex.IMPONIB, DataColumnIndex.TOTALE
                            text = FEBuilder.CurrencyToString(CDouble(fatRow(j)))
                        Case Else
                            text = CStr(fatRow(j))
                    End Select
                Else
                    text = Nothing
                End If
            Catch ex As Exception
            End Try
            If text IsNot Nothing Then
                fieldTexts(i) = text
            Else
                fieldTexts(i) = ""
            End If
            i += 1
        Next

        Dim parts() As Double = Nothing, pads() As PadAlignmentCodes = Nothing
        GetPartsAndPads(parts, pads)
        Return DistributeTexts(fieldTexts, parts, pads, nChars)
    End Function

    ''' <summary>
    ''' Sets the column shares and alignments of the eight row fields in DataColumnIndex order. The
    ''' shares sum to 1 (six at 0.1, plus 0.37 and 0.03), so DistributeTexts hands out every
    ''' available character.
    ''' </summary>
    Private Function GetPartsAndPads(ByRef part() As Double, ByRef pads() As PadAlignmentCodes) As Boolean
        ReDim part(7), pads(7)

        part(0) = 0.1
        pads(0) = PadAlignmentCodes.Left

        part(1) = 0.37
        pads(1) = PadAlignmentCodes.Left
        part(2) = 0.03 'qty
        pads(2) = PadAlignmentCodes.Right

        part(3) = 0.1
        pads(3) = PadAlignmentCodes.Right

        part(4) = 0.1
        pads(4) = PadAlignmentCodes.Right
        part(5) = 0.1
        pads(5) = PadAlignmentCodes.Center

        part(6) = 0.1
        pads(6) = PadAlignmentCodes.Right
        part(7) = 0.1 'sconto
        pads(7) = PadAlignmentCodes.Right

        Return True
    End Function

    ''' <summary>
    ''' Shares length minus one character per field among the fields and truncates each share, then
    ''' hands the leftover characters to the largest remaining fractions. At width 150 the row
    ''' shares split 142 into 14, 52, 4 and five 14s, which sum to 140. The fractions .54 and .26
    ''' then win the last two characters, giving 14, 53, 5, 14, 14, 14, 14, 14.
    ''' </summary>
    Private Function DistributeTexts(ByRef texts() As String, ByVal part() As Double, ByVal pads() As PadAlignmentCodes, ByVal length As Integer) As String
        Dim nFields As Integer = texts.Length, totalSpaces As Integer, nChars(texts.Length) As Integer
        Dim sumSpaces As Integer, best As Integer, val As Double, i As Integer, currentPart As Double,
            decimals() As Double
        totalSpaces = length - nFields

        sumSpaces = 0
        ReDim nChars(texts.Length - 1), decimals(texts.Length - 1)
        For i = 0 To nChars.Length - 1
            currentPart = part(i) * totalSpaces
            nChars(i) = CInt(Math.Truncate(currentPart))
            decimals(i) = currentPart - nChars(i)
            sumSpaces += nChars(i)
        Next

        ' A tie goes to the lowest index, because only a strictly larger fraction replaces the
        ' best. Subtracting 1 keeps one field from winning twice in a row. Four shares of 0.25 at
        ' width 150 split 146 into 37, 37, 36, 36.
        Do While sumSpaces < totalSpaces
            best = 0
            val = Double.MinValue
            For i = 0 To nChars.Length - 1
                If val < decimals(i) Then
                    val = decimals(i)
                    best = i
                End If
            Next
            nChars(best) += 1
            decimals(best) -= 1
            sumSpaces += 1
        Loop

        Return DistributeTexts(texts, nChars, pads)
    End Function

    ''' <summary>
    ''' Joins the padded fields with one space between each pair. texts, nChars and pads must all be
    ''' at least as long as texts.
    ''' </summary>
    Private Function DistributeTexts(ByRef texts() As String, ByVal nChars() As Integer, ByVal pads() As PadAlignmentCodes) As String
        Dim result As String = "", i As Integer
        For i = 0 To texts.Length - 1
            If i > 0 Then result &= " "
            result &= PadText(texts(i), nChars(i), pads(i))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Fits text to exactly nChars by padding shorter text and cutting longer text. Center puts dC
    ''' \ 2 spaces before and the rest after, so "abc" in 8 gets 2 before and 3 after. Cutting a
    ''' 10-character text to 4 in Center keeps the characters from index 3.
    ''' </summary>
    Private Function PadText(ByVal text As String, ByVal nChars As Integer, ByVal code As PadAlignmentCodes) As String
        Dim dC As Integer, aSS As String, result As String = ""
        If text.Length < nChars Then
            dC = nChars - text.Length
            Select Case code
                Case PadAlignmentCodes.Left
                    aSS = Space(dC)
                    result = text & aSS
                Case PadAlignmentCodes.Right
                    aSS = Space(dC)
                    result = aSS & text
                Case PadAlignmentCodes.Center
                    aSS = Space(dC \ 2)
                    result = aSS & text & Space(dC - aSS.Length)
                Case PadAlignmentCodes.Justify
            End Select
        ElseIf text.Length > nChars Then
            Select Case code
                Case PadAlignmentCodes.Left
                    result = text.Substring(0, nChars)
                Case PadAlignmentCodes.Right
                    result = Right(text, nChars)
                Case PadAlignmentCodes.Center
                    result = text.Substring((text.Length - nChars) \ 2, nChars)
                Case PadAlignmentCodes.Justify
            End Select
        Else
            result = text
        End If
        Return result
    End Function
#End Region

#Region "Formattazione delle fatture"
    ''' <summary>
    ''' Builds the plain-text preview: a header, a rule, one line per row from GetInvoiceRows, and a
    ''' second rule. Then come the discount, transport and other charges when non-zero, the document
    ''' total always, and ART15 when non-zero. Returns "" when the invoice is missing or typed "X"
    ''' or "R".
    ''' </summary>
    Public Function GetInvoiceText(ByVal codAtt As Integer, ByVal tipoDoc As String, ByVal id As Integer, ByVal filterAt As Boolean) As String
        Dim s As String = "", fatRow As DataRow, infoFat As InvoiceInfo = Nothing, fatRows() As DataRow, row2 As DataRow

        row2 = GetInvoice(codAtt, tipoDoc, id)
        ' For "X" and "R" GetInvoiceInfo can leave an unfilled object, so infoFat is cleared
        ' whenever the call returns False.
        If GetInvoiceInfo(codAtt, tipoDoc, id, row2, infoFat) = False Then infoFat = Nothing

        If row2 IsNot Nothing AndAlso infoFat IsNot Nothing Then
            s = DistributeTexts({"Cod.Att." & codAtt.ToString(), "N.Doc." & infoFat.idStr, "Tipo " & tipoDoc.ToString(), "del " & FormatDateTime(infoFat.dateDoc, DateFormat.GeneralDate)}, {0.25, 0.25, 0.25, 0.25}, {PadAlignmentCodes.Left, PadAlignmentCodes.Left, PadAlignmentCodes.Right, PadAlignmentCodes.Right}, _nChars) & vbCrLf
            s &= GetHorizontalSeparator() & vbCrLf
            fatRows = GetInvoiceRows(codAtt, tipoDoc, id, filterAt)
            For Each fatRow In fatRows
                s &= GetInvoiceRowText(fatRow, _nChars) & vbCrLf
            Next

            s &= GetHorizontalSeparator() & vbCrLf

            If infoFat.scontoTot <> 0 Then
                s &= FormatOneField("Sconto totale", infoFat.scontoTot)
            End If

            If infoFat.totTrasp <> 0 Then
                s &= FormatOneField("Sconto trasporto", infoFat.totTrasp)
            End If

            If infoFat.totVarie <> 0 Then
                s &= FormatOneField("Spese varie", infoFat.totVarie)
            End If

            s &= FormatOneField("Totale documento", infoFat.totale)

            If infoFat.totArt15 <> 0 Then
                s &= FormatOneField("Articolo 15", infoFat.totArt15)
            End If
        End If

        Return s
    End Function

    ''' <summary>
    ''' Builds a two-column line with the label on the left and the amount on the right. At width
    ''' 150, each column gets 74 characters.
    ''' </summary>
    Private Function FormatOneField(ByVal text As String, ByVal value As Double) As String
        Return DistributeTexts({text & ":", FEBuilder.CurrencyToString(value)}, {0.5, 0.5}, {PadAlignmentCodes.Left, PadAlignmentCodes.Right}, _nChars) & vbCrLf
    End Function
#End Region

End Class
