' Stands in for the maker's database access libraries CLDBCommon and CoDBCommonLib_x64: an accessor that runs
' the callers' SQL against a SQLite file (Mono.Data.Sqlite), its recordset and its parameter lists.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace CLDBCommon
    Public Enum ESDataTypes
        Cst_dt_string = 0
        dbString = 0
        text = 0
        Cst_dt_number = 1
        num = 1
        Number = 1
        DateTime = 2
    End Enum

    ''' <summary>
    ''' Parameter records: each record maps a parameter index to its column name and value. Setting index 0 on
    ''' a record that already holds it starts the next record, so one list carries a batch of rows.
    ''' </summary>
    Public Class cESParams
        Public ReadOnly Records As New List(Of SortedList(Of Integer, KeyValuePair(Of String, Object)))

        Public Sub SetValue(ByVal index As Integer, ByVal name As String, ByVal value As Object)
            If Records.Count = 0 OrElse (index = 0 AndAlso Records(Records.Count - 1).ContainsKey(0)) Then
                Records.Add(New SortedList(Of Integer, KeyValuePair(Of String, Object)))
            End If
            Records(Records.Count - 1)(index) = New KeyValuePair(Of String, Object)(name, value)
        End Sub
        Public Sub SetText(ByVal index As Integer, ByVal name As String, ByVal value As Object, Optional ByVal isNull As Boolean = False, Optional ByVal p5 As Boolean = False, Optional ByVal p6 As Object = Nothing)
            SetValue(index, name, If(isNull OrElse value Is Nothing OrElse IsDBNull(value), Nothing, CStr(value)))
        End Sub
        Public Sub SetInt(ByVal index As Integer, ByVal name As String, ByVal value As Object, Optional ByVal isNull As Boolean = False, Optional ByVal p5 As Object = Nothing)
            SetValue(index, name, If(isNull OrElse value Is Nothing OrElse IsDBNull(value), Nothing, CObj(CLng(value))))
        End Sub
        Public Sub Clear()
            Records.Clear()
        End Sub
        Public ReadOnly Property count As Integer
            Get
                Return Records.Count
            End Get
        End Property
    End Class

    Public Interface IESRecordset
        Inherits IDisposable
        ReadOnly Property eof As Boolean
        ReadOnly Property rowCount As Integer
        ReadOnly Property fieldCount As Integer
        Function fieldName(ByVal index As Integer) As String
        Function fields(ByVal index As Object, Optional ByVal defaultValue As Object = Nothing) As Object
        Default ReadOnly Property Item(ByVal index As Object, Optional ByVal defaultValue As Object = Nothing) As Object
        Function fieldsInt(ByVal index As Object, Optional ByVal defaultValue As Integer = 0) As Object
        Function fieldsText(ByVal index As Object, Optional ByVal defaultValue As String = "") As String
        Function GetRows(Optional ByVal start As Integer = 0, Optional ByVal count As Integer = 0, Optional ByVal p3 As Boolean = False) As Object(,)
        Sub MoveFirst()
        Sub MoveNext()
        Sub Close()
    End Interface

    Public Interface IDBAccessor
        ReadOnly Property DBMSType As Object
        ReadOnly Property inTrans As Boolean
        ReadOnly Property affectedRows As Object
        Sub BeginTrans()
        Sub CommitTrans()
        Sub RollbackTrans()
        Function ExecQuery(ByVal sql As String, ByVal params As cESParams, Optional ByVal p3 As Object = Nothing) As IESRecordset
        Sub ExecSql(ByVal sql As String, ByVal params As cESParams, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Boolean = False, Optional ByVal p5 As Object = Nothing)
        Function SelectTable(ByVal table As String, ByVal columns As Object, ByVal keys As cESParams, Optional ByVal orderBy As String = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Boolean? = Nothing) As IESRecordset
        Sub InsertTable(ByVal table As String, ByVal values As cESParams, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing)
        Sub UpdateTable(ByVal table As String, ByVal values As cESParams, ByVal keys As cESParams, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As Object = Nothing)
        Sub DeleteTable(ByVal table As String, ByVal keys As cESParams, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing)
    End Interface

    ''' <summary>The rows of a query, read whole; a null field gives the caller's default, or Nothing in GetRows.</summary>
    Public Class ESRecordset
        Implements IESRecordset
        Private ReadOnly m_names As New List(Of String)
        Private ReadOnly m_rows As New List(Of Object())
        Private m_pos As Integer

        Public Sub New(ByVal reader As DbDataReader)
            For i As Integer = 0 To reader.FieldCount - 1
                m_names.Add(reader.GetName(i))
            Next
            While reader.Read()
                Dim row(reader.FieldCount - 1) As Object
                reader.GetValues(row)
                m_rows.Add(row)
            End While
            reader.Close()
        End Sub

        Public ReadOnly Property eof As Boolean Implements IESRecordset.eof
            Get
                Return m_pos >= m_rows.Count
            End Get
        End Property
        Public ReadOnly Property rowCount As Integer Implements IESRecordset.rowCount
            Get
                Return m_rows.Count
            End Get
        End Property
        Public ReadOnly Property fieldCount As Integer Implements IESRecordset.fieldCount
            Get
                Return m_names.Count
            End Get
        End Property
        Public Function fieldName(ByVal index As Integer) As String Implements IESRecordset.fieldName
            Return m_names(index)
        End Function
        Public Function fields(ByVal index As Object, Optional ByVal defaultValue As Object = Nothing) As Object Implements IESRecordset.fields
            Dim i As Integer = If(TypeOf index Is String, m_names.FindIndex(Function(n) String.Equals(n, CStr(index), StringComparison.OrdinalIgnoreCase)), CInt(index))
            If i < 0 Then Throw New IndexOutOfRangeException(CStr(index))
            If eof OrElse IsDBNull(m_rows(m_pos)(i)) Then Return defaultValue
            Return m_rows(m_pos)(i)
        End Function
        Default Public ReadOnly Property Item(ByVal index As Object, Optional ByVal defaultValue As Object = Nothing) As Object Implements IESRecordset.Item
            Get
                Return fields(index, defaultValue)
            End Get
        End Property
        Public Function fieldsInt(ByVal index As Object, Optional ByVal defaultValue As Integer = 0) As Object Implements IESRecordset.fieldsInt
            Return CInt(fields(index, defaultValue))
        End Function
        Public Function fieldsText(ByVal index As Object, Optional ByVal defaultValue As String = "") As String Implements IESRecordset.fieldsText
            Return CStr(fields(index, defaultValue))
        End Function
        ''' <summary>Rows from start as (field, record), as ADO's GetRows gives them; count 0 takes all.</summary>
        Public Function GetRows(Optional ByVal start As Integer = 0, Optional ByVal count As Integer = 0, Optional ByVal p3 As Boolean = False) As Object(,) Implements IESRecordset.GetRows
            ' Unlike ADO's GetRows, which leaves the current record just after the last row it
            ' reads, this stub never moves the position, so eof and fields still refer to the same
            ' record after the call.
            Dim n As Integer = If(count > 0, Math.Min(count, m_rows.Count - start), m_rows.Count - start)
            Dim a(m_names.Count - 1, n - 1) As Object
            For r As Integer = 0 To n - 1
                For f As Integer = 0 To m_names.Count - 1
                    a(f, r) = If(IsDBNull(m_rows(start + r)(f)), Nothing, m_rows(start + r)(f))
                Next
            Next
            Return a
        End Function
        Public Sub MoveFirst() Implements IESRecordset.MoveFirst
            m_pos = 0
        End Sub
        Public Sub MoveNext() Implements IESRecordset.MoveNext
            m_pos += 1
        End Sub
        Public Sub Close() Implements IESRecordset.Close
            m_pos = m_rows.Count
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    ''' <summary>
    ''' Runs SQL on one SQLite file. A local case database opens with the server store attached, so the
    ''' template's metadata in the store is visible to the case's SQL by its plain table and view names.
    ''' An accessor opened on a file while another one holds a transaction there works on that one's
    ''' connection, inside its transaction, as the library's accessors of one process share a database.
    ''' </summary>
    Public Class SqliteAccessor
        Implements IDBAccessor, CoDBCommonLib_x64.IDBAccessor, IDisposable
        Private Shared ReadOnly InTransaction As New Dictionary(Of String, SqliteConnection)
        Private ReadOnly m_conn As SqliteConnection
        Private ReadOnly m_file As String
        Private ReadOnly m_shared As Boolean
        Private m_inTrans As Boolean
        Private m_affected As Integer

        Public Sub New(ByVal file As String, Optional ByVal attachStore As Boolean = False)
            m_file = IO.Path.GetFullPath(file)
            SyncLock InTransaction
                m_shared = InTransaction.TryGetValue(m_file, m_conn)
            End SyncLock
            If m_shared Then Exit Sub
            m_conn = New SqliteConnection("Data Source=" & file)
            m_conn.Open()
            If attachStore Then ExecSql("attach database ? as es", Params(ESIntefaces.DBHelper.StorePath))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not m_shared Then m_conn.Dispose()
        End Sub

        ''' <summary>One parameter record of the values given, in order.</summary>
        Public Shared Function Params(ByVal ParamArray values() As Object) As cESParams
            Params = New cESParams
            For i As Integer = 0 To values.Length - 1
                Params.SetValue(i, "p" & i, values(i))
            Next
        End Function

        Private Function Command(ByVal sql As String, ByVal record As IEnumerable(Of KeyValuePair(Of Integer, KeyValuePair(Of String, Object)))) As SqliteCommand
            Command = m_conn.CreateCommand()
            ' The server's isnull(value, default) is ifnull in SQLite.
            Command.CommandText = Regex.Replace(sql, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
            If record Is Nothing Then Exit Function
            For Each p In record
                Command.Parameters.Add(New SqliteParameter With {.Value = If(p.Value.Value, DBNull.Value)})
            Next
        End Function
        Private Shared Function Rec(ByVal params As cESParams, Optional ByVal i As Integer = 0) As SortedList(Of Integer, KeyValuePair(Of String, Object))
            If params Is Nothing OrElse params.count <= i Then Return New SortedList(Of Integer, KeyValuePair(Of String, Object))
            Return params.Records(i)
        End Function
        Private Shared Function Names(ByVal record As SortedList(Of Integer, KeyValuePair(Of String, Object)), ByVal format As String, ByVal sep As String) As String
            Return String.Join(sep, record.Values.Select(Function(p) String.Format(format, p.Key)))
        End Function
        Private Shared Function Where(ByVal keys As cESParams) As String
            Return If(Rec(keys).Count = 0, "", " where " & Names(Rec(keys), "[{0}]=?", " and "))
        End Function

        Public ReadOnly Property DBMSType As Object Implements IDBAccessor.DBMSType
            Get
                Return ESIntefaces.DBMSTypes.dbmsSQLite
            End Get
        End Property
        Public ReadOnly Property inTrans As Boolean Implements IDBAccessor.inTrans
            Get
                Return m_inTrans
            End Get
        End Property
        Public ReadOnly Property affectedRows As Object Implements IDBAccessor.affectedRows
            Get
                Return m_affected
            End Get
        End Property
        Public Sub BeginTrans() Implements IDBAccessor.BeginTrans
            If m_inTrans OrElse m_shared Then Exit Sub
            Command("begin", Nothing).ExecuteNonQuery()
            m_inTrans = True
            SyncLock InTransaction
                InTransaction(m_file) = m_conn
            End SyncLock
        End Sub
        Public Sub CommitTrans() Implements IDBAccessor.CommitTrans, CoDBCommonLib_x64.IDBAccessor.CommitTrans
            EndTrans("commit")
        End Sub
        Public Sub RollbackTrans() Implements IDBAccessor.RollbackTrans
            EndTrans("rollback")
        End Sub
        Private Sub EndTrans(ByVal sql As String)
            If Not m_inTrans Then Exit Sub
            Command(sql, Nothing).ExecuteNonQuery()
            m_inTrans = False
            SyncLock InTransaction
                InTransaction.Remove(m_file)
            End SyncLock
        End Sub

        Public Function ExecQuery(ByVal sql As String, ByVal params As cESParams, Optional ByVal p3 As Object = Nothing) As IESRecordset Implements IDBAccessor.ExecQuery
            Using cmd = Command(sql, Rec(params))
                Return New ESRecordset(cmd.ExecuteReader())
            End Using
        End Function
        ''' <summary>Runs the statement once for each parameter record (once when there is none); a statement that takes values
        ''' ("?") given a batch of no records runs not at all.</summary>
        Public Sub ExecSql(ByVal sql As String, ByVal params As cESParams, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Boolean = False, Optional ByVal p5 As Object = Nothing) Implements IDBAccessor.ExecSql
            m_affected = 0
            For i As Integer = 0 To If(params IsNot Nothing AndAlso params.count = 0 AndAlso sql.Contains("?"), -1, Math.Max(0, If(params Is Nothing, 0, params.count) - 1))
                Using cmd = Command(sql, Rec(params, i))
                    m_affected += cmd.ExecuteNonQuery()
                End Using
            Next
        End Sub
        Public Function SelectTable(ByVal table As String, ByVal columns As Object, ByVal keys As cESParams, Optional ByVal orderBy As String = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Boolean? = Nothing) As IESRecordset Implements IDBAccessor.SelectTable
            Return ExecQuery("select " & columns & " from " & table & Where(keys) & If(String.IsNullOrEmpty(orderBy), "", " order by " & orderBy), keys)
        End Function
        Public Sub InsertTable(ByVal table As String, ByVal values As cESParams, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing) Implements IDBAccessor.InsertTable
            For Each r In values.Records
                Using cmd = Command("insert into " & table & "(" & Names(r, "[{0}]", ",") & ") values(" & Names(r, "?", ",") & ")", r)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Sub
        Public Sub UpdateTable(ByVal table As String, ByVal values As cESParams, ByVal keys As cESParams, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing, Optional ByVal p6 As Object = Nothing) Implements IDBAccessor.UpdateTable
            Using cmd = Command("update " & table & " set " & Names(Rec(values), "[{0}]=?", ",") & Where(keys), Rec(values).Concat(Rec(keys)))
                m_affected = cmd.ExecuteNonQuery()
            End Using
        End Sub
        Public Sub DeleteTable(ByVal table As String, ByVal keys As cESParams, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Object = Nothing, Optional ByVal p5 As Object = Nothing) Implements IDBAccessor.DeleteTable
            ExecSql("delete from " & table & Where(keys), keys)
        End Sub

        ''' <summary>
        ''' Inserts a table's rows read from the sheet: fldValues(1..n) hold one grid per field named in
        ''' fldNames, (row, 1) for a row table and (1, col) for a column table; the k-th entry becomes rn =
        ''' beginRow + k of the case kk.
        ''' </summary>
        Public Sub BatchInsertForExcel(ByVal LocalName As String, ByVal Style As Integer, ByVal fldNames As String, ByVal fldTypes As String, ByVal kk As String, ByVal beginRow As Integer, ByVal fldValues() As Object, ByVal fldInfos() As Object, ByVal updateAll As Boolean) Implements CoDBCommonLib_x64.IDBAccessor.BatchInsertForExcel
            Dim names() As String = fldNames.Split(","c)
            Dim byRow As Boolean = (Style <> 3) ' 3: a column table
            Dim p As New cESParams
            For k As Integer = 1 To If(byRow, UBound(fldValues(1), 1), UBound(fldValues(1), 2))
                p.SetValue(0, "kk", kk)
                p.SetValue(1, "rn", beginRow + k)
                For i As Integer = 0 To names.Length - 1
                    p.SetValue(i + 2, names(i), If(byRow, fldValues(i + 1)(k, 1), fldValues(i + 1)(1, k)))
                Next
            Next
            InsertTable(LocalName, p)
        End Sub
    End Class

End Namespace

Namespace CoDBCommonLib_x64
    Public Interface IDBAccessor
        Sub BatchInsertForExcel(ByVal LocalName As String, ByVal Style As Integer, ByVal fldNames As String, ByVal fldTypes As String, ByVal kk As String, ByVal beginRow As Integer, ByVal fldValues() As Object, ByVal fldInfos() As Object, ByVal updateAll As Boolean)
        Sub CommitTrans()
    End Interface

    ''' <summary>Opens accessors: the server's one on the store (the address is not dialled), a local one on a case database.</summary>
    Public Class cDBAccessorCreator
        Public Function CreateAccessor(ByVal server As Object, ByVal port As Object, ByVal db As String, ByVal token As Object, ByVal dbmsType As Object, ByVal isLocal As Object, ByVal p7 As Boolean, ByVal sesId As Object, ByVal p9 As String) As IDBAccessor
            Return New CLDBCommon.SqliteAccessor(ESIntefaces.DBHelper.StorePath)
        End Function
        Public Function CreateAccessor_Local(ByVal ConnectionString As String, ByVal p2 As String) As IDBAccessor
            Return ESIntefaces.DBHelper.CreateDba2Local(ConnectionString, p2)
        End Function
    End Class
End Namespace
