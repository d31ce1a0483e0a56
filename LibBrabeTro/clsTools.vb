''' <summary>
''' Puts text into the quoted literals of SQL and of DataTable.Select filters.
''' </summary>
Public Class clsTools

    ''' <summary>
    ''' Text for inside '...': with blnQuotes each ' is doubled.
    ''' </summary>
    Public Shared Function MakeFitForQuery(ByVal s As String, Optional ByVal blnQuotes As Boolean = True) As String
        If s Is Nothing Then Return ""
        Return If(blnQuotes, s.Replace("'", "''"), s)
    End Function

    ''' <summary>
    ''' A whole quoted literal, e.g. O'Neil gives 'O''Neil'.
    ''' </summary>
    Public Shared Function MakeFitForQueryP(ByVal s As String, Optional ByVal blnQuotes As Boolean = True) As String
        Return "'" & MakeFitForQuery(s, blnQuotes) & "'"
    End Function

    ''' <summary>
    ''' A quoted LIKE operand that matches s anywhere: '%s%'.
    ''' </summary>
    Public Shared Function MakeFitForQueryWCP(ByVal s As String) As String
        Return "'%" & MakeFitForQuery(s, True) & "%'"
    End Function

    ''' <summary>
    ''' A quoted LIKE operand for DataTable.Select that matches s literally: its wildcards * and %
    ''' and the brackets are put in brackets.
    ''' </summary>
    Public Shared Function MakeFitForQuerySelectP(ByVal s As String) As String
        Dim sb As New System.Text.StringBuilder
        For Each c As Char In MakeFitForQuery(s, True)
            If c = "*"c OrElse c = "%"c OrElse c = "["c OrElse c = "]"c Then sb.Append("[" & c & "]") Else sb.Append(c)
        Next
        Return "'" & sb.ToString & "'"
    End Function
End Class
