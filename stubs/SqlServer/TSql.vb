' Part of the SQL Server stand-in: the T-SQL that AuditorNET sends, turned into SQLite.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Module TSql

    ''' <summary>The SQLite type name the schema gives datetime columns.</summary>
    Public Const DateTimeType As String = "tsql_datetime"

    Private ReadOnly BaseDate As New Date(1900, 1, 1)

    ''' <summary>
    ''' Table hints go, SCOPE_IDENTITY() is the session's last row id, "+" beside a string literal
    ''' concatenates, and a comparison with a parameter ignores case. Bracketed names stay.
    ''' </summary>
    Public Function Translate(ByVal sql As String) As String
        sql = Regex.Replace(sql, "\s+with\s*\(\s*nolock\s*\)", "", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "SCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "(=|<>)\s*(@\w+)", "$1 $2 COLLATE NOCASE")
        Dim result As New StringBuilder()
        Dim inLiteral As Boolean = False
        For i As Integer = 0 To sql.Length - 1
            Dim c As Char = sql(i)
            If c = "'"c Then inLiteral = Not inLiteral
            If c = "+"c AndAlso Not inLiteral AndAlso (result.ToString().TrimEnd().EndsWith("'") OrElse sql.Substring(i + 1).TrimStart().StartsWith("'")) Then
                result.Append("||")
            Else
                result.Append(c)
            End If
        Next
        Return result.ToString()
    End Function

    ''' <summary>Splits a batch at the semicolons that stand outside string literals.</summary>
    Public Function SplitStatements(ByVal sql As String) As List(Of String)
        Dim statements As New List(Of String)
        Dim start As Integer = 0
        Dim inLiteral As Boolean = False
        For i As Integer = 0 To sql.Length
            If i < sql.Length AndAlso sql(i) = "'"c Then inLiteral = Not inLiteral
            If i = sql.Length OrElse (sql(i) = ";"c AndAlso Not inLiteral) Then
                Dim statement As String = sql.Substring(start, i - start).Trim()
                If statement.Length > 0 Then statements.Add(statement)
                start = i + 1
            End If
        Next
        Return statements
    End Function

    ''' <summary>A stored datetime value as SQL Server reads it: text parsed, a number as days after 1900.</summary>
    Public Function ToDate(ByVal value As Object) As Object
        If TypeOf value Is String Then
            Dim parsed As Date
            If Date.TryParse(CStr(value), CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then Return parsed
            Return DBNull.Value
        End If
        If TypeOf value Is Long OrElse TypeOf value Is Double Then Return BaseDate.AddDays(CDbl(value))
        Return value
    End Function

    ''' <summary>How a datetime parameter is stored, so that text order is time order.</summary>
    Public Function DateText(ByVal value As Date) As String
        Return value.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

    Public Function DaysSince1900(ByVal value As Date) As Integer
        Return CInt((value.Date - BaseDate).TotalDays)
    End Function

    Public Function FromDays(ByVal days As Integer, ByVal threeHundredths As Long) As Date
        Return BaseDate.AddDays(days).AddMilliseconds(Math.Round(threeHundredths * 10 / 3.0))
    End Function

End Module
