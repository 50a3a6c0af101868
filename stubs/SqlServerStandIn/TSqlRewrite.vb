' Stand-in: part of the SQL Server stand-in (stubs/SqlServerStandIn). Rewrites the T-SQL that the
' library sends into the PostgreSQL dialect, as little as the given SQL needs.
' String literals are masked first (chr(1) index chr(1)) so that no rule touches their contents.
Public Module TSqlRewrite

    Private Const Opt As Text.RegularExpressions.RegexOptions = Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline
    ' One argument up to its closing parenthesis, nested parentheses included.
    Private Const Arg As String = "(?<a>(?>[^()]+|\((?<d>)|\)(?<-d>))*(?(d)(?!)))\)"
    Private Const Lit As String = "\x01\d+\x01"
    ' A comma outside parentheses.
    Private Const Comma As String = ",(?![^(]*\))"

    Private Function R(ByVal S As String, ByVal Pattern As String, ByVal Replacement As String) As String
        Return Text.RegularExpressions.Regex.Replace(S, Pattern, Replacement, Opt)
    End Function

    Private Function R(ByVal S As String, ByVal Pattern As String, ByVal Evaluator As Text.RegularExpressions.MatchEvaluator) As String
        Return Text.RegularExpressions.Regex.Replace(S, Pattern, Evaluator, Opt)
    End Function

    Private Function Has(ByVal S As String, ByVal Pattern As String) As Boolean
        Return Text.RegularExpressions.Regex.IsMatch(S, Pattern, Opt)
    End Function

    Public Function ToPostgres(ByVal Sql As String) As String
        Dim Literals As New List(Of String)
        ' Comments go, N'..' loses its N, and each literal becomes a placeholder.
        Dim S As String = R(Sql, "--[^\r\n]*|(?<![\w@$])N?('(?:[^']|'')*')",
            Function(m)
                If m.Value.StartsWith("-") Then Return ""
                Literals.Add(m.Groups(1).Value)
                Return ChrW(1) & (Literals.Count - 1).ToString & ChrW(1)
            End Function)

        S = R(S, "\[([^\]]+)\]", Function(m) """" & m.Groups(1).Value.ToLowerInvariant & """")
        S = R(S, "\bINSERT\s+(?!INTO\b)", "INSERT INTO ")
        S = R(S, "\bDELETE\s+(?!FROM\b)", "DELETE FROM ")
        S = R(S, "\bisnull\s*\(", "coalesce(")
        S = R(S, "\bgetdate\s*\(\s*\)", "LOCALTIMESTAMP(3)")
        ' String concatenation: a "+" next to a literal.
        S = R(S, "(" & Lit & ")\s*\+", "$1 ||")
        S = R(S, "\+\s*(" & Lit & ")", "|| $1")
        S = R(S, "\bORDER\s+BY\s+(?<l>[^;]*?)(?=\s*(;|$))", AddressOf OrderBy)
        S = R(S, "\b(year|month|day)\s*\(" & Arg, "CAST(EXTRACT($1 FROM ${a}) AS int)")
        S = R(S, "\bconvert\s*\(\s*(?<t>\w+(\s*\([\d\s,]+\))?)\s*,\s*" & Arg, AddressOf Convert)
        ' SELECT TOP n: a LIMIT at the end of the statement.
        Dim Top As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(S, "\bSELECT\s+TOP\s*\(?\s*(\d+)\s*\)?\s", Opt)
        If Top.Success Then
            S = S.Remove(Top.Index, Top.Length).Insert(Top.Index, "SELECT ").TrimEnd(" "c, ";"c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab) & " LIMIT " & Top.Groups(1).Value
        End If
        S = Types(S)
        S = R(S, "^\s*CREATE\s+PROC(EDURE)?\s+(?<n>[\w.]+)\s*\(?(?<p>.*?)\)?\s+AS\s+(?<b>.*?)\s*;?\s*$", AddressOf Procedure)

        Return R(S, "\x01(\d+)\x01", Function(m) Literals(CInt(m.Groups(1).Value)))
    End Function

    ''' <summary>
    ''' The schema's SQL Server column types as PostgreSQL names them; flags (bit) stay numbers.
    ''' </summary>
    Private Function Types(ByVal S As String) As String
        S = R(S, "\bnvarchar\b", "varchar")
        S = R(S, "\bdatetime\b", "timestamp(3)")
        Return R(S, "\bbit\b", "smallint")
    End Function

    ''' <summary>
    ''' SQL Server sorts NULLs first when ascending and last when descending.
    ''' </summary>
    Private Function OrderBy(ByVal M As Text.RegularExpressions.Match) As String
        Dim Items As New List(Of String)
        For Each Item As String In Text.RegularExpressions.Regex.Split(M.Groups("l").Value, Comma)
            Item = Item.Trim
            If Not Has(Item, "\bNULLS\s+(FIRST|LAST)$") Then Item &= If(Has(Item, "\bDESC$"), " NULLS LAST", " NULLS FIRST")
            Items.Add(Item)
        Next
        Return "ORDER BY " & String.Join(", ", Items)
    End Function

    ''' <summary>
    ''' convert(type, x) as a CAST; to an integer type an empty or blank string gives 0, as on SQL
    ''' Server.
    ''' </summary>
    Private Function Convert(ByVal M As Text.RegularExpressions.Match) As String
        Dim T As String = M.Groups("t").Value
        If Has(T, "^(int|integer|smallint|bigint)$") Then
            Return "CAST(REGEXP_REPLACE(CAST(" & M.Groups("a").Value & " AS text), '^\s*$', '0') AS " & T & ")"
        End If
        Return "CAST(" & M.Groups("a").Value & " AS " & T & ")"
    End Function

    ''' <summary>
    ''' CREATE PROCEDURE p @in type, @out type OUTPUT AS SELECT @out = x ...: a function that takes
    ''' the inputs ($1, $2, ...) and returns the outputs as one row.
    ''' </summary>
    Private Function Procedure(ByVal M As Text.RegularExpressions.Match) As String
        Dim Ins As New List(Of String), Outs As New List(Of String)
        Dim Body As String = M.Groups("b").Value
        For Each P As String In Text.RegularExpressions.Regex.Split(M.Groups("p").Value, Comma)
            Dim PM As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(P.Trim, "^@(?<n>\w+)\s+(?<t>.+?)(?<o>\s+OUT(PUT)?)?$", Opt)
            If PM.Groups("o").Success Then
                Outs.Add(PM.Groups("n").Value & " " & PM.Groups("t").Value)
                Body = R(Body, "@" & PM.Groups("n").Value & "\s*=\s*", "")
            Else
                Ins.Add(PM.Groups("t").Value)
                Body = R(Body, "@" & PM.Groups("n").Value & "\b", "$$" & Ins.Count.ToString)
            End If
        Next
        Return "CREATE OR REPLACE FUNCTION " & M.Groups("n").Value & "(" & String.Join(", ", Ins) & ") RETURNS TABLE(" & String.Join(", ", Outs) & ") LANGUAGE sql AS $body$ " & Body & " $body$"
    End Function

End Module
