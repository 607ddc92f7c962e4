' Declares an empty public class whose only member is a parameterless constructor.
Option Strict On
Option Explicit On
Option Infer Off 

Imports System.Drawing.Printing
Imports Microsoft.VisualBasic


Public Class ReportWriterBase

	Public Sub New()
		
	End Sub


End Class
