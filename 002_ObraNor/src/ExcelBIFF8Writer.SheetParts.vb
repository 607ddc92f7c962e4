' Supplies the sheet-level and workbook-level pieces that the BIFF8 writer turns into records:
' rows and cells created on demand, the sheet directory entry, print setup, the row index, the
' shared string table, the external sheet list, cell styles, fonts and number formats. Most
' wrappers keep their own editable fields next to an inner record object, and their property
' setters push each change into that record, so the WriteRecord methods only serialize it. The
' setup and WSBool option words are different: they are kept as plain integers and copied into
' their records only when WriteRecord_SETUP or WriteRecord_WSBOOL runs, so those calls must come
' after every print setting is made. Styles, fonts and formats provide Clone and value-based
' Equals so callers can spot duplicates.
Imports System.IO
Imports System.Drawing

Partial Public Class ExcelBIFF8Writer


   Partial Public Class ExcelWorkSheet
      Implements IDisposable

      ''' <summary>
      ''' Returns the row at a zero-based index and creates it on first request. Negative indexes
      ''' are clamped to 0. The row number is held as Short, so with VB's default overflow checking
      ''' an index above 32767 throws OverflowException when a new row is created.
      ''' </summary>
      Public Function GetRow(ByVal rowNumber As Integer) As ExcelRow
         If rowNumber < 0 Then rowNumber = 0
         ' The upper bound grows to rowNumber + 10, leaving spare slots. For example, asking for
         ' row 120 in a 100-slot array gives 131 slots (0 to 130).
         If rowNumber >= marrRows.Length Then
            ReDim Preserve marrRows(rowNumber + 10)
         End If
         ' An existing row is returned as it is. The counters below change only when a row is
         ' created.
         If marrRows(rowNumber) IsNot Nothing Then
            GetRow = marrRows(rowNumber)
         Else
            Dim newLast As Short = CType(rowNumber, Short)
            Dim newRow As New ExcelRow()
            marrRows(rowNumber) = newRow
            newRow.SheetNumber = mSheetNumber
            newRow.RowNumber = newLast
            ' -1 means no row exists yet. These lines track the smallest and largest created
            ' indexes: creating row 5 and then row 2 leaves first = 2 and last = 5.
            If mFirstUsedRow = -1 Then mFirstUsedRow = newLast
            If newLast < mFirstUsedRow Then mFirstUsedRow = newLast
            If mLastUsedRow = -1 Then mLastUsedRow = newLast
            If newLast > mLastUsedRow Then mLastUsedRow = newLast
            ' Counts created rows, not calls. Asking again for the same index does not increase
            ' it.
            mTotalRows = mTotalRows + 1
            GetRow = newRow
         End If
      End Function

      ''' <summary>
      ''' Takes Excel-style 1-based row and column numbers and returns the cell there, creating it
      ''' and its row when needed. For example, GetCell(3, 2) uses row index 2 and column index 1.
      ''' GetCell(0, 0) and GetCell(1, 1) both reach the first cell because of the clamping below.
      ''' </summary>
      Public Function GetCell(ByVal rowNumber As Integer, ByVal columnNumber As Integer) As ExcelCell
         '
         '	Purpose		: Adds the cell reference based on the row and col values

         ' Excel row number are 1 based, whereas our array is 0 based.
         ' This normalisation is done here.
         rowNumber -= 1
         columnNumber -= 1

         If rowNumber < 0 Then rowNumber = 0
         If columnNumber < 0 Then columnNumber = 0

         ' Both positions are narrowed to Short for the row and cell objects, so values above
         ' 32767 overflow here.
         Dim newStartIndex As Short = CType(rowNumber, Short)
         Dim newColumnIndex As Short = CType(columnNumber, Short)

         Dim aRow As ExcelRow = GetRow(rowNumber)
         ' Runs on every request, including for cells that already exist, and always before the
         ' cell lookup.
         aRow.SetColumnsRange(newColumnIndex)

         Dim aCell As ExcelCell = aRow.Cell(newColumnIndex)
         ' A new cell gets its workbook, sheet number and zero-based position and is stored in the
         ' row. Later calls for the same position return this same object.
         If (aCell Is Nothing) Then
            aCell = New ExcelCell
            aCell.Workbook = Workbook
            aCell.SheetNumber = mSheetNumber
            aCell.Row = newStartIndex
            aCell.Column = newColumnIndex
            aRow.AddCell(newColumnIndex, aCell)
         End If
         GetCell = aCell
      End Function

   End Class
   ''' <summary>
   ''' Wraps one sheet directory entry. Only the inner record is serialized: SheetOffset reads and
   ''' writes that record's StreamPosition, while StreamOffset is a separate field that WriteRecord
   ''' does not pass on.
   ''' </summary>
   Public Class ExcelBoundSheet
      Private m_byteOffset As Integer
      Private m_boundSheet As New BoundSheet
      Private m_sheetname As String

      Public Sub New()
      End Sub

      Public Function WriteRecord() As Byte()
         Return m_boundSheet.Serialize
      End Function

      Public Property SheetOffset() As Integer
         Get
            Return m_boundSheet.StreamPosition
         End Get
         Set(ByVal Value As Integer)
            m_boundSheet.StreamPosition = Value
         End Set
      End Property

      ''' <summary>
      ''' The name is kept both locally and in the record, so the getter never has to read the
      ''' record.
      ''' </summary>
      Public Property SheetName() As String
         Get
            Return m_sheetname
         End Get
         Set(ByVal Value As String)
            m_sheetname = Value
            m_boundSheet.Name = m_sheetname
         End Set
      End Property

      Public Property Visible() As Boolean
         Get
            Return m_boundSheet.Visible
         End Get
         Set(ByVal Value As Boolean)
            m_boundSheet.Visible = Value
         End Set
      End Property

      Public Property StreamOffset() As Integer
         Get
            Return m_byteOffset
         End Get
         Set(ByVal Value As Integer)
            m_byteOffset = Value
         End Set
      End Property

   End Class

   ''' <summary>
   ''' Holds a sheet's print settings as separate page setup, centering, margin, gridline and
   ''' heading records. Each one has its own WriteRecord method that the sheet writer calls.
   ''' </summary>
   Public Class ExcelPrintSetup
      Private m_wsBool As New WSBool
      Private m_setup As New Setup
      Private m_hCenter As New HCenter
      Private m_vCenter As New VCenter
      Private m_tMargin As New TMargin
      Private m_lMargin As New LMargin
      Private m_bMargin As New BMargin
      Private m_rMargin As New RMargin
      Private m_printGrid As New ExcelBIFF8Writer.PrintGridLines
      Private m_printHeaders As New PrintSheetHeaders

      '	WSBool Options
      '0       fShowAutoBreaks 1       Automatic page breaks displayed
      '4-5     (various dialog flags) Not documented.  Save to preserve
      '6       fDspGuts                Outline symbols displayed
      '8       fFitToPage



      Private m_wsBoolOptions As Integer
      ''' <summary>
      ''' Sets the WSBool bits 1 (automatic page breaks), &amp;H40 (outline symbols) and &amp;H80.
      ''' It also defaults to A4, 100% scale, 600 dpi, one copy, a 1 by 1 fit, start page 1, header
      ''' and footer margins of 0.5, portrait, and margins of 1 and 0.7.
      ''' </summary>
      Public Sub New()
         ' default WSBool options
         m_wsBoolOptions = m_wsBoolOptions Or 1
         m_wsBoolOptions = m_wsBoolOptions Or &H40
         m_wsBoolOptions = m_wsBoolOptions Or &H80

         '	Paper size 9 (A4)
         m_setup.PaperSize = 9
         m_setup.ScaleFactor = 100

         m_setup.HorizontalDpi = 600
         m_setup.VerticalDpi = 600
         m_setup.Copies = 1
         m_setup.FitPagesHigh = 1
         m_setup.FitPagesWide = 1

         '	First page number for the sheet  1
         m_setup.StartPage = 1

         '	Header Margin  0.5
         m_setup.HeaderMargin = 0.5

         '	Footer Margin  0.5
         m_setup.FooterMargin = 0.5

         '	Paper Orientaion Portrait
         m_setupOptions = m_setupOptions Or 2

         ' This copies the flags as they are after construction. Later changes to m_setupOptions
         ' reach the record only through WriteRecord_SETUP.
         m_setup.OptionFlags = CType(m_setupOptions, Short)

         ' These are the stored values. The margin properties below report them multiplied by 2.5,
         ' so after construction TopMargin reads 2.5 and LeftMargin reads 1.75.
         m_tMargin.Value = 1
         m_lMargin.Value = 0.7
         m_bMargin.Value = 1
         m_rMargin.Value = 0.7

      End Sub
      ''' <summary>
      ''' Copies the current option bits in before serializing, so every orientation, draft, colour
      ''' and start-page change made up to now is included.
      ''' </summary>
      Friend Function WriteRecord_SETUP() As Byte()
         m_setup.OptionFlags = CType(m_setupOptions, Short)
         Return m_setup.Serialize
      End Function
      ''' <summary>
      ''' The fit-to-page bit (&amp;H100) ends up as whichever of ScaleFactor or
      ''' FitPagesWide/FitPagesHigh was set last.
      ''' </summary>
      Friend Function WriteRecord_WSBOOL() As Byte()
         m_wsBool.Options = CType(m_wsBoolOptions, Short)
         Return m_wsBool.Serialize
      End Function
      Friend Function WriteRecord_HCENTER() As Byte()
         Return m_hCenter.Serialize
      End Function
      Friend Function Writerecord_VCENTER() As Byte()
         Return m_vCenter.Serialize
      End Function
      Friend Function Writerecord_TMARGIN() As Byte()
         Return m_tMargin.Serialize
      End Function
      Friend Function Writerecord_LMARGIN() As Byte()
         Return m_lMargin.Serialize
      End Function
      Friend Function Writerecord_BMARGIN() As Byte()
         Return m_bMargin.Serialize
      End Function
      Friend Function Writerecord_RMARGIN() As Byte()
         Return m_rMargin.Serialize
      End Function


      Friend Function WriteRecord_PRINTGRID() As Byte()
         Return m_printGrid.Serialize
      End Function
      Friend Function WriteRecord_PRINTHEADER() As Byte()
         Return m_printHeaders.Serialize
      End Function

      Public Overloads Property PaperSize() As ExcelBIFF8Writer.enumPaperSize
         Get
            Return CType(m_setup.PaperSize, ExcelBIFF8Writer.enumPaperSize)
         End Get
         Set(ByVal Value As ExcelBIFF8Writer.enumPaperSize)
            m_setup.PaperSize = CType(Value, Short)
         End Set
      End Property

      ''' <summary>
      ''' Setting a scale clears fit-to-page, so a scale set after a fit count cancels the fit, and
      ''' a fit count set after a scale turns fit back on.
      ''' </summary>
      Public Overloads Property ScaleFactor() As Short
         Get
            Return CType(m_setup.ScaleFactor, Short)
         End Get
         Set(ByVal Value As Short)
            m_setup.ScaleFactor = CType(Value, Short)
            m_wsBoolOptions = m_wsBoolOptions And Not &H100S  'fFitToPage
         End Set
      End Property

      ''' <summary>
      ''' Stores 1 for True and 0 for False in the start page field and sets or clears bit &amp;H80
      ''' to match. The getter returns True for any nonzero stored number.
      ''' </summary>
      Public Property StartPage() As Boolean
         Get
            Return CType(m_setup.StartPage, Boolean)
         End Get
         Set(ByVal Value As Boolean)
            m_setup.StartPage = CType(If(Value, 1, 0), Short)
            If Value Then
               m_setupOptions = m_setupOptions Or &H80
            Else
               m_setupOptions = m_setupOptions And Not &H80
            End If

         End Set
      End Property

      ''' <summary>
      ''' Setting either fit count turns fit-to-page on. The getter returns the stored count.
      ''' </summary>
      Public Overloads Property FitPagesWide() As Integer
         Get
            Return CType(m_setup.FitPagesWide, Short)
         End Get
         Set(ByVal Value As Integer)
            m_setup.FitPagesWide = CType(Value, Short)
            m_wsBoolOptions = m_wsBoolOptions Or &H100S  'fFitToPage
         End Set
      End Property

      Public Overloads Property FitPagesHigh() As Integer
         Get
            Return CType(m_setup.FitPagesHigh, Short)
         End Get
         Set(ByVal Value As Integer)
            m_setup.FitPagesHigh = CType(Value, Short)
            m_wsBoolOptions = m_wsBoolOptions Or &H100S  'fFitToPage
         End Set
      End Property

      ''' <summary>
      ''' Collects the setup record's option bits: &amp;H2 means portrait, &amp;H8 black and white,
      ''' &amp;H10 draft, and &amp;H80 is kept in step with StartPage. Each setter changes only its
      ''' own bit, using Or or And Not.
      ''' </summary>
      Dim m_setupOptions As Integer
      Public Property PrintBlackAndWhite() As Boolean
         Get
            Return CType(CType(m_setupOptions And &H8, Boolean), Boolean)
         End Get
         Set(ByVal Value As Boolean)
            If Value Then
               m_setupOptions = m_setupOptions Or &H8
            Else
               m_setupOptions = m_setupOptions And Not &H8
            End If
         End Set
      End Property

      ''' <summary>
      ''' Draft mode also lowers both resolutions to 300 dpi. Turning it off sets them to 600.
      ''' </summary>
      Public Property PrintDraftQuality() As Boolean
         Get
            Return (CType(m_setupOptions And &H10, Boolean))
         End Get
         Set(ByVal Value As Boolean)
            If Value Then
               m_setupOptions = m_setupOptions Or &H10
               m_setup.HorizontalDpi = 300
               m_setup.VerticalDpi = 300
            Else
               m_setupOptions = m_setupOptions And Not &H10
               m_setup.HorizontalDpi = 600
               m_setup.VerticalDpi = 600
            End If
         End Set
      End Property

      ''' <summary>
      ''' Reads as portrait exactly when bit &amp;H2 is set. Setting any value other than oPortrait
      ''' clears the bit, which then reads back as landscape.
      ''' </summary>
      Public Property Orientation() As ExcelBIFF8Writer.enumPaperOrientation
         Get
            If (m_setupOptions And &H2) <> 0 Then
               Return enumPaperOrientation.oPortrait
            Else
               Return enumPaperOrientation.oLandscape
            End If
         End Get
         Set(ByVal Value As ExcelBIFF8Writer.enumPaperOrientation)
            If Value = enumPaperOrientation.oPortrait Then
               m_setupOptions = m_setupOptions Or &H2
            Else
               m_setupOptions = m_setupOptions And Not &H2
            End If
         End Set
      End Property

      ''' <summary>
      ''' This and the next three properties store 1 or 0 in their record's option word. Each getter
      ''' returns True only when the word is exactly 1.
      ''' </summary>
      Public Property CenterHorizontally() As Boolean
         Get
            Return CType((m_hCenter.Options = 1), Boolean)
         End Get
         Set(ByVal Value As Boolean)
            If Value Then
               m_hCenter.Options = 1
            Else
               m_hCenter.Options = 0
            End If
         End Set
      End Property

      Public Property CenterVertically() As Boolean
         Get
            Return CType((m_vCenter.Options = 1), Boolean)
         End Get
         Set(ByVal Value As Boolean)
            If Value Then
               m_vCenter.Options = 1
            Else
               m_vCenter.Options = 0
            End If
         End Set
      End Property

      Public Property PrintGridLines() As Boolean
         Get
            Return CType((m_printGrid.Options = 1), Boolean)
         End Get
         Set(ByVal Value As Boolean)
            If Value Then
               m_printGrid.Options = 1
            Else
               m_printGrid.Options = 0
            End If
         End Set
      End Property

      Public Property PrintHeaders() As Boolean
         Get
            Return CType((m_printHeaders.Options = 1), Boolean)
         End Get
         Set(ByVal Value As Boolean)
            If Value Then
               m_printHeaders.Options = 1
            Else
               m_printHeaders.Options = 0
            End If
         End Set
      End Property

      ''' <summary>
      ''' The value is stored divided by 2.5 and reported multiplied by 2.5. Setting 1.25 stores
      ''' 0.5, and the constructor's 0.5 reads back as 1.25.
      ''' </summary>
      Public Property HeaderMargin() As Double
         Get
            Return CType((m_setup.HeaderMargin * 2.5), Double)
         End Get
         Set(ByVal Value As Double)
            m_setup.HeaderMargin = CType((Value / 2.5), Double)
         End Set
      End Property

      Public Property FooterMargin() As Double
         Get
            Return m_setup.FooterMargin * 2.5
         End Get
         Set(ByVal Value As Double)
            m_setup.FooterMargin = CType((Value / 2.5), Double)
         End Set
      End Property

      ''' <summary>
      ''' Copy counts above 32767 overflow the Short conversion.
      ''' </summary>
      Public Property Copies() As Integer
         Get
            Return m_setup.Copies
         End Get
         Set(ByVal Value As Integer)
            m_setup.Copies = CType(Value, Short)
         End Set
      End Property

      ''' <summary>
      ''' The four page margins use the same factor as the header margin. For example, setting 2.5
      ''' stores 1.
      ''' </summary>
      Public Overloads Property TopMargin() As Double
         Get
            Return m_tMargin.Value * 2.5
         End Get
         Set(ByVal o As Double)
            m_tMargin.Value = CType((o / 2.5), Double)
         End Set
      End Property
      Public Overloads Property LeftMargin() As Double
         Get
            Return m_lMargin.Value * 2.5
         End Get
         Set(ByVal o As Double)
            m_lMargin.Value = CType((o / 2.5), Double)
         End Set
      End Property
      Public Overloads Property BottomMargin() As Double
         Get
            Return m_bMargin.Value * 2.5
         End Get
         Set(ByVal o As Double)
            m_bMargin.Value = CType((o / 2.5), Double)
         End Set
      End Property
      Public Overloads Property RightMargin() As Double
         Get
            Return m_rMargin.Value * 2.5
         End Get
         Set(ByVal o As Double)
            m_rMargin.Value = CType((o / 2.5), Double)
         End Set
      End Property

   End Class
   ''' <summary>
   ''' Wraps the row index record. Its setters forward row bounds and offsets into that record,
   ''' while StreamOffset is kept only in this object.
   ''' </summary>
   Public Class ExcelIndex
      Private m_index As New Index
      Private m_streamOffset As Integer
      Private m_DefColumnRecordOffset As Integer
      Private m_DBOffsets() As Integer

      '     Index Options
      '        Position Name   Contents
      '         -----        ----------   --------------------------------------------------------------
      '         0        var.         Zero-based index to first row of sheet
      '         4        var.         Zero-based index to first row *not* on sheet
      '         8        4            File offset to DEFCOLWIDTH record
      '        12-varies var.        File offset to DBCELL records, one per each 32 rows present

      Public Sub New()
      End Sub

      ''' <summary>
      ''' Serializes whatever row bounds, DEFCOLWIDTH offset and DBCELL offsets were last given to
      ''' the setters.
      ''' </summary>
      Public Function WriteRecord() As Byte()
         Return m_index.Serialize
      End Function

      Public Property StreamOffset() As Integer
         Get
            Return m_streamOffset
         End Get
         Set(ByVal Value As Integer)
            m_streamOffset = Value
         End Set
      End Property

      Public Property FirstRowUsed() As Integer
         Get
            Return m_index.FirstRowIndex
         End Get
         Set(ByVal Value As Integer)
            m_index.FirstRowIndex = Value
         End Set
      End Property

      ''' <summary>
      ''' The record holds the first row not on the sheet, so the setter stores Value + 1 and the
      ''' getter subtracts 1. Setting 49 stores 50 and reads back as 49.
      ''' </summary>
      Public Property LastRowUsed() As Integer
         Get
            Return m_index.LastRowIndex - 1
         End Get
         Set(ByVal Value As Integer)
            m_index.LastRowIndex = CType(Value + 1, Integer)
         End Set
      End Property

      Public Property DefColumnRecordOffset() As Integer
         Get
            Return m_DefColumnRecordOffset
         End Get
         Set(ByVal Value As Integer)
            m_DefColumnRecordOffset = Value
            m_index.DefColumnRecordOffset = CType(Value, Integer)
         End Set
      End Property

      ''' <summary>
      ''' The array given here is kept for the getter and also passed to the record. The record
      ''' needs one DBCELL offset for each block of 32 rows present.
      ''' </summary>
      Public Property DBCellOffsets() As Integer()
         Get
            Return m_DBOffsets
         End Get
         Set(ByVal Value() As Integer)
            m_DBOffsets = Value
            m_index.DBCellOffsets = Value
         End Set
      End Property

   End Class
   ''' <summary>
   ''' Shared string table for the workbook. AddString removes duplicates and returns zero-based
   ''' indexes that label cells can refer to. WriteRecord emits the table as a single SST record
   ''' when it is small enough, and otherwise splits it over continuation records.
   ''' </summary>
   Public Class ExcelSST

      Private m_sst As New SST
      Private m_LabelCells As Integer
      Private m_totalStrings As Integer
      Private m_arrStrings() As String
      ''' <summary>
      ''' Returns the serialized SST, either as one record or as an SST record followed by
      ''' continuation records. Strings are never split across records; each record holds only whole
      ''' strings.
      ''' </summary>
      Friend Function WriteRecord() As Byte()
         Dim arrData() As Byte
         Dim byteLen As Integer
         Dim byteOffset As Integer
         Dim intStrings As Integer
         Dim nRecordIndex As Integer
         Dim c1 As Short = &H3C
         Dim bInit As Boolean
         ' The total byte length of the used strings decides below whether one record is enough.
         Dim totalLen As Integer = CalculateStringsArrayLength(m_arrStrings, m_totalStrings)

         ' set the shared strings
         If m_totalStrings > 0 Then
            ' Trims the array to exactly the used strings. It stays trimmed afterwards, so the
            ' next AddString finds it full and grows it. With no strings, nothing is assigned to
            ' the record.
            ReDim Preserve m_arrStrings(m_totalStrings - 1)
            m_sst.SharedStrings = m_arrStrings
         End If

         ' Test for continue record
         arrData = m_sst.Serialize

         ' Excel 2007 compatibility
         ' Some data was lost if no CONTINUE record.
         If totalLen < MAX_RECORD_LENGTH Then
            ' all ok!
            Return arrData
         End If

         ' For long tables the bytes are built by hand. EvaluateStringsCount decides how many
         ' whole strings fit in each record's content limit.
         bInit = True
         Dim arrRecords(-1) As Byte

         ' nRecordIndex is the first string not yet written. Each pass writes one record and moves
         ' past the strings it held.
         While nRecordIndex < m_totalStrings

            ' get the total number strings we can store in this next record and the record's length
            intStrings = EvaluateStringsCount(m_arrStrings, m_totalStrings, nRecordIndex, MAX_RECORD_CONTENT_LENGTH, byteLen)
            ' The first pass writes the SST header and the first batch of strings. Every later
            ' pass writes a continuation record.
            If bInit Then
               ' start first record - resize the array and copy data
               ReDim arrRecords(8 + byteLen + 4 - 1)
               ' Header layout: id at offset 0, length at 2, then two 4-byte counts at 4 and 8,
               ' both set to m_totalStrings. The length field is 8 + byteLen because it counts
               ' both counts. The array adds 4 more bytes for the id and length, so byteLen 8000
               ' gives 8012 bytes with a length field of 8008.
               CopyMemory(arrRecords, byteOffset, m_sst.SID)
               Dim i As Integer = byteOffset + 2
               CopyMemory(arrRecords, i, 8 + CType(byteLen, Short))
               i = byteOffset + 4
               CopyMemory(arrRecords, i, m_totalStrings)   ' we need to specify the total number of strings we have
               i = byteOffset + 8
               CopyMemory(arrRecords, i, m_totalStrings)   ' we need to specify the total number of strings we have
               byteOffset += 12
               ' Copies strings 0 to intStrings - 1 just after the header. The next header is
               ' written at byteOffset, so this relies on the copy leaving byteOffset at the end
               ' of the bytes it wrote.
               CopyUnicodeStrings(m_arrStrings, 0, intStrings - 1, arrRecords, byteOffset)
               bInit = False
            Else
               ' add a continue record
               ReDim Preserve arrRecords(arrRecords.Length + 4 + byteLen - 1)
               ' Each continuation record adds a 4-byte header: c1 as the record id and byteLen as
               ' the length. ReDim Preserve grows the array by 4 + byteLen and keeps the bytes
               ' already written.
               CopyMemory(arrRecords, byteOffset, c1)
               Dim i As Integer = byteOffset + 2
               CopyMemory(arrRecords, i, CType(byteLen, Short))
               byteOffset += 4
               CopyUnicodeStrings(m_arrStrings, nRecordIndex, nRecordIndex + intStrings - 1, arrRecords, byteOffset)
            End If
            ' Moves past the strings just written. For example, 300 strings split 120, 120, 60
            ' give one SST record and two continuation records.
            nRecordIndex += intStrings
         End While
         Return arrRecords

      End Function
      ''' <summary>
      ''' Returns the zero-based index of st, adding it only if it is not already present. Adding
      ''' "a", "b", "a" returns 0, 1, 0 and leaves two strings.
      ''' </summary>
      Friend Function AddString(ByVal st As String) As Integer
         '
         '	Purpose	: Checks whether the given string exists in the string array and
         '					 if found returns the existing reference. If not adds the string
         '					 into the array and returns the reference

         ' Workbook has a global SST array. Can have up to 65,400 labels, each label can be 254 bytes.

         m_LabelCells += 1
         Dim i As Integer

         ' Loop through the strings and check if our string exists within the array
         For i = 0 To m_totalStrings - 1
            ' Comparison is case-sensitive, so "Total" and "total" get separate entries. The
            ' linear scan costs more as the table grows.
            If String.Compare(m_arrStrings(i), st, False) = 0 Then
               ' If the string exists then return the pointer reference to that string
               Return i
            End If
         Next

         ' If m_totalStrings is greater than the size of the string array, increase the size
         ' by 100 elements
         If (m_totalStrings >= (m_arrStrings.Length)) Then
            ' When full, the array grows to Length + 101 slots, because ReDim takes an upper
            ' bound: 100 slots become 201.
            ReDim Preserve m_arrStrings(m_arrStrings.Length + 100)
         End If

         ' Add the string into the array and increment the strings count
         m_totalStrings += 1

         m_arrStrings(m_totalStrings - 1) = st

         ' Return the pointer reference to this new string.
         Return m_totalStrings - 1

      End Function
      ''' <summary>
      ''' Starts with 100 empty slots and a count of zero.
      ''' </summary>
      Public Sub New()
         ReDim m_arrStrings(99)
      End Sub
   End Class

   ''' <summary>
   ''' Typed list of the workbook's worksheets. It adds nothing to List(Of ExcelWorkSheet).
   ''' </summary>
   Public Class WorkSheets
      Inherits List(Of ExcelWorkSheet)

      Public Sub New()
      End Sub
   End Class


   ''' <summary>
   ''' Wraps the external sheet record that lists the sheets referenced by the workbook. The
   ''' workbook reference is used to find sheet positions by name.
   ''' </summary>
   Public Class ExcelExternSheet
      Private m_extern As ExternSheet
      Private numRefs As Integer        ' Number of external references
      Private marrRefs() As ExternSheet.tExternSheet ' References to the supporting workbooks/sheets

      Private mWorkbook As ExcelWorkbook

      Public Sub New(ByVal workbook As ExcelWorkbook)
         ' Add references field as well
         ' Could have more than one supporting workbook
         mWorkbook = workbook
         ' Starts with a zero-length reference array.
         ReDim marrRefs(-1)
         m_extern = New ExternSheet
      End Sub

      Friend Function WriteRecord() As Byte()
         ' Debug.Assert is active only in debug builds. In a release build the current array is
         ' serialized as it is, even when it is empty.
         Debug.Assert(marrRefs IsNot Nothing AndAlso marrRefs.Length > 0, "Need to pass the referenced sheets!!")
         m_extern.ExternSheets = marrRefs
         Return m_extern.Serialize
      End Function

      ''' <summary>
      ''' Looks up a sheet's position through the workbook.
      ''' </summary>
      Private Function IndexOf(ByVal sSheetName As String) As Integer
         Return mWorkbook.IndexOf(sSheetName)
      End Function


      Public Property Workbook() As ExcelWorkbook
         Get
            Return mWorkbook
         End Get
         Set(ByVal Value As ExcelWorkbook)
            mWorkbook = Value
         End Set
      End Property
   End Class


   Partial Public Class ExcelCellStyle
      ''' <summary>
      ''' Each style owns its own font and format objects. Equals compares styles by FontIndex and
      ''' FormatIndex, not by these objects.
      ''' </summary>
      Private m_font As New ExcelFont
      Private m_format As New ExcelFormat
      Private m_xf As New ExtendedFormat
      ' Only matters while editing
      Private m_fontIndex As Integer
      Private m_formatIndex As Integer
      ''' <summary>
      ''' The defaults here (locked, bottom alignment, system fill colours) are what the constructor
      ''' copies into the XF record.
      ''' </summary>
      Private m_cellLocked As Boolean = True
      Private m_formulaHidden As Boolean
      Private m_styleType As enumType
      Private m_horizAlign As enum_H_Alignment
      Private m_wrapText As Boolean
      Private m_vertAlign As enum_V_Alignment = enum_V_Alignment.xfvaBottom
      Private m_RotateAngle As Byte
      Private m_stackText As Boolean

      Private m_L_LineStyle As enumLineStyle
      Private m_R_LineStyle As enumLineStyle
      Private m_T_LineStyle As enumLineStyle
      Private m_B_LineStyle As enumLineStyle
      Private m_Bdr_LineStyle As enumLineStyle
      Private m_D_LineStyle As enumLineStyle
      Private m_D_TLBR As Boolean
      Private m_D_TRBL As Boolean

      Private m_L_Colour As enumColors
      Private m_R_Colour As enumColors
      Private m_T_Colour As enumColors
      Private m_B_Colour As enumColors
      Private m_D_Colour As enumColors
      Private m_Bdr_Colour As enumColors

      Private m_fillPattern As enumFill
      Private m_fillForeColour As ExcelBIFF8Writer.enumColors = ExcelBIFF8Writer.enumColors.cSystemBorder
      Private m_fillBackColour As ExcelBIFF8Writer.enumColors = ExcelBIFF8Writer.enumColors.cSystemBackground

      Private m_styleUpdated As Boolean

      Private m_usedAttribute As enumUsedAttrib

      ''' <summary>
      ''' Writes the default lock state, vertical alignment and fill colours into the XF record,
      ''' sets both indexes to 0, and runs the font's Init.
      ''' </summary>
      Public Sub New()
         ' when a workbook is initialised, a default style is added
         ' It defaults to Arial, 10pt, black
         ' Initialise fields, so others can reference the default values
         m_xf.CellIsLocked = m_cellLocked
         m_xf.VerticalAlignment = m_vertAlign
         m_xf.PatternForeColour = m_fillForeColour
         m_xf.PatternBackColour = m_fillBackColour
         m_formatIndex = 0

         m_fontIndex = 0
         m_font.Init()

      End Sub
      ''' <summary>
      ''' Resets the wrapper fields to the same defaults as the constructor. It does not write them
      ''' into the XF record.
      ''' </summary>
      Friend Sub Init()
         m_vertAlign = enum_V_Alignment.xfvaBottom  'Default !!
         m_fillForeColour = ExcelBIFF8Writer.enumColors.cSystemBorder
         m_fillBackColour = ExcelBIFF8Writer.enumColors.cSystemBackground
         m_cellLocked = True
         m_styleType = enumType.xftCell
      End Sub

      ''' <summary>
      ''' Builds a separate style with its own copies of the font and format. Every other attribute
      ''' goes through the public property setters, so the new style's XF record is filled the same
      ''' way a caller would fill it.
      ''' </summary>
      Public Function Clone() As ExcelCellStyle
         Dim rtn As New ExcelCellStyle, f As New ExcelFont, ft As New ExcelFormat
         ' Uses copies so that later edits to the clone's font or format do not reach this style.
         f = m_font.Clone
         ft = m_format.Clone
         With rtn
            .Font = f
            .Format = ft
            .BorderColour = m_Bdr_Colour
            .BorderLineStyle = m_Bdr_LineStyle
            .BottomLineColour = m_B_Colour
            .BottomLineStyle = m_B_LineStyle
            .CellIsLocked = m_cellLocked
            .DiagLineColour = m_D_Colour
            .DiagLineStyle = m_D_LineStyle
            .DiagLineTopLeftToBottomRight = m_D_TLBR
            .DiagLineTopRightToBottomLeft = m_D_TRBL
            .FontIndex = m_fontIndex
            .FormatIndex = m_formatIndex
            .FormulaHidden = m_formulaHidden
            .HorizontalAlignment = m_horizAlign
            .LeftLineColour = m_L_Colour
            .LeftLineStyle = m_L_LineStyle
            .Pattern = m_fillPattern
            .PatternBackColour = m_fillBackColour
            .PatternForeColour = m_fillForeColour
            .RightLineColour = m_R_Colour
            .RightLineStyle = m_R_LineStyle
            .StackText = m_stackText
            .StyleType = m_styleType
            .TextRotationAngle = m_RotateAngle
            .TopLineColour = m_T_Colour
            .TopLineStyle = m_T_LineStyle
            .UseParentStyleOptions = m_usedAttribute
            .VerticalAlignment = m_vertAlign
            .WrapText = m_wrapText
         End With
         Return rtn
      End Function

      ''' <summary>
      ''' Another ExcelCellStyle gets a value comparison. Any other object falls back to
      ''' Object.Equals, which compares references.
      ''' </summary>
      Public Overrides Function Equals(ByVal obj As Object) As Boolean
         If TypeOf obj Is ExcelCellStyle Then
            Return Equals(Me, CType(obj, ExcelCellStyle))
         Else
            Return MyBase.Equals(obj)
         End If
      End Function
      Public Overloads Function Equals(ByVal obj As ExcelCellStyle) As Boolean
         Return ExcelCellStyle.Equals(Me, obj)
      End Function

      ''' <summary>
      ''' Two styles are equal when all 27 listed attributes match. Two styles with different font
      ''' objects but the same FontIndex therefore count as equal. A Nothing argument throws
      ''' NullReferenceException because fields are read directly.
      ''' </summary>
      Overloads Shared Function Equals(ByVal obj As ExcelCellStyle, ByVal RHS As ExcelCellStyle) As Boolean
         If obj.m_fontIndex <> RHS.FontIndex _
         OrElse obj.m_formatIndex <> RHS.FormatIndex _
         OrElse obj.m_cellLocked <> RHS.CellIsLocked _
         OrElse obj.m_formulaHidden <> RHS.FormulaHidden _
         OrElse obj.m_styleType <> RHS.StyleType _
         OrElse obj.m_horizAlign <> RHS.HorizontalAlignment _
         OrElse obj.m_wrapText <> RHS.WrapText _
         OrElse obj.m_vertAlign <> RHS.VerticalAlignment _
         OrElse obj.m_RotateAngle <> RHS.TextRotationAngle _
         OrElse obj.m_stackText <> RHS.StackText _
         OrElse obj.m_L_LineStyle <> RHS.LeftLineStyle _
         OrElse obj.m_T_LineStyle <> RHS.TopLineStyle _
         OrElse obj.m_R_LineStyle <> RHS.RightLineStyle _
         OrElse obj.m_B_LineStyle <> RHS.BottomLineStyle _
         OrElse obj.m_L_Colour <> RHS.LeftLineColour _
         OrElse obj.m_T_Colour <> RHS.TopLineColour _
         OrElse obj.m_R_Colour <> RHS.RightLineColour _
         OrElse obj.m_B_Colour <> RHS.BottomLineColour _
         OrElse obj.m_Bdr_Colour <> RHS.BorderColour _
         OrElse obj.m_Bdr_LineStyle <> RHS.BorderLineStyle _
         OrElse obj.m_fillPattern <> RHS.Pattern _
         OrElse obj.m_fillForeColour <> RHS.PatternForeColour _
         OrElse obj.m_fillBackColour <> RHS.PatternBackColour _
         OrElse obj.m_D_Colour <> RHS.DiagLineColour _
         OrElse obj.m_D_LineStyle <> RHS.DiagLineStyle _
         OrElse obj.m_D_TLBR <> RHS.DiagLineTopLeftToBottomRight _
         OrElse obj.m_D_TRBL <> RHS.DiagLineTopRightToBottomLeft _
         Then Return False
         Return True
      End Function

      ''' <summary>
      ''' Serializes the XF record in its current state.
      ''' </summary>
      Friend Function WriteRecord() As Byte()
         Return m_xf.Serialize
      End Function

      Public Property Font() As ExcelFont
         Get
            Return m_font
         End Get
         Set(ByVal Value As ExcelFont)
            m_font = Value
         End Set
      End Property

      Public Property Format() As ExcelFormat
         Get
            Return m_format
         End Get
         Set(ByVal Value As ExcelFormat)
            m_format = Value
         End Set
      End Property
   End Class

   ''' <summary>
   ''' Font settings paired with a FONT record. Each setter updates the local field and the record,
   ''' and marks the font as changed.
   ''' </summary>
   Public Class ExcelFont
      Private m_font As New Font
      Private m_fontname As String
      Private m_size As Short
      Private m_underline As ExcelBIFF8Writer.enumFontUnderlineType
      Private m_colour As ExcelBIFF8Writer.enumColors
      Private m_esc As ExcelBIFF8Writer.enumFontEscapement
      Private m_family As ExcelBIFF8Writer.enumFontFamily
      Private m_charset As ExcelBIFF8Writer.enumFontCharacterSet
      Private m_bold As Boolean
      Private m_italic As Boolean
      Private m_struckout As Boolean

      Private m_fontUpdated As Boolean
      ''' <summary>
      ''' Sets the normal weight in the record. Init then sets Arial, 10 and the text colour in the
      ''' local fields only, so the record is not given these values and FontUpdated stays False.
      ''' </summary>
      Public Sub New()
         m_font.Bold_Weight = &H190
         Init()
      End Sub
      Friend Sub Init()
         m_fontname = "Arial"
         m_size = 10
         m_colour = ExcelBIFF8Writer.enumColors.cSystemText
      End Sub
      ''' <summary>
      ''' Copies each attribute through the setters, so the clone's record is filled and its
      ''' FontUpdated is True. CBool turns any underline type other than none into True, which the
      ''' setter stores as single underline.
      ''' </summary>
      Friend Function Clone() As ExcelFont
         Dim rtn As New ExcelFont

         With rtn
            .Bold = m_bold
            .CharacterSet = m_charset
            .Color = m_colour
            .Escapement = m_esc
            .Family = m_family
            .Italic = m_italic
            .Name = m_fontname
            .Size = m_size
            .Struckout = m_struckout
            .Underline = CBool(m_underline)
         End With

         Return rtn
      End Function

      Public Property Name() As String
         Get
            Return m_fontname
         End Get
         Set(ByVal Value As String)
            m_fontname = Value
            m_font.FontName = Value
            m_fontUpdated = True
         End Set
      End Property

      Public Property Size() As Short
         Get
            Return m_size
         End Get
         Set(ByVal Value As Short)
            m_size = Value
            m_font.Size = Value
            m_fontUpdated = True
         End Set
      End Property

      Public Property Italic() As Boolean
         Get
            Return m_italic
         End Get
         Set(ByVal Value As Boolean)
            ' Attributes combines italic (&H2) and struck out (&H8). Both setters rebuild the
            ' value from both flags, so setting Italic and then Struckout gives &HA, and clearing
            ' Italic afterwards leaves &H8.
            m_italic = Value
            If Value Then
               If m_struckout Then
                  m_font.Attributes = &HA
               Else
                  m_font.Attributes = &H2
               End If
            Else
               If m_struckout Then
                  m_font.Attributes = &H8
               Else
                  m_font.Attributes = 0
               End If
            End If
            m_fontUpdated = True
         End Set
      End Property

      Public Property Struckout() As Boolean
         Get
            Return m_struckout
         End Get
         Set(ByVal Value As Boolean)
            m_struckout = Value
            If Value Then
               If m_italic Then
                  m_font.Attributes = &HA
               Else
                  m_font.Attributes = &H8
               End If
            Else
               If m_italic Then
                  m_font.Attributes = &H2
               Else
                  m_font.Attributes = 0
               End If
            End If
            m_fontUpdated = True
         End Set
      End Property

      ''' <summary>
      ''' Bold writes weight 700. Not bold writes &amp;H190, the same value the constructor uses.
      ''' </summary>
      Public Property Bold() As Boolean
         Get
            Return m_bold
         End Get
         Set(ByVal Value As Boolean)
            m_bold = Value
            If m_bold Then
               m_font.Bold_Weight = 700
            Else
               m_font.Bold_Weight = &H190
            End If
            m_fontUpdated = True
         End Set
      End Property

      ''' <summary>
      ''' Only single underline or none can be set here. The getter returns True for any nonzero
      ''' underline type.
      ''' </summary>
      Public Property Underline() As Boolean
         Get
            Return CType(m_underline <> 0, Boolean)
         End Get
         Set(ByVal Value As Boolean)
            If Value Then
               m_underline = ExcelBIFF8Writer.enumFontUnderlineType.uSingle
               m_font.Underline = 1
            Else
               m_underline = ExcelBIFF8Writer.enumFontUnderlineType.uNone
               m_font.Underline = 0
            End If
            m_fontUpdated = True
         End Set
      End Property

      ''' <summary>
      ''' The colour enum value is stored directly as the record's colour index.
      ''' </summary>
      Public Property Color() As ExcelBIFF8Writer.enumColors
         Get
            Return m_colour
         End Get
         Set(ByVal Value As ExcelBIFF8Writer.enumColors)
            m_colour = Value
            m_font.ColorIndex = CType(Value, Short)
            m_fontUpdated = True
         End Set
      End Property


      Public Property Escapement() As ExcelBIFF8Writer.enumFontEscapement
         Get
            Return m_esc
         End Get
         Set(ByVal Value As ExcelBIFF8Writer.enumFontEscapement)
            m_esc = Value
            m_font.Escapement = CType(Value, Short)
            m_fontUpdated = True
         End Set
      End Property

      Public Property Family() As ExcelBIFF8Writer.enumFontFamily
         Get
            Return m_family
         End Get
         Set(ByVal Value As ExcelBIFF8Writer.enumFontFamily)
            m_family = Value
            m_font.Family = CType(Value, Byte)
            m_fontUpdated = True
         End Set
      End Property

      Public Property CharacterSet() As ExcelBIFF8Writer.enumFontCharacterSet
         Get
            Return m_charset
         End Get
         Set(ByVal Value As ExcelBIFF8Writer.enumFontCharacterSet)
            m_charset = Value
            m_font.CharSet = CType(Value, Byte)
            m_fontUpdated = True
         End Set
      End Property

      ''' <summary>
      ''' Becomes True after any setter runs. Nothing in this class sets it back to False.
      ''' </summary>
      Public ReadOnly Property FontUpdated() As Boolean
         Get
            Return m_fontUpdated
         End Get
      End Property

      Public Function WriteRecord() As Byte()
         Return m_font.Serialize
      End Function

      ''' <summary>
      ''' Another ExcelFont gets a value comparison. Any other object falls back to Object.Equals,
      ''' which compares references.
      ''' </summary>
      Public Overrides Function Equals(ByVal obj As Object) As Boolean
         If TypeOf obj Is ExcelFont Then
            Return ExcelFont.Equals(Me, CType(obj, ExcelFont))
         Else
            Return MyBase.Equals(obj)
         End If
      End Function
		''' <summary>
		''' Equal when name, size, colour, weight, italic, underline, strike, escapement, family and
		''' character set all match. A Nothing argument throws NullReferenceException.
		''' </summary>
		Overloads Shared Function Equals(ByVal a As ExcelFont, ByVal b As ExcelFont) As Boolean
			If a.m_fontname <> b.Name _
			 OrElse a.m_italic <> b.Italic _
			 OrElse a.m_underline <> b.m_underline _
			 OrElse a.m_bold <> b.Bold _
			 OrElse a.m_charset <> b.CharacterSet _
			 OrElse a.m_colour <> b.m_colour _
			 OrElse a.m_esc <> b.Escapement _
			 OrElse a.m_family <> b.Family _
			 OrElse a.m_size <> b.Size _
			 OrElse a.m_struckout <> b.Struckout Then Return False
			Return True
		End Function
   End Class

   ''' <summary>
   ''' A number format string with its index, paired with a FORMAT record. The setters keep the
   ''' local fields and the record in step.
   ''' </summary>
   Public Class ExcelFormat
      Private m_format As New Format
      Private m_formatString As String
      Private m_index As Short
      Private m_formatUpdated As Boolean
      ''' <summary>
      ''' Copies through the setters, so the clone's record is filled and its FormatUpdated is True.
      ''' </summary>
      Friend Function Clone() As ExcelFormat
         Dim rtn As New ExcelFormat
         rtn.FormatString = m_formatString
         rtn.Index = m_index
         Return rtn
      End Function
      Friend Function WriteRecord() As Byte()
         Return m_format.Serialize
      End Function
      Public Overrides Function Equals(ByVal obj As Object) As Boolean
         If TypeOf obj Is ExcelFormat Then
            Return ExcelFormat.Equals(Me, CType(obj, ExcelFormat))
         Else
            Return MyBase.Equals(obj)
         End If
      End Function
      ''' <summary>
      ''' Compares only the format strings, case-sensitively, so the same string at different
      ''' indexes counts as equal. Two Nothing strings compare equal. When the strings differ, the
      ''' function ends without a Return and gives its default, False.
      ''' </summary>
      Overloads Shared Function Equals(ByVal a As ExcelFormat, ByVal b As ExcelFormat) As Boolean
         If String.Compare(a.m_formatString, b.m_formatString, False) = 0 Then
				Return True
			End If
      End Function

      ''' <summary>
      ''' Changing the index does not set FormatUpdated; only FormatString does.
      ''' </summary>
      Public Property Index() As Short
         Get
            Return m_index
         End Get
         Set(ByVal Value As Short)
            m_index = Value
            m_format.Index = CType(m_index, Short)
         End Set
      End Property

      Public Property FormatString() As String
         Get
            Return m_formatString
         End Get
         Set(ByVal Value As String)
            m_formatString = Value
            m_format.FormatString = m_formatString
            m_formatUpdated = True
         End Set
      End Property

      Public ReadOnly Property FormatUpdated() As Boolean
			Get
				Return m_formatUpdated
			End Get
		End Property
   End Class
End Class
