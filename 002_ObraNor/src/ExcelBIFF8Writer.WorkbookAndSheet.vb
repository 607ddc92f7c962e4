' Builds a BIFF8 workbook as a single "Workbook" stream inside a compound file. Save first has
' every worksheet render itself into its own memory buffer, because rendering rows and cells adds
' fonts, formats, cell styles and shared strings to the workbook. Only then are the workbook-wide
' records written, followed by the sheet buffers. Bound sheet records are written twice: once as
' placeholders to learn where they sit, and again once the length of the global part and each
' sheet's SizeOnDisk give every sheet's starting offset. Before its buffer is appended, each sheet
' turns its relative INDEX offsets into absolute ones.
Option Strict On
Option Explicit On

Imports System.IO

Imports CBiff = ObraNor.ExcelBIFF8Writer

Partial Public Class ExcelBIFF8Writer

    Partial Public Class ExcelWorkbook

        ''' <summary>
        ''' Serializes the whole workbook into the writer's underlying stream in a fixed order:
        ''' sheet buffers, global records, bound sheet offsets patched in place, then the sheets
        ''' appended. The writer passed in is left open; only the internal BinaryWriter over the
        ''' in-memory Workbook stream is closed at the end.
        ''' </summary>
        Public Sub Save(ByVal writer As BinaryWriter)
            Dim boundSheet As ExcelBoundSheet
            Dim buffer() As Byte
            Dim hdrBinary As BinaryWriter
            Dim index As Integer
            Dim style As ExcelCellStyle
            Dim Position As Integer
            Dim Format As ExcelFormat
            Dim Font As ExcelFont
            Dim workbookStream As MemoryStream
            Dim pos As Integer
            Dim streamData As String
            Dim currentSheet As ExcelWorkSheet
            Dim sheet As ExcelWorkSheet
            Dim cf As StructuredStorage.CompoundFile
            Dim cs As StructuredStorage.CFStream

            ' Set one Active sheet
            If (_sheets.Count > 0) Then
                ' If no earlier SetActiveSheet call has taken effect, the first sheet becomes the
                ' active, selected tab. Because the method acts only once, an earlier call keeps
                ' its choice.
                SetActiveSheet(_sheets(0))
            End If
            ' Go through each of the Work-Sheets and create the
            ' Disk Buffers
            For Each sheet In _sheets
                ' A non-empty workbook password replaces each sheet's own password. An empty or
                ' missing one leaves sheet passwords as they are.
                If (_password IsNot Nothing AndAlso _password.Length > 0) Then
                    sheet.Password = _password
                End If
                ' Create Sheet buffer
                sheet.CreateSheetBuffer()
            Next sheet

            ' Create the Workbook Stream
            workbookStream = New MemoryStream()
            ' Global records are written only after every sheet buffer exists, since building the
            ' buffers adds the fonts, formats, cell styles and shared strings that the records
            ' below list.
            hdrBinary = New BinaryWriter(workbookStream)
            ' Write the BOF record at the beginning of the file
            recBOF = New BOF()
            ' The BOF is stored in the recBOF field and starts this stream at position 0, so every
            ' offset recorded below is measured from here.
            recBOF.DataType = BOF.eBOFTypes.bofWorkbook
            hdrBinary.Write(recBOF.Serialize())
            ' Write document global records here
            With recWindow1
                ' Window size, scroll bar, tab and selection settings are fixed here for every
                ' saved workbook. ActivewWorksheet is not touched in this block, so the value set
                ' by SetActiveSheet is kept.
                .Width = 15360
                .Height = 11520
                .VerticalScrollBar = True
                .HorizontalScrollBar = True
                .DisplayTabsAtBottom = True
                .SelectedWorksheets = 1
                .TabWidth = 600
            End With
            hdrBinary.Write(recWindow1.Serialize())
            ' Has an effect only if the default fonts were not created earlier. The font list is
            ' then written in collection order.
            SetDefaultFont("Arial", 10)
            For Each Font In mColFonts
                hdrBinary.Write(Font.WriteRecord())
            Next Font

            ' The fixed format records from the hex string come before the workbook's own formats
            ' in mColFormats.
            WriteDefaultFormats(hdrBinary)

            For Each Format In mColFormats
                buffer = Format.WriteRecord()
                hdrBinary.Write(buffer)
            Next Format

            For Each style In mColCellStyles
                hdrBinary.Write(style.WriteRecord())
            Next style

            ' The fixed style records, also held as a hex string, follow the cell style records
            ' from mColCellStyles.
            WriteDefaultStyles(hdrBinary)

            ' Write the BoundSheet records here
            For Each boundSheet In _colBoundSheets
                ' indicate where this bound sheet record is
                boundSheet.StreamOffset = CInt(hdrBinary.BaseStream.Position)
                ' StreamOffset was taken just before this write, so it points at the start of this
                ' placeholder record. The sheet offset inside it is not known yet and is patched
                ' in the second loop below.
                hdrBinary.Write(boundSheet.WriteRecord())
            Next boundSheet

            ' Write Extern Sheet if any
            If (recExternSheet IsNot Nothing) Then
                ' The external sheet and shared string table records are optional and are skipped
                ' when they were never created.
                hdrBinary.Write(recExternSheet.WriteRecord())
            End If
            ' Write shared string table
            If (recSST IsNot Nothing) Then
                ' Write the Shared String Table
                hdrBinary.Write(recSST.WriteRecord())
            End If
            ' End of Global Workbook Stream
            streamData = "0A000000"
            ' After these bytes, the stream position is where the first sheet will start, which
            ' the patch loop below relies on.
            hdrBinary.Write(GetBytesFromHex(streamData))

            ' pos moves forward by each sheet's size, while Position keeps the end of the globals
            ' so that writing can resume there. For example, globals ending at 1200 with sheets of
            ' 500 and 800 bytes give sheet offsets of 1200 and 1700.
            pos = CInt(hdrBinary.BaseStream.Position)
            Position = pos
            index = 0
            For Each boundSheet In _colBoundSheets
                ' Get the write offset 
                hdrBinary.BaseStream.Position = boundSheet.StreamOffset
                ' Each bound sheet is paired with the sheet at the same index in _sheets, so the
                ' two collections must hold the same sheets in the same order and count. Rewriting
                ' in place assumes the record keeps its serialized length when SheetOffset
                ' changes.
                boundSheet.SheetOffset = pos
                hdrBinary.Write(boundSheet.WriteRecord())
                ' Calculate the stream position of the next sheet
                pos += _sheets(index).SizeOnDisk
                index += 1
            Next boundSheet

            ' Go to the end of the file
            hdrBinary.BaseStream.Position = Position
            ' Write Out the various sheets to the stream
            For Each currentSheet In _sheets
                ' UpdateAbsoluteOffsets must run before DiskBuffer is read on the next line. It
                ' rewrites the sheet's INDEX record with offsets based on this position and
                ' refreshes DiskBuffer. The sheet lands where its bound sheet record says only if
                ' every earlier SizeOnDisk matched its buffer's length.
                currentSheet.UpdateAbsoluteOffsets(CInt(hdrBinary.BaseStream.Position))
                hdrBinary.Write(currentSheet.DiskBuffer)
            Next currentSheet

            ' The finished Workbook stream is placed in a version 3 compound file. ToArray copies
            ' the bytes written so far, so it has to come after the last sheet is written.
            cf = New StructuredStorage.CompoundFile(StructuredStorage.CFSVersion.Ver_3, StructuredStorage.CFSConfiguration.Default)
            ' Workbook Stream
            cs = cf.RootStorage.AddStream("Workbook")
            cs.Append(workbookStream.ToArray())
            ' Now Save the file
            cf.Save(writer.BaseStream)

            ' Dispose of the writer
            hdrBinary.Close()
            ' Closing hdrBinary also closes workbookStream. This happens after ToArray and
            ' cf.Save, so the bytes have already been handed over.
            hdrBinary.Dispose()
        End Sub

        ''' <summary>
        ''' Acts at most once per workbook. The first call sets bActiveSheetSet, even when sheet is
        ''' Nothing, and later calls return at once. The sheet's position from IndexOf becomes the
        ''' active tab, and the sheet's own Window2 selected bit is set.
        ''' </summary>
        Public Sub SetActiveSheet(ByVal sheet As ExcelWorkSheet)
            ' Has already been set
            If (bActiveSheetSet) Then Exit Sub
            ' Flag Active sheet as set
            bActiveSheetSet = True

            If (sheet IsNot Nothing) Then
                ' CShort narrows IndexOf's result, so the position has to fit in a Short.
                recWindow1.ActivewWorksheet = CShort(IndexOf(sheet))
                sheet.Selected = True
            End If
        End Sub

        ''' <summary>
        ''' Guarded by bFontsCreated, so only the first call adds fonts; later calls change nothing,
        ''' whatever name or size they pass. It appends four identical fonts, and GetXFIndex skips
        ''' index 4 when it maps list positions to font indices.
        ''' </summary>
        Public Sub SetDefaultFont(ByVal name As String, ByVal size As Short)

            Dim i As Integer
            Dim mFont As ExcelFont

            If (bFontsCreated) Then Exit Sub

            For i = 1 To 4
                mFont = New ExcelFont()
                mFont.Name = name
                mFont.Size = size
                mFont.Color = CBiff.enumColors.cSystemText
                mFont.Bold = False
                mColFonts.Add(mFont)
            Next i
            bFontsCreated = True
        End Sub

        ''' <summary>
        ''' Writes fixed style records kept as one joined hex string. GetBytesFromHex turns the
        ''' string into bytes, which are written as they are, with no values taken from the
        ''' workbook.
        ''' </summary>
        Private Sub WriteDefaultStyles(ByVal bw As BinaryWriter)

            Dim hexText As String
            hexText = ""
            hexText = hexText + "93020400108003FF"
            hexText = hexText + "93020400118006FF"
            hexText = hexText + "93020400128004FF"
            hexText = hexText + "93020400138007FF"
            hexText = hexText + "93020400008000FF"
            hexText = hexText + "93020400148005FF"
            bw.Write(GetBytesFromHex(hexText))

        End Sub

        ''' <summary>
        ''' Writes built-in format records the same way, one hex string per record, joined and
        ''' written in a single call. Because Save calls this before writing mColFormats, formats
        ''' created by the workbook come after these in the stream.
        ''' </summary>
        Private Sub WriteDefaultFormats(ByVal bw As BinaryWriter)

            Dim hexText As String
            hexText = ""
            hexText = hexText + "1E041800050013000022A322232C2323303B5C2D22A322232C232330"
            hexText = hexText + "1E041D00060018000022A322232C2323303B5B5265645D5C2D22A322232C232330"
            hexText = hexText + "1E041E00070019000022A322232C2323302E30303B5C2D22A322232C2323302E3030"
            hexText = hexText + "1E04230008001E000022A322232C2323302E30303B5B5265645D5C2D22A322232C2323302E3030"
            hexText = hexText + "1E0435002A003000005F2D22A3222A20232C2323305F2D3B5C2D22A3222A20232C2323305F2D3B5F2D22A3222A20222D225F2D3B5F2D405F2D"
            hexText = hexText + "1E042C0029002700005F2D2A20232C2323305F2D3B5C2D2A20232C2323305F2D3B5F2D2A20222D225F2D3B5F2D405F2D"
            hexText = hexText + "1E043D002C003800005F2D22A3222A20232C2323302E30305F2D3B5C2D22A3222A20232C2323302E30305F2D3B5F2D22A3222A20222D223F3F5F2D3B5F2D405F2D"
            hexText = hexText + "1E0434002B002F00005F2D2A20232C2323302E30305F2D3B5C2D2A20232C2323302E30305F2D3B5F2D2A20222D223F3F5F2D3B5F2D405F2D"
            bw.Write(GetBytesFromHex(hexText))

        End Sub

        ''' <summary>
        ''' Fills mColCellStyles with 21 entries that share bottom vertical alignment, system
        ''' pattern colours and locked cells. The Select Case varies the rest by position: only
        ''' entry 16 is a cell type; entries 2, 3 and 17 to 21 use font 1 and entries 4 and 5 use
        ''' font 2; entries 17 to 21 each get their own format index.
        ''' </summary>
        Private Sub CreateDefaultsCellStyles()

            Dim i As Integer
            Dim style As ExcelCellStyle

            For i = 1 To 21
                style = New ExcelCellStyle()
                style.VerticalAlignment = CBiff.enum_V_Alignment.xfvaBottom
                style.PatternForeColour = CBiff.enumColors.cSystemBorder
                style.PatternBackColour = CBiff.enumColors.cSystemBackground
                style.CellIsLocked = True
                Select Case (i)
                    Case 1
                        style.StyleType = CBiff.enumType.xftStyle
                    Case 2, 3
                        style.StyleType = CBiff.enumType.xftStyle
                        style.FontIndex = 1
                        style.UseParentStyleOptions = 244
                    Case 4, 5
                        style.StyleType = CBiff.enumType.xftStyle
                        style.FontIndex = 2
                        style.UseParentStyleOptions = 244
                    Case 6, 7, 8, 9, 10, 11, 12, 13, 14, 15
                        style.StyleType = CBiff.enumType.xftStyle
                        style.UseParentStyleOptions = 244
                    Case 16
                        style.StyleType = CBiff.enumType.xftCell
                    Case 17, 18, 19, 20, 21
                        style.StyleType = CBiff.enumType.xftStyle
                        style.FontIndex = 1
                        style.UseParentStyleOptions = 248
                        If (i = 17) Then
                            style.FormatIndex = 43
                        ElseIf (i = 18) Then
                            style.FormatIndex = 41
                        ElseIf (i = 19) Then
                            style.FormatIndex = 44
                        ElseIf (i = 20) Then
                            style.FormatIndex = 42
                        ElseIf (i = 21) Then
                            style.FormatIndex = 9
                        End If
                End Select
                ' Styles are appended in loop order, so entry i sits at list position i - 1.
                mColCellStyles.Add(style)
            Next i
        End Sub

    End Class

    Partial Public Class ExcelWorkSheet
        Implements IDisposable

        ''' <summary>
        ''' _password is applied to the sheet only when it is non-empty, at the next
        ''' CreateSheetBuffer.
        ''' </summary>
        Private _name As String
        Private _visible As Boolean
        Private _workbook As ExcelWorkbook
        Private _password As String

        ''' <summary>
        ''' Row numbers of the first and last used rows. A value of -1 in both means no row is used.
        ''' CalculateRowBlocks walks every row number between them.
        ''' </summary>
        Private mFirstUsedRow As Short
        Private mLastUsedRow As Short

        ''' <summary>
        ''' Rows grouped for writing. The first index is the position 0 to 31 inside a block, and
        ''' the second is the block number. CalculateRowBlocks rebuilds this on each buffer build.
        ''' </summary>
        Private marrRowBlocks(,) As ExcelRow
        ''' <summary>
        ''' Rows indexed directly by row number; slots for rows that are not used stay Nothing.
        ''' </summary>
        Private marrRows() As ExcelRow

        ''' <summary>
        ''' When mTotalRows is zero or less, no row blocks are made. mTotalRowBlocks holds the block
        ''' count from the latest CalculateRowBlocks.
        ''' </summary>
        Private mTotalRows As Integer
        Private mTotalRowBlocks As Integer

        Private recBOF As BOF
        Private recCalcmode As CalcMode
        Private recPrintSetup As ExcelPrintSetup
        Private recPassword As SheetProtection
        Private recIndex As ExcelIndex
        Private recHeader As ExcelHeader
        Private recFooter As ExcelFooter
        Private recDefCol As DefColWidth
        ''' <summary>
        ''' One DBCELL per row block, filled by WriteRowBlocks. UpdateAbsoluteOffsets reads their
        ''' StreamOffset values.
        ''' </summary>
        Private recDBCells() As ExcelDBCell
        Private recMergedCells As ExcelMergedCells
        ''' <summary>
        ''' Grows by one entry per SetColumnStyle call and stays Nothing until the first call.
        ''' </summary>
        Private recColumns() As ExcelColInfo
        Private recDimensions As Dimensions
        Private recWindow2 As Window2

        ''' <summary>
        ''' Snapshot of ms together with its length. Save appends the snapshot and uses the length
        ''' to place the next sheet.
        ''' </summary>
        Private m_diskbuffer() As Byte
        Private m_diskBufferSize As Integer

        Private mSheetNumber As Short

        ''' <summary>
        ''' The writer and stream live as long as the sheet. Buffer builds and the later offset
        ''' patch both reuse them, and Dispose releases them.
        ''' </summary>
        Private bw As BinaryWriter
        Private ms As MemoryStream

        ''' <summary>
        ''' Starts with 50 row slots and no used rows. Creates the sheet's records and sets the
        ''' Window2 display bits for grid lines, headers and zero values. Visible is set last so
        ''' that its bit follows the argument.
        ''' </summary>
        Public Sub New(ByVal parent As ExcelWorkbook, ByVal name As String, ByVal visible As Boolean)

            _workbook = parent
            _name = name
            _password = Nothing

            ' Upper bound 49 gives row slots 0 through 49.
            ReDim marrRows(49)
            mFirstUsedRow = -1
            mLastUsedRow = -1
            recWindow2 = New Window2()
            recDimensions = New Dimensions()
            recCalcmode = New CalcMode()
            recMergedCells = New ExcelMergedCells()
            recPrintSetup = New ExcelPrintSetup()
            recHeader = New ExcelHeader()
            recFooter = New ExcelFooter()
            recPassword = New SheetProtection()
            Me.GridLineColor = CType(0, enumColors)
            Me.GridLines = True
            Me.SheetHeaders = True
            Me.ShowZeroValues = True
            Me.Visible = visible

            ' Created once here; CreateSheetBuffer empties and reuses them on every build.
            ms = New MemoryStream()
            bw = New BinaryWriter(ms)

        End Sub

        Public ReadOnly Property Workbook() As ExcelWorkbook
            Get
                Return _workbook
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        ''' <summary>
        ''' Besides storing the field, the setter sets or clears bit &amp;H400 of the Window2 option
        ''' flags, which is the value written to the file.
        ''' </summary>
        Public Property Visible() As Boolean
            Get
                Return _visible
            End Get
            Set(ByVal value As Boolean)
                _visible = value
                With recWindow2
                    SetBit(.OptionFlags, &H400S, value)
                End With
            End Set
        End Property

        ''' <summary>
        ''' Only stored here. It takes effect when CreateSheetBuffer next runs, and Save replaces it
        ''' with a non-empty workbook password.
        ''' </summary>
        Public Property Password As String
            Get
                Return _password
            End Get
            Set(value As String)
                _password = value
            End Set
        End Property

        ''' <summary>
        ''' Held in Window2 as a Short; the getter casts it back to the enum.
        ''' </summary>
        Public Property GridLineColor() As enumColors
            Get
                Return CType(recWindow2.GridLineColor, enumColors)
            End Get
            Set(ByVal value As enumColors)
                recWindow2.GridLineColor = CShort(value)
            End Set
        End Property

        ''' <summary>
        ''' Each display property here and below maps to one Window2 option bit: 1 formulas, 2 grid
        ''' lines, 4 headers, &amp;H200 selected, &amp;H10 zero values. Getters test the bit, and
        ''' setters change only that bit through SetBit.
        ''' </summary>
        Public Property ShowFormulas() As Boolean
            Get
                Return (recWindow2.OptionFlags And CInt(1)) <> 0
            End Get
            Set(ByVal value As Boolean)
                With recWindow2
                    SetBit(.OptionFlags, CShort(1), value)
                End With
            End Set
        End Property

        Public Property GridLines() As Boolean
            Get
                Return (recWindow2.OptionFlags And CInt(2)) <> 0
            End Get
            Set(ByVal value As Boolean)
                With recWindow2
                    SetBit(.OptionFlags, CShort(2), value)
                End With
            End Set
        End Property

        Public Property SheetHeaders() As Boolean
            Get
                Return (recWindow2.OptionFlags And CInt(4)) <> 0
            End Get
            Set(ByVal value As Boolean)
                With recWindow2
                    SetBit(.OptionFlags, CShort(4), value)
                End With
            End Set
        End Property

        ''' <summary>
        ''' Set to True by the workbook's SetActiveSheet for the active sheet.
        ''' </summary>
        Public Property Selected() As Boolean
            Get
                Return (recWindow2.OptionFlags And CInt(512)) <> 0
            End Get
            Set(ByVal value As Boolean)
                With recWindow2
                    SetBit(.OptionFlags, CShort(&H200), value)
                End With
            End Set
        End Property

        Public Property ShowZeroValues() As Boolean
            Get
                Return (recWindow2.OptionFlags And 16) <> 0
            End Get
            Set(ByVal value As Boolean)
                With recWindow2
                    SetBit(.OptionFlags, &H10S, value)
                End With
            End Set
        End Property

        ''' <summary>
        ''' CreateSheetBuffer calls WriteRecord on Header, Footer and PrintSetup directly, so none
        ''' of them may be Nothing when a buffer is built.
        ''' </summary>
        Public Property Header() As ExcelHeader
            Get
                Return recHeader
            End Get
            Set(ByVal value As ExcelHeader)
                recHeader = value
            End Set
        End Property
        Public Property Footer() As ExcelFooter
            Get
                Return recFooter
            End Get
            Set(ByVal value As ExcelFooter)
                recFooter = value
            End Set
        End Property

        Public Property PrintSetup() As ExcelPrintSetup
            Get
                Return recPrintSetup
            End Get
            Set(ByVal value As ExcelPrintSetup)
                recPrintSetup = value
            End Set
        End Property

        ''' <summary>
        ''' Set from ms.Length at the end of each build. Save adds it up to place the following
        ''' sheets, so any value set here must equal DiskBuffer's length.
        ''' </summary>
        Public Property SizeOnDisk() As Integer
            Get
                Return m_diskBufferSize
            End Get
            Set(ByVal value As Integer)
                m_diskBufferSize = value
            End Set
        End Property

        ''' <summary>
        ''' Copied from ms at the end of CreateSheetBuffer and again in UpdateAbsoluteOffsets; Save
        ''' appends it to the Workbook stream.
        ''' </summary>
        Public Property DiskBuffer() As Byte()
            Get
                Return m_diskbuffer
            End Get
            Set(ByVal value() As Byte)
                m_diskbuffer = value
            End Set
        End Property

        ''' <summary>
        ''' Only stored and returned by this property.
        ''' </summary>
        Public Property SheetNumber() As Short
            Get
                Return mSheetNumber
            End Get
            Set(ByVal value As Short)
                mSheetNumber = value
            End Set
        End Property

        ''' <summary>
        ''' Builds this sheet's substream in ms from scratch. The INDEX record is written with one
        ''' placeholder DBCELL offset per row block, and its position is kept, because the real
        ''' offsets are known only after the rows are written and the sheet is placed. The
        ''' DefColWidth position is kept for the same reason. The dimension scan and WriteRowBlocks
        ''' then depend on the blocks made by CalculateRowBlocks.
        ''' </summary>
        Friend Sub CreateSheetBuffer()

            Dim x As Integer
            Dim curRow As ExcelRow
            Dim offsets() As Integer
            Dim firstCol As Short
            Dim lastCol As Short
            Dim y As Integer
            Dim RowBlocks As Integer
            Dim hexText As String
            Dim bof As BOF

            Try
                ' Truncating and rewinding lets a later Save rebuild the sheet without leftover
                ' bytes.
                ms.SetLength(0)
                ms.Position = 0
                bof = New BOF()
                bof.DataType = BOF.eBOFTypes.bofWorkSheet

                ' Write Header Incase not already written  
                bw.Write(bof.Serialize())

                ' Also fills marrRowBlocks and mTotalRowBlocks, which the column scan and
                ' WriteRowBlocks use.
                RowBlocks = CalculateRowBlocks()

                If (RowBlocks > 0) Then
                    ' Create Index Record
                    ReDim offsets(RowBlocks - 1)
                    ' The offsets array holds RowBlocks zeros, so the record already has its final
                    ' size and can be overwritten in place later.
                    recIndex = New ExcelIndex()
                    recIndex.StreamOffset = CInt(bw.BaseStream.Position)
                    recIndex.FirstRowUsed = mFirstUsedRow
                    recIndex.LastRowUsed = mLastUsedRow
                    recIndex.DefColumnRecordOffset = 0
                    recIndex.DBCellOffsets = offsets
                    bw.Write(recIndex.WriteRecord())
                End If

                ' Write the Calculation Mode
                bw.Write(recCalcmode.Serialize())

                ' Write The Print Setup
                bw.Write(recPrintSetup.WriteRecord_PRINTHEADER())
                bw.Write(recPrintSetup.WriteRecord_PRINTGRID())
                bw.Write(recPrintSetup.WriteRecord_WSBOOL())
                ' Write Header/Footer
                bw.Write(recHeader.WriteRecord())
                bw.Write(recFooter.WriteRecord())
                ' Write Margins
                bw.Write(recPrintSetup.WriteRecord_HCENTER())
                bw.Write(recPrintSetup.Writerecord_VCENTER())
                bw.Write(recPrintSetup.Writerecord_LMARGIN())
                bw.Write(recPrintSetup.Writerecord_RMARGIN())
                bw.Write(recPrintSetup.Writerecord_TMARGIN())
                bw.Write(recPrintSetup.Writerecord_BMARGIN())

                bw.Write(recPrintSetup.WriteRecord_SETUP())
                ' Write Password Protection if necessary
                If (_password IsNot Nothing AndAlso _password.Length > 0) Then
                    ' ProtectSheet receives the password before the record is serialized.
                    recPassword.ProtectSheet(_password)
                    bw.Write(recPassword.WriteRecord())
                End If

                ' Write Column Widths
                recDefCol = New DefColWidth()
                ' This position is relative to the sheet buffer; UpdateAbsoluteOffsets adds the
                ' sheet's start in the Workbook stream.
                recDefCol.StreamOffset = CInt(bw.BaseStream.Position)
                bw.Write(recDefCol.WriteRecord())
                If (recColumns IsNot Nothing) Then
                    For x = 0 To recColumns.Length - 1
                        bw.Write(recColumns(x).WriteRecord())
                    Next x
                End If

                ' Now let's write our Cell Data
                ' Note:- MUST Write the Dimension Record FIRST
                recDimensions.FirstRow = mFirstUsedRow
                ' LastRow is one past the last used row. For example, with rows 3 to 10 used,
                ' FirstRow is 3 and LastRow is 11.
                recDimensions.LastRow = mLastUsedRow + 1

                ' Starting at the extremes lets the first row found replace both. For example,
                ' rows using columns 2 to 5 and 0 to 3 give FirstColumn 0 and LastColumn 6.
                firstCol = CShort(Short.MaxValue)
                lastCol = Short.MinValue

                For x = 0 To mTotalRowBlocks - 1
                    For y = 0 To 31
                        curRow = marrRowBlocks(y, x)
                        If (curRow IsNot Nothing) Then
                            If (curRow.FirstUsedCol < firstCol) Then firstCol = curRow.FirstUsedCol
                            If (curRow.LastUsedCol > lastCol) Then lastCol = curRow.LastUsedCol
                        End If
                    Next y
                Next x
                recDimensions.FirstColumn = firstCol
                recDimensions.LastColumn = CShort(lastCol + 1)
                bw.Write(recDimensions.Serialize())

                ' For each block, writes the ROW records, then the cell records, then a DBCELL.
                WriteRowBlocks(bw)
                ' Write Window 2 record
                bw.Write(recWindow2.Serialize())

                'Write Merged Cells
                If (recMergedCells.Total > 0) Then
                    ' Written only when at least one merged range exists.
                    bw.Write(recMergedCells.WriteRecord())
                End If

                hexText = "0A000000"
                bw.Write(GetBytesFromHex(hexText))

                ' Both the buffer and its size come from the same stream, so SizeOnDisk matches
                ' DiskBuffer here.
                m_diskbuffer = ms.ToArray()
                m_diskBufferSize = CInt(ms.Length)

            Catch ex As Exception
                ' On any exception the buffer and size keep their earlier values (Nothing and 0 on
                ' the first call), and the exception is passed on to Save.
                MsgBox("An Unexpected Error has occured in " & vbCrLf & vbCrLf & "{Excel8}.{WorkSheet}.{CreateSheetBuffer}" & vbCrLf & vbCrLf & "Error :- " & Err.Number & vbCrLf & Err.Description & vbCrLf & vbCrLf & "An Error Report has been Logged.", MsgBoxStyle.Critical, "Error")
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' For each 32-slot block, a first pass resolves row styles and spacing flags and writes
        ''' the ROW records. A second pass resolves each cell's shared string index and style index
        ''' and writes the cells, recording how far each row's cells start from the previous point.
        ''' A DBCELL then closes the block, and it is kept in recDBCells so the INDEX record can
        ''' point to it later.
        ''' </summary>
        Private Sub WriteRowBlocks(ByVal bw As BinaryWriter)

            Dim index As Integer
            Dim curRow As ExcelRow
            Dim curCell As ExcelCell
            Dim rowColOffsets() As Short = Nothing
            Dim lngStartPos As Integer
            Dim lngPrevPos As Integer
            Dim recBL As ExcelDBCell

            ' With no blocks, nothing is written and recDBCells keeps its earlier contents.
            If (mTotalRowBlocks = 0) Then Exit Sub
            ReDim recDBCells(mTotalRowBlocks - 1)

            For j As Integer = 0 To mTotalRowBlocks - 1

                ' Start of the block; the DBCELL's RowOffset is measured back to this point.
                lngStartPos = CInt(bw.BaseStream.Position)

                index = 0
                ' Write Rows and cells first
                For i As Integer = 0 To 31

                    curRow = marrRowBlocks(i, j)

                    If (curRow IsNot Nothing) Then

                        ' CHANGES TO SUPPORT MORE THAN TOP/BOTTOM BORDERS 
                        ' FOR MIDDLE/UPPER ROWS THAT HAVE TOP BORDERS SET 
                        ' TO THICK OR DOUBLE - ADD SPACE ABOVE
                        If ((curRow.Style.TopLineStyle = enumLineStyle.xfbtDouble) Or (curRow.Style.TopLineStyle = enumLineStyle.xfbtThick)) Then
                            ' Thick or double top or bottom lines in the row style set the spacing
                            ' flags before the ROW record is written.
                            curRow.AdditionalSpaceAbove = True
                        End If
                        ' FOR MIDDLE/LOWER ROWS THAT HAVE BOTTOM LINE SET TO
                        ' THICK OR DOUBLE - NUDGE DOWN BY 1
                        If ((curRow.Style.BottomLineStyle = enumLineStyle.xfbtDouble) Or (curRow.Style.BottomLineStyle = enumLineStyle.xfbtThick)) Then
                            curRow.AdditionalSpaceBelow = True
                        End If

                        ' The row's XF index is resolved here; cells without their own updated
                        ' style fall back on it.
                        curRow.StyleIndex = GetXFIndex(curRow.Style)
                        ' Get the current position 
                        curRow.StreamPosition = CInt(bw.BaseStream.Position)

                        ' Every column from the first to the last used one is visited. Empty
                        ' columns give Nothing and are skipped.
                        For cellIndex As Short = curRow.FirstUsedCol To curRow.LastUsedCol

                            curCell = curRow(cellIndex)

                            If (Not curCell Is Nothing) Then

                                ' NOTE:- DONT ADD SPACE FOR MIDDLE LINES, ONLY
                                ' TOP/BOTTOM LINES TO ACCOUNT FOR LINE ON OTHER ROWS
                                ' 30/01/2013 - Support Thick Borders 
                                If (curCell.HasThickBorderAbove) Then
                                    curRow.AdditionalSpaceAbove = True
                                End If
                                If (curCell.HasThickBorderBelow) Then
                                    curRow.AdditionalSpaceBelow = True
                                End If
                            End If
                        Next cellIndex

                        bw.Write(curRow.WriteRecord())
                        ' lngPrevPos is set once per block, just after the first ROW record. For
                        ' example, three ROW records of 20 bytes starting at 1000 give lngPrevPos
                        ' 1020, the cells start at 1060, and the first offset is 40.
                        If (index = 0) Then lngPrevPos = CInt(bw.BaseStream.Position)
                        index = index + 1
                    End If
                Next i

                If (index > 0) Then
                    ' Write out the cells
                    ReDim rowColOffsets(index - 1)
                    index = 0
                    ' Write Rows and cells first
                    For i As Integer = 0 To 31

                        curRow = marrRowBlocks(i, j)
                        If (curRow IsNot Nothing) Then
                            ' Each later entry is the size of the previous row's cell records.
                            ' CShort limits every entry to 32767.
                            rowColOffsets(index) = CShort(bw.BaseStream.Position - lngPrevPos)
                            lngPrevPos = CInt(bw.BaseStream.Position)
                            ' Check Cells for Offsets
                            For cellIndex As Short = curRow.FirstUsedCol To curRow.LastUsedCol

                                curCell = curRow(cellIndex)
                                If (curCell IsNot Nothing) Then

                                    ' CHANGES TO SUPPORT MORE THAN JUST TOP/BOTTOM BORDERS
                                    ' NOTE:- DONT ADD SPACE FOR MIDDLE LINES, ONLY
                                    ' TOP/BOTTOM LINES TO ACCOUNT FOR LINE ON OTHER ROWS
                                    ' 30/01/2013 - Support Thick Borders 
                                    If (curCell.HasThickBorderAbove) Then
                                        curRow.AdditionalSpaceAbove = True
                                    End If
                                    If (curCell.HasThickBorderBelow) Then
                                        curRow.AdditionalSpaceBelow = True
                                    End If

                                    If (curCell.CellType = enumCellTypes.Label) Then
                                        ' Label cells carry an index into the workbook's shared
                                        ' string table instead of the text.
                                        curCell.SSTindex = GetSSTIndex(curCell)
                                    End If

                                    ' An updated cell style wins. Otherwise a row index of 15,
                                    ' which is also GetColumnStyleIndex's fallback, defers to any
                                    ' column style. In all other cases the row's style is used.
                                    If (curCell.Style.StyleUpdated) Then
                                        curCell.StyleIndex = GetXFIndex(curCell.Style)
                                    ElseIf (curRow.StyleIndex = CShort(15)) Then
                                        ' 28-11-13 Support Column Styling on Newly Created Sheets
                                        curCell.StyleIndex = GetColumnStyleIndex(cellIndex)
                                    Else
                                        ' 28-11-13 simply use the row's style index
                                        curCell.StyleIndex = curRow.StyleIndex
                                    End If

                                    bw.Write(curCell.WriteCell())
                                End If
                            Next cellIndex
                            index = index + 1
                        End If
                    Next i
                End If

                recBL = New ExcelDBCell()
                ' RowOffset is the distance from the block's first ROW record to this DBCELL.
                ' StreamOffset is kept for the INDEX patch.
                recBL.RowOffset = CInt(bw.BaseStream.Position - lngStartPos)
                recBL.StreamOffset = CInt(bw.BaseStream.Position)

                ' A block whose 32 slots are all Nothing writes no cells and gets no CellOffsets.
                If (index > 0) Then recBL.CellOffsets = rowColOffsets

                bw.Write(recBL.WriteRecord())
                recDBCells(j) = recBL
            Next j
        End Sub

        ''' <summary>
        ''' Appends one column range with its pixel width and XF index. A Nothing style gives index
        ''' 0, and GetXFIndex may add fonts, formats or styles to the workbook.
        ''' </summary>
        Public Sub SetColumnStyle(ByVal iFromColumn As Integer, ByVal iToColumn As Integer,
                                  ByVal iPixelWidth As Integer, ByVal style As ExcelCellStyle)

            Dim mCol As ExcelColInfo
            Dim s As Integer

            If recColumns IsNot Nothing Then
                ' Grows the array by one; for example, 2 entries have Length 2, so ReDim to upper
                ' bound 2 gives 3 entries.
                ReDim Preserve recColumns(recColumns.Length)
            Else
                ReDim Preserve recColumns(0)
            End If
            If style IsNot Nothing Then
                s = GetXFIndex(style)
            Else
                s = 0
            End If
            mCol = New ExcelColInfo()
            mCol.SetColumnStyle(iFromColumn, iToColumn, iPixelWidth, s)
            recColumns(recColumns.Length - 1) = mCol

        End Sub

        ''' <summary>
        ''' Returns the style index of the first column range that includes iColumn at either end,
        ''' or 15 when none does. Ranges are checked in the order they were added, so with ranges 0
        ''' to 3 and 2 to 5, column 2 takes the first range's style.
        ''' </summary>
        Friend Function GetColumnStyleIndex(ByVal iColumn As Integer) As Short

            Dim i As Integer
            Dim s As Integer = 15

            ' 28-11-13 Support Column Styling on Newly Created Sheets
            If recColumns IsNot Nothing Then
                For i = 0 To recColumns.Length - 1
                    If iColumn >= recColumns(i).FromColumn And iColumn <= recColumns(i).ToColumn Then
                        s = recColumns(i).StyleIndex
                        Exit For
                    End If
                Next i
            End If
            GetColumnStyleIndex = CShort(s)

        End Function

        ''' <summary>
        ''' DirectCast needs ResolvedValue to be a String at run time and otherwise throws
        ''' InvalidCastException. The index returned is whatever the workbook's AddString gives.
        ''' </summary>
        Private Function GetSSTIndex(ByVal newCell As ExcelCell) As Integer
            Dim objSST As ExcelSST
            objSST = _workbook.SharedStringTable
            GetSSTIndex = objSST.AddString(DirectCast(newCell.ResolvedValue, String))
        End Function

        ''' <summary>
        ''' Resolves the style's font and format against the workbook collections, creating missing
        ''' ones, and writes FontIndex and FormatIndex into newStyle before the style is compared.
        ''' Returns the position of the first equal style in Workbook.CellStyles, or
        ''' CreateNewStyle's result when none matches.
        ''' </summary>
        Private Function GetXFIndex(ByVal newStyle As ExcelCellStyle) As Short
            Dim spos As Integer = -1
            Dim pos As Integer
            Dim b As Boolean
            Dim mFont As ExcelFont
            Dim mFormat As ExcelFormat
            Dim mStyle As ExcelCellStyle

            ' See if the font is already added
            pos = 0
            For Each mFont In Workbook.Fonts
                If (mFont.Equals(newStyle.Font)) Then
                    ' For example, a match at list position 4 gives index 5 and position 5 gives
                    ' 6; positions 0 to 3 are used unchanged.
                    If (pos >= 4) Then
                        ' Workbook fonts start at index 5
                        pos += 1
                    End If
                    newStyle.FontIndex = pos
                    b = True
                    Exit For
                End If
                pos += 1
            Next mFont

            If (Not b) Then
                newStyle.FontIndex = Workbook.CreateNewFont(newStyle.Font)
            End If

            ' Look in Workbook Format Collection
            b = False
            For Each mFormat In Workbook.Formats
                If (mFormat.Equals(newStyle.Format)) Then
                    ' The format index comes from the format itself, not from its position in the
                    ' list.
                    newStyle.FormatIndex = mFormat.Index
                    b = True
                    Exit For
                End If
            Next mFormat

            If (Not b) Then
                newStyle.FormatIndex = Workbook.CreateNewFormat(newStyle.Format)
            End If
            ' Look in Workbook CellStyle List
            pos = 0
            b = False
            For Each mStyle In Workbook.CellStyles
                If (mStyle.Equals(newStyle)) Then
                    spos = pos
                    b = True
                    Exit For
                End If
                pos += 1
            Next mStyle

            If (Not b) Then
                spos = Workbook.CreateNewStyle(newStyle)
            End If
            ' The style position is narrowed with CShort, so it has to fit in a Short.
            GetXFIndex = CShort(spos)
        End Function

        ''' <summary>
        ''' Splits the used row range into blocks of 32 consecutive row numbers, counting unused
        ''' ones too, and returns the block count.
        ''' </summary>
        Private Function CalculateRowBlocks() As Short

            Dim r As Integer
            Dim curBlock As Integer
            Dim blockIndex As Short

            mTotalRowBlocks = 0
            ' With no rows, the count is 0, marrRowBlocks is left as it was, and CreateSheetBuffer
            ' writes no INDEX record.
            If (mTotalRows <= 0) Then Return CShort(mTotalRowBlocks)

            ' Starting at 31 makes the first row open block 1. For example, rows 5 to 40 put rows
            ' 5 to 36 in block 1 and rows 37 to 40 in block 2.
            curBlock = 31
            mTotalRowBlocks = 0
            ' Work out Block Sizes that Excel can handle AND
            ' Indicate which RowBlock the Row belongs too, then we can easily find it
            ' in the column row block
            ' RowBlock can handle max of 32 rows at a time

            For r = mFirstUsedRow To mLastUsedRow
                curBlock = curBlock + 1
                If (curBlock > 31) Then
                    mTotalRowBlocks += 1
                    curBlock = 0
                End If
                If (marrRows(r) IsNot Nothing) Then
                    ' RowBlock numbers start at 1 here, while marrRowBlocks below uses block
                    ' indices from 0.
                    marrRows(r).RowBlock = CShort(mTotalRowBlocks)
                End If
            Next r

            ' Create and populate the Row Blocks
            ReDim marrRowBlocks(31, mTotalRowBlocks - 1)

            ' Rows are copied slot by slot, so unused row numbers in the range leave Nothing in
            ' their slots. marrRows has to reach mLastUsedRow.
            curBlock = 0
            blockIndex = 0
            For r = mFirstUsedRow To mLastUsedRow

                marrRowBlocks(curBlock, blockIndex) = marrRows(r)
                curBlock = curBlock + 1
                If (curBlock > 31) Then
                    curBlock = 0
                    blockIndex = CShort(blockIndex + 1)
                End If
            Next r
            Return CShort(mTotalRowBlocks)
        End Function

        ''' <summary>
        ''' Called by Save with the position where this sheet starts in the Workbook stream. It
        ''' turns the kept DefColWidth and DBCELL positions into absolute offsets, rewrites the
        ''' INDEX record over its placeholder, and refreshes DiskBuffer.
        ''' </summary>
        Friend Sub UpdateAbsoluteOffsets(ByVal offset As Integer)

            Dim buffer() As Byte
            Dim i As Integer

            ' Patching needs the index, the column width record and the DBCELLs. Otherwise the
            ' INDEX record, if any, is rewritten unchanged.
            If recIndex IsNot Nothing AndAlso Me.recDefCol IsNot Nothing AndAlso Me.recDBCells IsNot Nothing Then

                recIndex.DefColumnRecordOffset = Me.recDefCol.StreamOffset + offset
                ' The new array has the same length as the placeholder, so the rewritten record
                ' keeps its size.
                Dim tmp(0 To recIndex.DBCellOffsets.Length - 1) As Integer

                For i = 0 To tmp.Length - 1
                    ' For example, a sheet starting at 2000 with a DBCELL at 700 inside its buffer
                    ' gets 2700.
                    tmp(i) = Me.recDBCells(i).StreamOffset + offset
                Next i

                recIndex.DBCellOffsets = tmp

            End If

            If recIndex IsNot Nothing Then

                buffer = recIndex.WriteRecord()
                ' Writing over the placeholder leaves the stream length unchanged, so SizeOnDisk,
                ' already used by Save, stays correct.
                bw.BaseStream.Position = recIndex.StreamOffset
                bw.Write(buffer)

            End If

            ' Update the disk buffer
            m_diskbuffer = ms.ToArray()
            ' The length is taken again along with the new snapshot.
            m_diskBufferSize = CInt(ms.Length)

        End Sub

#Region "IDisposable Support"

        ''' <summary>
        ''' Set by the first Dispose call so that later calls release nothing.
        ''' </summary>
        Private disposedValue As Boolean        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' After this, ms is disposed and CreateSheetBuffer would throw
                    ' ObjectDisposedException, so sheets have to stay undisposed until the
                    ' workbook has been saved.
                    bw.Close()
                    bw.Dispose()
                    ms.Dispose()
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class

End Class
