' Stands in for the core of the maker's data library (ESIntefaces): the connection state, errors, DBHelper
' and the base of every repository. The ES server's store is one SQLite file named by ESData.ini beside this
' library (line "Store=path"; default ESStore\es.db there); the server's files sit in the folder "files" beside it.
Imports System.IO
Imports System.Reflection

Namespace ESIntefaces
    ''' <summary>The signed-in session as the login hands it over.</summary>
    Public Class ESLoginInfo
        Public Property userId As Integer
        Public Property sesId As String = ""
        Public Property authToken As String = ""
        Public Property workDir As String = ""
        Public Property feature As Integer
        Public Property loginOk As Boolean
    End Class

    ''' <summary>Where the server is and who is signed in. The server address is kept but never dialled.</summary>
    Public Class CESTypeConnState
        Public Property server As String = ""
        Public Property port As Integer
        Public Property db As String = ""
        Public Property token As String = ""
        Public Property dbmsType As Integer = DBMSTypes.dbmsSQLite
        Public Property isLocal As Integer
        Public Property loginInfo As New ESLoginInfo
    End Class

    Public Class CesError
        Public Property ErrNumber As Integer
        Public Property ErrDescription As String = ""
        Public Property ErrSource As String = ""

        ''' <summary>Takes an exception (number p2 or -1), another CesError, a number with its text, or a text alone.</summary>
        Public Sub SetError(ByVal errInfo As Object, Optional ByVal p2 As Object = Nothing, Optional ByVal errSource As String = "")
            If TypeOf errInfo Is Exception Then
                ErrNumber = If(p2 Is Nothing, -1, CInt(p2))
                ErrDescription = CType(errInfo, Exception).Message
            ElseIf TypeOf errInfo Is CesError Then
                ErrNumber = CType(errInfo, CesError).ErrNumber
                ErrDescription = CType(errInfo, CesError).ErrDescription
            ElseIf IsNumeric(errInfo) Then
                ErrNumber = CInt(errInfo)
                ErrDescription = CStr(If(p2, ""))
            Else
                ErrNumber = -1
                ErrDescription = CStr(errInfo)
            End If
            Me.ErrSource = errSource
        End Sub
        Public Sub Reset()
            ErrNumber = 0
            ErrDescription = ""
            ErrSource = ""
        End Sub
    End Class

    Public Class ESCustomedException
        Inherits Exception
        Public ReadOnly Property Number As Integer
        Public Sub New(ByVal message As String, ByVal number As Integer)
            MyBase.New(message)
            Me.Number = number
        End Sub
    End Class

    Public Class ESBaseObj
        Inherits CesError
    End Class

    Public Module DBDefine
        Public Enum EnumCaxDocType
            None = 0
            SprintProFile = 1
        End Enum
    End Module

    Public Module DBHelper
        Private m_storePath As String
        Private ReadOnly m_ready As New HashSet(Of String)

        ''' <summary>The store's database file: ESData.ini's Store= line, else ESStore\es.db beside this library.</summary>
        Public Property StorePath As String
            Get
                If m_storePath Is Nothing Then
                    Dim dir = Path.GetDirectoryName(New Uri(GetType(DBHelper).Assembly.CodeBase).LocalPath)
                    Dim ini = Path.Combine(dir, "ESData.ini")
                    m_storePath = "ESStore" & Path.DirectorySeparatorChar & "es.db"
                    If File.Exists(ini) Then
                        For Each line In File.ReadAllLines(ini)
                            If line.StartsWith("Store=", StringComparison.OrdinalIgnoreCase) Then m_storePath = line.Substring(6).Trim()
                        Next
                    End If
                    m_storePath = Path.Combine(dir, m_storePath)
                End If
                Return m_storePath
            End Get
            Set(ByVal value As String)
                m_storePath = value
            End Set
        End Property
        ''' <summary>The server's file store: templates, case workbooks, pictures and linked files.</summary>
        Public ReadOnly Property FileStore As String
            Get
                FileStore = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(StorePath)), "files")
                Directory.CreateDirectory(FileStore)
            End Get
        End Property

        ''' <summary>Opens the server's store, creating its schema (Store.sql) the first time.</summary>
        Public Function CreateDba(ByVal cs As CESTypeConnState, Optional ByVal p2 As String = "") As SqliteAccessor
            Dim file = Path.GetFullPath(StorePath)
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            CreateDba = New SqliteAccessor(file)
            If m_ready.Add(file) Then
                Using s = New StreamReader(GetType(DBHelper).Assembly.GetManifestResourceStream("Store.sql"))
                    For Each stmt In s.ReadToEnd().Split(";"c)
                        If stmt.Trim() <> "" Then CreateDba.ExecSql(stmt, Nothing)
                    Next
                End Using
            End If
        End Function
        ''' <summary>Opens a local case database (a SQLite file) with the store attached for the template's metadata.</summary>
        Public Function CreateDba2Local(ByVal ConnectionString As String, Optional ByVal p2 As String = "") As SqliteAccessor
            CreateDba(Nothing).Dispose()
            Return New SqliteAccessor(ConnectionString, True)
        End Function

        ''' <summary>The case's work folder under the session's work folder (the session's own folder for an empty kk).</summary>
        Public Function GetKKWkDir(ByVal cs As CESTypeConnState, ByVal kk As String) As String
            Return Path.Combine(cs.loginInfo.workDir, If(String.IsNullOrEmpty(kk), cs.loginInfo.sesId, kk))
        End Function

        ''' <summary>Takes the next count numbers of the kind from the store's counter; returns the first.</summary>
        Public Function GetSysId(ByVal cs As CESTypeConnState, ByVal kind As CESEnum_SysId, ByVal count As Integer, ByVal p4 As String) As Integer
            Using dba = CreateDba(cs)
                dba.ExecSql("insert or ignore into es_sysid(kind, lastId) values(?, 0)", SqliteAccessor.Params(CInt(kind)))
                dba.ExecSql("update es_sysid set lastId = lastId + ? where kind = ?", SqliteAccessor.Params(count, CInt(kind)))
                Return CInt(dba.ExecQuery("select lastId from es_sysid where kind = ?", SqliteAccessor.Params(CInt(kind))).fields(0)) - count + 1
            End Using
        End Function

        ''' <summary>Joins one column of the remaining rows with sep, leaving the recordset at its end.</summary>
        Public Function LinkFldValue(ByVal rs As IESRecordset, ByVal col As Integer, ByVal sep As String) As String
            Dim values As New List(Of String)
            While Not rs.eof
                values.Add(CStr(rs.fields(col, "")))
                rs.MoveNext()
            End While
            Return String.Join(sep, values)
        End Function

        ''' <summary>Sets a parameter at index (-1: the next one of the current record).</summary>
        Public Sub SetCol(ByVal para As cESParams, ByVal name As String, ByVal value As Object, ByVal dataType As ESDataTypes, Optional ByVal p5 As Boolean = False, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Boolean = False, Optional ByVal index As Integer = -1)
            If index < 0 Then index = If(para.count = 0, 0, para.Records(para.count - 1).Count)
            If dataType = ESDataTypes.Number AndAlso IsNumeric(value) Then value = CDbl(value)
            para.SetValue(index, name, value)
        End Sub
        Public Sub SetColObject(ByVal para As cESParams, ByVal name As String, ByVal value As Object, ByVal dataType As ESDataTypes, Optional ByVal p5 As Boolean = False, Optional ByVal p6 As Object = Nothing, Optional ByVal p7 As Boolean = False, Optional ByVal index As Integer = -1)
            SetCol(para, name, value, dataType, p5, p6, p7, index)
        End Sub

        Public Function EncryptSM4(ByVal text As String, ByVal key As String) As String
            Return SM4.Encrypt(text, key)
        End Function
        Public Function DecryptSM4(ByVal text As String, ByVal key As String) As String
            Return SM4.Decrypt(text, key)
        End Function
    End Module

    ''' <summary>
    ''' The base of every repository: connects to the store (or a local case database) and maps a table's
    ''' rows onto an entity's properties by column name. A failed read leaves ErrNumber/ErrDescription set and
    ''' gives Nothing.
    ''' </summary>
    Public Class ESRepo
        Inherits ESBaseObj
        Protected Dba As IDBAccessor
        Protected ConnState As CESTypeConnState

        Public Sub Connect(ByVal cs As CESTypeConnState, Optional ByVal p2 As String = "", Optional ByVal p3 As String = "", Optional ByVal p4 As String = "")
            ConnState = cs
            Dba = DBHelper.CreateDba(cs, p2)
        End Sub
        Public Sub ConnectLocal(ByVal db As String, Optional ByVal p2 As String = "")
            Dba = DBHelper.CreateDba2Local(db, p2)
        End Sub
        Public ReadOnly Property ErrInfo As CesError
            Get
                Return Me
            End Get
        End Property

        ''' <summary>Sets a new object's properties from the recordset's current row, column by column.</summary>
        Public Shared Function MapRow(ByVal rs As IESRecordset, ByVal target As Object) As Object
            For i As Integer = 0 To rs.fieldCount - 1
                Dim p As PropertyInfo = target.GetType().GetProperty(rs.fieldName(i), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                Dim v As Object = rs.fields(i)
                If p Is Nothing OrElse Not p.CanWrite OrElse v Is Nothing Then Continue For
                Dim t As Type = p.PropertyType
                If t.IsEnum Then
                    v = [Enum].ToObject(t, CInt(v))
                ElseIf t IsNot GetType(Object) AndAlso (t.IsPrimitive OrElse t Is GetType(String)) Then
                    v = Convert.ChangeType(v, t)
                ElseIf t IsNot GetType(Object) Then
                    Continue For
                End If
                p.SetValue(target, v, Nothing)
            Next
            Return target
        End Function

        ''' <summary>Rows of a table (or of any select when sql starts with "select") as items of the list.</summary>
        Protected Function Fill(Of L As {IESList, New})(ByVal table As String, Optional ByVal where As String = "", Optional ByVal orderBy As String = "", Optional ByVal args As Object() = Nothing) As L
            Try
                Reset()
                Dim list As New L
                Dim sql = If(table.StartsWith("select", StringComparison.OrdinalIgnoreCase), table, "select * from " & table) &
                    If(where = "", "", " where " & where) & If(orderBy = "", "", " order by " & orderBy)
                Using rs = Dba.ExecQuery(sql, SqliteAccessor.Params(If(args, New Object() {})))
                    While Not rs.eof
                        list.AddItem(MapRow(rs, Activator.CreateInstance(list.ItemType)))
                        rs.MoveNext()
                    End While
                End Using
                Return list
            Catch ex As Exception
                SetError(ex)
                Return Nothing
            End Try
        End Function
        ''' <summary>The first row of a table that matches, or Nothing with the error "not found".</summary>
        Protected Function One(Of T As New)(ByVal table As String, ByVal where As String, ByVal ParamArray args() As Object) As T
            Dim list = Fill(Of ESList(Of T))(table, where, "", args)
            If list Is Nothing Then Return Nothing
            If list.Count = 0 Then
                SetError(-1, table & ": " & String.Join(",", args.Select(Function(a) CStr(a))) & " not found")
                Return Nothing
            End If
            Return list(0)
        End Function
        ''' <summary>"a in (...)" for a comma list of ids ("" matches everything).</summary>
        Protected Shared Function InList(ByVal column As String, ByVal ids As Object) As String
            Dim s = CStr(If(ids, "")).Trim(","c, " "c)
            If s = "" Then Return "1=1"
            Return column & " in ('" & String.Join("','", s.Split(","c).Select(Function(x) x.Trim().Replace("'", "''"))) & "')"
        End Function
    End Class
End Namespace
