Option Explicit On
Option Strict On
Option Infer Off

Imports System.Drawing
Imports System.Drawing.Printing

Partial Public Class PageData

	''' <summary>
	''' A first page: A4 in mm, 80 characters a line, margins of one inch, numbering from 1.
	''' </summary>
	Public Sub New()
		Me._paperSize = New SizeF(210, 297)
		Me._charsPerLine = 80
		Me._margins = New Margins()
		Me._firstPage = 1
	End Sub

	''' <summary>
	''' Copies every field into target; the margins are copied, not shared.
	''' </summary>
	Private Sub Clone(ByVal target As PageData)
		target._owner = Me._owner
		target._pageCalculator = Me._pageCalculator
		target._headerText = Me._headerText
		target._footerText = Me._footerText
		target._paperSize = Me._paperSize
		target._charsPerLine = Me._charsPerLine
		If Me._margins IsNot Nothing Then target._margins = DirectCast(Me._margins.Clone(), Margins)
		target._title = Me._title
		target._subject = Me._subject
		target._author = Me._author
		target._manager = Me._manager
		target._company = Me._company
		target._firstPage = Me._firstPage
	End Sub

End Class
