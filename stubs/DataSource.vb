' Stand-in for the host program's database server: ISHDataSource and InsertUpateManager run the
' library's SQL on a SQLite file (Mono.Data.Sqlite). What SQLite lacks of T-SQL is supplied here:
' the RKV schema, dbo.fnGetFileName and isnull. The process-manager client only prints its events.
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace ISH
    Public Class ISHDataSource
        Private Shared s_FunctionsRegistered As Boolean
        Private ReadOnly m_Connection As SqliteConnection

        ''' <summary>
        ''' Opens the database file, which is also the RKV schema. A new file gets every schema
        ''' (*.sql) that ships beside the program.
        ''' </summary>
        Public Sub New(databaseFile As String)
            If Not s_FunctionsRegistered Then
                SqliteFunction.RegisterFunction(GetType(FnGetFileName))
                s_FunctionsRegistered = True
            End If
            Dim isNew = Not File.Exists(databaseFile)
            m_Connection = New SqliteConnection("Data Source=" & databaseFile & ";BinaryGUID=False")
            m_Connection.Open()
            ' Attaching the same file under the name RKV lets table names qualified with RKV.
            ' resolve to this one file's tables, so the RKV schema and the main schema share a
            ' single SQLite database.
            ExcecuteNonQuery("ATTACH DATABASE @file AS RKV", GetNewParameter("@file", databaseFile))
            If isNew Then
                For Each script In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.sql").OrderBy(Function(f) f)
                    ExcecuteNonQuery(File.ReadAllText(script))
                Next
            End If
        End Sub

        Public Function GetNewParameter(name As String, value As Object) As DbParameter
            Return New SqliteParameter(name, If(value, DBNull.Value))
        End Function

        Public Function RunQuery(sql As String, ParamArray parameters As DbParameter()) As DataTable
            Dim table As New DataTable()
            Using adapter As New SqliteDataAdapter(CreateCommand(sql, parameters))
                adapter.Fill(table)
            End Using
            Return table
        End Function

        ''' <summary>The first column of the first row; Nothing for no row or NULL.</summary>
        Public Function GetValue(sql As String, ParamArray parameters As DbParameter()) As Object
            Using command = CreateCommand(sql, parameters)
                Dim value = command.ExecuteScalar()
                Return If(TypeOf value Is DBNull, Nothing, value)
            End Using
        End Function

        Public Function ExcecuteNonQuery(sql As String, ParamArray parameters As DbParameter()) As Integer
            Using command = CreateCommand(sql, parameters)
                Return command.ExecuteNonQuery()
            End Using
        End Function

        Private Function CreateCommand(sql As String, parameters As DbParameter()) As SqliteCommand
            ' SQLite has no isnull and no dbo schema, so T-SQL's isnull( becomes SQLite's ifnull(
            ' and a bracketed [dbo]. prefix is dropped; an unbracketed dbo. prefix reaches SQLite
            ' as written.
            sql = Regex.Replace(sql, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "\[dbo\]\.", "", RegexOptions.IgnoreCase)
            Dim command As New SqliteCommand(sql, m_Connection)
            If parameters IsNot Nothing Then command.Parameters.AddRange(parameters)
            Return command
        End Function

        ''' <summary>dbo.fnGetFileName(path, separator): the part after the last separator.</summary>
        <SqliteFunction(Name:="fnGetFileName", Arguments:=2, FuncType:=FunctionType.Scalar)>
        Private Class FnGetFileName
            Inherits SqliteFunction

            Public Overrides Function Invoke(args As Object()) As Object
                If TypeOf args(0) Is DBNull Then Return DBNull.Value
                Dim path = CStr(args(0))
                ' For ("C:\a\b.dwg", "\") the last separator is at 4, so "b.dwg" comes back; with
                ' no separator LastIndexOf gives -1 and the whole path is returned.
                Return path.Substring(path.LastIndexOf(CStr(args(1)), StringComparison.Ordinal) + 1)
            End Function
        End Class
    End Class
End Namespace

