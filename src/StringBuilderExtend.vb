' Extension methods that append values to a StringBuilder as CSV fields and return the same
' builder for chaining. AppendCSV writes one field with no separator, and the AppendCSVC overloads
' write a field followed by a comma. The two Join methods loop over a string array using those,
' differing only in whether the last field gets a trailing comma.
Imports System.Runtime.CompilerServices
Imports System.Text

''' <summary>
''' 追加メソッド
''' </summary>
Module StringBuilderExtend
    ''' <summary>
    ''' 文字列を追加し、それをCSV形式に変換します。
    ''' </summary>
    ''' <param name="this">対象</param>
    ''' <param name="value">追加する文字列</param>
    ''' <returns>自身のインスタンス</returns>
    <Extension()> _
    Public Function AppendCSV(this As StringBuilder, ByVal value As String) As StringBuilder
        ' A string is quoted only if it contains a comma, double quote, CR, LF or tab; a Nothing
        ' value throws on the first Contains.
        If value.Contains(",") OrElse value.Contains("""") OrElse value.Contains(vbCr) OrElse value.Contains(vbLf) OrElse value.Contains(vbTab) Then
            ' Inner quotes are doubled inside the outer pair, e.g. 5" bolt becomes "5"" bolt".
            this.Append("""").Append(value.Replace("""", """""")).Append(""""c)
        Else
            this.Append(value)
        End If
        Return this
    End Function

    ''' <summary>
    ''' 文字列を追加し、それをCSV形式に変換します。
    ''' </summary>
    ''' <param name="this">対象</param>
    ''' <param name="value">追加する文字列</param>
    ''' <returns>自身のインスタンス</returns>
    <Extension()> _
    Public Function AppendCSVC(this As StringBuilder, ByVal value As String) As StringBuilder
        If value.Contains(",") OrElse value.Contains("""") OrElse value.Contains(vbCr) OrElse value.Contains(vbLf) OrElse value.Contains(vbTab) Then
            ' Same quoting as AppendCSV, with the comma placed after the closing quote.
            this.Append("""").Append(value.Replace("""", """""")).Append(""",")
        Else
            this.Append(value).Append(","c)
        End If
        Return this
    End Function

    ''' <summary>
    ''' 文字列を追加し、それをCSV形式に変換します。
    ''' </summary>
    ''' <param name="this">対象</param>
    ''' <param name="value">追加する文字列</param>
    ''' <returns>自身のインスタンス</returns>
    <Extension()> _
    Public Function AppendCSVC(this As StringBuilder, ByVal value As Integer) As StringBuilder
        this.Append(value).Append(","c)
        Return this
    End Function

    ''' <summary>
    ''' 文字列を追加し、それをCSV形式に変換します。
    ''' </summary>
    ''' <param name="this">対象</param>
    ''' <param name="value">追加する文字列</param>
    ''' <returns>自身のインスタンス</returns>
    <Extension()> _
    Public Function AppendCSVC(this As StringBuilder, ByVal value As Long) As StringBuilder
        this.Append(value).Append(","c)
        Return this
    End Function

    ''' <summary>
    ''' 文字列を追加し、それをCSV形式に変換します。
    ''' </summary>
    ''' <param name="this">対象</param>
    ''' <param name="value">追加する文字列</param>
    ''' <returns>自身のインスタンス</returns>
    <Extension()> _
    Public Function AppendCSVC(this As StringBuilder, ByVal value As Double) As StringBuilder
        ' Numbers are appended unquoted using Append's default text for the type, then a comma.
        this.Append(value).Append(","c)
        Return this
    End Function

    ''' <summary>
    ''' 文字列を追加し、それをCSV形式に変換します。
    ''' </summary>
    ''' <param name="this">対象</param>
    ''' <param name="value">追加する文字列</param>
    ''' <returns>自身のインスタンス</returns>
    <Extension()> _
    Public Function AppendCSVC(this As StringBuilder, ByVal value As Boolean) As StringBuilder
        ' Booleans become uppercase TRUE or FALSE with the comma included.
        this.Append(If(value, "TRUE,", "FALSE,"))
        Return this
    End Function

    ''' <summary>
    ''' 文字列を追加し、それをCSV形式に変換します。
    ''' </summary>
    ''' <param name="this">対象</param>
    ''' <param name="value">追加する文字列</param>
    ''' <returns>自身のインスタンス</returns>
    <Extension()> _
    Public Function AppendJoinCSV(this As StringBuilder, ByVal value As String()) As StringBuilder
        ' All but the last element get a trailing comma and the last gets none, so {"a", "b,c"}
        ' yields a,"b,c"; an empty array makes the index -1 and throws.
        For i As Integer = 0 To value.Length - 2
            this.AppendCSVC(value(i))
        Next
        this.AppendCSV(value(value.Length - 1))
        Return this
    End Function

    ''' <summary>
    ''' 文字列を追加し、それをCSV形式に変換します。
    ''' </summary>
    ''' <param name="this">対象</param>
    ''' <param name="value">追加する文字列</param>
    ''' <returns>自身のインスタンス</returns>
    <Extension()> _
    Public Function AppendJoinCSVC(this As StringBuilder, ByVal value As String()) As StringBuilder
        ' Every element, including the last, is followed by a comma, so {"a", "b"} yields a,b, and
        ' an empty array appends nothing.
        For i As Integer = 0 To value.Length - 1
            this.AppendCSVC(value(i))
        Next
        Return this
    End Function
End Module
