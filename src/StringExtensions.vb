Imports System.Runtime.CompilerServices

''' <summary>
''' Empty means Nothing or "".
''' </summary>
Public Module StringExtensions
    ''' <summary>
    ''' The two are exact opposites: Nothing and "" are empty, while a string of only spaces is not.
    ''' </summary>
    <Extension()>
    Public Function IsEmpty(ByVal value As String) As Boolean
        Return String.IsNullOrEmpty(value)
    End Function

    <Extension()>
    Public Function NotEmpty(ByVal value As String) As Boolean
        Return Not String.IsNullOrEmpty(value)
    End Function
End Module
