Imports System.IO
Imports System.Reflection
Imports System.Resources
Imports System.Text.RegularExpressions
Imports Microsoft.SqlServer.TransactSql.ScriptDom
Imports Xunit

''' <summary>
''' The database scripts that dlsp1 embeds, read through its resources and checked against what
''' the data layer's own source (001_dlsp1/src/*.vb) sends to SQL Server.
''' </summary>
Public Class SqlScriptTests

    ''' <summary>
    ''' The six scripts of the database_scripts resource set that the parse test walks; that test
    ''' adds the one update script to them.
    ''' </summary>
    Private Shared ReadOnly ScriptNames As String() = {"tables", "procedures", "udf_functions", "defaultproductiondata", "defaultaccountdata", "rebuildTableIndexes"}

    ''' <summary>
    ''' Reads the resource called name from the set dl_sp1.&lt;baseName&gt; in the dlsp1 assembly,
    ''' so the test checks what is embedded, not the files on disk.
    ''' </summary>
    Private Shared Function Script(baseName As String, name As String) As String
        Return New ResourceManager("dl_sp1." & baseName, Assembly.Load("dlsp1")).GetString(name)
    End Function

    ' The pieces database_utility.RunScript sends one by one.
    Private Shared Function Batches(text As String) As String()
        ' Splits on GO plus CRLF in any case, anywhere in the text. A GO followed by a bare LF
        ' does not split, and a word ending in GO at a line end would. The parse test forbids
        ' both, and blank pieces are dropped.
        Return Regex.Split(text, "GO" & vbCrLf, RegexOptions.IgnoreCase).Where(Function(b) b.Trim().Length > 0).ToArray()
    End Function

    ''' <summary>
    ''' Parses one batch and fails the calling test on any parse error, showing each error's line
    ''' and message followed by the whole batch so the failing text can be found.
    ''' </summary>
    Private Shared Function Parse(batch As String, where As String) As TSqlScript
        Dim errors As IList(Of ParseError) = Nothing
        ' The False argument starts the parser with QUOTED_IDENTIFIER off, so double-quoted text
        ' reads as a string literal.
        Dim result = DirectCast(New TSql160Parser(False).Parse(New StringReader(batch), errors), TSqlScript)
        Assert.True(errors.Count = 0, where & ": " & String.Join("; ", errors.Select(Function(e) e.Line & ": " & e.Message)) & vbLf & batch)
        Return result
    End Function

    ''' <summary>
    ''' Every statement of a script, each batch parsed on its own as RunScript sends it. It is
    ''' Friend so the inventory and purchasing tests can walk the procedures script too.
    ''' </summary>
    Friend Shared Function Statements(baseName As String, name As String) As IEnumerable(Of TSqlStatement)
        Return Batches(Script(baseName, name)).SelectMany(Function(b) Parse(b, name).Batches.SelectMany(Function(x) x.Statements))
    End Function

    ' Each table and view the tables script creates, with its column names.
    Private Shared Function TableColumns() As Dictionary(Of String, HashSet(Of String))
        ' Reused below for views, so the tables script is parsed only once here.
        Dim all = Statements("database_scripts", "tables")
        ' Keyed by base name, with the schema ignored and case ignored; two CREATE TABLE
        ' statements with one name make ToDictionary throw.
        Dim result = all.OfType(Of CreateTableStatement).ToDictionary(
            Function(t) t.SchemaObjectName.BaseIdentifier.Value,
            Function(t) New HashSet(Of String)(t.Definition.ColumnDefinitions.Select(Function(c) c.ColumnIdentifier.Value), StringComparer.OrdinalIgnoreCase), StringComparer.OrdinalIgnoreCase)
        For Each v In all.OfType(Of CreateViewStatement)
            ' Each view must be one plain SELECT whose unaliased items are column references, or
            ' the casts throw; a column takes its alias, else the last part of its name.
            Dim names = DirectCast(v.SelectStatement.QueryExpression, QuerySpecification).SelectElements.OfType(Of SelectScalarExpression).
                Select(Function(e) If(e.ColumnName?.Value, DirectCast(e.Expression, ColumnReferenceExpression).MultiPartIdentifier.Identifiers.Last().Value))
            ' Assigned rather than added, so a view sharing a table's name replaces that table's
            ' columns.
            result(v.SchemaObjectName.BaseIdentifier.Value) = New HashSet(Of String)(names, StringComparer.OrdinalIgnoreCase)
        Next
        Return result
    End Function

    ' Each statement of the fragment that reads only tables the script creates: its bare column
    ' names (output names aside) that none of those tables has.
    Private Shared Function BareNameFaults(fragment As TSqlFragment, columns As Dictionary(Of String, HashSet(Of String))) As IEnumerable(Of String)
        ' Every SELECT block, INSERT, UPDATE and DELETE in the fragment, nested ones included, is
        ' judged separately.
        Dim statements As New StatementFinder
        fragment.Accept(statements)
        Dim faults As New List(Of String)
        For Each st In statements.Found
            Dim refs As New ReferenceCollector
            st.Accept(refs)
            ' A statement is skipped unless it reads at least one named table, no derived table,
            ' table variable or table function, and only tables the script creates; otherwise a
            ' bare name could come from a source the map cannot see.
            If refs.Tables.Count = 0 OrElse refs.OtherSources OrElse Not refs.Tables.All(Function(x) columns.ContainsKey(x.Item1)) Then Continue For
            ' A bare name is a fault when it is not one of the statement's own output aliases and
            ' none of its tables has it. For example, ORDER BY Total after Qty AS Total passes,
            ' and the fault reads tableA/tableB.Column.
            For Each c In refs.Bare.Where(Function(x) Not refs.OutputNames.Contains(x) AndAlso Not refs.Tables.Any(Function(t) columns(t.Item1).Contains(x)))
                faults.Add(String.Join("/", refs.Tables.Select(Function(x) x.Item1).Distinct()) & "." & c)
            Next
        Next
        Return faults
    End Function

    ' Each table's columns of a number type, which take no text but a number's.
    Private Shared Function NumberColumns() As Dictionary(Of String, HashSet(Of String))
        ' Only built-in types count: a column whose type is not a SqlDataTypeReference is never
        ' treated as a number column.
        Dim numbers = {SqlDataTypeOption.Int, SqlDataTypeOption.BigInt, SqlDataTypeOption.SmallInt, SqlDataTypeOption.TinyInt, SqlDataTypeOption.Decimal, SqlDataTypeOption.Numeric, SqlDataTypeOption.Money, SqlDataTypeOption.Float, SqlDataTypeOption.Real}
        Return Statements("database_scripts", "tables").OfType(Of CreateTableStatement).ToDictionary(
            Function(t) t.SchemaObjectName.BaseIdentifier.Value,
            Function(t) New HashSet(Of String)(t.Definition.ColumnDefinitions.Where(Function(c) TypeOf c.DataType Is SqlDataTypeReference AndAlso numbers.Contains(DirectCast(c.DataType, SqlDataTypeReference).SqlDataTypeOption)).Select(Function(c) c.ColumnIdentifier.Value), StringComparer.OrdinalIgnoreCase), StringComparer.OrdinalIgnoreCase)
    End Function

    <Fact>
    Public Sub EveryScriptParsesPieceByPieceAsRunScriptSendsIt()
        ' The six scripts plus updateto1_3_1 from the database_scripts_updates set.
        Dim all = ScriptNames.Select(Function(n) Tuple.Create("database_scripts", n)).Concat({Tuple.Create("database_scripts_updates", "updateto1_3_1")})
        For Each s In all
            Dim text = Script(s.Item1, s.Item2)
            ' The resource holds the whole .sql file it refers to, line ends included.
            Assert.Equal(IO.File.ReadAllText(Path.Combine(SourceFolder(), "My", "Resources", s.Item1, s.Item2 & ".sql")), text)
            ' An LF with no CR before it.
            Assert.False(Regex.IsMatch(text, "(?<!\r)\n"), s.Item2 & " has a line end without CR, which RunScript does not split")
            ' A line that ends in GO but is not GO alone, such as END GO. Batches would split it
            ' in the middle of a statement.
            Assert.Empty(Regex.Matches(text, "^(?!GO\r$).*GO\r$", RegexOptions.Multiline Or RegexOptions.IgnoreCase).Cast(Of Match).Select(Function(m) s.Item2 & ": " & m.Value))
            For Each piece In Batches(text)
                Dim parsed = Parse(piece, s.Item2)
                ' Each piece must parse as exactly one batch: a GO the splitter missed would show
                ' up here as a second batch.
                Assert.Single(parsed.Batches)
                For Each st In parsed.Batches(0).Statements
                    ' SQL Server requires CREATE PROCEDURE and CREATE FUNCTION to stand alone in
                    ' their batch, so any such statement must be the only one in its piece.
                    If TypeOf st Is CreateProcedureStatement OrElse TypeOf st Is CreateFunctionStatement Then Assert.Single(parsed.Batches(0).Statements)
                Next
            Next
        Next
        ' RunTableIndexRebuildScript sends the whole text as one batch.
        Assert.Single(Batches(Script("database_scripts", "rebuildTableIndexes")))
    End Sub

    <Fact>
    Public Sub EveryProcedureTheDataLayerCallsTakesItsParameters()
        ' Procedure name to its declared parameters, in declaration order, which the positional
        ' checks below rely on.
        Dim procs = Statements("database_scripts", "procedures").OfType(Of CreateProcedureStatement).ToDictionary(Function(p) p.ProcedureReference.Name.BaseIdentifier.Value, Function(p) p.Parameters, StringComparer.OrdinalIgnoreCase)
        Dim faults As New List(Of String)
        Dim sites = DataLayerCalls()
        ' A floor on the number of call sites found, so a scanner pattern that stops matching
        ' cannot pass by finding nothing.
        Assert.True(sites.Count > 150)
        For Each site In sites
            For Each name In site.Names
                Dim declared As IList(Of ProcedureParameter) = Nothing
                ' A call whose name has no CREATE PROCEDURE is a fault, and the parameter checks
                ' are skipped for that name.
                If Not procs.TryGetValue(name, declared) Then faults.Add(site.Where & ": no procedure " & name) : Continue For
                Dim byName = declared.ToDictionary(Function(p) p.VariableName.Value, StringComparer.OrdinalIgnoreCase)
                For Each p In site.Params
                    ' Each parameter added to a command by name must be declared by the procedure.
                    If Not byName.ContainsKey(p) Then faults.Add(site.Where & ": " & name & " lacks " & p)
                Next
                For Each p In site.Outputs
                    ' Outputs holds every SqlParameter object added in a method where any line
                    ' sets an Output or InputOutput direction; each one the procedure declares
                    ' must be OUTPUT there.
                    If byName.ContainsKey(p) AndAlso byName(p).Modifier <> Microsoft.SqlServer.TransactSql.ScriptDom.ParameterModifier.Output Then faults.Add(site.Where & ": " & name & " " & p & " is not OUTPUT")
                Next
                For Each n In site.OutputPositions
                    ' An EXEC argument marked OUTPUT must fall on an OUTPUT parameter; a position
                    ' past the declared list is left to the count check.
                    If n < declared.Count AndAlso declared(n).Modifier <> Microsoft.SqlServer.TransactSql.ScriptDom.ParameterModifier.Output Then faults.Add(site.Where & ": " & name & " argument " & (n + 1) & " is not OUTPUT")
                Next
                ' Positional is -1 for command sites, so only EXEC sites can send more arguments
                ' than the procedure declares.
                If site.Positional > declared.Count Then faults.Add(site.Where & ": " & name & " takes fewer than " & site.Positional & " arguments")
                ' The parameters not sent: those after the positional arguments for an EXEC, else
                ' those not added by name. Each needs a default: EXEC p @a, @b against p(@x, @y,
                ' @z = 0) leaves only @z, which has one.
                Dim passed = If(site.Positional >= 0, declared.Skip(site.Positional), declared.Where(Function(d) Not site.Params.Contains(d.VariableName.Value, StringComparer.OrdinalIgnoreCase)))
                For Each d In passed
                    If d.Value Is Nothing Then faults.Add(site.Where & ": " & name & " " & d.VariableName.Value & " is not sent and has no default")
                Next
            Next
        Next
        ' All faults are gathered first and reported together, one per line.
        Assert.True(faults.Count = 0, String.Join(vbLf, faults))
    End Sub

    <Fact>
    Public Sub EveryTableColumnAndFunctionTheInlineSqlNamesIsCreated()
        Dim columns = TableColumns()
        Dim functions = Statements("database_scripts", "udf_functions").OfType(Of CreateFunctionStatement).Select(Function(f) f.Name.BaseIdentifier.Value)
        Dim wantTables As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim wantFunctions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Keywords that can follow a table name, so they are not taken as its alias.
        Dim sqlWords As New HashSet(Of String)({"where", "on", "set", "join", "left", "inner", "cross", "outer", "order", "group", "select", "values", "with", "union"}, StringComparer.OrdinalIgnoreCase)
        Dim missingColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim numbers = NumberColumns()
        Dim textInNumbers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim checkText = Sub(table As String, column As String, value As String)
                            ' A value written as quoted text, with an optional N prefix. Text that
                            ' reads as a decimal, such as '12', converts and is let through.
                            Dim text = Regex.Match(value.Trim(), "^N?'([^']*)'$")
                            If text.Success AndAlso numbers.ContainsKey(table) AndAlso numbers(table).Contains(column) AndAlso Not Decimal.TryParse(text.Groups(1).Value, Nothing) Then textInNumbers.Add(table & "." & column & " " & value.Trim())
                        End Sub
        Dim ambiguous As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' A column that an UPDATE adds to itself (Used=Used+@x) stays NULL once NULL: it needs a
        ' DEFAULT, or each INSERT into its table (data layer, procedures, seed rows) writes it.
        Dim inserts = New Regex("\binsert\s+(?:into\s+)?(?:dbo\.)?([a-z]\w*_\w*|\{\w+\})\s*\(([^)]*)\)", RegexOptions.IgnoreCase)
        ' The SET list runs up to WHERE, FROM or the end of the run.
        Dim updates = New Regex("\bupdate\s+([a-z]\w*_\w*|\{\w+\})\s+set\s+(.*?)(?=\bwhere\b|\bfrom\b|$)", RegexOptions.IgnoreCase)
        ' INSERT column lists from the procedures and seed scripts; the data layer's own lists are
        ' added file by file below.
        Dim insertLists = {"procedures", "defaultaccountdata", "defaultproductiondata"}.SelectMany(Function(n) inserts.Matches(Script("database_scripts", n)).Cast(Of Match)).
            Select(Function(m) Tuple.Create(m.Groups(1).Value, m.Groups(2).Value)).ToList()
        ' table.column pairs that some UPDATE adds to themselves.
        Dim addedTo As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each file In DataLayerFiles()
            ' The table variables the file's SQL declares, with their columns.
            Dim declared As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
            For Each run In LiteralRuns(file)
                ' A first pass over every run of the file collects DECLARE @t TABLE, so a later
                ' run can use it. The pattern allows one level of nested parentheses, as in
                ' decimal(19,4).
                For Each m As Match In Regex.Matches(run, "\bdeclare\s+(@\w+)\s+table\s*\(((?:[^()]|\([^()]*\))*)\)", RegexOptions.IgnoreCase)
                    ' A column name is a word at the start or after a comma, followed by a type
                    ' word: (ID int, Amt decimal(19,4)) gives ID and Amt, since ,4 starts with a
                    ' digit.
                    declared(m.Groups(1).Value) = New HashSet(Of String)(Regex.Matches(m.Groups(2).Value, "(?:^|,)\s*([a-z]\w*)\s+[a-z]", RegexOptions.IgnoreCase).Cast(Of Match).Select(Function(c) c.Groups(1).Value), StringComparer.OrdinalIgnoreCase)
                Next
            Next
            For Each run In LiteralRuns(file)
                ' A run that parses whole: a bare column name is a column of a table the statement reads.
                Dim errors As IList(Of ParseError) = Nothing
                ' Runs holding a {name} placeholder or a fragment of a statement usually fail to
                ' parse; they skip only the bare-name check, not the regex checks below.
                Dim parsed = New TSql160Parser(False).Parse(New StringReader(run), errors)
                If errors.Count = 0 Then missingColumns.UnionWith(BareNameFaults(parsed, columns))
                ' A bare column that two of a SELECT's sources hold is ambiguous, and the batch
                ' fails (a select list with a subquery is not read).
                For Each part In Regex.Split(run, "\bselect\b", RegexOptions.IgnoreCase).Skip(1)
                    ' The part is cut at the first closing parenthesis that leaves its own level,
                    ' where an enclosing subquery ends. A select list holding a subquery leaves
                    ' the outer part with no FROM, so it is skipped below.
                    Dim depth = 0, cut = part.Length
                    For k = 0 To part.Length - 1
                        depth += If(part(k) = "("c, 1, If(part(k) = ")"c, -1, 0))
                        If depth < 0 Then cut = k : Exit For
                    Next
                    Dim query = part.Substring(0, cut)
                    Dim fromAt = Regex.Match(query, "\bfrom\b", RegexOptions.IgnoreCase)
                    If Not fromAt.Success Then Continue For
                    ' Sources are the FROM and JOIN targets after the first FROM. Each maps to a
                    ' declared table variable's columns, else a script table's, else Nothing.
                    Dim sources = Regex.Matches(query.Substring(fromAt.Index), "\b(?:from|join)\s+(?:dbo\.)?(@?\w+)", RegexOptions.IgnoreCase).Cast(Of Match).
                        Select(Function(s) If(declared.ContainsKey(s.Groups(1).Value), declared(s.Groups(1).Value), If(columns.ContainsKey(s.Groups(1).Value), columns(s.Groups(1).Value), Nothing))).ToList()
                    ' A single source cannot be ambiguous, and an unknown source might hold the
                    ' name, so both cases are skipped.
                    If sources.Count < 2 OrElse sources.Contains(Nothing) Then Continue For
                    ' Blanks out string literals, prefixed names (a.b, a.[b]), bracketed names, AS
                    ' aliases and function names with their parenthesis, leaving the select list's
                    ' bare words.
                    Dim bare = Regex.Replace(query.Substring(0, fromAt.Index), "'[^']*'|\w+\.\[?\w+\]?|\[[^\]]*\]|\bas\s+\w+|\w+\s*\(", " ", RegexOptions.IgnoreCase)
                    For Each w As Match In Regex.Matches(bare, "\b[a-z]\w*", RegexOptions.IgnoreCase)
                        ' A word that more than one source holds is ambiguous; the fault records
                        ' only the file name and the word.
                        If sources.Where(Function(s) s.Contains(w.Value)).Count() > 1 Then ambiguous.Add(Path.GetFileName(file) & ": " & w.Value)
                    Next
                Next
                ' Tables named after FROM, JOIN, INTO, UPDATE, DELETE or INSERT, limited to
                ' underscore-form names so aliases and keywords are not counted.
                For Each m As Match In Regex.Matches(run, "\b(?:from|join|into|update|delete|insert)\s+(?:dbo\.)?([a-z]\w*_\w*)", RegexOptions.IgnoreCase)
                    wantTables.Add(m.Groups(1).Value)
                Next
                ' Any dbo.name( is taken as a call to a script function.
                For Each m As Match In Regex.Matches(run, "\bdbo\.(\w+)\s*\(", RegexOptions.IgnoreCase)
                    wantFunctions.Add(m.Groups(1).Value)
                Next
                ' alias.Column, with the alias taken from "from|join|update|into table alias" in the same run;
                ' a table named at run time ({name}) stands for each table that name hands out.
                ' An alias that names several tables in one run (two Selects, both "oe") is read as the
                ' table named in the reference's own Select, else in the next, else in the last before.
                Dim aliases As New List(Of Tuple(Of String, String, Integer))
                ' Each table maps to itself and, when followed by a word that is not a keyword, to
                ' that word as an alias; the match position lets the same alias be told apart in
                ' two SELECTs.
                For Each m As Match In Regex.Matches(run, "\b(?:from|join|update|into)\s+(?:dbo\.)?([@#]?[a-z]\w*|\{\w+\})(?:\s+(?:as\s+)?([a-z]\w*))?", RegexOptions.IgnoreCase)
                    aliases.Add(Tuple.Create(m.Groups(1).Value, m.Groups(1).Value, m.Index))
                    If m.Groups(2).Success AndAlso Not sqlWords.Contains(m.Groups(2).Value) Then aliases.Add(Tuple.Create(m.Groups(2).Value, m.Groups(1).Value, m.Index))
                Next
                Dim selects = Regex.Matches(run, "\bselect\b", RegexOptions.IgnoreCase).Cast(Of Match).Select(Function(x) x.Index).ToList()
                ' The position of the last SELECT at or before a point, or -1 before any SELECT;
                ' two references in the same segment belong to the same SELECT.
                Dim segment = Function(at As Integer) selects.Where(Function(x) x <= at).DefaultIfEmpty(-1).Max()
                Dim aliasTable = Function(name As String, at As Integer) As String
                                     Dim named = aliases.Where(Function(a) String.Equals(a.Item1, name, StringComparison.OrdinalIgnoreCase)).ToList()
                                     If named.Count = 0 Then Return Nothing
                                     Dim own = named.Where(Function(a) segment(a.Item3) = segment(at)).ToList()
                                     ' The choice is an entry in the reference's own segment, else
                                     ' the first entry after the reference, else the last. So an
                                     ' oe used in two SELECTs resolves to the table its own SELECT
                                     ' names.
                                     Return If(own.FirstOrDefault(), If(named.FirstOrDefault(Function(a) a.Item3 > at), named.Last())).Item2
                                 End Function
                ' The columns INSERT lists and UPDATE ... SET write.
                Dim written = inserts.Matches(run).Cast(Of Match).
                    SelectMany(Function(m) m.Groups(2).Value.Split(","c).Select(Function(c) Tuple.Create(m.Groups(1).Value, c.Trim().Trim("["c, "]"c)))).
                    Concat(updates.Matches(run).Cast(Of Match).
                    SelectMany(Function(m) Regex.Matches(m.Groups(2).Value, "(?:^|,)\s*\[?(\w+)\]?\s*=").Cast(Of Match).Select(Function(c) Tuple.Create(m.Groups(1).Value, c.Groups(1).Value))))
                ' A {name} expands to the literal table names TableNamesOf finds for it, and only
                ' tables the script creates are kept, so an unknown name is never judged.
                Dim tablesOf = Function(t As String) If(t.StartsWith("{"), TableNamesOf(file, t.Trim("{"c, "}"c)), {t}).Where(Function(x) columns.ContainsKey(x))
                ' PostInvoiceBankPayment's Discount update names journalTableSelect, whose note tables
                ' ("cn", "dn") its callers, passing "sj" or "pj", never reach.
                written = written.Where(Function(x) Not (x.Item1 = "{journalTableSelect}" AndAlso x.Item2 = "Discount"))
                ' Only plain one-word columns are checked; an entry holding an expression or
                ' spaces is passed over.
                For Each w In written.Where(Function(x) Regex.IsMatch(x.Item2, "^\w+$"))
                    For Each t In tablesOf(w.Item1).Where(Function(x) Not columns(x).Contains(w.Item2))
                        missingColumns.Add(t & "." & w.Item2)
                    Next
                Next
                For Each m As Match In updates.Matches(run)
                    ' Col = Col + or -, matched through a backreference, and counted only when the
                    ' table has that column.
                    For Each c As Match In Regex.Matches(m.Groups(2).Value, "(?:^|,)\s*(\w+)\s*=\s*\1\s*[-+]", RegexOptions.IgnoreCase)
                        addedTo.UnionWith(tablesOf(m.Groups(1).Value).Where(Function(t) columns(t).Contains(c.Groups(1).Value)).Select(Function(t) t & "." & c.Groups(1).Value))
                    Next
                Next
                For Each m As Match In inserts.Matches(run)
                    ' The data layer's insert lists, with placeholders expanded, join the script
                    ' ones for the start-value check at the end.
                    insertLists.AddRange(tablesOf(m.Groups(1).Value).Select(Function(t) Tuple.Create(t, m.Groups(2).Value)))
                Next
                For Each m As Match In Regex.Matches(run, "\b([a-z]\w*)\.\[?([a-z]\w*)", RegexOptions.IgnoreCase)
                    ' A prefix that resolves to no table, such as a variable or a schema, is
                    ' skipped.
                    Dim table = aliasTable(m.Groups(1).Value, m.Index)
                    If table Is Nothing Then Continue For
                    For Each t In tablesOf(table).Where(Function(x) Not columns(x).Contains(m.Groups(2).Value))
                        missingColumns.Add(t & "." & m.Groups(2).Value)
                    Next
                Next
                ' Text, not a number, that an INSERT writes into a number column or a comparison
                ' sets against one fails to convert.
                For Each m As Match In Regex.Matches(run, "\binsert\s+(?:into\s+)?([a-z]\w*_\w*)\s*\(([^)]*)\)\s*values\s*\(([^)]*)\)", RegexOptions.IgnoreCase)
                    Dim names = m.Groups(2).Value.Split(","c), values = m.Groups(3).Value.Split(","c)
                    If names.Length = values.Length Then
                        For i = 0 To names.Length - 1
                            checkText(m.Groups(1).Value, names(i).Trim().Trim("["c, "]"c), values(i))
                        Next
                    End If
                Next
                ' alias.Column = 'text' or <> 'text', resolved to its table the same way as above.
                For Each m As Match In Regex.Matches(run, "\b([a-z]\w*)\.\[?([a-z]\w*)\]?\s*(?:=|<>)\s*(N?'[^']*')", RegexOptions.IgnoreCase)
                    Dim table = aliasTable(m.Groups(1).Value, m.Index)
                    If table IsNot Nothing Then checkText(table, m.Groups(2).Value, m.Groups(3).Value)
                Next
            Next
            ' Table names handed out as strings (TransactionsDB, rjDB).
            For Each m As Match In Regex.Matches(IO.File.ReadAllText(file), "\bReturn\s+""([a-z]+_\w+)""")
                wantTables.Add(m.Groups(1).Value)
            Next
        Next
        ' A floor, so a regex that stops matching cannot pass by finding no tables.
        Assert.True(wantTables.Count > 100)
        Assert.Empty(wantTables.Except(columns.Keys, StringComparer.OrdinalIgnoreCase))
        ' Exactly eleven distinct dbo functions are called; a new function call changes this
        ' count.
        Assert.Equal(11, wantFunctions.Count)
        Assert.Empty(wantFunctions.Except(functions, StringComparer.OrdinalIgnoreCase))
        Assert.True(missingColumns.Count = 0, String.Join(", ", missingColumns))
        Assert.True(textInNumbers.Count = 0, String.Join(", ", textInNumbers))
        Assert.True(ambiguous.Count = 0, "ambiguous: " & String.Join(", ", ambiguous))
        ' table.column for every column with a DEFAULT constraint.
        Dim defaults = Statements("database_scripts", "tables").OfType(Of CreateTableStatement).SelectMany(Function(t) t.Definition.ColumnDefinitions.
            Where(Function(c) c.DefaultConstraint IsNot Nothing).Select(Function(c) t.SchemaObjectName.BaseIdentifier.Value & "." & c.ColumnIdentifier.Value))
        ' A self-added column has no start value when it has no default and some insert list into
        ' its table lacks it. For example, Used = Used + @x on a table whose INSERT lists only
        ' (ID, Name) is reported.
        Dim unstarted = addedTo.Where(Function(tc) Not defaults.Contains(tc, StringComparer.OrdinalIgnoreCase) AndAlso insertLists.Any(Function(i) tc.StartsWith(i.Item1 & ".", StringComparison.OrdinalIgnoreCase) AndAlso
            Not Regex.IsMatch(i.Item2, "\b" & tc.Split("."c)(1) & "\b", RegexOptions.IgnoreCase)))
        Assert.True(Not unstarted.Any(), "no start value: " & String.Join(", ", unstarted))
    End Sub

    <Fact>
    Public Sub EveryColumnTheScriptsNameExistsInItsTable()
        ' A column a table lacks makes CREATE PROCEDURE or a seed INSERT fail, which stops the script.
        Dim columns = TableColumns()
        Dim faults As New List(Of String)
        For Each proc In {"procedures", "udf_functions", "defaultproductiondata", "defaultaccountdata"}.SelectMany(Function(n) Statements("database_scripts", n))
            ' Nothing for a seed statement, so its faults read with an empty name before the
            ' colon.
            Dim name = If(TryCast(proc, CreateProcedureStatement)?.ProcedureReference.Name, TryCast(proc, CreateFunctionStatement)?.Name)?.BaseIdentifier.Value
            Dim statements As New StatementFinder
            proc.Accept(statements)
            For Each st In statements.Found
                Dim refs As New ReferenceCollector
                st.Accept(refs)
                Dim tableOf As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each t In refs.Tables.Where(Function(x) columns.ContainsKey(x.Item1))
                    ' Maps an alias to its table, and a table with no alias to itself; a repeated
                    ' alias keeps the last table seen.
                    tableOf(If(t.Item2, t.Item1)) = t.Item1
                    If t.Item2 Is Nothing Then tableOf(t.Item1) = t.Item1
                Next
                Dim check = Sub(table As String, column As String)
                                If Not columns(table).Contains(column) Then faults.Add(name & ": " & table & "." & column)
                            End Sub
                ' A prefix that is neither a known table nor an alias of one, such as a variable,
                ' is not checked.
                For Each c In refs.Qualified.Where(Function(x) tableOf.ContainsKey(x.Item1))
                    check(tableOf(c.Item1), c.Item2)
                Next
                For Each c In refs.Written.Where(Function(x) columns.ContainsKey(x.Item1))
                    check(c.Item1, c.Item2)
                Next
                ' A tax table's InvoiceID also holds a note's own ID and the invoice's discount and
                ' bad-debt rows: a statement picking tax rows by it names their SourceID as well.
                If refs.Tables.Any(Function(x) x.Item1 Like "[ps]j_tx_trn") AndAlso refs.Qualified.Any(Function(x) x.Item2 = "InvoiceID") AndAlso
                    Not refs.Qualified.Any(Function(x) x.Item2 = "SourceID") Then faults.Add(name & ": tax rows by InvoiceID alone")
            Next
            ' Reading only the script's tables, a bare name is a column of one of them.
            faults.AddRange(BareNameFaults(proc, columns).Select(Function(f) name & ": " & f))
        Next
        ' Distinct, since nested statements are visited once on their own and again inside their
        ' parent, which can report one fault twice.
        Assert.True(faults.Count = 0, String.Join(vbLf, faults.Distinct()))
    End Sub

    <Fact>
    Public Sub SalesOrderAndInvoiceNumbersAreTakenInTheUpdateThatRaisesTheirCounter()
        ' soGetOrderID, oeGetOrderID and sjGetInvID: a counter read into a variable and written
        ' back by a later UPDATE hands two users asking at the same moment the same number.
        Dim faults As New List(Of String)
        ' The counter columns whose numbers must be taken inside the raising UPDATE.
        Dim counters = {"soCount", "oeCount", "invCount"}
        ' Runs in cpDB.vb that return something AS ID and name a counter; exactly one run per
        ' counter must match, which both the count and Single enforce.
        Dim runs = LiteralRuns(Path.Combine(SourceFolder(), "cpDB.vb")).Where(Function(r) Regex.IsMatch(r, "\bas\s+ID\b", RegexOptions.IgnoreCase) AndAlso counters.Any(Function(c) Regex.IsMatch(r, "\b" & c & "\b", RegexOptions.IgnoreCase))).ToList()
        Assert.Equal(counters.Length, runs.Count)
        For Each c In counters
            Dim run = runs.Single(Function(r) Regex.IsMatch(r, "\b" & c & "\b", RegexOptions.IgnoreCase))
            ' Required shape: UPDATE cmp_dt SET @v = counter = counter + 1, then, before any
            ' semicolon, a SELECT returning that same @v AS ID; the backreference ties the two
            ' together.
            If Not Regex.IsMatch(run, "\bupdate\s+cmp_dt\s+set\s+(@\w+)\s*=\s*" & c & "\s*=\s*" & c & "\s*\+\s*1\b[^;]*?\bselect\b[^;]*\1\s+as\s+ID\b", RegexOptions.IgnoreCase) Then faults.Add(c)
        Next
        Assert.True(faults.Count = 0, String.Join(", ", faults))
    End Sub

    <Fact>
    Public Sub EveryProcedureTheDataLayerFillsFromReturnsRows()
        ' A procedure that a data adapter fills from without a result set hands the screens an
        ' empty DataSet, whose Tables(n) they then index.
        Dim results = Statements("database_scripts", "procedures").OfType(Of CreateProcedureStatement).ToDictionary(
            Function(p) p.ProcedureReference.Name.BaseIdentifier.Value,
            Function(p)
                ' The number of row-returning SELECTs in the body, under ResultSelects' rules.
                Dim found As New ResultSelects
                p.StatementList.Accept(found)
                Return found.Count
            End Function, StringComparer.OrdinalIgnoreCase)
        ' A site counts as filling when its method calls .Fill( anywhere, not only on that
        ' command.
        Dim fills = DataLayerCalls().Where(Function(s) s.Fills).ToList()
        ' A floor, like the one for all call sites.
        Assert.True(fills.Count > 80)
        ' Names the script does not create are not judged here; the parameter test reports them.
        Dim faults = fills.SelectMany(Function(s) s.Names.Where(Function(n) results.ContainsKey(n) AndAlso results(n) = 0).Select(Function(n) s.Where & ": " & n))
        Assert.Empty(faults)
    End Sub

    <Fact>
    Public Sub EveryVariableTheInlineSqlReadsAColumnIntoKeepsItsScale()
        ' A balance of 0.4 read into a decimal(19,0) variable is 0, so a "<>0" guard lets the
        ' account's delete through (GLAccDB.AccountUpdate).
        Dim scales As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For Each t In Statements("database_scripts", "tables").OfType(Of CreateTableStatement)
            For Each c In t.Definition.ColumnDefinitions.Where(Function(x) TypeOf x.DataType Is SqlDataTypeReference AndAlso {SqlDataTypeOption.Decimal, SqlDataTypeOption.Numeric}.Contains(DirectCast(x.DataType, SqlDataTypeReference).SqlDataTypeOption))
                ' The scale is the second type parameter; decimal(19) or a bare decimal has scale
                ' 0, as in SQL Server.
                scales(t.SchemaObjectName.BaseIdentifier.Value & "." & c.ColumnIdentifier.Value) = CInt(If(DirectCast(c.DataType, SqlDataTypeReference).Parameters.ElementAtOrDefault(1)?.Value, "0"))
            Next
        Next
        ' DECLARE @v decimal(p[,s]), numeric or an int type, = (SELECT col FROM table. An int type
        ' leaves group 2 unmatched, so its scale is 0.
        Dim declares = New Regex("\bdeclare\s+(@\w+)\s+(?:(?:decimal|numeric)\s*\(\s*\d+\s*(?:,\s*(\d+)\s*)?\)|(?:big|small|tiny)?int\b)\s*=\s*\(\s*select\s+(\w+)\s+from\s+(?:dbo\.)?(\w+)", RegexOptions.IgnoreCase)
        Dim faults As New List(Of String)
        For Each file In DataLayerFiles()
            For Each run In LiteralRuns(file)
                For Each m As Match In declares.Matches(run)
                    Dim column = m.Groups(4).Value & "." & m.Groups(3).Value
                    Dim scale = If(m.Groups(2).Success, CInt(m.Groups(2).Value), 0)
                    ' A column of scale 4 read into decimal(19,0) or an int is reported, since 4
                    ' is greater than 0.
                    If scales.ContainsKey(column) AndAlso scales(column) > scale Then faults.Add(Path.GetFileName(file) & ": " & m.Groups(1).Value & " rounds " & column)
                Next
            Next
        Next
        Assert.Empty(faults)
    End Sub

    <Fact>
    Public Sub EveryCodeTheProgramFixesHasItsSeedRow()
        ' The values gartara's code classes and the client's role list send, each against the seed
        ' row that names it in a new database: the row stands under that value and reads as the member.
        Dim faults As New List(Of String)
        ' Each code needs a seed row whose id column holds the code's number as text and whose
        ' name agrees with the member. When typeID is given, each row of the table needs a TypeID.
        Dim check = Sub(table As String, idColumn As String, nameColumn As String, typeID As String, codes As IEnumerable(Of KeyValuePair(Of String, Integer)))
                        Dim rows = SeedRows(table).Where(Function(r) typeID Is Nothing OrElse r("TypeID") = typeID).ToList()
                        For Each code In codes
                            Dim row = rows.FirstOrDefault(Function(r) r.ContainsKey(idColumn) AndAlso r(idColumn) = code.Value.ToString())
                            If row Is Nothing Then
                                faults.Add(table & ": no row " & code.Value & " for " & code.Key)
                            ElseIf Not NamesAgree(code.Key, row(nameColumn)) Then
                                faults.Add(table & ": row " & code.Value & " is " & row(nameColumn) & ", the program's " & code.Key)
                            End If
                        Next
                    End Sub
        ' Code classes of shared functions go through SharedValues and enums through EnumValues;
        ' app_lbl_str3 holds two code groups, told apart by TypeID 1 and 3.
        check("gl_trn_types", "CodeID", "CodeName", Nothing, SharedValues(GetType(gartara.Enum2.glTrnTypes)))
        check("inv_trn_ty", "TransactionTypeID", "TransactionType", Nothing, SharedValues(GetType(gartara.Enum2.InventoryTrnTypes)))
        check("oe_ty", "OrderTypeID", "OrderType", Nothing, EnumValues(GetType(gartara.Enum2.SalesOrderTypes)))
        check("inv_loc_ty", "LocationTypeID", "LocationCode", Nothing, EnumValues(GetType(gartara.Enum2.InventoryTypes)))
        check("app_lbl_str3", "CodeID", "Label", "1", EnumValues(GetType(gartara.Enum2.NonStockLocations)))
        check("app_lbl_str3", "CodeID", "Label", "3", EnumValues(GetType(gartara.Enum1.AddressTypes)))
        check("pro_st", "StatusID", "StatusName", Nothing, EnumValues(GetType(gartara.Enum1.QuotationStatus)))
        ' The role IDs for indexes 0 to 2, also used below to decide which roles hold a page.
        Dim roles = Enumerable.Range(0, 3).Select(Function(i) valrevio.UserRolesCache.RoleID(i)).ToList()
        check("us_roles", "RoleID", "RoleName", Nothing, roles.Select(Function(id) New KeyValuePair(Of String, Integer)(valrevio.UserRolesCache.Name(id), id)))
        ' The built-in user holds the role the permission checks let through, under the name the
        ' sign-in window offers a new database.
        Dim admin = SeedRows("us_users").Single(Function(r) r("TypeID") = "1")
        If valrevio.UserRolesCache.Name(CInt(admin("RoleID"))) <> "Administrator" Then faults.Add("us_users: the built-in user has role " & admin("RoleID"))
        If admin("UserName") <> valrevio.My.MySettings.Default.NoCompanyUserName Then faults.Add("us_users: the built-in user is " & admin("UserName") & ", the sign-in offers " & valrevio.My.MySettings.Default.NoCompanyUserName)
        ' Each check of UserPermissions is a page of the role permissions tree, held by a seeded role.
        Dim pages = SeedRows("us_page")
        Dim rolep = SeedRows("us_rolep")
        ' Each public shared Boolean method declared on UserPermissions counts as a check. Its
        ' name must be a us_page Code, and some us_rolep row must give that page's CodeID to one
        ' of the three roles.
        For Each m In GetType(valrevio.UserPermissions).GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.DeclaredOnly).Where(Function(x) x.ReturnType Is GetType(Boolean))
            Dim page = pages.FirstOrDefault(Function(r) r("Code") = m.Name)
            If page Is Nothing Then
                faults.Add("us_page: no row for " & m.Name)
            ElseIf Not rolep.Any(Function(r) r("CodeID") = page("CodeID") AndAlso roles.Contains(CInt(r("RoleID")))) Then
                faults.Add("us_rolep: no role holds " & m.Name)
            End If
        Next
        ' Each caption of CLabels is a row of the Custom Labels tab, under its name, with its default.
        Dim captions = Regex.Matches(IO.File.ReadAllText(Path.Combine(SourceFolder(), "..", "..", "005_valrevio", "src", "CLabels.vb")), "Function (\w+)\(\) As String\s+Return Label\(""(\w+)"", ""([^""]*)""\)").Cast(Of Match).ToList()
        ' Every public shared method must match the pattern, so a caption written in another shape
        ' fails here.
        Assert.Equal(GetType(valrevio.CLabels).GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.DeclaredOnly).Length, captions.Count)
        Dim labels = SeedRows("cmp_clabels")
        For Each c In captions
            ' The function name and the label code it reads must be the same.
            If c.Groups(1).Value <> c.Groups(2).Value Then faults.Add("CLabels." & c.Groups(1).Value & " reads the label " & c.Groups(2).Value)
            ' A seed row must carry the code, the same default text and a TypeID from 1 to 4.
            If Not labels.Any(Function(r) r("Code") = c.Groups(1).Value AndAlso r("LabelD") = c.Groups(3).Value AndAlso {"1", "2", "3", "4"}.Contains(r("TypeID"))) Then faults.Add("cmp_clabels: no row " & c.Groups(1).Value & " " & c.Groups(3).Value)
        Next
        Assert.True(faults.Count = 0, String.Join(vbLf, faults))
    End Sub

    ' ---- reading the seed rows and the code values ----

    ' The rows the seed scripts insert into a table: column name to literal text.
    Private Shared Function SeedRows(table As String) As List(Of Dictionary(Of String, String))
        Dim rows As New List(Of Dictionary(Of String, String))
        For Each ins In {"defaultproductiondata", "defaultaccountdata"}.SelectMany(Function(n) Statements("database_scripts", n)).OfType(Of InsertStatement)
            Dim spec = ins.InsertSpecification
            ' The target must be a named table; another kind of target in a seed script makes the
            ' cast throw.
            If Not String.Equals(DirectCast(spec.Target, NamedTableReference).SchemaObject.BaseIdentifier.Value, table, StringComparison.OrdinalIgnoreCase) Then Continue For
            ' Only INSERT ... VALUES is read; an INSERT ... SELECT in a seed script makes the cast
            ' throw.
            For Each values In DirectCast(spec.InsertSource, ValuesInsertSource).RowValues
                Dim row As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For i = 0 To spec.Columns.Count - 1
                    ' Values are paired with columns by position; a value that is not a literal
                    ' comes out as Nothing.
                    row(spec.Columns(i).MultiPartIdentifier.Identifiers.Last().Value) = LiteralText(values.ColumnValues(i))
                Next
                rows.Add(row)
            Next
        Next
        Return rows
    End Function

    Private Shared Function LiteralText(e As ScalarExpression) As String
        Dim unary = TryCast(e, UnaryExpression)
        ' A negative number parses as a unary minus over a literal: -5 is rebuilt as -5, while a
        ' plus sign adds nothing.
        If unary IsNot Nothing Then Return If(unary.UnaryExpressionType = UnaryExpressionType.Negative, "-", "") & LiteralText(unary.Expression)
        Return TryCast(e, Literal)?.Value
    End Function

    ' The codes a class of shared functions returns (Enum2.glTrnTypes and the like), by function name.
    Private Shared Function SharedValues(t As Type) As IEnumerable(Of KeyValuePair(Of String, Integer))
        ' Calls every public, parameterless shared function declared on the type and converts its
        ' result to an Integer.
        Return t.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.DeclaredOnly).Where(Function(m) m.GetParameters().Length = 0).
            Select(Function(m) New KeyValuePair(Of String, Integer)(m.Name, CInt(m.Invoke(Nothing, Nothing))))
    End Function

    ' An enum's values under the first member declared for each (the others are aliases).
    Private Shared Function EnumValues(t As Type) As IEnumerable(Of KeyValuePair(Of String, Integer))
        ' Fields are grouped by value and the first field returned for each value names it.
        Return t.GetFields(BindingFlags.Public Or BindingFlags.Static).GroupBy(Function(f) CInt(f.GetValue(Nothing))).
            Select(Function(g) New KeyValuePair(Of String, Integer)(g.First().Name, g.Key))
    End Function

    ' A row's name reads as a member when each of its words begins with one of the member's words:
    ' "Opening Balance" for OpeningBal, "Gross Profit" for ProfitLossGrossProfit.
    Private Shared Function NamesAgree(member As String, name As String) As Boolean
        ' The member's words are upper-case runs not followed by a lower-case letter, capitalised
        ' words and digit runs, all lower-cased: OpeningBal gives opening and bal, GLAccount gives
        ' gl and account.
        Dim parts = Regex.Matches(member, "[A-Z]+(?![a-z])|[A-Z]?[a-z]+|[0-9]+").Cast(Of Match).Select(Function(m) m.Value.ToLowerInvariant()).ToList()
        ' Each word of the name, split on spaces and hyphens, must start with one of the parts:
        ' balance starts with bal. An empty name agrees with any member.
        Return name.Split({" "c, "-"c}, StringSplitOptions.RemoveEmptyEntries).All(Function(w) parts.Any(Function(p) w.ToLowerInvariant().StartsWith(p)))
    End Function

    ' ---- reading the data layer's source ----

    Private Class CallSite
        ''' <summary>
        ''' Every procedure name the command may run: several when its text is a variable assigned
        ''' different literals.
        ''' </summary>
        Public Names As New List(Of String)
        ''' <summary>
        ''' Parameter names, each starting with a single @, with duplicates removed at the end.
        ''' </summary>
        Public Params As New List(Of String)
        Public Outputs As New List(Of String)
        ''' <summary>
        ''' -1 for commands built in code; for an EXEC inside SQL text, its count of simple
        ''' arguments.
        ''' </summary>
        Public Positional As Integer = -1
        Public OutputPositions As New List(Of Integer)
        ''' <summary>
        ''' Set when the method calls .Fill( anywhere.
        ''' </summary>
        Public Fills As Boolean
        ''' <summary>
        ''' file:line of the command, or the file name followed by EXEC for an EXEC in SQL text.
        ''' </summary>
        Public Where As String
    
    End Class

    Private Shared Function SourceFolder() As String
        ' CodeBase is a URI; LocalPath turns it into a file path.
        Dim dir = New DirectoryInfo(Path.GetDirectoryName(New Uri(GetType(SqlScriptTests).Assembly.CodeBase).LocalPath))
        ' Climbs parent folders until one holds 001_dlsp1/src.
        Do Until Directory.Exists(Path.Combine(dir.FullName, "001_dlsp1", "src"))
            dir = dir.Parent
        Loop
        Return Path.Combine(dir.FullName, "001_dlsp1", "src")
    End Function

    Private Shared Function DataLayerFiles() As IEnumerable(Of String)
        ' The OLE DB layer and the second contracts copy send nothing to SQL Server.
        Dim notDataLayer = {"DB.vb", "Settings.vb", "serviceDataContracts.vb", "Anypar.vb"}
        ' Files are left out by name alone, in whatever folder they sit.
        Return Directory.GetFiles(SourceFolder(), "*.vb").Where(Function(f) Not notDataLayer.Contains(Path.GetFileName(f)))
    End Function

    Private Shared Function CodeLines(file As String) As String()
        ' Drops comments: an apostrophe outside a string literal.
        Return IO.File.ReadAllLines(file).Select(Function(l) Regex.Replace(l, "^((?:[^""']|""[^""]*"")*)'.*$", "$1")).ToArray()
    End Function

    ' The string literals of each statement, literals joined by & or + forming one run, as the
    ' program joins them. A name joined in between (a variable, or a function called on one argument list) stays as {name}.
    Private Shared Iterator Function LiteralRuns(file As String) As IEnumerable(Of String)
        Dim statement = ""
        ' The empty line added at the end flushes the last statement.
        For Each line In CodeLines(file).Concat({""})
            Dim s = line.Trim()
            ' A statement ends when the next line does not start with & and the statement does not
            ' end in &, +, _, a comma or an opening parenthesis. The check runs before the line is
            ' added, so the flushed text excludes it.
            If statement.Length > 0 AndAlso Not s.StartsWith("&") AndAlso Not Regex.IsMatch(statement, "[&+_,(]\s*$") Then
                Dim run As String = Nothing, lastEnd = 0
                ' VB string literals, with a doubled quote kept as it appears.
                For Each m As Match In Regex.Matches(statement, """((?:[^""]|"""")*)""")
                    Dim between = statement.Substring(lastEnd, m.Index - lastEnd)
                    ' Literals joined by & or + extend the current run; other text between them
                    ' starts a new run.
                    If run IsNot Nothing AndAlso Regex.IsMatch(between, "[&+]") Then
                        ' A single name, or a call on one argument list, between two joins becomes
                        ' {name}: "from " & tbl & " where" gives from {tbl} where. A longer
                        ' expression joins with nothing in its place.
                        Dim name = Regex.Match(between, "^\s*[&+]\s*(?:_\s+)?(\w+)\s*(?:\([^()]*\))?\s*[&+]")
                        run &= If(name.Success, " {" & name.Groups(1).Value & "} ", "") & m.Groups(1).Value
                    Else
                        If run IsNot Nothing Then Yield run
                        run = m.Groups(1).Value
                    End If
                    lastEnd = m.Index + m.Length
                Next
                If run IsNot Nothing Then Yield run
                statement = ""
            End If
            statement &= " " & s
        Next
    End Function

    ' The table names a name in the SQL can hand out: the one-word literals the file assigns to it
    ' and, for a function, those its body assigns or returns.
    Private Shared Function TableNamesOf(file As String, name As String) As IEnumerable(Of String)
        ' Comments are stripped first, so a literal in a comment is not counted.
        Dim text = String.Join(vbLf, CodeLines(file))
        Dim literal = "\s*""\s*(\w+)\s*"""
        ' The text between Function name and the next End Function; empty when the name is a
        ' variable, not a function.
        Dim body = Regex.Match(text, "\bFunction\s+" & name & "\b(.*?)\bEnd\s+Function", RegexOptions.IgnoreCase Or RegexOptions.Singleline).Groups(1).Value
        ' name = "word" anywhere in the file, plus any Return "word" or x = "word" inside the
        ' function's body. Names are kept once each, ignoring case.
        Return Regex.Matches(text, "\b" & name & "\s*=" & literal, RegexOptions.IgnoreCase).Cast(Of Match).
            Concat(Regex.Matches(body, "(?:\bReturn|\w+\s*=)" & literal, RegexOptions.IgnoreCase).Cast(Of Match)).
            Select(Function(m) m.Groups(1).Value).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ' Each command a method builds: the procedure names its text may hold (a literal, or the
    ' one-word literals assigned to the variable it is built from) and the parameters added to it.
    Private Shared Function DataLayerCalls() As List(Of CallSite)
        Dim sites As New List(Of CallSite)
        ' x As New, or x = New, SqlCommand or SqlDataAdapter, capturing the variable and the first
        ' argument up to a comma or a closing parenthesis.
        Dim create = New Regex("(\w+)\s*(?:As\s+New|(?:As\s+[\w.]+\s*)?=\s*New)\s+(?:SqlClient\.)?(?:SqlCommand|SqlDataAdapter)\(\s*([^,)]*)", RegexOptions.IgnoreCase)
        Dim commandText = New Regex("(\w+)\.CommandText\s*=\s*(.+)$", RegexOptions.IgnoreCase)
        ' Parameters.Add or AddWithValue with a literal name, directly or through an adapter's
        ' SelectCommand.
        Dim add = New Regex("(\w+)(?:\.SelectCommand)?\.Parameters\.Add(?:WithValue)?\(\s*""([^""]+)""", RegexOptions.IgnoreCase)
        ' Parameters.Add of a variable, paired below with the last New SqlParameter name seen in
        ' the method.
        Dim addObject = New Regex("(\w+)\.Parameters\.Add\((\w+)\)")
        Dim arg = "\s*(?:@\w+(?:\s+OUTPUT)?|'[^']*'|-?\d+)\s*"
        ' EXEC name followed by arguments that are each a variable (optionally OUTPUT), quoted
        ' text or an integer; the match stops at the first argument of another shape.
        Dim exec = New Regex("\bexec(?:ute)?\s+(\w+)((?:" & arg & ",)*" & arg & ")?", RegexOptions.IgnoreCase)
        For Each file In DataLayerFiles()
            Dim lines = CodeLines(file)
            Dim start = -1
            For i = 0 To lines.Length - 1
                ' A method starts at a Function or Sub header and ends at the next End Function or
                ' End Sub line.
                If start < 0 AndAlso Regex.IsMatch(lines(i), "^\s*(?:(?:Public|Private|Friend|Protected|Shared|Overloads|Overrides)\s+)*(?:Function|Sub)\s+\w+", RegexOptions.IgnoreCase) Then start = i
                If start < 0 OrElse Not Regex.IsMatch(lines(i), "^\s*End\s+(?:Function|Sub)\b", RegexOptions.IgnoreCase) Then Continue For
                Dim body = lines.Skip(start).Take(i - start + 1).ToArray()
                Dim current As New Dictionary(Of String, CallSite)(StringComparer.OrdinalIgnoreCase)
                Dim lastParameter As String = Nothing
                ' Judged once for the whole method, so every object-added parameter of that method
                ' counts as output when any line sets an output direction.
                Dim hasOutput = body.Any(Function(l) Regex.IsMatch(l, "Direction\s*=\s*ParameterDirection\.(?:Input)?Output"))
                Dim fills = body.Any(Function(l) l.Contains(".Fill("))
                For k = 0 To body.Length - 1
                    ' 1-based line number within the file.
                    Dim where = Path.GetFileName(file) & ":" & (start + k + 1)
                    Dim starts = create.Matches(body(k)).Cast(Of Match).Select(Function(m) Tuple.Create(m.Groups(1).Value, m.Groups(2).Value)).ToList()
                    Dim ct = commandText.Match(body(k))
                    If ct.Success Then starts.Add(Tuple.Create(ct.Groups(1).Value, ct.Groups(2).Value))
                    For Each c In starts
                        Dim site As New CallSite With {.Where = where, .Names = ProcedureNames(c.Item2.Trim(), body), .Fills = fills}
                        ' The latest site for each variable, so later Parameters.Add lines attach
                        ' to the command currently held in that variable.
                        current(c.Item1) = site
                        ' A site is listed only when it names a procedure; a command built from
                        ' inline SQL has no names.
                        If site.Names.Count > 0 Then sites.Add(site)
                    Next
                    Dim commandSite As CallSite = Nothing
                    For Each m As Match In add.Matches(body(k))
                        ' The name is normalised to a single leading @ whether the source wrote it
                        ' with one or without.
                        If current.TryGetValue(m.Groups(1).Value, commandSite) Then commandSite.Params.Add("@" & m.Groups(2).Value.Trim().TrimStart("@"c))
                    Next
                    Dim np = Regex.Match(body(k), "New SqlParameter\(""(@\w+)""")
                    If np.Success Then lastParameter = np.Groups(1).Value
                    Dim ao = addObject.Match(body(k))
                    If ao.Success AndAlso lastParameter IsNot Nothing AndAlso current.TryGetValue(ao.Groups(1).Value, commandSite) Then
                        commandSite.Params.Add(lastParameter)
                        If hasOutput Then commandSite.Outputs.Add(lastParameter)
                    End If
                Next
                ' Reset so the next header starts a new method.
                start = -1
            Next
            ' EXEC statements inside SQL text become positional sites.
            For Each run In LiteralRuns(file)
                For Each m As Match In exec.Matches(run)
                    ' An EXEC with no arguments has an empty group and gives zero arguments.
                    Dim args = If(m.Groups(2).Value.Trim() = "", New String() {}, m.Groups(2).Value.Split(","c))
                    sites.Add(New CallSite With {.Where = Path.GetFileName(file) & " EXEC", .Names = New List(Of String) From {m.Groups(1).Value}, .Positional = args.Length,
                        .OutputPositions = Enumerable.Range(0, args.Length).Where(Function(n) args(n).Trim().EndsWith("OUTPUT", StringComparison.OrdinalIgnoreCase)).ToList()})
                Next
            Next
        Next
        For Each s In sites
            ' The same parameter added in several branches of a method is counted once.
            s.Params = s.Params.Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        Next
        Return sites
    End Function

    Private Shared Function ProcedureNames(arg As String, body As String()) As List(Of String)
        ' A quoted one-word literal names the procedure directly.
        Dim literal = Regex.Match(arg, "^""\s*(\w+)\s*""$")
        If literal.Success Then Return New List(Of String) From {literal.Groups(1).Value}
        ' Anything other than a bare identifier, such as inline SQL or an expression, gives no
        ' names.
        If Not Regex.IsMatch(arg, "^\w+$") Then Return New List(Of String)
        ' The one-word literals assigned to that variable anywhere in the method: sp = "a" in one
        ' branch and sp = "b" in another give both.
        Dim assigned = New Regex("\b" & arg & "\s*(?:As\s+String\s*)?=\s*""\s*(\w+)\s*""\s*(?:$|Then|Else|End|:)", RegexOptions.IgnoreCase)
        Return body.SelectMany(Function(l) assigned.Matches(l).Cast(Of Match)).Select(Function(m) m.Groups(1).Value).ToList()
    End Function
    ' The statements that send rows back: SELECTs that neither set variables nor feed an INSERT or
    ' a cursor.
    Private Class ResultSelects
        Inherits TSqlFragmentVisitor
        Public Count As Integer
        ''' <summary>
        ''' Not calling the base stops the walk here, so a SELECT's subqueries are never counted,
        ''' while SELECTs inside IF or BEGIN blocks are still reached.
        ''' </summary>
        Public Overrides Sub ExplicitVisit(node As SelectStatement)
            Dim query = node.QueryExpression
            ' For a UNION or similar, the leftmost query decides whether rows come back.
            Do While TypeOf query Is BinaryQueryExpression
                query = DirectCast(query, BinaryQueryExpression).FirstQueryExpression
            Loop
            Dim spec = TryCast(query, QuerySpecification)
            ' Counted when there is no INTO, the query is a plain specification and no element
            ' assigns a variable.
            If node.Into Is Nothing AndAlso spec IsNot Nothing AndAlso Not spec.SelectElements.OfType(Of SelectSetVariable).Any() Then Count += 1
        End Sub
        ''' <summary>
        ''' Empty overrides stop the walk, so INSERT ... SELECT and cursor SELECTs are never
        ''' counted.
        ''' </summary>
        Public Overrides Sub ExplicitVisit(node As InsertStatement)
        End Sub
        Public Overrides Sub ExplicitVisit(node As DeclareCursorStatement)
        End Sub
    End Class

    ' Every SELECT block (subqueries too) and every INSERT, UPDATE and DELETE.
    Private Class StatementFinder
        Inherits TSqlFragmentVisitor
        Public Found As New List(Of TSqlFragment)
        ''' <summary>
        ''' Visit, unlike ExplicitVisit, still walks the children, so a nested query is found both
        ''' on its own and inside its parent.
        ''' </summary>
        Public Overrides Sub Visit(node As QuerySpecification)
            Found.Add(node)
        End Sub
        Public Overrides Sub Visit(node As InsertSpecification)
            Found.Add(node)
        End Sub
        Public Overrides Sub Visit(node As UpdateSpecification)
            Found.Add(node)
        End Sub
        Public Overrides Sub Visit(node As DeleteSpecification)
            Found.Add(node)
        End Sub
    End Class

    ' The tables a statement reads (name, alias), the columns it names with a prefix, the columns
    ' it writes (INSERT column lists, UPDATE ... SET targets) and its bare column names.
    Private Class ReferenceCollector
        Inherits TSqlFragmentVisitor
        ''' <summary>
        ''' (table, alias) pairs, with an alias of Nothing when none is given; a subquery's tables
        ''' count for the statement that holds it.
        ''' </summary>
        Public Tables As New List(Of Tuple(Of String, String))
        ''' <summary>
        ''' (prefix, column) pairs, taken from two-part names only.
        ''' </summary>
        Public Qualified As New List(Of Tuple(Of String, String))
        Public Written As New List(Of Tuple(Of String, String))
        Public Bare As New List(Of String)
        Public OutputNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Set by any source whose columns the table map cannot know.
        ''' </summary>
        Public OtherSources As Boolean
        Public Overrides Sub Visit(node As NamedTableReference)
            Tables.Add(Tuple.Create(node.SchemaObject.BaseIdentifier.Value, node.Alias?.Value))
        End Sub
        Public Overrides Sub Visit(node As QueryDerivedTable)
            OtherSources = True
        End Sub
        Public Overrides Sub Visit(node As VariableTableReference)
            OtherSources = True
        End Sub
        Public Overrides Sub Visit(node As SchemaObjectFunctionTableReference)
            OtherSources = True
        End Sub
        Public Overrides Sub Visit(node As InlineDerivedTable)
            OtherSources = True
        End Sub
        Public Overrides Sub Visit(node As SelectScalarExpression)
            If node.ColumnName IsNot Nothing Then OutputNames.Add(node.ColumnName.Value)
        End Sub
        Public Overrides Sub Visit(node As ColumnReferenceExpression)
            Dim ids = node.MultiPartIdentifier?.Identifiers
            If ids Is Nothing Then Return
            ' Three-part and longer names are not recorded at all.
            If ids.Count = 2 Then Qualified.Add(Tuple.Create(ids(0).Value, ids(1).Value))
            ' Only regular columns count, which leaves out * and the other special column types.
            If ids.Count = 1 AndAlso node.ColumnType = ColumnType.Regular Then Bare.Add(ids(0).Value)
        End Sub
        Public Overrides Sub Visit(node As InsertSpecification)
            Dim target = TryCast(node.Target, NamedTableReference)
            If target Is Nothing Then Return
            For Each c In node.Columns
                ' An INSERT into a table variable or another target that is not a named table
                ' records nothing.
                Written.Add(Tuple.Create(target.SchemaObject.BaseIdentifier.Value, c.MultiPartIdentifier.Identifiers.Last().Value))
            Next
        End Sub
        Public Overrides Sub Visit(node As UpdateSpecification)
            Dim target = TryCast(node.Target, NamedTableReference)
            If target Is Nothing Then Return
            ' SET clauses that assign only a variable have no Column and are passed over.
            For Each a In node.SetClauses.OfType(Of AssignmentSetClause).Where(Function(x) x.Column IsNot Nothing)
                Written.Add(Tuple.Create(target.SchemaObject.BaseIdentifier.Value, a.Column.MultiPartIdentifier.Identifiers.Last().Value))
            Next
        End Sub
    End Class
End Class
