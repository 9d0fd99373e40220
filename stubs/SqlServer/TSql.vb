' Stand-in for SQL Server: turns the T-SQL that the site and its schema script use into
' PostgreSQL. Only what that SQL uses is translated.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Public Enum TokenKind
    Space
    Word
    Quoted
    Text
    Number
    Variable
    Symbol
End Enum

Public Class Token
    Public Kind As TokenKind
    Public Value As String
    Public Sub New(kind As TokenKind, value As String)
        Me.Kind = kind
        Me.Value = value
    End Sub
    Public Function IsWord(word As String) As Boolean
        Return Kind = TokenKind.Word AndAlso String.Equals(Value, word, StringComparison.OrdinalIgnoreCase)
    End Function
End Class

Public Module TSql

    ''' <summary>Splits T-SQL into tokens; comments become a space, [names] become Quoted.</summary>
    Public Function Tokenize(sql As String) As List(Of Token)
        Dim tokens As New List(Of Token)
        Dim i = 0
        While i < sql.Length
            Dim c = sql(i)
            Dim start = i
            If Char.IsWhiteSpace(c) Then
                While i < sql.Length AndAlso Char.IsWhiteSpace(sql(i)) : i += 1 : End While
                tokens.Add(New Token(TokenKind.Space, " "))
            ElseIf c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                While i < sql.Length AndAlso sql(i) <> vbLf(0) : i += 1 : End While
                tokens.Add(New Token(TokenKind.Space, " "))
            ElseIf c = "/"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "*"c Then
                Dim e = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(e < 0, sql.Length, e + 2)
                tokens.Add(New Token(TokenKind.Space, " "))
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                Dim text As New StringBuilder
                i += 1
                While i < sql.Length
                    If sql(i) = "'"c Then
                        If i + 1 < sql.Length AndAlso sql(i + 1) = "'"c Then
                            text.Append("'"c) : i += 2
                        Else
                            i += 1 : Exit While
                        End If
                    Else
                        text.Append(sql(i)) : i += 1
                    End If
                End While
                tokens.Add(New Token(TokenKind.Text, text.ToString()))
            ElseIf c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, """"c)
                ' The name ends at the first closing character, whereas SQL Server reads ]] inside
                ' brackets as one ]; that is not done here.
                Dim e = sql.IndexOf(close, i + 1)
                If e < 0 Then e = sql.Length
                tokens.Add(New Token(TokenKind.Quoted, sql.Substring(i + 1, e - i - 1)))
                i = Math.Min(e + 1, sql.Length)
            ElseIf c = "@"c Then
                i += 1
                While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "@"c) : i += 1 : End While
                tokens.Add(New Token(TokenKind.Variable, sql.Substring(start, i - start)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < sql.Length AndAlso Char.IsDigit(sql(i + 1))) Then
                While i < sql.Length AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                tokens.Add(New Token(TokenKind.Number, sql.Substring(start, i - start)))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "#"c OrElse sql(i) = "$"c) : i += 1 : End While
                tokens.Add(New Token(TokenKind.Word, sql.Substring(start, i - start)))
            Else
                i += 1
                If i < sql.Length AndAlso "<>!".Contains(c) AndAlso "=>".Contains(sql(i)) Then i += 1
                tokens.Add(New Token(TokenKind.Symbol, sql.Substring(start, i - start)))
            End If
        End While
        Return tokens
    End Function

    ''' <summary>A value as a PostgreSQL literal; text stays an untyped literal, so PostgreSQL reads it
    ''' as the type of what it is compared with (dates, numbers), as SQL Server converts it.</summary>
    Public Function Literal(value As Object) As String
        If value Is Nothing OrElse value Is DBNull.Value Then Return "NULL"
        Select Case True
            Case TypeOf value Is String
                Return "'" & CStr(value).Replace("'", "''") & "'"
            Case TypeOf value Is DateTime
                Return "'" & CDate(value).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) & "'"
            Case TypeOf value Is Boolean
                Return If(CBool(value), "1", "0")
            Case TypeOf value Is IFormattable
                Return DirectCast(value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Case Else
                Return "'" & value.ToString().Replace("'", "''") & "'"
        End Select
    End Function

    ''' <summary>Translates one T-SQL batch into PostgreSQL, with the @variables replaced by the
    ''' given values.</summary>
    Public Function Translate(sql As String, Optional parameters As Dictionary(Of String, Object) = Nothing) As String
        Dim tokens = Tokenize(sql)
        tokens = MoveTop(tokens)
        Dim out As New StringBuilder
        Dim i = 0
        While i < tokens.Count
            Dim t = tokens(i)
            Select Case t.Kind
                Case TokenKind.Text
                    out.Append(Literal(t.Value))
                Case TokenKind.Quoted
                    out.Append(""""c).Append(t.Value.ToLowerInvariant()).Append(""""c)
                Case TokenKind.Variable
                    Dim value As Object = Nothing
                    If parameters IsNot Nothing AndAlso parameters.TryGetValue(t.Value.ToLowerInvariant(), value) Then
                        out.Append(Literal(value))
                    Else
                        out.Append(t.Value)
                    End If
                Case TokenKind.Word
                    Dim nextIndex = NextSolid(tokens, i + 1)
                    Dim opens = nextIndex < tokens.Count AndAlso tokens(nextIndex).Value = "("
                    Select Case t.Value.ToLowerInvariant()
                        Case "getdate"
                            If opens Then
                                ' LOCALTIMESTAMP is fixed at the start of the PostgreSQL
                                ' transaction, whereas SQL Server reads GETDATE when the statement
                                ' runs.
                                out.Append("LOCALTIMESTAMP")
                                i = NextSolid(tokens, nextIndex + 1)
                            Else
                                out.Append(t.Value)
                            End If
                        Case "isnull"
                            out.Append(If(opens, "COALESCE", t.Value))
                        Case "datediff"
                            If opens Then
                                ' DATEDIFF(second, a, b): whole seconds from a to b.
                                Dim args = Arguments(tokens, nextIndex)
                                ' The datepart argument is ignored, so every DATEDIFF counts
                                ' seconds, and the cast rounds the exact gap. SQL Server instead
                                ' counts the boundaries of the named part that are crossed, so
                                ' from 00:00:00.9 to 00:00:01.1 it gives 1 second where this gives
                                ' 0.
                                out.Append("CAST(EXTRACT(EPOCH FROM (").Append(Translate(Join(args.Item1(2)), parameters)) _
                                   .Append(") - (").Append(Translate(Join(args.Item1(1)), parameters)).Append(")) AS int)")
                                i = args.Item2
                            Else
                                out.Append(t.Value)
                            End If
                        Case "datetime"
                            ' SQL Server's datetime rounds to steps of 1/300 second, ending in
                            ' .000, .003 or .007, while timestamp(3) keeps every millisecond, so
                            ' stored times may differ slightly.
                            out.Append("timestamp(3)")
                        Case "nvarchar"
                            out.Append("varchar")
                        Case Else
                            out.Append(t.Value)
                    End Select
                Case Else
                    out.Append(t.Value)
            End Select
            i += 1
        End While
        Return out.ToString()
    End Function

    Private Function NextSolid(tokens As List(Of Token), i As Integer) As Integer
        While i < tokens.Count AndAlso tokens(i).Kind = TokenKind.Space : i += 1 : End While
        Return i
    End Function

    Private Function Join(tokens As List(Of Token)) As String
        Dim sb As New StringBuilder
        For Each t In tokens
            Select Case t.Kind
                Case TokenKind.Text : sb.Append("'").Append(t.Value.Replace("'", "''")).Append("'")
                Case TokenKind.Quoted : sb.Append("[").Append(t.Value).Append("]")
                Case Else : sb.Append(t.Value)
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>The arguments of the call whose "(" is at openIndex, and the index of its ")".</summary>
    Private Function Arguments(tokens As List(Of Token), openIndex As Integer) As Tuple(Of List(Of List(Of Token)), Integer)
        Dim args As New List(Of List(Of Token)) From {New List(Of Token)}
        Dim depth = 0
        For i = openIndex To tokens.Count - 1
            Dim v = tokens(i).Value
            If tokens(i).Kind = TokenKind.Symbol AndAlso v = "(" Then
                depth += 1
                If depth = 1 Then Continue For
            ElseIf tokens(i).Kind = TokenKind.Symbol AndAlso v = ")" Then
                depth -= 1
                If depth = 0 Then Return Tuple.Create(args, i)
            ElseIf tokens(i).Kind = TokenKind.Symbol AndAlso v = "," AndAlso depth = 1 Then
                args.Add(New List(Of Token))
                Continue For
            End If
            args(args.Count - 1).Add(tokens(i))
        Next
        Return Tuple.Create(args, tokens.Count - 1)
    End Function

    ''' <summary>
    ''' Turns SELECT [DISTINCT] TOP n / TOP(n) into a LIMIT at the end of that SELECT; a SELECT that
    ''' is one branch of a UNION is put in parentheses so its LIMIT stays its own.
    ''' </summary>
    Private Function MoveTop(tokens As List(Of Token)) As List(Of Token)
        For i = 0 To tokens.Count - 1
            If Not tokens(i).IsWord("top") Then Continue For
            Dim selectIndex = PreviousSolid(tokens, i - 1)
            If selectIndex >= 0 AndAlso tokens(selectIndex).IsWord("distinct") Then selectIndex = PreviousSolid(tokens, selectIndex - 1)
            ' Only a TOP after SELECT or SELECT DISTINCT becomes a LIMIT, and PERCENT or WITH TIES
            ' get no translation. SQL Server also accepts TOP in UPDATE, DELETE and INSERT, which
            ' stay as written here.
            If selectIndex < 0 OrElse Not tokens(selectIndex).IsWord("select") Then Continue For
            ' The count: TOP n or TOP (n).
            Dim j = NextSolid(tokens, i + 1)
            Dim count As String
            Dim last As Integer
            If tokens(j).Value = "(" Then
                count = tokens(NextSolid(tokens, j + 1)).Value
                last = NextSolid(tokens, NextSolid(tokens, j + 1) + 1)
            Else
                count = tokens(j).Value
                last = j
            End If
            ' The end of this SELECT: a ")" closing its level, a UNION or ";" at its level, or the end.
            Dim depth = 0
            Dim e = last + 1
            Dim endsAtUnion = False
            While e < tokens.Count
                Dim t = tokens(e)
                If t.Kind = TokenKind.Symbol AndAlso t.Value = "(" Then depth += 1
                If t.Kind = TokenKind.Symbol AndAlso t.Value = ")" Then
                    If depth = 0 Then Exit While
                    depth -= 1
                End If
                If depth = 0 AndAlso (t.IsWord("union") OrElse t.Value = ";") Then
                    endsAtUnion = t.IsWord("union")
                    Exit While
                End If
                e += 1
            End While
            Dim before = PreviousSolid(tokens, selectIndex - 1)
            Dim wrap = endsAtUnion OrElse (before >= 0 AndAlso (tokens(before).IsWord("all") OrElse tokens(before).IsWord("union")))
            Dim result As New List(Of Token)
            result.AddRange(tokens.GetRange(0, selectIndex))
            If wrap Then result.Add(New Token(TokenKind.Symbol, "("))
            result.AddRange(tokens.GetRange(selectIndex, i - selectIndex))
            result.AddRange(tokens.GetRange(last + 1, e - last - 1))
            result.Add(New Token(TokenKind.Space, " "))
            result.Add(New Token(TokenKind.Word, "LIMIT " & count))
            If wrap Then result.Add(New Token(TokenKind.Symbol, ")"))
            result.Add(New Token(TokenKind.Space, " "))
            result.AddRange(tokens.GetRange(e, tokens.Count - e))
            Return MoveTop(result)
        Next
        Return tokens
    End Function

    Private Function PreviousSolid(tokens As List(Of Token), i As Integer) As Integer
        While i >= 0 AndAlso tokens(i).Kind = TokenKind.Space : i -= 1 : End While
        Return i
    End Function

    ''' <summary>
    ''' The spelling the T-SQL gives a result column that PostgreSQL names in lower case: the last
    ''' spelling in the statement's first select list, else any in the statement, else the known one.
    ''' </summary>
    Public Function Spelling(name As String, tokens As List(Of Token), known As Dictionary(Of String, String)) As String
        ' SQL Server reports each column name as the query writes it. Here PostgreSQL's lower-case
        ' name is mapped back, so a name written in two spellings in one statement comes back as
        ' the last spelling in the first select list.
        Dim inList = False
        Dim found As String = Nothing
        Dim anywhere As String = Nothing
        For Each t In tokens
            If t.IsWord("select") AndAlso found Is Nothing Then inList = True : Continue For
            If t.IsWord("from") Then inList = False
            If (t.Kind = TokenKind.Word OrElse t.Kind = TokenKind.Quoted) AndAlso String.Equals(t.Value, name, StringComparison.OrdinalIgnoreCase) Then
                If inList Then found = t.Value
                If anywhere Is Nothing Then anywhere = t.Value
            End If
        Next
        If found IsNot Nothing Then Return found
        If anywhere IsNot Nothing Then Return anywhere
        Dim spelled As String = Nothing
        If known.TryGetValue(name.ToLowerInvariant(), spelled) Then Return spelled
        Return name
    End Function

    ''' <summary>Every word and [name] of a script, by its lower-case form, as first spelled.</summary>
    Public Sub LearnSpellings(sql As String, known As Dictionary(Of String, String))
        For Each t In Tokenize(sql)
            If t.Kind = TokenKind.Word OrElse t.Kind = TokenKind.Quoted Then
                Dim key = t.Value.ToLowerInvariant()
                If Not known.ContainsKey(key) Then known(key) = t.Value
            End If
        Next
    End Sub

    ''' <summary>A CREATE PROCEDURE batch: its name, its parameters (name, type, default) and body.</summary>
    Public Function ParseProcedure(sql As String) As Tuple(Of String, String, String)
        ' Only CREATE PROC or CREATE PROCEDURE at the start, after blanks and -- comments,
        ' matches. ALTER PROCEDURE and CREATE OR ALTER, which SQL Server accepts, give Nothing.
        Dim m = Regex.Match(sql, "^(?:\s|--[^\n]*\n)*CREATE\s+PROC(?:EDURE)?\s+([\w\.\[\]]+)\s*(.*?)\bAS\b(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        If Not m.Success Then Return Nothing
        Return Tuple.Create(ObjectName(m.Groups(1).Value), m.Groups(2).Value.Trim(), m.Groups(3).Value)
    End Function

    ''' <summary>dbo.[Name] or [dbo].[Name] → name, in lower case.</summary>
    Public Function ObjectName(name As String) As String
        Dim plain = name.Replace("[", "").Replace("]", "").ToLowerInvariant()
        If plain.StartsWith("dbo.") Then plain = plain.Substring(4)
        Return plain
    End Function

    ''' <summary>The @name = default pairs of a procedure's parameter list.</summary>
    Public Function ProcedureDefaults(parameterList As String) As Dictionary(Of String, Object)
        Dim defaults As New Dictionary(Of String, Object)
        For Each m As Match In Regex.Matches(parameterList, "(@\w+)\s+\w+(?:\s*\([^)]*\))?\s*(?:=\s*('(?:[^']|'')*'|[-\w\.]+))?")
            Dim value As Object = Nothing
            If m.Groups(2).Success Then
                Dim v = m.Groups(2).Value
                If v.StartsWith("'") Then
                    value = v.Substring(1, v.Length - 2).Replace("''", "'")
                ElseIf Not v.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then
                    value = Decimal.Parse(v, CultureInfo.InvariantCulture)
                End If
            End If
            defaults(m.Groups(1).Value.ToLowerInvariant()) = value
        Next
        Return defaults
    End Function

End Module
