' Stand-in for SQL Server: turns the T-SQL that the module sends into SQL that PostgreSQL runs.
' It rewrites only what PostgreSQL cannot take: TOP n, CONVERT, WITH ROLLUP, ##global tables,
' @parameters, the alias DO, T-SQL types in DDL and CAST, and T-SQL scalar functions.
Imports System.Text

Public Enum TokenKind
    Space
    Word
    Str
    Num
    Sym
End Enum

Public Class Token
    Public Kind As TokenKind
    Public Text As String
    Public Sub New(ByVal Kind As TokenKind, ByVal Text As String)
        Me.Kind = Kind
        Me.Text = Text
    End Sub
    Public Function Is_(ByVal Word As String) As Boolean
        Return Kind = TokenKind.Word AndAlso String.Equals(Text, Word, StringComparison.OrdinalIgnoreCase)
    End Function
End Class

''' <summary>One statement ready for PostgreSQL: its text, its $n parameters and what it tells the session.</summary>
Public Class PgStatement
    Public Text As String
    Public Params As New List(Of Object)
    ''' <summary>The ##tables the statement creates, as PostgreSQL names them.</summary>
    Public CreatedGlobals As New List(Of String)
    ''' <summary>The spelling of each identifier in the query, by its lower case: PostgreSQL folds result names.</summary>
    Public Spellings As New Dictionary(Of String, String)
End Class

Public Module TSql

    ''' <summary>
    ''' bit here keeps any small integer, while SQL Server stores only 0, 1 or NULL and turns
    ''' nonzero values into 1. tinyint, which SQL Server limits to 0 through 255, here also takes
    ''' negatives.
    ''' </summary>
    Private ReadOnly TypeMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"datetime", "timestamp"}, {"smalldatetime", "timestamp"}, {"datetime2", "timestamp"}, {"nvarchar", "varchar"},
        {"nchar", "char"}, {"ntext", "text"}, {"money", "numeric(19,4)"}, {"smallmoney", "numeric(10,4)"},
        {"tinyint", "smallint"}, {"bit", "smallint"}, {"image", "bytea"}, {"varbinary", "bytea"}, {"uniqueidentifier", "uuid"}}

    Public Function Tokenize(ByVal Sql As String) As List(Of Token)
        Dim Tokens As New List(Of Token)
        Dim i As Integer = 0
        While i < Sql.Length
            Dim c As Char = Sql(i)
            Dim Start As Integer = i
            If Char.IsWhiteSpace(c) AndAlso c <> ChrW(&H3000) Then
                While i < Sql.Length AndAlso Char.IsWhiteSpace(Sql(i)) AndAlso Sql(i) <> ChrW(&H3000) : i += 1 : End While
                Tokens.Add(New Token(TokenKind.Space, Sql.Substring(Start, i - Start)))
            ElseIf c = "-"c AndAlso i + 1 < Sql.Length AndAlso Sql(i + 1) = "-"c Then
                While i < Sql.Length AndAlso Sql(i) <> vbLf : i += 1 : End While
                Tokens.Add(New Token(TokenKind.Space, " "))
            ElseIf c = "/"c AndAlso i + 1 < Sql.Length AndAlso Sql(i + 1) = "*"c Then
                Dim EndAt As Integer = Sql.IndexOf("*/", i + 2)
                i = If(EndAt < 0, Sql.Length, EndAt + 2)
                Tokens.Add(New Token(TokenKind.Space, " "))
            ElseIf c = "'"c Then
                i += 1
                While i < Sql.Length
                    If Sql(i) = "'"c Then
                        If i + 1 < Sql.Length AndAlso Sql(i + 1) = "'"c Then i += 2 : Continue While
                        Exit While
                    End If
                    i += 1
                End While
                i = Math.Min(i + 1, Sql.Length)
                Tokens.Add(New Token(TokenKind.Str, Sql.Substring(Start, i - Start)))
            ElseIf c = "["c OrElse c = """"c Then
                ' The name ends at the first closing ] or double quote, so the doubled ]] that
                ' T-SQL reads as one character is not recognised. PostgreSQL then matches the
                ' quoted name by exact case.
                Dim EndAt As Integer = Sql.IndexOf(If(c = "["c, "]"c, """"c), i + 1)
                i = If(EndAt < 0, Sql.Length, EndAt + 1)
                Tokens.Add(New Token(TokenKind.Word, """" & Sql.Substring(Start + 1, i - Start - 2) & """"))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < Sql.Length AndAlso Char.IsDigit(Sql(i + 1))) Then
                While i < Sql.Length AndAlso (Char.IsDigit(Sql(i)) OrElse Sql(i) = "."c) : i += 1 : End While
                Tokens.Add(New Token(TokenKind.Num, Sql.Substring(Start, i - Start)))
            ElseIf IsWordChar(c) Then
                While i < Sql.Length AndAlso (IsWordChar(Sql(i)) OrElse Char.IsDigit(Sql(i)) OrElse Sql(i) = "$"c) : i += 1 : End While
                Tokens.Add(New Token(TokenKind.Word, Sql.Substring(Start, i - Start)))
            Else
                i += 1
                ' Two-character operators stay one symbol.
                If i < Sql.Length AndAlso "<>=!".IndexOf(c) >= 0 AndAlso "<>=".IndexOf(Sql(i)) >= 0 Then i += 1
                Tokens.Add(New Token(TokenKind.Sym, Sql.Substring(Start, i - Start)))
            End If
        End While
        Return Tokens
    End Function

    Private Function IsWordChar(ByVal c As Char) As Boolean
        Return Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c OrElse (AscW(c) > 127 AndAlso Not Char.IsWhiteSpace(c) AndAlso Not Char.IsPunctuation(c))
    End Function

    ''' <summary>Splits a batch into statements at the semicolons outside brackets.</summary>
    Public Function SplitStatements(ByVal Tokens As List(Of Token)) As List(Of List(Of Token))
        Dim Result As New List(Of List(Of Token)) From {New List(Of Token)}
        Dim Depth As Integer = 0
        For Each t In Tokens
            If t.Kind = TokenKind.Sym AndAlso t.Text = "(" Then Depth += 1
            If t.Kind = TokenKind.Sym AndAlso t.Text = ")" Then Depth -= 1
            If t.Kind = TokenKind.Sym AndAlso t.Text = ";" AndAlso Depth = 0 Then
                Result.Add(New List(Of Token))
            Else
                Result(Result.Count - 1).Add(t)
            End If
        Next
        Result.RemoveAll(Function(s) s.All(Function(t) t.Kind = TokenKind.Space))
        Return Result
    End Function

    ''' <summary>
    ''' The statements of a batch for PostgreSQL. Parameters are matched by name without regard to
    ''' case and become $n; a name the batch does not declare stays as it is.
    ''' </summary>
    Public Function Translate(ByVal Sql As String, ByVal Params As IDictionary(Of String, Object)) As List(Of PgStatement)
        Dim Result As New List(Of PgStatement)
        For Each Tokens In SplitStatements(Tokenize(Sql))
            Dim Stmt As New PgStatement
            For Each t In Tokens
                If t.Kind = TokenKind.Word AndAlso Not t.Text.StartsWith("@") AndAlso Not t.Text.StartsWith("""") Then Stmt.Spellings(t.Text.ToLowerInvariant) = t.Text
            Next
            If FirstWord(Tokens, "CREATE") AndAlso Tokens.Exists(Function(t) t.Is_("FUNCTION")) Then
                Stmt.Text = TranslateFunction(Tokens)
            Else
                RewriteConvert(Tokens)
                RewriteTop(Tokens)
                RewriteRollup(Tokens)
                Dim IsDdl As Boolean = FirstWord(Tokens, "CREATE") OrElse FirstWord(Tokens, "ALTER")
                Dim Sb As New StringBuilder
                Dim Named As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 0 To Tokens.Count - 1
                    Dim t As Token = Tokens(i)
                    Dim Text As String = t.Text
                    If t.Kind = TokenKind.Word Then
                        If Text.StartsWith("##") Then
                            ' A ##table becomes an ordinary PostgreSQL table under this quoted
                            ' lower-case name, not a temporary table in tempdb as in SQL Server.
                            Text = """" & Text.ToLowerInvariant & """"
                            If PrevWord(Tokens, i, "INTO") OrElse PrevWord(Tokens, i, "TABLE") AndAlso FirstWord(Tokens, "CREATE") Then Stmt.CreatedGlobals.Add(Text)
                        ElseIf Text.StartsWith("@") AndAlso Not Text.StartsWith("@@") AndAlso Params IsNot Nothing AndAlso Params.ContainsKey(Text) Then
                            If Not Named.ContainsKey(Text) Then
                                Stmt.Params.Add(Params(Text))
                                Named(Text) = Stmt.Params.Count
                            End If
                            Text = "$" & Named(Text)
                        ElseIf t.Is_("DO") Then
                            Text = """do"""
                        ElseIf IsDdl OrElse PrevWord(Tokens, i, "AS") Then
                            Text = MapType(Tokens, i)
                        End If
                    End If
                    Sb.Append(Text)
                Next
                Stmt.Text = Sb.ToString
            End If
            Result.Add(Stmt)
        Next
        Return Result
    End Function

    Private Function FirstWord(ByVal Tokens As List(Of Token), ByVal Word As String) As Boolean
        Dim First = Tokens.FirstOrDefault(Function(t) t.Kind <> TokenKind.Space)
        Return First IsNot Nothing AndAlso First.Is_(Word)
    End Function

    Private Function PrevWord(ByVal Tokens As List(Of Token), ByVal i As Integer, ByVal Word As String) As Boolean
        Dim j As Integer = PrevIndex(Tokens, i)
        Return j >= 0 AndAlso Tokens(j).Is_(Word)
    End Function

    Private Function PrevIndex(ByVal Tokens As List(Of Token), ByVal i As Integer) As Integer
        Dim j As Integer = i - 1
        While j >= 0 AndAlso Tokens(j).Kind = TokenKind.Space : j -= 1 : End While
        Return j
    End Function

    Private Function NextIndex(ByVal Tokens As List(Of Token), ByVal i As Integer) As Integer
        Dim j As Integer = i + 1
        While j < Tokens.Count AndAlso Tokens(j).Kind = TokenKind.Space : j += 1 : End While
        Return j
    End Function

    Private Function IsSym(ByVal Tokens As List(Of Token), ByVal i As Integer, ByVal Sym As String) As Boolean
        Return i >= 0 AndAlso i < Tokens.Count AndAlso Tokens(i).Kind = TokenKind.Sym AndAlso Tokens(i).Text = Sym
    End Function

    ''' <summary>The index of the bracket that closes the one at Open.</summary>
    Private Function Closing(ByVal Tokens As List(Of Token), ByVal Open As Integer) As Integer
        Dim Depth As Integer = 0
        For i As Integer = Open To Tokens.Count - 1
            If IsSym(Tokens, i, "(") Then Depth += 1
            If IsSym(Tokens, i, ")") Then
                Depth -= 1
                If Depth = 0 Then Return i
            End If
        Next
        Return Tokens.Count
    End Function

    ''' <summary>A T-SQL type word as PostgreSQL names it; (max) lengths become text.</summary>
    Private Function MapType(ByVal Tokens As List(Of Token), ByVal i As Integer) As String
        Dim Text As String = Tokens(i).Text
        If Not TypeMap.ContainsKey(Text) AndAlso Not Text.ToLowerInvariant.Contains("char") Then Return Text
        Dim Open As Integer = NextIndex(Tokens, i)
        If IsSym(Tokens, Open, "(") AndAlso NextIndex(Tokens, Open) < Tokens.Count AndAlso Tokens(NextIndex(Tokens, Open)).Is_("max") Then
            Dim Close As Integer = Closing(Tokens, Open)
            For j As Integer = Open To Close : Tokens(j).Text = "" : Next
            Return "text"
        End If
        Return If(TypeMap.ContainsKey(Text), TypeMap(Text), Text)
    End Function

    ''' <summary>A type written in tokens, as PostgreSQL names it.</summary>
    Private Function TypeText(ByVal Tokens As List(Of Token)) As String
        Dim i As Integer = Tokens.FindIndex(Function(t) t.Kind = TokenKind.Word)
        If i >= 0 Then Tokens(i).Text = MapType(Tokens, i)
        Return Join(Tokens).Trim
    End Function

    Private Function Join(ByVal Tokens As IEnumerable(Of Token)) As String
        Return String.Concat(Tokens.Select(Function(t) t.Text))
    End Function

    ''' <summary>CONVERT(type, x) becomes CAST(x AS type), the innermost first.</summary>
    Private Sub RewriteConvert(ByVal Tokens As List(Of Token))
        For i As Integer = Tokens.Count - 1 To 0 Step -1
            If Not Tokens(i).Is_("CONVERT") Then Continue For
            Dim Open As Integer = NextIndex(Tokens, i)
            If Not IsSym(Tokens, Open, "(") Then Continue For
            Dim Close As Integer = Closing(Tokens, Open)
            Dim Comma As Integer = -1, Depth As Integer = 0
            For j As Integer = Open + 1 To Close - 1
                If IsSym(Tokens, j, "(") Then Depth += 1
                If IsSym(Tokens, j, ")") Then Depth -= 1
                If Depth = 0 AndAlso IsSym(Tokens, j, ",") Then Comma = j : Exit For
            Next
            If Comma < 0 Then Continue For
            ' A third style argument is not split off. For CONVERT(varchar, d, 111), everything
            ' after the first top-level comma, here "d, 111", goes into the CAST. No format is
            ' chosen from it as SQL Server does, and varchar with no length is not cut to 30
            ' characters.
            Dim TypeName As String = TypeText(Tokens.GetRange(Open + 1, Comma - Open - 1))
            Dim Expr = Tokens.GetRange(Comma + 1, Close - Comma - 1)
            Dim Replaced As New List(Of Token) From {New Token(TokenKind.Word, "CAST"), New Token(TokenKind.Sym, "(")}
            Replaced.AddRange(Expr)
            Replaced.Add(New Token(TokenKind.Space, " "))
            Replaced.Add(New Token(TokenKind.Word, "AS"))
            Replaced.Add(New Token(TokenKind.Space, " "))
            Replaced.Add(New Token(TokenKind.Word, TypeName))
            Replaced.Add(New Token(TokenKind.Sym, ")"))
            Tokens.RemoveRange(i, Close - i + 1)
            Tokens.InsertRange(i, Replaced)
        Next
    End Sub

    ''' <summary>
    ''' SELECT [DISTINCT] TOP n ... becomes SELECT ... LIMIT n at the end of that query's brackets;
    ''' TOP 100 PERCENT keeps every row, so it is only dropped.
    ''' </summary>
    Private Sub RewriteTop(ByVal Tokens As List(Of Token))
        For i As Integer = Tokens.Count - 1 To 0 Step -1
            If Not Tokens(i).Is_("TOP") Then Continue For
            Dim Prev As Integer = PrevIndex(Tokens, i)
            If Prev >= 0 AndAlso Tokens(Prev).Is_("DISTINCT") Then Prev = PrevIndex(Tokens, Prev)
            If Prev < 0 OrElse Not Tokens(Prev).Is_("SELECT") Then Continue For
            Dim NumAt As Integer = NextIndex(Tokens, i)
            Dim LastAt As Integer = NumAt
            If IsSym(Tokens, NumAt, "(") Then LastAt = Closing(Tokens, NumAt) : NumAt = NextIndex(Tokens, NumAt)
            If NumAt >= Tokens.Count Then Continue For
            Dim Count As String = Tokens(NumAt).Text
            Dim PercentAt As Integer = NextIndex(Tokens, NumAt)
            If Count = "100" AndAlso PercentAt < Tokens.Count AndAlso Tokens(PercentAt).Is_("PERCENT") Then
                For j As Integer = i To PercentAt : Tokens(j).Text = "" : Next
                Continue For
            End If
            ' For any percentage other than 100, the PERCENT word stays and n becomes a row count
            ' for LIMIT, while SQL Server returns that share of the rows.
            Dim Depth As Integer = 0, EndAt As Integer = Tokens.Count
            For j As Integer = LastAt + 1 To Tokens.Count - 1
                If IsSym(Tokens, j, "(") Then Depth += 1
                If IsSym(Tokens, j, ")") Then
                    If Depth = 0 Then EndAt = j : Exit For
                    Depth -= 1
                End If
            Next
            ' The LIMIT goes after everything at this bracket level, so with UNION it limits the
            ' combined result, while SQL Server applies TOP only to its own SELECT. WITH TIES is
            ' not handled.
            Tokens.Insert(EndAt, New Token(TokenKind.Word, " LIMIT " & Count & " "))
            For j As Integer = i To LastAt : Tokens(j).Text = "" : Next
        Next
    End Sub

    ''' <summary>GROUP BY a, b WITH ROLLUP becomes GROUP BY ROLLUP(a, b).</summary>
    Private Sub RewriteRollup(ByVal Tokens As List(Of Token))
        For i As Integer = Tokens.Count - 1 To 0 Step -1
            If Not Tokens(i).Is_("WITH") Then Continue For
            Dim RollupAt As Integer = NextIndex(Tokens, i)
            If RollupAt >= Tokens.Count OrElse Not Tokens(RollupAt).Is_("ROLLUP") Then Continue For
            Dim Depth As Integer = 0
            For j As Integer = i - 1 To 0 Step -1
                If IsSym(Tokens, j, ")") Then Depth += 1
                If IsSym(Tokens, j, "(") Then Depth -= 1
                If Depth = 0 AndAlso Tokens(j).Is_("BY") AndAlso PrevIndex(Tokens, j) >= 0 AndAlso Tokens(PrevIndex(Tokens, j)).Is_("GROUP") Then
                    Tokens(i).Text = ")"
                    Tokens(RollupAt).Text = ""
                    Tokens(j).Text &= " ROLLUP("
                    Exit For
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' CREATE FUNCTION name(@p type, ...) RETURNS type AS BEGIN RETURN (query) END, the form of
    ''' T-SQL scalar function the schema uses, as a PostgreSQL SQL function.
    ''' </summary>
    Private Function TranslateFunction(ByVal Tokens As List(Of Token)) As String
        ' Only a body of the form RETURN (query) is taken, and anything between AS and RETURN is
        ' dropped. The output uses CREATE OR REPLACE, so an existing function is replaced, where
        ' SQL Server's CREATE FUNCTION fails.
        Dim NameAt As Integer = NextIndex(Tokens, Tokens.FindIndex(Function(t) t.Is_("FUNCTION")))
        Dim Open As Integer = Tokens.FindIndex(NameAt, Function(t) t.Kind = TokenKind.Sym AndAlso t.Text = "(")
        Dim Close As Integer = Closing(Tokens, Open)
        Dim Params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim ArgTypes As New List(Of String)
        Dim Current As New List(Of Token)
        Dim Depth As Integer = 0
        For j As Integer = Open + 1 To Close
            If IsSym(Tokens, j, "(") Then Depth += 1
            If IsSym(Tokens, j, ")") AndAlso j < Close Then Depth -= 1
            If j = Close OrElse (Depth = 0 AndAlso IsSym(Tokens, j, ",")) Then
                Dim Words = Current.Where(Function(t) t.Kind <> TokenKind.Space).ToList
                If Words.Count > 0 Then
                    Params(Words(0).Text) = Nothing
                    ArgTypes.Add(TypeText(Current.Skip(Current.IndexOf(Words(0)) + 1).ToList))
                End If
                Current.Clear()
            Else
                Current.Add(Tokens(j))
            End If
        Next
        Dim ReturnsAt As Integer = Tokens.FindIndex(Close, Function(t) t.Is_("RETURNS"))
        Dim AsAt As Integer = Tokens.FindIndex(ReturnsAt, Function(t) t.Is_("AS"))
        Dim ReturnType As String = TypeText(Tokens.GetRange(ReturnsAt + 1, AsAt - ReturnsAt - 1))
        Dim ReturnAt As Integer = Tokens.FindIndex(AsAt, Function(t) t.Is_("RETURN"))
        Dim EndAt As Integer = Tokens.FindLastIndex(Function(t) t.Is_("END"))
        Dim Body As String = Join(Tokens.GetRange(ReturnAt + 1, EndAt - ReturnAt - 1))
        ' The body's @parameters become $1, $2 ... in the order they are declared.
        Dim i As Integer = 0
        For Each Key In Params.Keys.ToList
            i += 1
            Params(Key) = i
        Next
        Dim BodyTokens = Tokenize(Body)
        For Each t In BodyTokens
            If t.Kind = TokenKind.Word AndAlso Params.ContainsKey(t.Text) Then t.Text = "$" & Params(t.Text)
        Next
        Return "CREATE OR REPLACE FUNCTION " & Join(Tokens.GetRange(NameAt, Open - NameAt)).Trim & "(" & String.Join(", ", ArgTypes) & ") RETURNS " & ReturnType &
               " LANGUAGE sql STABLE AS $body$ SELECT " & Translate(Join(BodyTokens), Nothing)(0).Text & " $body$"
    End Function

End Module
