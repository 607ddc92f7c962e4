''' <summary>
''' Empty common base for several of the XML-mapped classes; it declares no members.
''' </summary>
Public Class FPAObject

End Class
