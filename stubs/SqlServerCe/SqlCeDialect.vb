' Replacement for SQL Server Compact 4.0's ADO.NET provider (System.Data.SqlServerCe) that does the
' real work on SQLite through Mono.Data.Sqlite. SqlCeDialect: translates SQL CE text to SQLite, token by
' token (string literals, [names], "names" and comments are never rewritten inside), statement by
' statement (split on ";"):
'   SELECT [DISTINCT|ALL] TOP n / TOP (n) ...  ->  SELECT ... LIMIT n, the LIMIT placed at the end of that
'                                  SELECT: before the ")" closing a subquery, else at the statement's end
'   @@IDENTITY                  -> last_insert_rowid()
'   GETDATE()                   -> local time as 'yyyy-MM-dd HH:mm:ss.fff' text (the stored DateTime form)
'   NEWID()                     -> a random lower-case Guid text
'   INFORMATION_SCHEMA.TABLES   -> a subquery over sqlite_master with TABLE_NAME (any case) and TABLE_TYPE
'   N'text'                     -> 'text'
'   @Name                       -> @name (lower case: SQL CE parameter names ignore case, SQLite's don't)
'   +  -> ||  Rule: an expression chain is the run of operands and arithmetic operators between two
'          boundaries at one parenthesis depth (a comparison operator, a comma, a keyword such as AND, OR,
'          WHERE, THEN, AS, or the parentheses themselves). Every + of a chain becomes || when one of its
'          operands is a string literal that is not a number ('x', ' ', ''), or a parenthesised group that
'          was itself turned into a concatenation. So Manufacturer + ' ' + ModelName becomes
'          Manufacturer || ' ' || ModelName, while Count + @CountIncrement, @x + 1 and Count + '1' stay
'          arithmetic, as SQL CE converts a numeric literal to the number. Limitation: a concatenation of
'          string columns or functions alone, with no text literal in the chain, stays + (SQLite then
'          adds them as numbers).
' DDL (CREATE TABLE; ALTER TABLE ... ADD):
'   <col> int IDENTITY(s,i)     -> <col> INTEGER PRIMARY KEY AUTOINCREMENT; a table PRIMARY KEY on that
'                                  column alone is dropped, one on other columns becomes UNIQUE
'   nvarchar/nchar/ntext/varchar/char/text/uniqueidentifier columns get COLLATE NOCASE (SQL CE compares
'                                  text without regard to case), unless they name a collation
'   CLUSTERED / NONCLUSTERED    -> dropped; [type] -> type
'   ALTER TABLE t ADD a ..., b ...  -> one ALTER TABLE t ADD COLUMN per column
'   ntext, image, uniqueidentifier, bit, datetime, nvarchar(n) stay as declared (SQLite accepts any type
'   name; the reader types values by it), DEFAULT (newid()) / DEFAULT (getdate()) work through the
'   function translations above.
Namespace System.Data.SqlServerCe

    Friend NotInheritable Class SqlCeDialect

        Friend NotInheritable Class Translation
            ''' <summary>The SQLite text, statements joined by ";".</summary>
            Public Text As String
            ''' <summary>The parameter names the text uses, as written there (@lowercase).</summary>
            Public ReadOnly Parameters As New List(Of String)
        End Class

        Private Enum TokenKind
            Space       ' white space; a comment becomes one space
            Word        ' identifier, keyword, @@IDENTITY, or translated text
            Quoted      ' [name] or "name"
            Str         ' 'text'
            Number
            Param       ' @name
            Symbol
        End Enum

        Private NotInheritable Class Token
            Public Kind As TokenKind
            Public Text As String

            Public Sub New(kind As TokenKind, text As String)
                Me.Kind = kind
                Me.Text = text
            End Sub

            ''' <summary>Upper-case word, or the name inside [ ] or " ".</summary>
            Public ReadOnly Property Name As String
                Get
                    Return Unquote(Text).ToUpperInvariant()
                End Get
            End Property

            Public Function IsWord(ParamArray words As String()) As Boolean
                Return Kind = TokenKind.Word AndAlso Array.IndexOf(words, Name) >= 0
            End Function

            Public Function IsSymbol(symbol As String) As Boolean
                Return Kind = TokenKind.Symbol AndAlso Text = symbol
            End Function

            Public Sub Blank()
                Kind = TokenKind.Space
                Text = ""
            End Sub
        End Class

        Private Const GetDateSql As String = "(strftime('%Y-%m-%d %H:%M:%f', 'now', 'localtime'))"
        Private Const NewIdSql As String = "(lower(hex(randomblob(4)) || '-' || hex(randomblob(2)) || '-4' || substr(hex(randomblob(2)), 2) || '-' || substr('89ab', 1 + (abs(random()) % 4), 1) || substr(hex(randomblob(2)), 2) || '-' || hex(randomblob(6))))"
        Private Const TablesSql As String = "(SELECT name COLLATE NOCASE AS TABLE_NAME, 'TABLE' AS TABLE_TYPE FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite!_%' ESCAPE '!')"

        ''' <summary>Words and operators that end an expression chain for the + rule (commas are handled apart).</summary>
        Private Shared ReadOnly Boundaries As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "ON", "SET", "AS", "CASE", "WHEN", "THEN", "ELSE", "END",
            "LIKE", "IN", "IS", "BETWEEN", "ESCAPE", "EXISTS", "ORDER", "GROUP", "BY", "HAVING", "VALUES", "JOIN",
            "LEFT", "RIGHT", "INNER", "OUTER", "CROSS", "UNION", "ALL", "DISTINCT", "TOP", "INTO", "UPDATE",
            "DELETE", "INSERT", "ASC", "DESC",
            "=", "==", "<>", "!=", "<", ">", "<=", ">=", "!<", "!>"}

        Private Shared ReadOnly TextTypes As String() = {"NVARCHAR", "NCHAR", "NTEXT", "VARCHAR", "CHAR", "TEXT", "UNIQUEIDENTIFIER"}
        Private Shared ReadOnly TableConstraints As String() = {"CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK"}
        Private Shared ReadOnly TwoCharSymbols As String() = {"<>", "<=", ">=", "!=", "!<", "!>", "||", "=="}

        Private Sub New()
        End Sub

        Friend Shared Function Translate(sql As String) As Translation
            Dim result As New Translation()
            Dim statements As New List(Of String)
            Dim statement As New List(Of Token)

            For Each token As Token In Lex(If(sql, ""))
                If token.IsSymbol(";") Then
                    statements.AddRange(TranslateStatement(statement, result.Parameters))
                    statement = New List(Of Token)
                Else
                    statement.Add(token)
                End If
            Next
            statements.AddRange(TranslateStatement(statement, result.Parameters))

            result.Text = String.Join(";" & vbLf, statements)
            Return result
        End Function

        Private Shared Function TranslateStatement(tokens As List(Of Token), parameters As List(Of String)) As List(Of String)
            If tokens.All(Function(t) t.Kind = TokenKind.Space) Then Return New List(Of String)

            For Each token As Token In tokens.Where(Function(t) t.Kind = TokenKind.Param)
                token.Text = token.Text.ToLowerInvariant()
                If Not parameters.Contains(token.Text) Then parameters.Add(token.Text)
            Next

            ReplaceFunctions(tokens)
            PlusToConcat(tokens)
            TopToLimit(tokens)
            Return If(TranslateDdl(tokens), New List(Of String) From {Join(tokens)})
        End Function

