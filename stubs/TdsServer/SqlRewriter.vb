' Stands in for SQL Server, which cannot be had here: rewrites the T-SQL forms that the pages and
' the DB functions send, and that SQLite reads otherwise, into SQLite's dialect. String literals
' and comments are never touched.
'   ISNULL(a, b)                      -> IFNULL(a, b)
'   CONVERT(varchar, x)               -> CAST(x AS TEXT)      (int types -> INTEGER, float types -> REAL)
'   a + b, text with text             -> a || b               (additions, with a number, stay)
'   SELECT [DISTINCT] TOP n ...       -> SELECT ... LIMIT n   (at the end of the same query level)
'   UPDATE T SET ... FROM T A WHERE   -> UPDATE T AS A SET ... WHERE
'   @Param                            -> @param                (parameter names match in any case)
Imports System.Text

Public Enum TokKind
    Space
    Comment
    Str
    Num
    Ident
    QIdent
    Param
    Op
    Comma
    Semi
    Dot
    LParen
    RParen
End Enum

Public Enum ValueKind
    Unknown
    Text
    Number
End Enum

Public Class SqlToken
    Public Kind As TokKind
    Public Text As String

    Public Sub New(kind As TokKind, text As String)
        Me.Kind = kind
        Me.Text = text
    End Sub

    Public Function IsWord(word As String) As Boolean
        Return Kind = TokKind.Ident AndAlso String.Equals(Text, word, StringComparison.OrdinalIgnoreCase)
    End Function
End Class

''' <summary>A token, or a parenthesised group of nodes.</summary>
Public Class SqlNode
    Public Tok As SqlToken
    Public Kids As List(Of SqlNode)
    Public Closed As Boolean

    Public ReadOnly Property IsGroup As Boolean
        Get
            Return Kids IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property IsSignificant As Boolean
        Get
            Return IsGroup OrElse (Tok.Kind <> TokKind.Space AndAlso Tok.Kind <> TokKind.Comment)
        End Get
    End Property

    Public Function IsWord(word As String) As Boolean
        Return Not IsGroup AndAlso Tok.IsWord(word)
    End Function

    Public Function IsKind(kind As TokKind) As Boolean
        Return Not IsGroup AndAlso Tok.Kind = kind
    End Function

    Public Function IsOp(op As String) As Boolean
        Return Not IsGroup AndAlso Tok.Kind = TokKind.Op AndAlso Tok.Text = op
    End Function

    Public Shared Function Leaf(kind As TokKind, text As String) As SqlNode
        Return New SqlNode With {.Tok = New SqlToken(kind, text)}
    End Function
End Class

Public Class SqlRewriter
    ''' <summary>Table name -> column name -> declared type (lower case), both keys case-insensitive.</summary>
    Private ReadOnly _schema As Dictionary(Of String, Dictionary(Of String, String))
    Private ReadOnly _params As IDictionary(Of String, Object)
    Private _aliases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Private Shared ReadOnly Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "ON", "LIKE", "IN", "IS", "THEN", "ELSE", "WHEN",
        "CASE", "END", "AS", "SET", "BY", "ORDER", "GROUP", "HAVING", "UNION", "ALL", "JOIN", "LEFT",
        "RIGHT", "INNER", "OUTER", "CROSS", "FULL", "VALUES", "BETWEEN", "DISTINCT", "TOP", "LIMIT",
        "ESCAPE", "INTO", "UPDATE", "DELETE", "INSERT", "EXISTS", "ASC", "DESC", "WITH", "OFFSET",
        "EXCEPT", "INTERSECT"}
    Private Shared ReadOnly Comparisons As New HashSet(Of String) From {"=", "<", ">", "<=", ">=", "<>", "!=", "!<", "!>"}
    Private Shared ReadOnly TextFunctions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "UPPER", "LOWER", "LTRIM", "RTRIM", "TRIM", "SUBSTRING", "SUBSTR", "LEFT", "RIGHT", "REPLACE",
        "CHAR", "NCHAR", "SPACE", "STR", "REPLICATE"}
    Private Shared ReadOnly NumberFunctions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "COUNT", "SUM", "AVG", "LEN", "LENGTH", "ABS", "ROUND", "DATALENGTH", "CHARINDEX", "INSTR"}

    Public Sub New(schema As Dictionary(Of String, Dictionary(Of String, String)), params As IDictionary(Of String, Object))
        _schema = schema
        _params = params
    End Sub

    Public Function Rewrite(sql As String) As String
        Dim root As List(Of SqlNode) = Parse(Tokenize(sql))
        Dim sb As New StringBuilder()
        Dim statement As New List(Of SqlNode)
        For Each n In root
            If n.IsKind(TokKind.Semi) Then
                RewriteStatement(statement)
                Write(sb, statement)
                sb.Append(";"c)
                statement = New List(Of SqlNode)
            Else
                statement.Add(n)
            End If
        Next
        RewriteStatement(statement)
        Write(sb, statement)
        Return sb.ToString()
    End Function

