Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>Reads the grids of a page: the header texts, and a row's texts and colour by its first cell.</summary>
Public Module GridHtml
    Public Function Headers(ByVal html As String) As String()
        Return Regex.Matches(html, "<th[^>]*>(.*?)</th>").Cast(Of Match).Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).ToArray()
    End Function

    Private Function RowMatch(ByVal html As String, ByVal firstCell As String, ByVal column As Integer) As Match
        For Each row As Match In Regex.Matches(html, "<tr>(.*?)</tr>", RegexOptions.Singleline)
            Dim cells = Regex.Matches(row.Groups(1).Value, "<td[^>]*>(.*?)</td>")
            If cells.Count > column AndAlso WebUtility.HtmlDecode(cells(column).Groups(1).Value) = firstCell Then Return row
        Next
        Throw New Xunit.Sdk.XunitException("No grid row with " & firstCell)
    End Function

    ''' <summary>The cell texts of the row whose cell in the given column (the first by default) is firstCell.</summary>
    Public Function Row(ByVal html As String, ByVal firstCell As String, Optional ByVal column As Integer = 0) As String()
        Return Regex.Matches(RowMatch(html, firstCell, column).Groups(1).Value, "<td[^>]*>(.*?)</td>").Cast(Of Match).Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).ToArray()
    End Function

    Public Function RowColor(ByVal html As String, ByVal firstCell As String, Optional ByVal column As Integer = 0) As String
        Return Regex.Match(RowMatch(html, firstCell, column).Value, "background-color:([^;""]*)").Groups(1).Value
    End Function

    Public Function AlarmColor(ByVal html As String) As String
        Return Regex.Match(html, "value=""Alarm Status""[^>]*background-color:([^;""]*)").Groups(1).Value
    End Function
End Module
