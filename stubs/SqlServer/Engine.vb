' A stand-in for SQL Server: runs the site's T-SQL on SQLite, rewriting what SQLite does not take
' and running stored procedures' bodies itself.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Enum ColType
    Int
    Bit
    DateTime
    NVarChar
End Enum

Public Class Result
    Public Names As New List(Of String)
    Public Types As New List(Of ColType)
    Public Rows As New List(Of Object())
    Public IsQuery As Boolean
    Public Count As Integer
End Class

Public Class Engine
    Private ReadOnly Db As SqliteConnection
    Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private Shared ReadOnly Literal As New Regex("'(?:[^']|'')*'")
    Private Shared ReadOnly StatementStart As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"DECLARE", "SET", "IF", "SELECT", "BEGIN", "END", "ELSE"}

    Public Sub New(ByVal File As String)
        Db = New SqliteConnection("Data Source=" & File)
        Db.Open()
        Run("CREATE TABLE IF NOT EXISTS StandInProcedures(Name TEXT PRIMARY KEY COLLATE NOCASE, Params TEXT, Body TEXT)", Nothing)
    End Sub

    ' A batch: one statement, or a CREATE PROCEDURE to keep.
    Public Function Execute(ByVal Sql As String, ByVal Params As Dictionary(Of String, Object)) As List(Of Result)
        SyncLock Db
            Dim m As Match = Regex.Match(Sql, "^\s*CREATE\s+PROC(?:EDURE)?\s+(\w+)\s*(.*?)\bAS\b(.*)$", Opts)
            If m.Success Then
                If Run("SELECT Name FROM StandInProcedures WHERE Name = @n", New Dictionary(Of String, Object) From {{"@n", m.Groups(1).Value}})(0).Rows.Count > 0 Then
                    Throw New Exception("There is already an object named '" & m.Groups(1).Value & "' in the database.")
                End If
                Dim Names As String = String.Join(",", Regex.Matches(m.Groups(2).Value, "@\w+").Select(Function(p) p.Value))
                Return Run("INSERT INTO StandInProcedures(Name, Params, Body) VALUES(@n, @p, @b)", New Dictionary(Of String, Object) From {{"@n", m.Groups(1).Value}, {"@p", Names}, {"@b", m.Groups(3).Value}})
            End If
            Dim Results As List(Of Result) = Run(Rewrite(Sql, 0), Params)
            m = Regex.Match(Sql, "^\s*CREATE\s+TABLE\s+(\w+)", Opts)
            If m.Success Then
                ' SQL Server keeps a BIT at 0 or 1 whatever number is stored in it.
                Dim Bits = Regex.Matches(Sql, "(\w+)\s+BIT\b", RegexOptions.IgnoreCase).Select(Function(b) b.Groups(1).Value & " = (" & b.Groups(1).Value & " <> 0)")
                For Each Verb As String In {"INSERT", "UPDATE"}
                    If Bits.Any() Then Run("CREATE TRIGGER " & m.Groups(1).Value & "Bit" & Verb & " AFTER " & Verb & " ON " & m.Groups(1).Value & " BEGIN UPDATE " & m.Groups(1).Value & " SET " & String.Join(", ", Bits) & " WHERE rowid = NEW.rowid; END", Nothing)
                Next
            End If
            Return Results
        End SyncLock
    End Function

    ' A stored procedure: its body runs statement by statement, its variables bound as parameters.
    Public Function CallProcedure(ByVal Name As String, ByVal Params As Dictionary(Of String, Object)) As List(Of Result)
        SyncLock Db
            Dim Found = Run("SELECT Params, Body FROM StandInProcedures WHERE Name = @n", New Dictionary(Of String, Object) From {{"@n", Name}})(0).Rows
            If Found.Count = 0 Then Throw New Exception("Could not find stored procedure '" & Name & "'.")
            Dim Vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each p As String In CStr(Found(0)(0)).Split(","c, StringSplitOptions.RemoveEmptyEntries)
                Vars(p) = If(Params.ContainsKey(p), Params(p), DBNull.Value)
            Next
            Dim Body As String = CStr(Found(0)(1))
            Dim Tokens As List(Of Match) = Regex.Matches(Body, "'(?:[^']|'')*'|@?\w+|<>|<=|>=|!=|\S").ToList()
            Dim Results As New List(Of Result)
            Dim Position As Integer = 0
            Dim RowCount As Integer = 0
            While Position < Tokens.Count
                RunStatement(Body, Tokens, Position, True, Vars, RowCount, Results)
            End While
            Return Results
        End SyncLock
    End Function

    Private Sub RunStatement(ByVal Body As String, ByVal Tokens As List(Of Match), ByRef i As Integer, ByVal Execute As Boolean, ByVal Vars As Dictionary(Of String, Object), ByRef RowCount As Integer, ByVal Results As List(Of Result))
        Dim Word As String = Tokens(i).Value.ToUpperInvariant()
        i += 1
        Select Case Word
            Case "BEGIN"
                While i < Tokens.Count AndAlso Not Tokens(i).Value.Equals("END", StringComparison.OrdinalIgnoreCase)
                    RunStatement(Body, Tokens, i, Execute, Vars, RowCount, Results)
                End While
                i += 1
            Case "DECLARE"
                ' DECLARE keeps no type and starts the variable at NULL, so a later SET holds
                ' whatever type SQLite hands back. SQL Server instead converts each value assigned
                ' to the variable to its declared type.
                If Execute Then Vars(Tokens(i).Value) = DBNull.Value
                i += 2
            Case "SET"
                If Tokens(i).Value.Equals("ROWCOUNT", StringComparison.OrdinalIgnoreCase) Then
                    i += 1
                    Dim Value As Object = Evaluate(Clause(Body, Tokens, i), Vars, Execute)
                    If Execute Then RowCount = CInt(Value)
                Else
                    Dim Name As String = Tokens(i).Value
                    i += 2
                    Dim Value As Object = Evaluate(Clause(Body, Tokens, i), Vars, Execute)
                    If Execute Then Vars(Name) = Value
                End If
            Case "IF"
                Dim Test As String = "CASE WHEN " & Clause(Body, Tokens, i) & " THEN 1 ELSE 0 END"
                Dim Condition As Boolean = Execute AndAlso CLng(Evaluate(Test, Vars, Execute)) = 1
                RunStatement(Body, Tokens, i, Condition, Vars, RowCount, Results)
                If i < Tokens.Count AndAlso Tokens(i).Value.Equals("ELSE", StringComparison.OrdinalIgnoreCase) Then
                    i += 1
                    RunStatement(Body, Tokens, i, Execute AndAlso Not Condition, Vars, RowCount, Results)
                End If
            Case "SELECT"
                Dim Sql As String = "SELECT " & Clause(Body, Tokens, i)
                If Not Execute Then Exit Sub
                Dim Limit As Integer = If(RowCount > 0, RowCount, 0)
                Dim Assign As Match = Regex.Match(Sql, "^SELECT\s+(@\w+)\s*=\s*(.*)$", Opts)
                If Assign.Success Then
                    Dim Rows = Run(Rewrite("SELECT " & Assign.Groups(2).Value, Limit), Vars)(0).Rows
                    If Rows.Count > 0 Then Vars(Assign.Groups(1).Value) = Rows(Rows.Count - 1)(0)
                Else
                    Results.AddRange(Run(Rewrite(Sql, Limit), Vars))
                End If
            ' Only BEGIN, DECLARE, SET, IF and SELECT run in a procedure body here. Any other
            ' statement, such as INSERT, UPDATE, DELETE, WHILE or RETURN, ends in this error,
            ' while SQL Server runs them.
            Case Else
                Throw New Exception("Incorrect syntax near '" & Word & "'.")
        End Select
    End Sub

    ' The text of a clause: up to the next statement's first word, a CASE's END aside.
    Private Function Clause(ByVal Body As String, ByVal Tokens As List(Of Match), ByRef i As Integer) As String
        Dim First As Integer = i
        Dim Depth As Integer = 0
        While i < Tokens.Count
            Dim Word As String = Tokens(i).Value
            If Word = "(" Then Depth += 1
            If Word = ")" Then Depth -= 1
            If Word.Equals("CASE", StringComparison.OrdinalIgnoreCase) Then Depth += 1
            If Depth = 0 AndAlso StatementStart.Contains(Word) Then Exit While
            If Word.Equals("END", StringComparison.OrdinalIgnoreCase) Then Depth -= 1
            i += 1
        End While
        If i = First Then Return ""
        Return Body.Substring(Tokens(First).Index, Tokens(i - 1).Index + Tokens(i - 1).Length - Tokens(First).Index)
    End Function

    Private Function Evaluate(ByVal Expression As String, ByVal Vars As Dictionary(Of String, Object), ByVal Execute As Boolean) As Object
        If Not Execute Then Return Nothing
        Return Run("SELECT " & Expression, Vars)(0).Rows(0)(0)
    End Function

    ' What SQLite lacks, rewritten outside string literals; Limit > 0 caps the rows as SET ROWCOUNT does.
    Private Function Rewrite(ByVal Sql As String, ByVal Limit As Integer) As String
        Dim Literals As New List(Of String)
        Sql = Literal.Replace(Sql, Function(l)
                                       Literals.Add(l.Value)
                                       Return ChrW(1) & (Literals.Count - 1) & ChrW(1)
                                   End Function)
        Sql = Regex.Replace(Sql, "\bTOP\s+100\s+PERCENT\b", "", Opts)
        Dim Top As Match = Regex.Match(Sql, "^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s+(\d+)\s+", Opts)
        If Top.Success Then
            Sql = Top.Groups(1).Value & Sql.Substring(Top.Length)
            If Limit = 0 OrElse CInt(Top.Groups(2).Value) < Limit Then Limit = CInt(Top.Groups(2).Value)
        End If
        If Limit > 0 Then Sql &= " LIMIT " & Limit
        Sql = Regex.Replace(Sql, "\bINT\s+PRIMARY\s+KEY\s+NOT\s+NULL\s+IDENTITY\b", "INTEGER PRIMARY KEY AUTOINCREMENT NOT NULL", Opts)
        ' SQL Server's default collation compares text without regard to case.
        If Regex.IsMatch(Sql, "^\s*CREATE\s+TABLE\b", Opts) Then Sql = Regex.Replace(Sql, "\b(VARCHAR\s*\(\s*\d+\s*\)|TEXT)", "$1 COLLATE NOCASE", Opts)
        Return Regex.Replace(Sql, ChrW(1) & "(\d+)" & ChrW(1), Function(l) Literals(CInt(l.Groups(1).Value)))
    End Function

    Private Function Run(ByVal Sql As String, ByVal Params As Dictionary(Of String, Object)) As List(Of Result)
        Dim Results As New List(Of Result)
        Using Command As SqliteCommand = Db.CreateCommand()
            Command.CommandText = Sql
            If Params IsNot Nothing Then
                For Each p In Params
                    Command.Parameters.AddWithValue(p.Key, If(p.Value, DBNull.Value))
                Next
            End If
            Using Reader As SqliteDataReader = Command.ExecuteReader()
                Do
                    Dim r As New Result With {.IsQuery = Reader.FieldCount > 0}
                    For c As Integer = 0 To Reader.FieldCount - 1
                        r.Names.Add(Reader.GetName(c))
                    Next
                    Dim Declared As String() = Enumerable.Range(0, Reader.FieldCount).Select(Function(c) Reader.GetDataTypeName(c).ToUpperInvariant()).ToArray()
                    While Reader.Read()
                        Dim Row(Reader.FieldCount - 1) As Object
                        Reader.GetValues(Row)
                        r.Rows.Add(Row)
                    End While
                    For Each c As Integer In Enumerable.Range(0, Reader.FieldCount)
                        r.Types.Add(ColumnType(Declared(c), r.Rows.Select(Function(x) x(c)).FirstOrDefault(Function(v) v IsNot DBNull.Value)))
                    Next
                    r.Count = If(r.IsQuery, r.Rows.Count, Math.Max(Reader.RecordsAffected, 0))
                    Results.Add(r)
                Loop While Reader.NextResult()
            End Using
        End Using
        Return Results
    End Function

    ' From the column's declared type; a computed column's from its first value.
    Private Shared Function ColumnType(ByVal Declared As String, ByVal Sample As Object) As ColType
        ' A column whose declared type names none of these, and whose first value is not a whole
        ' number, goes out as NVarChar text here. A REAL or DECIMAL column is one such; SQL Server
        ' would send a numeric type for it.
        If Declared.Contains("INT") Then Return ColType.Int
        If Declared.Contains("BIT") Then Return ColType.Bit
        If Declared.Contains("DATE") Then Return ColType.DateTime
        If Declared.Contains("CHAR") OrElse Declared.Contains("TEXT") Then Return ColType.NVarChar
        If TypeOf Sample Is Long Then Return ColType.Int
        Return ColType.NVarChar
    End Function

    Public Shared Function ToDate(ByVal Value As Object) As Date
        If TypeOf Value Is Date Then Return Value
        Return Date.Parse(CStr(Value), CultureInfo.GetCultureInfo("en-US"))
    End Function

End Class