#Region " Translations "

        ''' <summary>@@IDENTITY, GETDATE(), NEWID(), INFORMATION_SCHEMA.TABLES.</summary>
        Private Shared Sub ReplaceFunctions(tokens As List(Of Token))
            For i As Integer = 0 To tokens.Count - 1
                Dim token As Token = tokens(i)
                If token.Kind = TokenKind.Word AndAlso token.Name = "@@IDENTITY" Then
                    token.Text = "last_insert_rowid()"

                ElseIf token.IsWord("GETDATE", "NEWID") Then
                    Dim open As Integer = NextSignificant(tokens, i)
                    Dim close As Integer = NextSignificant(tokens, open)
                    If At(tokens, open).IsSymbol("(") AndAlso At(tokens, close).IsSymbol(")") Then
                        token.Text = If(token.Name = "GETDATE", GetDateSql, NewIdSql)
                        BlankRange(tokens, i + 1, close)
                    End If

                ElseIf (token.Kind = TokenKind.Word OrElse token.Kind = TokenKind.Quoted) AndAlso token.Name = "INFORMATION_SCHEMA" Then
                    Dim dot As Integer = NextSignificant(tokens, i)
                    Dim table As Integer = NextSignificant(tokens, dot)
                    If At(tokens, dot).IsSymbol(".") AndAlso At(tokens, table).Kind <> TokenKind.Str AndAlso At(tokens, table).Name = "TABLES" Then
                        token.Kind = TokenKind.Word
                        token.Text = TablesSql
                        BlankRange(tokens, i + 1, table)
                    End If
                End If
            Next
        End Sub

        Private NotInheritable Class Chain
            Public ReadOnly Pluses As New List(Of Token)
            Public HasText As Boolean
            Public Bare As Boolean
            Public Parts As Integer = 1
            Public WasConcat As Boolean

            Public Sub Finish()
                WasConcat = HasText AndAlso Pluses.Count > 0
                If WasConcat Then Pluses.ForEach(Sub(p) p.Text = "||")
                Pluses.Clear()
                HasText = False
            End Sub
        End Class

        ''' <summary>The + rule described at the top of this file.</summary>
        Private Shared Sub PlusToConcat(tokens As List(Of Token))
            Dim chains As New Stack(Of Chain)
            chains.Push(New Chain())
            Dim previous As Token = Nothing

            For Each token As Token In tokens
                If token.Kind = TokenKind.Space Then Continue For

                If token.IsSymbol("(") Then
                    Dim isCall As Boolean = previous IsNot Nothing AndAlso (previous.Kind = TokenKind.Quoted OrElse (previous.Kind = TokenKind.Word AndAlso Not Boundaries.Contains(previous.Text)))
                    chains.Push(New Chain() With {.Bare = Not isCall})
                ElseIf token.IsSymbol(")") AndAlso chains.Count > 1 Then
                    Dim inner As Chain = chains.Pop()
                    inner.Finish()
                    If inner.Bare AndAlso inner.Parts = 1 AndAlso inner.WasConcat Then chains.Peek().HasText = True
                ElseIf token.IsSymbol(",") Then
                    chains.Peek().Finish()
                    chains.Peek().Parts += 1
                ElseIf token.IsSymbol("+") Then
                    chains.Peek().Pluses.Add(token)
                ElseIf token.Kind = TokenKind.Str Then
                    If Not IsNumber(token.Text) Then chains.Peek().HasText = True
                ElseIf (token.Kind = TokenKind.Word OrElse token.Kind = TokenKind.Symbol) AndAlso Boundaries.Contains(token.Text) Then
                    chains.Peek().Finish()
                End If
                previous = token
            Next

            For Each chain As Chain In chains
                chain.Finish()
            Next
        End Sub

        ''' <summary>SELECT [DISTINCT|ALL] TOP n / TOP (n) -> LIMIT n at the end of that SELECT.</summary>
        Private Shared Sub TopToLimit(tokens As List(Of Token))
            Dim count As Integer = tokens.Count
            For i As Integer = 0 To count - 1
                If Not tokens(i).IsWord("SELECT") Then Continue For
                Dim top As Integer = NextSignificant(tokens, i)
                If At(tokens, top).IsWord("DISTINCT", "ALL") Then top = NextSignificant(tokens, top)
                If Not At(tokens, top).IsWord("TOP") Then Continue For

                Dim first As Integer = NextSignificant(tokens, top)
                If first >= count Then Continue For
                Dim last As Integer = If(tokens(first).IsSymbol("("), Matching(tokens, first), first)
                Dim limit As String = Join(tokens.GetRange(first, last - first + 1))
                BlankRange(tokens, top, last)

                Dim depth As Integer = 0
                Dim k As Integer = last + 1
                While k < count
                    If tokens(k).IsSymbol("(") Then
                        depth += 1
                    ElseIf tokens(k).IsSymbol(")") Then
                        If depth = 0 Then Exit While
                        depth -= 1
                    End If
                    k += 1
                End While

                If k < count Then
                    tokens(k).Text = " LIMIT " & limit & ")"
                Else
                    tokens.Add(New Token(TokenKind.Word, vbLf & "LIMIT " & limit))
                End If
            Next
        End Sub

        ''' <summary>
        ''' CREATE TABLE and ALTER TABLE ... ADD column definitions. Returns the statements when one
        ''' statement became several, else Nothing (the tokens were changed in place).
        ''' </summary>
        Private Shared Function TranslateDdl(tokens As List(Of Token)) As List(Of String)
            Dim verb As Integer = NextSignificant(tokens, -1)
            If Not At(tokens, verb).IsWord("CREATE", "ALTER") Then Return Nothing

            For Each token As Token In tokens
                If token.IsWord("CLUSTERED", "NONCLUSTERED") Then token.Blank()
            Next

            Dim table As Integer = NextSignificant(tokens, verb)
            If Not At(tokens, table).IsWord("TABLE") Then Return Nothing
            If tokens(verb).IsWord("CREATE") Then
                CreateTable(tokens, table)
                Return Nothing
            End If

            ' ALTER TABLE name ADD [COLUMN] a ..., b ...
            Dim name As Integer = NextSignificant(tokens, table)
            Dim add As Integer = NextSignificant(tokens, name)
            If Not At(tokens, add).IsWord("ADD") Then Return Nothing
            Dim start As Integer = NextSignificant(tokens, add)
            If At(tokens, start).IsWord("COLUMN") Then start = NextSignificant(tokens, start)
            If start >= tokens.Count OrElse At(tokens, start).IsWord(TableConstraints) Then Return Nothing

            Dim statements As New List(Of String)
            Dim bounds As List(Of Integer) = SplitOnCommas(tokens, start - 1, tokens.Count)
            For s As Integer = 0 To bounds.Count - 2
                Dim column As List(Of Token) = tokens.GetRange(bounds(s) + 1, bounds(s + 1) - bounds(s) - 1)
                TranslateColumn(column, False)
                statements.Add("ALTER TABLE " & tokens(name).Text & " ADD COLUMN " & Join(column))
            Next
            Return statements
        End Function

        Private Shared Sub CreateTable(tokens As List(Of Token), table As Integer)
            Dim open As Integer = table
            Do
                open = NextSignificant(tokens, open)
            Loop Until open >= tokens.Count OrElse tokens(open).IsSymbol("(")
            If open >= tokens.Count Then Return

            Dim bounds As List(Of Integer) = SplitOnCommas(tokens, open, Matching(tokens, open))
            Dim identity As String = Nothing
            Dim keys As New List(Of Integer)

            For s As Integer = 0 To bounds.Count - 2
                Dim part As List(Of Token) = tokens.GetRange(bounds(s) + 1, bounds(s + 1) - bounds(s) - 1)
                If At(part, NextSignificant(part, -1)).IsWord(TableConstraints) Then
                    If part.Any(Function(t) t.IsWord("PRIMARY")) Then keys.Add(s)
                Else
                    identity = If(TranslateColumn(part, True), identity)
                End If
            Next
            If identity Is Nothing Then Return

            ' The identity column is the primary key now.
            For Each s As Integer In keys
                Dim part As List(Of Token) = tokens.GetRange(bounds(s) + 1, bounds(s + 1) - bounds(s) - 1)
                Dim primary As Integer = part.FindIndex(Function(t) t.IsWord("PRIMARY"))
                Dim columnsOpen As Integer = part.FindIndex(primary, Function(t) t.IsSymbol("("))
                If columnsOpen < 0 Then Continue For
                Dim columns As List(Of String) = part.Skip(columnsOpen + 1).
                    Where(Function(t) (t.Kind = TokenKind.Word OrElse t.Kind = TokenKind.Quoted) AndAlso Not t.IsWord("ASC", "DESC")).
                    Select(Function(t) t.Name).ToList()

                If columns.Count = 1 AndAlso columns(0) = identity Then
                    BlankRange(part, 0, part.Count - 1)
                    tokens(If(s > 0, bounds(s), bounds(s + 1))).Blank()
                Else
                    part(primary).Text = "UNIQUE"
                    part(NextSignificant(part, primary)).Blank()
                End If
            Next
        End Sub

        ''' <summary>
        ''' One column definition. An IDENTITY column (when allowed) becomes INTEGER PRIMARY KEY
        ''' AUTOINCREMENT and its upper-case name is returned; a text or uniqueidentifier column gets
        ''' COLLATE NOCASE.
        ''' </summary>
        Private Shared Function TranslateColumn(part As List(Of Token), allowIdentity As Boolean) As String
            Dim name As Integer = NextSignificant(part, -1)
            Dim type As Integer = NextSignificant(part, name)
            If type >= part.Count OrElse Not (part(type).Kind = TokenKind.Word OrElse part(type).Kind = TokenKind.Quoted) Then Return Nothing
            part(type).Text = Unquote(part(type).Text)
            part(type).Kind = TokenKind.Word

            Dim typeEnd As Integer = type
            Dim size As Integer = NextSignificant(part, type)
            If At(part, size).IsSymbol("(") Then typeEnd = Matching(part, size)

            Dim identity As Integer = part.FindIndex(Function(t) t.IsWord("IDENTITY"))
            If identity >= 0 AndAlso allowIdentity Then
                Dim seed As Integer = NextSignificant(part, identity)
                BlankRange(part, identity, If(At(part, seed).IsSymbol("("), Matching(part, seed), identity))
                BlankRange(part, type + 1, typeEnd)
                part(type).Text = "INTEGER PRIMARY KEY AUTOINCREMENT"

                ' The column's own [CONSTRAINT name] PRIMARY KEY [ASC|DESC] is now in the type.
                Dim primary As Integer = part.FindIndex(Function(t) t.IsWord("PRIMARY"))
                If primary >= 0 Then
                    Dim last As Integer = NextSignificant(part, primary)
                    If At(part, NextSignificant(part, last)).IsWord("ASC", "DESC") Then last = NextSignificant(part, last)
                    Dim constraint As Integer = part.FindIndex(Function(t) t.IsWord("CONSTRAINT"))
                    BlankRange(part, If(constraint >= 0 AndAlso constraint < primary, constraint, primary), last)
                End If
                Return part(name).Name
            End If

            If Array.IndexOf(TextTypes, part(type).Name) >= 0 AndAlso Not part.Any(Function(t) t.IsWord("COLLATE")) Then
                part(typeEnd).Text &= " COLLATE NOCASE"
            End If
            Return Nothing
        End Function

