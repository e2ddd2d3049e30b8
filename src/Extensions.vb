Namespace Global.Extensions
    Public Module StringExtensions
        ''' <summary>
        ''' True for Nothing or "".
        ''' </summary>
        <Extension>
        Public Function IsEmpty(value As String) As Boolean
            Return String.IsNullOrEmpty(value)
        End Function
        ''' <summary>
        ''' True for Nothing, "" or only white space.
        ''' </summary>
        <Extension>
        Public Function ExEmpty(value As String) As Boolean
            Return String.IsNullOrWhiteSpace(value)
        End Function
    End Module
End Namespace
