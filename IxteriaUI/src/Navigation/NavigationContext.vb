Imports System
Imports System.Collections.Generic
Namespace Navigation
Public Class NavigationContext
    Public Property QueryString As New Dictionary(Of String, String)


    Public Sub New()

    End Sub

    ''' <summary>
    ''' Parse Query String
    ''' </summary>
    Sub New(u As Uri)
        ' Pairs are split on commas, not '&'. The leading '?' of Uri.Query is dropped.
        Dim pairs() As String = u.Query.TrimStart("?"c).Split(","c)
        Dim prop As String
        Dim value As String


        For Each pair In pairs
            prop = pair.GetLeft("=").Trim
            value = Uri.UnescapeDataString(pair.GetRight("=").Trim) ' Do Unescape to get the original string
            ' Keys are trimmed, and Add throws when a key repeats.
            QueryString.Add(prop, value)
        Next

    End Sub
End Class
End Namespace
