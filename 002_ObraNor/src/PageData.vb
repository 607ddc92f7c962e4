' Holds the page settings and document description that a formatter reads while producing output:
' paper size, characters per line, margins, header and footer text, descriptive fields, the first
' page number, an owner object and a page calculator. Each member is a plain stored property with
' no validation, so values keep their type defaults (zero or Nothing) until set.
' PlainTextFormatter reads CharsPerLine, PaperSize and Margins to map lengths onto character
' columns.
Option Explicit On 
Option Strict On
Option Infer Off 

Imports System.Drawing
Imports System.Drawing.Printing

Partial Public Class PageData

	Private _owner As Object
	Private _pageCalculator As IPageCalculator
	Private _headerText As String
	Private _footerText As String
	''' <summary>
	''' PlainTextFormatter.ConvertLength treats the width as millimetres and subtracts from it the
	''' left and right margins converted to millimetres.
	''' </summary>
	Private _paperSize As SizeF
	''' <summary>
	''' The plain-text formatter uses this as the page width, as the length of horizontal bars and
	''' as the upper limit for converted lengths.
	''' </summary>
	Private _charsPerLine As Integer
	''' <summary>
	''' Margin values are in hundredths of an inch, the unit of System.Drawing.Printing.Margins;
	''' only Left and Right enter the width calculation shown.
	''' </summary>
	Private _margins As System.Drawing.Printing.Margins
	Private _title As String
	Private _subject As String
	Private _author As String
	Private _manager As String
	Private _company As String
	Private _firstPage As Integer

	Public Sub New(ByVal original As PageData)
		' Fills this new instance by calling the original's Clone with Me as the target to copy
		' into, so a Nothing original fails here.
		original.Clone(Me)
	End Sub

	Public Sub Dispose()
	End Sub

#Region " Main data "

	Public Property Owner() As Object
		Get
			Return Me._owner
		End Get
		Set(ByVal value As Object)
			Me._owner = value
		End Set
	End Property

	Public Property PageCalculator() As IPageCalculator
		Get
			Return Me._pageCalculator
		End Get
		Set(ByVal value As IPageCalculator)
			Me._pageCalculator = value
		End Set
	End Property

#End Region

#Region " Paging data "

	Public Property PaperSize() As SizeF
		Get
			Return Me._paperSize
		End Get
		Set(ByVal value As SizeF)
			Me._paperSize = value
		End Set
	End Property

	Public Property CharsPerLine() As Integer
		Get
			Return Me._charsPerLine
		End Get
		Set(ByVal value As Integer)
			Me._charsPerLine = value
		End Set
	End Property

	Public Property HeaderText() As String
		Get
			Return Me._headerText
		End Get
		Set(ByVal value As String)
			Me._headerText = value
		End Set
	End Property

	Public Property FooterText() As String
		Get
			Return Me._footerText
		End Get
		Set(ByVal value As String)
			Me._footerText = value
		End Set
	End Property

	Public Property Margins() As System.Drawing.Printing.Margins
		Get
			Return Me._margins
		End Get
		Set(ByVal value As System.Drawing.Printing.Margins)
			Me._margins = value
		End Set
	End Property

#End Region

#Region " Description "
	Public Property Title() As String
		Get
			Return Me._title
		End Get
		Set(ByVal value As String)
			Me._title = value
		End Set
	End Property
	Public Property Subject() As String
		Get
			Return Me._subject
		End Get
		Set(ByVal value As String)
			Me._subject = value
		End Set
	End Property
	Public Property Author() As String
		Get
			Return Me._author
		End Get
		Set(ByVal value As String)
			Me._author = value
		End Set
	End Property
	Public Property Manager() As String
		Get
			Return Me._manager
		End Get
		Set(ByVal value As String)
			Me._manager = value
		End Set
	End Property
	Public Property Company() As String
		Get
			Return Me._company
		End Get
		Set(ByVal value As String)
			Me._company = value
		End Set
	End Property
#End Region

#Region " Paging printing "

	Public Property FirstPage() As Integer
		Get
			Return Me._firstPage
		End Get
		Set(ByVal value As Integer)
			Me._firstPage = value
		End Set
	End Property

#End Region

End Class
