' Stands in for SQL Server's parser: turns the SQL Server dialect of the statements the program
' writes itself (Database.SqlQuery / ExecuteSqlCommand) into MariaDB's, just before they run.
' Only the constructs those statements use are handled; everything else passes as written.
Imports System.Text
Imports System.Text.RegularExpressions

Friend Module SqlServerDialect

    ' How a result column, named by its alias, is read back (see SqlServerStandInDataReader).
    Friend Enum ColumnRule
        Bit             ' CAST(x AS BIT): Boolean
        TypeOfColumn    ' ISNULL(column, y): the column's type, so a TINYINT(1) (bit) stays Boolean
    End Enum

    ' w word, q [bracketed] or `quoted` name, s 'string', p @param, n number, o operator/punctuation,
    ' c comment, " " whitespace, g (group), e an already translated expression.
    Private Class Node
        Public Kind As Char
        Public Text As String
        Public Items As List(Of Node)
        Public IsString As Boolean      ' an e node whose value is text (for + concatenation)
        Public DateFormat As String     ' an e node made by a styled CONVERT to varchar
        Public Rule As ColumnRule?      ' the reading its alias asks for
        Public Sub New(kind As Char, text As String)
            Me.Kind = kind
            Me.Text = text
        End Sub
    End Class

    Private ReadOnly TokenPattern As New Regex(
        "(?<c>--[^\r\n]*|/\*.*?\*/)|(?<s>N?'(?:[^']|'')*')|(?<q>\[[^\]]*\]|`[^`]*`)|(?<p>@\w+)|(?<n>\d+(?:\.\d+)?)|" &
        "(?<w>[\w#$]+)|(?<sp>\s+)|(?<o><>|<=|>=|!=|.)", RegexOptions.Singleline)

    Private ReadOnly DateStyles As New Dictionary(Of String, String) From {
        {"10", "%m-%d-%y"}, {"101", "%m/%d/%Y"}, {"108", "%H:%i:%s"}, {"112", "%Y%m%d"}}

    ''' <summary>
    ''' Returns the statement in MariaDB's dialect. The aliases of columns whose type MariaDB gives
    ''' otherwise than SQL Server go into columns with the rule to read them back.
    ''' </summary>
    Public Function ToMariaDb(sql As String, columns As IDictionary(Of String, ColumnRule)) As String
        Dim tokens As New List(Of Node)
        For Each m As Match In TokenPattern.Matches(sql)
            Dim kind As Char = If(m.Groups("c").Success, "c"c, If(m.Groups("s").Success, "s"c, If(m.Groups("q").Success, "q"c,
                               If(m.Groups("p").Success, "p"c, If(m.Groups("n").Success, "n"c, If(m.Groups("w").Success, "w"c,
                               If(m.Groups("sp").Success, " "c, "o"c)))))))
            Dim text = m.Value
            ' Line comments go (MariaDB wants a blank after --), and so does the dbo. schema prefix.
            If kind = "c"c AndAlso text.StartsWith("--") Then Continue For
            If text = "." AndAlso tokens.Count > 0 AndAlso tokens.Last().Text.Trim("`"c).Equals("dbo", StringComparison.OrdinalIgnoreCase) Then
                tokens.RemoveAt(tokens.Count - 1)
                Continue For
            End If
            If kind = "q"c Then text = "`" & text.Substring(1, text.Length - 2) & "`"
            ' SQL Server reads 'yyyyMMdd HH:mm:ss' as a date and time; MariaDB wants the date's dashes.
            If kind = "s"c Then text = Regex.Replace(text, "^'(\d{4})(\d{2})(\d{2}) (?=\d{1,2}:)", "'$1-$2-$3 ")
            tokens.Add(New Node(kind, text))
        Next
        tokens = DropIdentityInsert(tokens)

        ' Nest the tokens by parentheses.
        Dim stack As New Stack(Of List(Of Node))
        Dim current As New List(Of Node)
        For Each t In tokens
            If t.Kind = "o"c AndAlso t.Text = "(" Then
                stack.Push(current)
                current = New List(Of Node)
            ElseIf t.Kind = "o"c AndAlso t.Text = ")" AndAlso stack.Count > 0 Then
                Dim group As New Node("g"c, Nothing) With {.Items = current}
                current = stack.Pop()
                current.Add(group)
            Else
                current.Add(t)
            End If
        Next
        Return Render(Rewrite(current, columns))
    End Function

    ' Drops SET IDENTITY_INSERT t ON|OFF statements (MariaDB takes explicit values into
    ' AUTO_INCREMENT columns as they are).
    Private Function DropIdentityInsert(tokens As List(Of Node)) As List(Of Node)
        Dim result As New List(Of Node)
        Dim i = 0
        While i < tokens.Count
            Dim t = tokens(i)
            If IsWord(t, "SET") Then
                Dim words = NextWords(tokens, i + 1, 3)
                If words.Count = 3 AndAlso IsWord(tokens(words(0)), "IDENTITY_INSERT") AndAlso
                   (IsWord(tokens(words(2)), "ON") OrElse IsWord(tokens(words(2)), "OFF")) Then
                    i = words(2) + 1
                    Dim semicolon = NextWords(tokens, i, 1)
                    If semicolon.Count = 1 AndAlso tokens(semicolon(0)).Text = ";" Then i = semicolon(0) + 1
                    Continue While
                End If
            End If
            result.Add(t)
            i += 1
        End While
        Return result
    End Function

    ' Indexes of the next count tokens that are not whitespace.
    Private Function NextWords(tokens As List(Of Node), start As Integer, count As Integer) As List(Of Integer)
        Dim found As New List(Of Integer)
        For j = start To tokens.Count - 1
            If found.Count = count Then Exit For
            If tokens(j).Kind <> " "c Then found.Add(j)
        Next
        Return found
    End Function

    Private Function IsWord(n As Node, word As String) As Boolean
        Return n IsNot Nothing AndAlso n.Kind = "w"c AndAlso n.Text.Equals(word, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function Render(nodes As IEnumerable(Of Node)) As String
        Dim sb As New StringBuilder
        For Each n In nodes
            If n.Kind = "g"c Then sb.Append("(").Append(Render(n.Items)).Append(")") Else sb.Append(n.Text)
        Next
        Return sb.ToString()
    End Function

    Private Function Rewrite(nodes As List(Of Node), columns As IDictionary(Of String, ColumnRule)) As List(Of Node)
        For Each n In nodes
            If n.Kind = "g"c Then n.Items = Rewrite(n.Items, columns)
        Next

        ' Function calls: a name followed at once by its group of arguments.
        Dim result As New List(Of Node)
        For i = 0 To nodes.Count - 1
            Dim n = nodes(i)
            If n.Kind = "w"c AndAlso i + 1 < nodes.Count AndAlso nodes(i + 1).Kind = "g"c Then
                Dim fn = Translate(n.Text.ToUpperInvariant(), nodes(i + 1).Items)
                If fn IsNot Nothing Then
                    Dim aliasAt = NextWords(nodes, i + 2, 2)
                    If fn.Rule.HasValue AndAlso aliasAt.Count = 2 AndAlso IsWord(nodes(aliasAt(0)), "AS") Then
                        columns(nodes(aliasAt(1)).Text.Trim("`"c)) = fn.Rule.Value
                    End If
                    result.Add(fn)
                    i += 1
                    Continue For
                End If
            End If
            result.Add(n)
        Next
        Return Concatenations(result)
    End Function

    ' The SQL Server functions the statements use, in MariaDB's terms; Nothing leaves the call as
    ' written.
    Private Function Translate(name As String, args As List(Of Node)) As Node
        Dim parts = SplitArguments(args)
        Dim text = Function(k As Integer) Render(parts(k)).Trim()
        Select Case name
            Case "CONVERT"
                If parts.Count < 2 Then Return Nothing
                Dim style = If(parts.Count > 2, text(2), Nothing)
                Return Cast(parts(1), text(0), style)
            Case "CAST"
                Dim asAt = args.FindLastIndex(Function(n) IsWord(n, "AS"))
                If asAt < 0 Then Return Nothing
                Return Cast(args.GetRange(0, asAt), Render(args.Skip(asAt + 1)).Trim(), Nothing)
            Case "ISNULL"
                Dim first = parts(0).Where(Function(n) n.Kind <> " "c).ToList()
                Dim isColumn = first.Count > 0 AndAlso first.All(Function(n) IsName(n) OrElse n.Text = ".")
                Return New Node("e"c, "IFNULL(" & Render(args) & ")") With {.Rule = If(isColumn, ColumnRule.TypeOfColumn, New ColumnRule?)}
            Case "LEN"
                ' LEN leaves trailing blanks out of the count.
                Return New Node("e"c, "CHAR_LENGTH(RTRIM(" & Render(args) & "))")
            Case "GETDATE"
                Return New Node("e"c, "NOW()")
            Case "SUBSTRING"
                ' SQL Server counts a start of 0 as one position before the first character.
                If parts.Count = 3 AndAlso text(1) = "0" Then
                    Return New Node("e"c, "SUBSTRING(" & text(0) & ", 1, " & text(2) & " - 1)")
                End If
        End Select
        Return Nothing
    End Function

    ' CAST/CONVERT of expr to a SQL Server type, with CONVERT's style for dates shown as text.
    Private Function Cast(expr As List(Of Node), type As String, style As String) As Node
        Dim value = Render(expr).Trim()
        Dim m = Regex.Match(type, "^(\w+)\s*(\(\s*\d+\s*\))?$")
        If Not m.Success Then Return Nothing
        Dim length = m.Groups(2).Value.Replace(" ", "")
        Select Case m.Groups(1).Value.ToUpperInvariant()
            Case "VARCHAR", "NVARCHAR"
                If style IsNot Nothing AndAlso DateStyles.ContainsKey(style) Then
                    Dim formatted = "DATE_FORMAT(" & value & ", '" & DateStyles(style) & "')"
                    If length <> "" Then formatted = "CAST(" & formatted & " AS CHAR" & length & ")"
                    Return New Node("e"c, formatted) With {.IsString = True, .DateFormat = DateStyles(style)}
                End If
                Return New Node("e"c, "CAST(" & value & " AS CHAR" & length & ")") With {.IsString = True}
            Case "INT"
                ' SQL Server drops the decimals; MariaDB would round.
                Return New Node("e"c, "CAST(TRUNCATE(" & value & ", 0) AS SIGNED)")
            Case "FLOAT"
                Return New Node("e"c, "CAST(" & value & " AS DOUBLE)")
            Case "BIT"
                Return New Node("e"c, "(" & value & " <> 0)") With {.Rule = ColumnRule.Bit}
            Case "DATE", "DATETIME"
                ' Text in one of the styles above is read back in the same style.
                Dim inner = expr.Where(Function(n) n.Kind <> " "c).ToList()
                If inner.Count = 1 AndAlso inner(0).DateFormat IsNot Nothing Then
                    value = "STR_TO_DATE(" & value & ", '" & inner(0).DateFormat & "')"
                End If
                Return New Node("e"c, "CAST(" & value & " AS " & m.Groups(1).Value.ToUpperInvariant() & ")")
        End Select
        Return Nothing
    End Function

    Private Function SplitArguments(args As List(Of Node)) As List(Of List(Of Node))
        Dim parts As New List(Of List(Of Node)) From {New List(Of Node)}
        For Each n In args
            If n.Kind = "o"c AndAlso n.Text = "," Then parts.Add(New List(Of Node)) Else parts.Last().Add(n)
        Next
        Return parts
    End Function

    ' a + b + ... where one operand is text (a 'literal' or a varchar CAST/CONVERT) concatenates
    ' in SQL Server; MariaDB's + would add them as numbers, so the chain becomes CONCAT(a, b, ...).
    Private Function Concatenations(nodes As List(Of Node)) As List(Of Node)
        Dim chains As New List(Of List(Of Tuple(Of Integer, Integer)))
        For i = 0 To nodes.Count - 1
            If Not (nodes(i).Kind = "o"c AndAlso nodes(i).Text = "+") Then Continue For
            Dim left = OperandBefore(nodes, i)
            Dim right = OperandAfter(nodes, i)
            If left Is Nothing OrElse right Is Nothing Then Continue For
            If chains.Count > 0 AndAlso chains.Last().Last().Equals(left) Then
                chains.Last().Add(right)
            Else
                chains.Add(New List(Of Tuple(Of Integer, Integer)) From {left, right})
            End If
        Next
        For c = chains.Count - 1 To 0 Step -1
            Dim operands = chains(c)
            If Not operands.Any(Function(o) IsText(nodes.GetRange(o.Item1, o.Item2 - o.Item1 + 1))) Then Continue For
            Dim text = String.Join(", ", operands.Select(Function(o) Render(nodes.GetRange(o.Item1, o.Item2 - o.Item1 + 1))))
            Dim first = operands.First().Item1
            nodes.RemoveRange(first, operands.Last().Item2 - first + 1)
            nodes.Insert(first, New Node("e"c, "CONCAT(" & text & ")") With {.IsString = True})
        Next
        Return nodes
    End Function

    Private Function IsText(operand As List(Of Node)) As Boolean
        If operand.Count <> 1 Then Return False
        Dim n = operand(0)
        If n.Kind = "g"c Then
            Dim inner = n.Items.Where(Function(x) x.Kind <> " "c).ToList()
            Return inner.Count = 1 AndAlso IsText(inner)
        End If
        Return n.Kind = "s"c OrElse n.IsString
    End Function

    ' The operand ending just before the + at index op (a name, a.b.c, a literal, a parameter, a
    ' call or a group), as first and last index; Nothing if there is none.
    Private Function OperandBefore(nodes As List(Of Node), op As Integer) As Tuple(Of Integer, Integer)
        Dim last = op - 1
        While last >= 0 AndAlso nodes(last).Kind = " "c
            last -= 1
        End While
        If last < 0 OrElse Not IsOperand(nodes(last)) Then Return Nothing
        Dim first = last
        While first >= 2 AndAlso nodes(first - 1).Text = "." AndAlso IsName(nodes(first - 2))
            first -= 2
        End While
        If nodes(last).Kind = "g"c AndAlso first > 0 AndAlso nodes(first - 1).Kind = "w"c Then first -= 1
        Return Tuple.Create(first, last)
    End Function

    Private Function OperandAfter(nodes As List(Of Node), op As Integer) As Tuple(Of Integer, Integer)
        Dim first = op + 1
        While first < nodes.Count AndAlso nodes(first).Kind = " "c
            first += 1
        End While
        If first >= nodes.Count OrElse Not IsOperand(nodes(first)) Then Return Nothing
        Dim last = first
        While last + 2 < nodes.Count AndAlso nodes(last + 1).Text = "." AndAlso IsName(nodes(last + 2))
            last += 2
        End While
        If last + 1 < nodes.Count AndAlso nodes(last + 1).Kind = "g"c AndAlso nodes(last).Kind = "w"c Then last += 1
        Return Tuple.Create(first, last)
    End Function

    Private Function IsName(n As Node) As Boolean
        Return n.Kind = "w"c OrElse n.Kind = "q"c
    End Function

    Private Function IsOperand(n As Node) As Boolean
        Return "wqspneg".IndexOf(n.Kind) >= 0
    End Function

End Module