#Region "Tokens and groups"

    Public Shared Function Tokenize(sql As String) As List(Of SqlToken)
        Dim toks As New List(Of SqlToken)
        Dim i As Integer = 0
        Dim n As Integer = sql.Length
        While i < n
            Dim c As Char = sql(i)
            Dim start As Integer = i
            If Char.IsWhiteSpace(c) Then
                While i < n AndAlso Char.IsWhiteSpace(sql(i)) : i += 1 : End While
                toks.Add(New SqlToken(TokKind.Space, sql.Substring(start, i - start)))
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> vbLf(0) : i += 1 : End While
                toks.Add(New SqlToken(TokKind.Comment, sql.Substring(start, i - start)))
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim e As Integer = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(e < 0, n, e + 2)
                toks.Add(New SqlToken(TokKind.Comment, sql.Substring(start, i - start)))
            ElseIf c = "'"c Then
                i += 1
                While i < n
                    If sql(i) = "'"c Then
                        If i + 1 < n AndAlso sql(i + 1) = "'"c Then
                            i += 2
                            Continue While
                        End If
                        i += 1
                        Exit While
                    End If
                    i += 1
                End While
                toks.Add(New SqlToken(TokKind.Str, sql.Substring(start, i - start)))
            ElseIf c = "["c Then
                Dim e As Integer = sql.IndexOf("]"c, i + 1)
                i = If(e < 0, n, e + 1)
                toks.Add(New SqlToken(TokKind.QIdent, sql.Substring(start, i - start)))
            ElseIf c = """"c Then
                Dim e As Integer = sql.IndexOf(""""c, i + 1)
                i = If(e < 0, n, e + 1)
                toks.Add(New SqlToken(TokKind.QIdent, sql.Substring(start, i - start)))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                If i < n AndAlso (sql(i) = "e"c OrElse sql(i) = "E"c) AndAlso i + 1 < n AndAlso
                   (Char.IsDigit(sql(i + 1)) OrElse ((sql(i + 1) = "+"c OrElse sql(i + 1) = "-"c) AndAlso i + 2 < n AndAlso Char.IsDigit(sql(i + 2)))) Then
                    i += 2
                    While i < n AndAlso Char.IsDigit(sql(i)) : i += 1 : End While
                End If
                toks.Add(New SqlToken(TokKind.Num, sql.Substring(start, i - start)))
            ElseIf c = "@"c Then
                i += 1
                If i < n AndAlso sql(i) = "@"c Then i += 1
                While i < n AndAlso IsWordChar(sql(i)) : i += 1 : End While
                Dim p As String = sql.Substring(start, i - start)
                If Not p.StartsWith("@@") Then p = p.ToLowerInvariant()
                toks.Add(New SqlToken(TokKind.Param, p))
            ElseIf IsWordChar(c) Then
                While i < n AndAlso IsWordChar(sql(i)) : i += 1 : End While
                toks.Add(New SqlToken(TokKind.Ident, sql.Substring(start, i - start)))
            ElseIf c = "("c Then
                i += 1 : toks.Add(New SqlToken(TokKind.LParen, "("))
            ElseIf c = ")"c Then
                i += 1 : toks.Add(New SqlToken(TokKind.RParen, ")"))
            ElseIf c = ","c Then
                i += 1 : toks.Add(New SqlToken(TokKind.Comma, ","))
            ElseIf c = ";"c Then
                i += 1 : toks.Add(New SqlToken(TokKind.Semi, ";"))
            ElseIf c = "."c Then
                i += 1 : toks.Add(New SqlToken(TokKind.Dot, "."))
            Else
                Dim two As String = If(i + 1 < n, sql.Substring(i, 2), "")
                If two = "<=" OrElse two = ">=" OrElse two = "<>" OrElse two = "!=" OrElse two = "!<" OrElse two = "!>" OrElse two = "||" Then
                    i += 2
                Else
                    i += 1
                End If
                toks.Add(New SqlToken(TokKind.Op, sql.Substring(start, i - start)))
            End If
        End While
        Return toks
    End Function

    Private Shared Function IsWordChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "$"c
    End Function

    Private Shared Function Parse(toks As List(Of SqlToken)) As List(Of SqlNode)
        Dim root As New List(Of SqlNode)
        Dim stack As New Stack(Of List(Of SqlNode))
        Dim groups As New Stack(Of SqlNode)
        Dim current As List(Of SqlNode) = root
        For Each t In toks
            If t.Kind = TokKind.LParen Then
                Dim g As New SqlNode With {.Kids = New List(Of SqlNode)}
                current.Add(g)
                stack.Push(current)
                groups.Push(g)
                current = g.Kids
            ElseIf t.Kind = TokKind.RParen AndAlso groups.Count > 0 Then
                groups.Pop().Closed = True
                current = stack.Pop()
            Else
                current.Add(New SqlNode With {.Tok = t})
            End If
        Next
        Return root
    End Function

    Private Shared Sub Write(sb As StringBuilder, nodes As List(Of SqlNode))
        For Each n In nodes
            If n.IsGroup Then
                sb.Append("("c)
                Write(sb, n.Kids)
                If n.Closed Then sb.Append(")"c)
            Else
                sb.Append(n.Tok.Text)
            End If
        Next
    End Sub

    ''' <summary>Index of the next significant node at or after i, or -1.</summary>
    Private Shared Function NextSig(nodes As List(Of SqlNode), i As Integer) As Integer
        While i < nodes.Count
            If nodes(i).IsSignificant Then Return i
            i += 1
        End While
        Return -1
    End Function

    Private Shared Function Significant(nodes As IEnumerable(Of SqlNode)) As List(Of SqlNode)
        Return nodes.Where(Function(x) x.IsSignificant).ToList()
    End Function

    ''' <summary>Splits nodes at the commas of their own level.</summary>
    Private Shared Function SplitArgs(nodes As List(Of SqlNode)) As List(Of List(Of SqlNode))
        Dim parts As New List(Of List(Of SqlNode)) From {New List(Of SqlNode)}
        For Each n In nodes
            If n.IsKind(TokKind.Comma) Then
                parts.Add(New List(Of SqlNode))
            Else
                parts(parts.Count - 1).Add(n)
            End If
        Next
        Return parts
    End Function

    Private Shared Function Unquote(name As String) As String
        If name.Length >= 2 AndAlso (name(0) = "["c OrElse name(0) = """"c) Then Return name.Substring(1, name.Length - 2)
        Return name
    End Function

#End Region

#Region "Rewrites"

    Private Sub RewriteStatement(statement As List(Of SqlNode))
        If statement.Count = 0 Then Return
        _aliases = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        CollectAliases(statement)
        RewriteLevel(statement)
        RewriteUpdateFrom(statement)
    End Sub

    ''' <summary>Finds "FROM T A", "JOIN T AS A", "UPDATE T", "INTO T" at every level.</summary>
    Private Sub CollectAliases(nodes As List(Of SqlNode))
        Dim sig As List(Of SqlNode) = Significant(nodes)
        For i As Integer = 0 To sig.Count - 1
            If sig(i).IsGroup Then
                CollectAliases(sig(i).Kids)
                Continue For
            End If
            If Not (sig(i).IsWord("FROM") OrElse sig(i).IsWord("JOIN") OrElse sig(i).IsWord("UPDATE") OrElse sig(i).IsWord("INTO")) Then Continue For
            If i + 1 >= sig.Count Then Continue For
            Dim t As SqlNode = sig(i + 1)
            If Not (t.IsKind(TokKind.Ident) OrElse t.IsKind(TokKind.QIdent)) Then Continue For
            Dim table As String = Unquote(t.Tok.Text)
            _aliases(table) = table
            Dim j As Integer = i + 2
            If j < sig.Count AndAlso sig(j).IsWord("AS") Then j += 1
            If j < sig.Count AndAlso (sig(j).IsKind(TokKind.Ident) OrElse sig(j).IsKind(TokKind.QIdent)) AndAlso Not Keywords.Contains(sig(j).Tok.Text) Then
                _aliases(Unquote(sig(j).Tok.Text)) = table
            End If
        Next
    End Sub

    ''' <summary>Rewrites one level, its groups first.</summary>
    Private Sub RewriteLevel(nodes As List(Of SqlNode))
        For Each n In nodes
            If n.IsGroup Then RewriteLevel(n.Kids)
        Next
        For i As Integer = 0 To nodes.Count - 1
            Dim n As SqlNode = nodes(i)
            If n.IsGroup OrElse n.Tok.Kind <> TokKind.Ident Then Continue For
            Dim j As Integer = NextSig(nodes, i + 1)
            If j < 0 OrElse Not nodes(j).IsGroup Then Continue For
            If n.IsWord("ISNULL") Then
                ' IFNULL gives back the second argument as it is. SQL Server's ISNULL converts the
                ' second argument to the first argument's type, so ISNULL on a varchar(5) column
                ' with the replacement 'abcdefgh' yields 'abcde' there but the full 'abcdefgh'
                ' here.
                n.Tok.Text = "IFNULL"
            ElseIf n.IsWord("CONVERT") Then
                RewriteConvert(n, nodes(j))
            End If
        Next
        RewriteTop(nodes)
        RewritePlus(nodes)
    End Sub

    Private Shared Sub RewriteConvert(name As SqlNode, args As SqlNode)
        Dim parts As List(Of List(Of SqlNode)) = SplitArgs(args.Kids)
        If parts.Count < 2 Then Return
        Dim typeNode As SqlNode = Significant(parts(0)).FirstOrDefault()
        If typeNode Is Nothing OrElse typeNode.IsGroup Then Return
        Dim target As String
        Select Case typeNode.Tok.Text.ToUpperInvariant()
            Case "VARCHAR", "NVARCHAR", "CHAR", "NCHAR", "TEXT", "NTEXT" : target = "TEXT"
            Case "INT", "SMALLINT", "TINYINT", "BIGINT", "BIT" : target = "INTEGER"
            Case "FLOAT", "REAL", "DECIMAL", "NUMERIC", "MONEY" : target = "REAL"
            Case Else : target = Nothing
        End Select
        Dim kids As New List(Of SqlNode)(parts(1))
        ' A third argument, the style, is dropped in both branches. So CONVERT(varchar, d, 111)
        ' gives d's stored text unchanged, while SQL Server formats the date by that style. A type
        ' outside the three lists, such as datetime, leaves only (x), the stored text, where SQL
        ' Server returns a datetime value.
        If target Is Nothing Then
            ' Dates are kept as the text they are stored as.
            name.Tok.Text = ""
        Else
            name.Tok.Text = "CAST"
            kids.Add(SqlNode.Leaf(TokKind.Space, " "))
            kids.Add(SqlNode.Leaf(TokKind.Ident, "AS"))
            kids.Add(SqlNode.Leaf(TokKind.Space, " "))
            kids.Add(SqlNode.Leaf(TokKind.Ident, target))
        End If
        args.Kids = kids
    End Sub

    ''' <summary>SELECT [DISTINCT] TOP n ... becomes SELECT [DISTINCT] ... LIMIT n at this level's end.</summary>
    Private Shared Sub RewriteTop(nodes As List(Of SqlNode))
        For i As Integer = 0 To nodes.Count - 1
            If Not nodes(i).IsWord("SELECT") Then Continue For
            Dim k As Integer = NextSig(nodes, i + 1)
            If k >= 0 AndAlso (nodes(k).IsWord("DISTINCT") OrElse nodes(k).IsWord("ALL")) Then k = NextSig(nodes, k + 1)
            If k < 0 OrElse Not nodes(k).IsWord("TOP") Then Continue For
            Dim m As Integer = NextSig(nodes, k + 1)
            If m < 0 Then Return
            Dim count As String
            If nodes(m).IsKind(TokKind.Num) Then
                count = nodes(m).Tok.Text
            ElseIf nodes(m).IsGroup Then
                Dim inner As New StringBuilder()
                Write(inner, nodes(m).Kids)
                count = "(" & inner.ToString() & ")"
            Else
                Continue For
            End If
            nodes.RemoveRange(k, m - k + 1)
            nodes.Add(SqlNode.Leaf(TokKind.Space, " "))
            nodes.Add(SqlNode.Leaf(TokKind.Ident, "LIMIT"))
            nodes.Add(SqlNode.Leaf(TokKind.Space, " "))
            nodes.Add(SqlNode.Leaf(TokKind.Num, count))
            Return
        Next
    End Sub

    Private Shared Function IsBoundary(n As SqlNode) As Boolean
        If n.IsGroup Then Return False
        Select Case n.Tok.Kind
            Case TokKind.Comma, TokKind.Semi : Return True
            Case TokKind.Op : Return Comparisons.Contains(n.Tok.Text)
            Case TokKind.Ident : Return Keywords.Contains(n.Tok.Text)
        End Select
        Return False
    End Function

    ''' <summary>In each run of operands joined by +, turns every + into || when an operand is text.</summary>
    Private Sub RewritePlus(nodes As List(Of SqlNode))
        Dim start As Integer = 0
        For i As Integer = 0 To nodes.Count
            If i = nodes.Count OrElse IsBoundary(nodes(i)) Then
                Dim segment As List(Of SqlNode) = nodes.GetRange(start, i - start)
                If segment.Any(Function(x) x.IsOp("+")) AndAlso ChainKind(segment) = ValueKind.Text Then
                    For Each x In segment
                        If x.IsOp("+") Then x.Tok.Text = "||"
                    Next
                End If
                start = i + 1
            End If
        Next
    End Sub

    ''' <summary>The kind of a run of operands joined by + or ||.</summary>
    Private Function ChainKind(segment As List(Of SqlNode)) As ValueKind
        Dim operands As New List(Of List(Of SqlNode)) From {New List(Of SqlNode)}
        Dim concat As Boolean = False
        For Each x In segment
            If x.IsOp("+") OrElse x.IsOp("||") Then
                If x.IsOp("||") Then concat = True
                operands.Add(New List(Of SqlNode))
            Else
                operands(operands.Count - 1).Add(x)
            End If
        Next
        If concat Then Return ValueKind.Text
        ' As in SQL Server, a number among the operands makes + an addition (text converts to a
        ' number); only text with text (or with what is not known) is joined.
        Dim kinds As List(Of ValueKind) = operands.Select(Function(o) OperandKind(o)).ToList()
        ' Once a number is among the operands, the + goes to SQLite unchanged. SQLite reads each
        ' text operand as the number at its start, or 0 when there is none, so '12ab' + 1 gives 13
        ' and 'ab' + 1 gives 1. SQL Server instead stops with a conversion error.
        If kinds.Contains(ValueKind.Number) Then Return ValueKind.Number
        If kinds.Contains(ValueKind.Text) Then Return ValueKind.Text
        If kinds.Count = 1 Then Return kinds(0)
        ' The kind may be unknown for every operand, as with two columns of a table missing from
        ' the schema. Then + stays an addition and SQLite adds the two values as numbers, where
        ' SQL Server would join two text columns.
        Return ValueKind.Unknown
    End Function

    Private Function OperandKind(operand As List(Of SqlNode)) As ValueKind
        Dim sig As List(Of SqlNode) = Significant(operand)
        If sig.Count = 0 Then Return ValueKind.Unknown
        If sig.Any(Function(x) x.IsOp("-") OrElse x.IsOp("*") OrElse x.IsOp("/") OrElse x.IsOp("%")) Then Return ValueKind.Number
        Dim first As SqlNode = sig(0)
        If sig.Count = 1 Then
            If first.IsGroup Then Return ExprKind(first.Kids)
            Select Case first.Tok.Kind
                Case TokKind.Str : Return ValueKind.Text
                Case TokKind.Num : Return ValueKind.Number
                Case TokKind.Param : Return ParamKind(first.Tok.Text)
                Case TokKind.Ident, TokKind.QIdent : Return ColumnKindOf(Nothing, Unquote(first.Tok.Text))
            End Select
            Return ValueKind.Unknown
        End If
        If sig.Count >= 3 AndAlso sig(1).IsKind(TokKind.Dot) AndAlso Not first.IsGroup AndAlso Not sig(2).IsGroup Then
            Return ColumnKindOf(Unquote(first.Tok.Text), Unquote(sig(2).Tok.Text))
        End If
        If sig.Count >= 2 AndAlso first.IsKind(TokKind.Ident) AndAlso sig(1).IsGroup Then
            Return FunctionKind(first.Tok.Text, sig(1).Kids)
        End If
        Return ValueKind.Unknown
    End Function

    Private Function FunctionKind(name As String, args As List(Of SqlNode)) As ValueKind
        Dim upper As String = name.ToUpperInvariant()
        If upper = "CAST" Then
            Dim sig As List(Of SqlNode) = Significant(args)
            Dim asAt As Integer = sig.FindIndex(Function(x) x.IsWord("AS"))
            If asAt >= 0 AndAlso asAt + 1 < sig.Count AndAlso Not sig(asAt + 1).IsGroup Then
                Return DeclaredKind(sig(asAt + 1).Tok.Text)
            End If
            Return ValueKind.Unknown
        End If
        If upper = "IFNULL" OrElse upper = "ISNULL" OrElse upper = "COALESCE" OrElse upper = "NULLIF" OrElse upper = "MAX" OrElse upper = "MIN" Then
            Dim kinds As List(Of ValueKind) = SplitArgs(args).Select(Function(a) ExprKind(a)).ToList()
            If kinds.Contains(ValueKind.Text) Then Return ValueKind.Text
            If kinds.Contains(ValueKind.Number) Then Return ValueKind.Number
            Return ValueKind.Unknown
        End If
        If TextFunctions.Contains(upper) Then Return ValueKind.Text
        If NumberFunctions.Contains(upper) Then Return ValueKind.Number
        Return ValueKind.Unknown
    End Function

    ''' <summary>The kind of a whole expression, or of the first column of a subquery.</summary>
    Private Function ExprKind(nodes As List(Of SqlNode)) As ValueKind
        Dim sig As List(Of SqlNode) = Significant(nodes)
        If sig.Count = 0 Then Return ValueKind.Unknown
        If sig(0).IsWord("SELECT") Then
            Dim item As New List(Of SqlNode)
            For k As Integer = 1 To sig.Count - 1
                If sig(k).IsWord("DISTINCT") AndAlso k = 1 Then Continue For
                If sig(k).IsKind(TokKind.Comma) OrElse sig(k).IsWord("FROM") OrElse sig(k).IsWord("AS") Then Exit For
                item.Add(sig(k))
            Next
            Return ExprKind(item)
        End If
        If sig(0).IsWord("CASE") Then
            Dim kinds As New List(Of ValueKind)
            Dim result As List(Of SqlNode) = Nothing
            For Each x In sig
                If x.IsWord("THEN") OrElse x.IsWord("ELSE") Then
                    If result IsNot Nothing Then kinds.Add(ExprKind(result))
                    result = New List(Of SqlNode)
                ElseIf x.IsWord("WHEN") OrElse x.IsWord("END") Then
                    If result IsNot Nothing Then kinds.Add(ExprKind(result))
                    result = Nothing
                ElseIf result IsNot Nothing Then
                    result.Add(x)
                End If
            Next
            If kinds.Contains(ValueKind.Text) Then Return ValueKind.Text
            If kinds.Count > 0 AndAlso kinds.All(Function(k) k = ValueKind.Number) Then Return ValueKind.Number
            Return ValueKind.Unknown
        End If
        If sig.Any(Function(x) IsBoundary(x)) Then Return ValueKind.Unknown
        Return ChainKind(sig)
    End Function

    Private Function ParamKind(name As String) As ValueKind
        Dim v As Object = Nothing
        If _params Is Nothing OrElse Not _params.TryGetValue(name, v) OrElse v Is Nothing Then Return ValueKind.Unknown
        If TypeOf v Is String OrElse TypeOf v Is DateTime Then Return ValueKind.Text
        Return ValueKind.Number
    End Function

    Private Shared Function DeclaredKind(declared As String) As ValueKind
        If declared Is Nothing Then Return ValueKind.Unknown
        Dim d As String = declared.ToLowerInvariant()
        If d.Contains("char") OrElse d.Contains("text") OrElse d.Contains("clob") OrElse d.Contains("date") OrElse d.Contains("time") Then Return ValueKind.Text
        If d.Contains("int") OrElse d.Contains("real") OrElse d.Contains("floa") OrElse d.Contains("doub") OrElse
           d.Contains("dec") OrElse d.Contains("num") OrElse d.Contains("money") OrElse d = "bit" Then Return ValueKind.Number
        Return ValueKind.Unknown
    End Function

    ''' <summary>A column's kind from the declared type, through the statement's table aliases.</summary>
    Private Function ColumnKindOf(qualifier As String, column As String) As ValueKind
        If _schema Is Nothing Then Return ValueKind.Unknown
        Dim cols As Dictionary(Of String, String) = Nothing
        Dim declared As String = Nothing
        If qualifier IsNot Nothing Then
            Dim table As String = Nothing
            If Not _aliases.TryGetValue(qualifier, table) Then table = qualifier
            If _schema.TryGetValue(table, cols) AndAlso cols.TryGetValue(column, declared) Then Return DeclaredKind(declared)
        End If
        For Each table In _aliases.Values.Distinct(StringComparer.OrdinalIgnoreCase)
            If _schema.TryGetValue(table, cols) AndAlso cols.TryGetValue(column, declared) Then Return DeclaredKind(declared)
        Next
        If qualifier Is Nothing AndAlso Keywords.Contains(column) Then Return ValueKind.Unknown
        For Each t In _schema.Values
            If t.TryGetValue(column, declared) Then Return DeclaredKind(declared)
        Next
        Return ValueKind.Unknown
    End Function

    ''' <summary>UPDATE T SET ... FROM T A WHERE ... becomes UPDATE T AS A SET ... WHERE ...</summary>
    Private Shared Sub RewriteUpdateFrom(nodes As List(Of SqlNode))
        Dim u As Integer = NextSig(nodes, 0)
        If u < 0 OrElse Not nodes(u).IsWord("UPDATE") Then Return
        Dim t As Integer = NextSig(nodes, u + 1)
        If t < 0 OrElse nodes(t).IsGroup Then Return
        Dim f As Integer = -1
        For i As Integer = t + 1 To nodes.Count - 1
            If nodes(i).IsWord("FROM") Then f = i : Exit For
        Next
        If f < 0 Then Return
        Dim t2 As Integer = NextSig(nodes, f + 1)
        If t2 < 0 OrElse nodes(t2).IsGroup OrElse Not String.Equals(Unquote(nodes(t2).Tok.Text), Unquote(nodes(t).Tok.Text), StringComparison.OrdinalIgnoreCase) Then Return
        Dim a As Integer = NextSig(nodes, t2 + 1)
        If a >= 0 AndAlso nodes(a).IsWord("AS") Then a = NextSig(nodes, a + 1)
        If a < 0 OrElse Not (nodes(a).IsKind(TokKind.Ident) OrElse nodes(a).IsKind(TokKind.QIdent)) OrElse Keywords.Contains(nodes(a).Tok.Text) Then Return
        Dim w As Integer = NextSig(nodes, a + 1)
        If w >= 0 AndAlso Not nodes(w).IsWord("WHERE") Then Return
        Dim aliasName As String = nodes(a).Tok.Text
        ' The FROM is folded into UPDATE T AS A only when it repeats the updated table and is
        ' followed by WHERE or by the end of the statement. An UPDATE whose FROM adds joins or
        ' other tables is passed on unchanged, where SQL Server would join them.
        nodes.RemoveRange(f, a - f + 1)
        nodes.InsertRange(t + 1, {SqlNode.Leaf(TokKind.Space, " "), SqlNode.Leaf(TokKind.Ident, "AS"),
                                  SqlNode.Leaf(TokKind.Space, " "), SqlNode.Leaf(TokKind.Ident, aliasName)})
    End Sub

#End Region

End Class