Namespace ISH.BLL
    ''' <summary>Builds one INSERT or UPDATE of a table; every value goes in as a parameter.</summary>
    Public Class InsertUpateManager
        Private ReadOnly m_ds As ISHDataSource
        Private ReadOnly m_Table As String
        Private ReadOnly m_Data As New List(Of KeyValuePair(Of String, Object))
        Private ReadOnly m_Where As New List(Of Tuple(Of String, String, Object))

        Public Sub New(ds As ISHDataSource, tableName As String)
            m_ds = ds
            m_Table = tableName
        End Sub

        Public Sub AddDataParameter(column As String, value As Object)
            m_Data.Add(New KeyValuePair(Of String, Object)(column, value))
        End Sub

        Public Sub AddWhereParameter(column As String, value As Object)
            AddWhereParameter(column, "W" & m_Where.Count, value)
        End Sub

        ''' <summary>A DBNull value is matched with IS NULL.</summary>
        Public Sub AddWhereParameter(column As String, parameterName As String, value As Object)
            m_Where.Add(Tuple.Create(column, "@" & parameterName.TrimStart("@"c), value))
        End Sub

        Public Function PerformInsert() As Integer
            Dim sql = "INSERT INTO " & m_Table & " (" & String.Join(",", m_Data.Select(Function(d) "[" & d.Key & "]")) &
                      ") VALUES (" & String.Join(",", m_Data.Select(Function(d, i) "@D" & i)) & ")"
            Return m_ds.ExcecuteNonQuery(sql, DataParameters().ToArray())
        End Function

        Public Function PerformUpdate() As Integer
            Dim parameters = DataParameters()
            Dim conditions As New List(Of String)
            For Each w In m_Where
                If TypeOf w.Item3 Is DBNull Then
                    conditions.Add("[" & w.Item1 & "] IS NULL")
                Else
                    conditions.Add("[" & w.Item1 & "]=" & w.Item2)
                    parameters.Add(m_ds.GetNewParameter(w.Item2, w.Item3))
                End If
            Next
            Dim sql = "UPDATE " & m_Table & " SET " & String.Join(",", m_Data.Select(Function(d, i) "[" & d.Key & "]=@D" & i)) &
                      If(conditions.Count > 0, " WHERE " & String.Join(" AND ", conditions), "")
            Return m_ds.ExcecuteNonQuery(sql, parameters.ToArray())
        End Function

        Private Function DataParameters() As List(Of DbParameter)
            Return m_Data.Select(Function(d, i) m_ds.GetNewParameter("@D" & i, d.Value)).ToList()
        End Function
    End Class
End Namespace

Namespace ISH.BLL.PM.Parameters
    Public Class MarkupHeaderStateChanged
        Public Sub New(headerUid As String, dwfFiles As String, dwgFiles As String, newState As String, oldState As String, dwgLinks As String)
            Me.HeaderUid = headerUid
            Me.DwfFiles = dwfFiles
            Me.DwgFiles = dwgFiles
            Me.NewState = newState
            Me.OldState = oldState
            Me.DwgLinks = dwgLinks
        End Sub

        Public ReadOnly Property HeaderUid As String
        Public ReadOnly Property DwfFiles As String
        Public ReadOnly Property DwgFiles As String
        Public ReadOnly Property NewState As String
        Public ReadOnly Property OldState As String
        Public ReadOnly Property DwgLinks As String

        Public Overrides Function ToString() As String
            Return OldState & " -> " & NewState & " (" & DwgFiles & " | " & DwfFiles & ")"
        End Function
    End Class
End Namespace

Namespace ISH.PM.Runtime.ClientInterface
    ''' <summary>The process manager's client, with no server: each event is one line on standard output.</summary>
    Public Class PMClient
        Public Shared Sub CreateEvent(ds As ISHDataSource, processName As String, eventName As String, key As String, parameters As Object, userId As Integer)
            Console.WriteLine("PM event " & processName & "/" & eventName & " " & key & ": " & parameters.ToString() & " by " & userId)
        End Sub
    End Class
End Namespace