#End Region

#Region " Tokens "

        Private Shared Function Lex(sql As String) As List(Of Token)
            Dim tokens As New List(Of Token)
            Dim i As Integer = 0

            While i < sql.Length
                Dim c As Char = sql(i)
                Dim start As Integer = i
                Dim kind As TokenKind

                If Char.IsWhiteSpace(c) Then
                    While i < sql.Length AndAlso Char.IsWhiteSpace(sql(i))
                        i += 1
                    End While
                    kind = TokenKind.Space
                ElseIf c = "-"c AndAlso CharAt(sql, i + 1) = "-"c Then
                    i = sql.IndexOf(ControlChars.Lf, i)
                    If i < 0 Then i = sql.Length
                    tokens.Add(New Token(TokenKind.Space, " "))
                    Continue While
                ElseIf c = "/"c AndAlso CharAt(sql, i + 1) = "*"c Then
                    i = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                    i = If(i < 0, sql.Length, i + 2)
                    tokens.Add(New Token(TokenKind.Space, " "))
                    Continue While
                ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso CharAt(sql, i + 1) = "'"c) Then
                    If c <> "'"c Then start += 1 ' N'text' is 'text'
                    i = EndOfQuoted(sql, start, "'"c)
                    kind = TokenKind.Str
                ElseIf c = "["c OrElse c = """"c Then
                    i = EndOfQuoted(sql, i, If(c = "["c, "]"c, """"c))
                    kind = TokenKind.Quoted
                ElseIf c = "@"c Then
                    i += 1
                    kind = TokenKind.Param
                    If CharAt(sql, i) = "@"c Then
                        i += 1
                        kind = TokenKind.Word
                    End If
                    While i < sql.Length AndAlso IsNameChar(sql(i))
                        i += 1
                    End While
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(CharAt(sql, i + 1))) Then
                    While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "."c)
                        i += 1
                    End While
                    kind = TokenKind.Number
                ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                    While i < sql.Length AndAlso IsNameChar(sql(i))
                        i += 1
                    End While
                    kind = TokenKind.Word
                Else
                    i += If(i + 1 < sql.Length AndAlso Array.IndexOf(TwoCharSymbols, sql.Substring(i, 2)) >= 0, 2, 1)
                    kind = TokenKind.Symbol
                End If

                tokens.Add(New Token(kind, sql.Substring(start, i - start)))
            End While

            Return tokens
        End Function

        ''' <summary>The index after the closing quote of the quoted text opening at start (doubled quotes escape).</summary>
        Private Shared Function EndOfQuoted(sql As String, start As Integer, closing As Char) As Integer
            Dim i As Integer = start + 1
            Do
                i = sql.IndexOf(closing, i)
                If i < 0 Then Return sql.Length
                If CharAt(sql, i + 1) <> closing Then Return i + 1
                i += 2
            Loop
        End Function

        Private Shared Function IsNameChar(c As Char) As Boolean
            Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "$"c OrElse c = "#"c
        End Function

        Private Shared Function CharAt(text As String, index As Integer) As Char
            Return If(index < text.Length, text(index), ControlChars.NullChar)
        End Function

        Private Shared Function Unquote(text As String) As String
            If text.Length >= 2 AndAlso (text(0) = "["c OrElse text(0) = """"c) Then Return text.Substring(1, text.Length - 2)
            Return text
        End Function

        Private Shared Function IsNumber(literal As String) As Boolean
            Dim number As Double
            Return literal.Length >= 2 AndAlso Double.TryParse(literal.Substring(1, literal.Length - 2).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, number)
        End Function

        Private Shared ReadOnly NoToken As New Token(TokenKind.Space, "")

        Private Shared Function At(tokens As List(Of Token), index As Integer) As Token
            Return If(index >= 0 AndAlso index < tokens.Count, tokens(index), NoToken)
        End Function

        ''' <summary>The index of the next non-space token after index, or tokens.Count.</summary>
        Private Shared Function NextSignificant(tokens As List(Of Token), index As Integer) As Integer
            Dim i As Integer = index + 1
            While i < tokens.Count AndAlso tokens(i).Kind = TokenKind.Space
                i += 1
            End While
            Return i
        End Function

        ''' <summary>The index of the ")" matching the "(" at open, or the last index.</summary>
        Private Shared Function Matching(tokens As List(Of Token), open As Integer) As Integer
            Dim depth As Integer = 0
            For i As Integer = open To tokens.Count - 1
                If tokens(i).IsSymbol("(") Then depth += 1
                If tokens(i).IsSymbol(")") Then depth -= 1
                If depth = 0 Then Return i
            Next
            Return tokens.Count - 1
        End Function

        ''' <summary>The indexes of first, of each comma at the outer level between first and last, and of last.</summary>
        Private Shared Function SplitOnCommas(tokens As List(Of Token), first As Integer, last As Integer) As List(Of Integer)
            Dim bounds As New List(Of Integer) From {first}
            Dim depth As Integer = 0
            For i As Integer = first + 1 To last - 1
                If tokens(i).IsSymbol("(") Then depth += 1
                If tokens(i).IsSymbol(")") Then depth -= 1
                If depth = 0 AndAlso tokens(i).IsSymbol(",") Then bounds.Add(i)
            Next
            bounds.Add(last)
            Return bounds
        End Function

        Private Shared Sub BlankRange(tokens As List(Of Token), first As Integer, last As Integer)
            For i As Integer = first To Math.Min(last, tokens.Count - 1)
                tokens(i).Blank()
            Next
        End Sub

        Private Shared Function Join(tokens As IEnumerable(Of Token)) As String
            Return String.Concat(tokens.Select(Function(t) t.Text)).Trim()
        End Function

#End Region

    End Class

End Namespace
