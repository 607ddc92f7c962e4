''' <summary>
''' This interface was introduced to isolate the classes from the direct need of
''' PDFTextFragmentIterator and to allow the use of another pagination system.
''' </summary>
Public Interface IPageCalculator
    ''' <summary>
    ''' Runs the pagination on a local PDF file.
    ''' </summary>
    ''' <param name="fileName">the filename to process</param>
    Sub SetFile(ByVal fileName As String)

    ''' <summary>
    ''' Identify the list of pagination marks to detect.
    ''' </summary>
    ''' <param name="marks">the list of marks</param>
    Sub SetMarks(ByVal marks As IList)

    ''' <summary>
    ''' Release resources.
    ''' </summary>
    Sub Release()

    ''' <summary>
    ''' Returns the page associated to the given mark.
    ''' </summary>
    ''' <param name="mark">the pagination mark or index to '0'</param>
    ''' <returns>the page or 0 if unknown</returns>
    Function GetPageNumber(ByVal mark As String) As Integer
End Interface
