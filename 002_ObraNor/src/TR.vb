''' <summary>
''' Classe fittizia codice ByVal per compatibilita con versioni successive
''' </summary>
''' <remarks></remarks>
Public Class TR

    ''' <summary>
    ''' Classe di troncamento che è sparita. Lo mantengo qui
    ''' per compatibilita. NON USARE e PER ENTRAMBE le versioni
    ''' </summary>
    ''' <param name="text"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function f(ByVal text As String) As String
        ' Returns the input unchanged, including Nothing.
        Return text
    End Function

End Class
