' Part of the SQL Server stand-in (see TdsServer.vb): in-memory tables made from the CREATE TABLE
' statements of a schema file, and the statement shapes the program sends, with parameters:
' INSERT INTO t VALUES (...) into a table with an identity column; SELECT * FROM t with or without a
' WHERE of =, AND and BETWEEN; UPDATE t SET ... WHERE ....
Imports System.Globalization
Imports System.Text.RegularExpressions

Public Class SqlColumn
    Public Property Name As String
    ''' <summary>int, float, datetime or nvarchar.</summary>
    Public Property Type As String
    ''' <summary>Characters of an nvarchar column; -1 for nvarchar(max).</summary>
    Public Property Length As Integer
    Public Property Identity As Boolean
End Class

Public Class SqlTable
    Public ReadOnly Columns As New List(Of SqlColumn)
    Public ReadOnly Rows As New List(Of Object())
    ''' <summary>
    ''' Identity values start at 1 and step by 1 whatever IDENTITY(seed, increment) declares, while
    ''' SQL Server uses the declared seed and increment.
    ''' </summary>
    Public NextIdentity As Integer = 1
End Class

Public Class SqlResult
    ''' <summary>Nothing unless the statement returns rows.</summary>
    Public Property Columns As List(Of SqlColumn)
    Public Property Rows As New List(Of Object())
    Public Property Count As Integer
    ''' <summary>The TDS DONE token's command: C1 select, C3 insert, C5 update.</summary>
    Public Property Command As Integer
End Class

''' <summary>A statement the stand-in cannot run; its message goes back to the client as an error.</summary>
Public Class SqlStandInException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class SqlEngine
    Private ReadOnly _tables As New Dictionary(Of String, SqlTable)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Creates a table for each CREATE TABLE statement of the schema text.</summary>
    Public Sub New(schema As String)
        For Each table As Match In Regex.Matches(schema, "create\s+table\s+([\w.\[\]]+)\s*\((.*?)\)\s*;", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim created As New SqlTable
            For Each definition In SplitTopLevel(table.Groups(2).Value)
                Dim column = Regex.Match(definition, "^\[?(\w+)\]?\s+(\w+)(?:\s*\(\s*(\w+)[^)]*\))?(.*)$", RegexOptions.Singleline)
                If Not column.Success OrElse Regex.IsMatch(definition, "^(primary|constraint|unique|foreign)\b", RegexOptions.IgnoreCase) Then Continue For
                Dim length = column.Groups(3).Value
                created.Columns.Add(New SqlColumn With {
                    .Name = column.Groups(1).Value,
                    .Type = column.Groups(2).Value.ToLowerInvariant(),
                    .Length = If(length = "", 0, If(length.ToLowerInvariant() = "max", -1, Integer.Parse(length))),
                    .Identity = column.Groups(4).Value.IndexOf("identity", StringComparison.OrdinalIgnoreCase) >= 0})
            Next
            _tables(TableName(table.Groups(1).Value)) = created
        Next
    End Sub

    ''' <summary>The parts of a list split at the commas outside brackets, trimmed.</summary>
    Private Shared Function SplitTopLevel(text As String) As List(Of String)
        Dim parts As New List(Of String)
        Dim depth = 0, start = 0
        For i = 0 To text.Length - 1
            If text(i) = "("c Then depth += 1
            If text(i) = ")"c Then depth -= 1
            If text(i) = ","c AndAlso depth = 0 Then
                parts.Add(text.Substring(start, i - start).Trim())
                start = i + 1
            End If
        Next
        parts.Add(text.Substring(start).Trim())
        Return parts
    End Function

    ''' <summary>The table's own name without database, schema or brackets.</summary>
    Private Shared Function TableName(name As String) As String
        Return name.Split("."c).Last().Trim("["c, "]"c)
    End Function

    Private Function FindTable(name As String) As SqlTable
        Dim table As SqlTable = Nothing
        If Not _tables.TryGetValue(TableName(name), table) Then Throw New SqlStandInException($"Invalid object name '{name}'.")
        Return table
    End Function

    ''' <summary>Runs one statement with its parameters (names with @, any case).</summary>
    Public Function Execute(sql As String, parameters As IDictionary(Of String, Object)) As SqlResult
        sql = Regex.Replace(sql.Trim().TrimEnd(";"c), "\s+", " ")
        Dim found As Match
        SyncLock _tables
            found = Regex.Match(sql, "^select \* from ([\w.\[\]]+)(?: where (.+))?$", RegexOptions.IgnoreCase)
            If found.Success Then
                Dim table = FindTable(found.Groups(1).Value)
                Dim rows = Matching(table, found.Groups(2).Value, parameters).Select(Function(r) CType(r.Clone(), Object())).ToList()
                Return New SqlResult With {.Columns = table.Columns, .Rows = rows, .Count = rows.Count, .Command = &HC1}
            End If
            found = Regex.Match(sql, "^insert into ([\w.\[\]]+) values ?\((.*)\)$", RegexOptions.IgnoreCase)
            If found.Success Then
                Dim table = FindTable(found.Groups(1).Value)
                ' Values are split at every comma, and each must be a parameter name; SQL Server
                ' also takes literals such as 1 or 'x' here.
                Dim values = found.Groups(2).Value.Split(","c).Select(Function(v) v.Trim()).ToList()
                Dim targets = table.Columns.Where(Function(c) Not c.Identity).ToList()
                If values.Count <> targets.Count Then Throw New SqlStandInException("Column name or number of supplied values does not match table definition.")
                Dim row(table.Columns.Count - 1) As Object
                For i = 0 To table.Columns.Count - 1
                    Dim column = table.Columns(i)
                    If column.Identity Then
                        row(i) = table.NextIdentity
                        table.NextIdentity += 1
                    Else
                        row(i) = ToColumnType(column, Parameter(parameters, values(targets.IndexOf(column))))
                    End If
                Next
                table.Rows.Add(row)
                Return New SqlResult With {.Count = 1, .Command = &HC3}
            End If
            ' A WHERE is required here, while SQL Server also runs UPDATE without one and changes
            ' every row.
            found = Regex.Match(sql, "^update ([\w.\[\]]+) set (.+?) where (.+)$", RegexOptions.IgnoreCase)
            If found.Success Then
                Dim table = FindTable(found.Groups(1).Value)
                Dim assignments = found.Groups(2).Value.Split(","c).Select(Function(a) a.Split("="c)).ToList()
                Dim rows = Matching(table, found.Groups(3).Value, parameters)
                For Each assignment In assignments
                    Dim index = ColumnIndex(table, assignment(0).Trim())
                    Dim value = ToColumnType(table.Columns(index), Parameter(parameters, assignment(1).Trim()))
                    For Each row In rows
                        row(index) = value
                    Next
                Next
                Return New SqlResult With {.Count = rows.Count, .Command = &HC5}
            End If
        End SyncLock
        Throw New SqlStandInException($"The stand-in does not run this statement: {sql}")
    End Function

    Private Shared Function ColumnIndex(table As SqlTable, name As String) As Integer
        Dim index = table.Columns.FindIndex(Function(c) c.Name.Equals(name.Trim("["c, "]"c), StringComparison.OrdinalIgnoreCase))
        If index < 0 Then Throw New SqlStandInException($"Invalid column name '{name}'.")
        Return index
    End Function

    Private Shared Function Parameter(parameters As IDictionary(Of String, Object), name As String) As Object
        Dim value As Object = Nothing
        If Not name.StartsWith("@") OrElse Not parameters.TryGetValue(name, value) Then Throw New SqlStandInException($"Must declare the scalar variable ""{name}"".")
        Return value
    End Function

    ''' <summary>The rows meeting every condition of a WHERE clause of column = @p and column BETWEEN @a AND @b joined by AND.</summary>
    Private Shared Function Matching(table As SqlTable, where As String, parameters As IDictionary(Of String, Object)) As List(Of Object())
        Dim conditions As New List(Of Func(Of Object(), Boolean))
        Do While where <> ""
            Dim condition = Regex.Match(where, "^\[?(\w+)\]? ?(?:= ?(@\w+)|between (@\w+) and (@\w+))(?: and (.+))?$", RegexOptions.IgnoreCase)
            If Not condition.Success Then Throw New SqlStandInException($"The stand-in does not run this condition: {where}")
            Dim index = ColumnIndex(table, condition.Groups(1).Value)
            Dim column = table.Columns(index)
            If condition.Groups(2).Success Then
                Dim value = ToColumnType(column, Parameter(parameters, condition.Groups(2).Value))
                conditions.Add(Function(row) Compare(row(index), value) = 0)
            Else
                Dim low = ToColumnType(column, Parameter(parameters, condition.Groups(3).Value))
                Dim high = ToColumnType(column, Parameter(parameters, condition.Groups(4).Value))
                conditions.Add(Function(row) Compare(row(index), low) >= 0 AndAlso Compare(row(index), high) <= 0)
            End If
            where = condition.Groups(5).Value
        Loop
        Return table.Rows.Where(Function(row) conditions.All(Function(c) c(row))).ToList()
    End Function

    ''' <summary>Compares two values of one column; NULL never compares equal (gives a non-zero result).</summary>
    Private Shared Function Compare(a As Object, b As Object) As Integer
        If a Is Nothing OrElse b Is Nothing Then Return Integer.MinValue
        ' Strings compare ordinally ignoring case, not by the column collation SQL Server would
        ' use, so ordering in BETWEEN can differ.
        If TypeOf a Is String Then Return String.Compare(CStr(a), CStr(b), StringComparison.OrdinalIgnoreCase)
        Return CType(a, IComparable).CompareTo(b)
    End Function

    Private Shared Function ToColumnType(column As SqlColumn, value As Object) As Object
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return Nothing
        Select Case column.Type
            Case "int" : Return Convert.ToInt32(value, CultureInfo.InvariantCulture)
            Case "float" : Return Convert.ToDouble(value, CultureInfo.InvariantCulture)
            Case "datetime" : Return Convert.ToDateTime(value, CultureInfo.InvariantCulture)
            ' There is no length check: by default SQL Server rejects a value longer than an
            ' nvarchar(n) column with a truncation error, while this keeps the whole string.
            Case Else : Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Select
    End Function
End Class
