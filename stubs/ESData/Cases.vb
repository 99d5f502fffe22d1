' Stands in for the maker's case services (ESIntefaces): the local case database, the server's file store
' (ESCasePic, PictureSource: SharedState.ServerManager) and rule evaluation (cRuleAgent).
' The cases of a session share one local database, the SQLite file case.db in the session's work folder
' (DBHelper.GetKKWkDir(cs, "")); a case's rows there are keyed by its kk. The store registers each case
' (es_case) and keeps template and case workbooks in its files (es_file kind "tmp" by RtId, "case" by kk).
Imports System.IO
Imports System.Text.RegularExpressions

Namespace ESIntefaces
    Public Module CaseStore
        ''' <summary>
        ''' Readies case kk of template rtId in the session's local database and returns its path (the
        ''' ConnectionString of the case): the case tables (case_pic, case_link, case_dd ...), one data table
        ''' per template table (T(id), or T(id)_0.._2 for a cross table: kk, rn, cn, mark, F(field id)...), and
        ''' the case's saved rows copied from the store, with the stored files of its pictures and links copied to its folder.
        ''' </summary>
        Public Function OpenCaseDb(ByVal cs As CESTypeConnState, ByVal kk As String, ByVal rtId As String) As String
            Dim file = LocalDbPath(cs)
            Dim repo As New ESRtTableRepo
            repo.Connect(cs)
            Dim tables = repo.GetAll(rtId)
            If tables Is Nothing Then Throw New Exception(repo.ErrDescription)
            Using dba = DBHelper.CreateDba2Local(file)
                For Each ddl In CaseTables(tables)
                    dba.ExecSql("create table if not exists main." & ddl, Nothing)
                    dba.ExecSql("create table if not exists es." & ddl, Nothing)
                    Dim name = ddl.Substring(0, ddl.IndexOf("("c))
                    dba.ExecSql("delete from main." & name & " where kk=?", SqliteAccessor.Params(kk))
                    dba.ExecSql("insert into main." & name & " select * from es." & name & " where kk=?", SqliteAccessor.Params(kk))
                Next
                ' the stored files of its pictures and links come to the case's folder
                Dim dir = DBHelper.GetKKWkDir(cs, kk)
                For Each name In {"case_pic", "case_link"}
                    For Each no In dba.ExecQuery("select no from main." & name & " where kk=? and no in (select no from es.es_file)", SqliteAccessor.Params(kk)).GetRows().Cast(Of Object)()
                        dba.ExecSql("update main." & name & " set path=? where kk=? and no=?", SqliteAccessor.Params(ESCasePic.FileToLocal(dba, CStr(no), dir), kk, no))
                    Next
                Next
            End Using
            Return file
        End Function

        ''' <summary>Writes the case's rows from its local database back to the store, replacing the saved ones; the stored
        ''' pictures and links are marked to be placed (state 1) when the case is opened again (ReloadPictures, ApplyLinks).</summary>
        Public Sub SaveCaseDb(ByVal cs As CESTypeConnState, ByVal kk As String, ByVal rtId As String)
            Dim repo As New ESRtTableRepo
            repo.Connect(cs)
            Dim tables = repo.GetAll(rtId)
            If tables Is Nothing Then Throw New Exception(repo.ErrDescription)
            Using dba = DBHelper.CreateDba2Local(LocalDbPath(cs))
                dba.BeginTrans()
                For Each ddl In CaseTables(tables)
                    Dim name = ddl.Substring(0, ddl.IndexOf("("c))
                    dba.ExecSql("create table if not exists es." & ddl, Nothing)
                    dba.ExecSql("delete from es." & name & " where kk=?", SqliteAccessor.Params(kk))
                    dba.ExecSql("insert into es." & name & " select * from main." & name & " where kk=?", SqliteAccessor.Params(kk))
                    If name = "case_pic" OrElse name = "case_link" Then dba.ExecSql("update es." & name & " set state=1 where kk=?", SqliteAccessor.Params(kk))
                Next
                dba.CommitTrans()
            End Using
        End Sub

        ''' <summary>The session's local database (made with its folder when missing).</summary>
        Public Function LocalDbPath(ByVal cs As CESTypeConnState) As String
            Dim dir = DBHelper.GetKKWkDir(cs, "")
            Directory.CreateDirectory(dir)
            Return Path.Combine(dir, "case.db")
        End Function

        ''' <summary>Registers a new case of template rtId for the signed-in user; returns its key kk.</summary>
        Public Function NewCaseKey(ByVal cs As CESTypeConnState, ByVal rtId As String) As String
            Dim kk = "RC" & DBHelper.GetSysId(cs, CESEnum_SysId.CaseKey, 1, "")
            Using dba = DBHelper.CreateDba(cs)
                dba.ExecSql("insert into es_case(kk, rtId, userId) values(?, ?, ?)", SqliteAccessor.Params(kk, rtId, cs.loginInfo.userId))
            End Using
            Return kk
        End Function
        ''' <summary>The template of case kk; an error when the store has no such case.</summary>
        Public Function GetCaseRtId(ByVal cs As CESTypeConnState, ByVal kk As String) As String
            Using dba = DBHelper.CreateDba(cs)
                Using rs = dba.ExecQuery("select rtId from es_case where kk=?", SqliteAccessor.Params(kk))
                    If rs.eof Then Throw New ESCustomedException("case " & kk & " is not in the store", -1)
                    Return CStr(rs(0))
                End Using
            End Using
        End Function
        ''' <summary>Copies the stored workbook of a template ("tmp", key RtId) or a case ("case", key kk) into dir; "" when there is none.</summary>
        Public Function BookToLocal(ByVal cs As CESTypeConnState, ByVal kind As String, ByVal key As String, ByVal dir As String) As String
            Using dba = DBHelper.CreateDba(cs)
                Using rs = dba.ExecQuery("select no from es_file where kind=? and kk=?", SqliteAccessor.Params(kind, key))
                    If rs.eof Then Return ""
                    Return ESCasePic.FileToLocal(dba, CStr(rs(0)), dir)
                End Using
            End Using
        End Function
        ''' <summary>Keeps file in the store's files as the workbook of a template ("tmp", key RtId) or a case ("case", key kk), replacing the last one.</summary>
        Public Sub SaveBook(ByVal cs As CESTypeConnState, ByVal kind As String, ByVal key As String, ByVal file As String)
            Dim no = kind & "_" & key
            Dim rel = Path.Combine(kind, key & Path.GetExtension(file))
            Directory.CreateDirectory(Path.Combine(DBHelper.FileStore, kind))
            System.IO.File.Copy(file, Path.Combine(DBHelper.FileStore, rel), True)
            Using dba = DBHelper.CreateDba(cs)
                dba.ExecSql("insert or replace into es_file(no, kk, kind, name, path) values(?, ?, ?, ?, ?)", SqliteAccessor.Params(no, key, kind, Path.GetFileName(file), rel))
            End Using
        End Sub

        Private Iterator Function CaseTables(ByVal tables As ESRtTables) As IEnumerable(Of String)
            Yield "case_pic(kk,no,state,name,type,path,rtfId,sh,r,c,w,h,haveThumbnail,thumbnailName,thumbnailPath,saveInto,NFSFolderId,RelaFolder,PhyFileName,folderPath,Ip,port,fromNo)"
            Yield "case_link(kk,no,state,name,type,path,rtfId,sh,r,c,display,fileName,fromNo)"
            Yield "case_format(kk,rtfId,sh,r,c,data)"
            Yield "case_dd(kk,cboName,baseType,SpecialBaseType,waiting,nameOnSheet,colOnSheet,canEdit)"
            Yield "case_dd_rf(kk,cboName,rttId,rtfId,rn,cn,Locked)"
            Yield "case_dd_v(kk,cboName,v)"
            Yield "case_formcontrol(kk,stdId,ct,maxOfRow,rtfId,data)"
            For Each t As ESRtTable In tables
                Dim cols = "(kk,rn,cn,mark" & String.Join("", t.Fields.ToArray().Select(Function(f) ",F" & f.Id)) & ")"
                If t.Style = 4 Then
                    For k As Integer = 0 To 2
                        Yield "T" & t.Id & "_" & k & cols
                    Next
                Else
                    Yield "T" & t.Id & cols
                End If
            Next
        End Function
    End Module

    ''' <summary>Moves a case's pictures and linked files between the server's file store and the case.</summary>
    Public Class ESCasePic
        Inherits ESRepo
        ''' <summary>Copies stored file no (store table es_file) into dir; returns the local path.</summary>
        Friend Shared Function FileToLocal(ByVal dba As IDBAccessor, ByVal no As String, ByVal dir As String) As String
            Using rs = dba.ExecQuery("select name, path from es_file where no=?", SqliteAccessor.Params(no))
                If rs.eof Then Throw New FileNotFoundException("file " & no & " is not in the store")
                Directory.CreateDirectory(dir)
                Dim dest = Path.Combine(dir, CStr(rs("name")))
                File.Copy(Path.Combine(DBHelper.FileStore, CStr(rs("path"))), dest, True)
                Return dest
            End Using
        End Function
        Private Function ToLocal(ByVal no As String, ByVal dir As String) As Dictionary(Of String, String)
            ToLocal = New Dictionary(Of String, String)
            Try
                Reset()
                ToLocal.Add(no, FileToLocal(Dba, no, dir))
            Catch ex As Exception
                SetError(ex)
            End Try
        End Function
        Public Function GetPicsToLocal(ByVal no As String, ByVal dir As String, Optional ByVal p3 As Boolean = False) As Dictionary(Of String, String)
            Return ToLocal(no, dir)
        End Function
        Public Function GetLinksToLocal(ByVal no As String, ByVal dir As String, Optional ByVal p3 As Object = Nothing) As Dictionary(Of String, String)
            Return ToLocal(no, dir)
        End Function
        ''' <summary>The saved files of field rtfId of case kk, copied to the case's folder: "sh-r-c" to the local path.</summary>
        Public Function GetLocalFileInfo(ByVal kk As String, ByVal rtfId As Integer) As Dictionary(Of String, String)
            GetLocalFileInfo = New Dictionary(Of String, String)
            Dim dir = DBHelper.GetKKWkDir(ConnState, kk)
            Using rs = Dba.ExecQuery("select no,sh,r,c from case_pic where kk=? and rtfId=? union all select no,sh,r,c from case_link where kk=? and rtfId=?", SqliteAccessor.Params(kk, rtfId, kk, rtfId))
                While Not rs.eof
                    GetLocalFileInfo.Item(rs("sh") & "-" & rs("r") & "-" & rs("c")) = FileToLocal(Dba, CStr(rs("no")), dir)
                    rs.MoveNext()
                End While
            End Using
        End Function
        ''' <summary>Brings the saved picture (kind 1) or link (2) record no of case kk, with its file, into the case's local database.</summary>
        Public Sub Db2Local_(ByVal kind As Integer, ByVal kk As String, ByVal userName As String, ByVal p4 As String, ByVal no As String, Optional ByVal p6 As Boolean = True, Optional ByVal p7 As Boolean = False, Optional ByVal p8 As Boolean = True, Optional ByVal p9 As Boolean = False)
            Dim table = If(kind = 1, "case_pic", "case_link")
            Dim dir = DBHelper.GetKKWkDir(ConnState, kk)
            Using local = DBHelper.CreateDba2Local(CaseStore.LocalDbPath(ConnState))
                local.ExecSql("delete from main." & table & " where kk=? and no=?", SqliteAccessor.Params(kk, no))
                local.ExecSql("insert into main." & table & " select * from es." & table & " where kk=? and no=?", SqliteAccessor.Params(kk, no))
                local.ExecSql("update main." & table & " set path=? where kk=? and no=?", SqliteAccessor.Params(FileToLocal(local, no, dir), kk, no))
            End Using
        End Sub
    End Class

    ''' <summary>The server's file, id and user services for the session (SharedState.ServerManager).</summary>
    Public Class PictureSource
        Inherits ESRepo
        Private Function Local(ByVal no As String, ByVal dir As String) As String
            Try
                Reset()
                Return ESCasePic.FileToLocal(Dba, no, dir)
            Catch ex As Exception
                SetError(ex)
                Return ""
            End Try
        End Function
        ''' <summary>A stored picture (1) or attachment (2) copied to the session's folder.</summary>
        Public Function picToLocal(ByVal no As Object, Optional ByVal kind As Integer = 1) As String
            Return Local(CStr(no), DBHelper.GetKKWkDir(ConnState, ""))
        End Function
        Public Function SrcPicToLocal(ByVal kk As String, ByVal no As Object, Optional ByVal kind As Integer = 0) As String
            Return Local(CStr(no), DBHelper.GetKKWkDir(ConnState, kk))
        End Function
        Public Function linkToLocal(ByVal kk As String, ByVal folder As String, ByVal no As String, Optional ByVal needRm As Boolean = False) As String
            Return Local(no, folder)
        End Function

        ''' <summary>
        ''' Gives each auto-id field of sExpr ("T(id)[_hm].F(id)", comma or semicolon separated) the next number
        ''' of its counter, padded to length digits, in case kk's local table; result lists the fields written
        ''' ("T(id):F(id);...").
        ''' </summary>
        Public Function CreAutoIdBeforeSave(ByVal kk As String, ByVal rtId As String, ByVal length As Integer, ByVal userName As String, ByVal printUser As String, ByRef result As String, ByVal sExpr As String, Optional ByVal p8 As Integer = 0) As Boolean
            Try
                Reset()
                result = ""
                Using local = DBHelper.CreateDba2Local(CaseStore.LocalDbPath(ConnState))
                    For Each m As Match In Regex.Matches(sExpr, "T(\d+)(?:_\d+)?\.F(\d+)")
                        Dim fld = m.Groups(2).Value
                        local.ExecSql("insert or ignore into es.es_autoid(rtId, fldId, lastId) values(?, ?, 0)", SqliteAccessor.Params(rtId, fld))
                        local.ExecSql("update es.es_autoid set lastId = lastId + 1 where rtId=? and fldId=?", SqliteAccessor.Params(rtId, fld))
                        Dim n = CInt(local.ExecQuery("select lastId from es.es_autoid where rtId=? and fldId=?", SqliteAccessor.Params(rtId, fld))(0))
                        local.ExecSql("update main.T" & m.Groups(1).Value & " set F" & fld & "=? where kk=?", SqliteAccessor.Params(n.ToString(New String("0"c, Math.Max(1, length))), kk))
                        result &= If(result = "", "", ";") & "T" & m.Groups(1).Value & ":F" & fld
                    Next
                End Using
                Return True
            Catch ex As Exception
                SetError(ex)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Draws the barcode pictures of the fields sExpr names ("T(id)[_hm]:F(id)|width\height,...;..."), one per
        ''' record of case kk's local table: the values of the field's bound fields (ESRtFldStdBind, in order, each from
        ''' its table's record of that number, else its first) joined with its standard's SplitChars, coded as the
        ''' standard's CodeType (ESStd2dBarCode: 0 Code 128, 1 QR, 2 PDF417, 3 Data Matrix). Each picture is kept in
        ''' the server's files (es_file kind "barcode") and, copied to the case's folder, is the case's picture
        ''' (case_pic, state 1) at the record's cell, in place of the one drawn before.
        ''' </summary>
        Public Function CreBarcode(ByVal kk As String, ByVal rtId As String, ByVal printSeq As Integer, ByVal userName As String, ByVal sExpr As String) As Boolean
            Try
                Reset()
                Dim dir = DBHelper.GetKKWkDir(ConnState, kk)
                Directory.CreateDirectory(Path.Combine(DBHelper.FileStore, "barcode"))
                Using local = DBHelper.CreateDba2Local(CaseStore.LocalDbPath(ConnState))
                    For Each t As Match In Regex.Matches(sExpr, "(T(\d+)\w*):([^;]*)")
                        For Each m As Match In Regex.Matches(t.Groups(3).Value, "F(\d+)\|(\d+)\\(\d+)")
                            Dim fld = CInt(m.Groups(1).Value), binds As New List(Of String)
                            Dim sh, rf, cf, style, headMark, codeType As Integer, sep As String
                            Using rs = local.ExecQuery("select f.SheetId, f.Rf, f.Cf, t.Style, ifnull(f.HeadMark,0), ifnull(s.CodeType,0), ifnull(s.SplitChars,'') from es.ESRtField f join es.ESRtTable t on t.Id=f.RttId left join es.ESStd2dBarCode s on s.Id=f.StdId where f.Id=?", SqliteAccessor.Params(fld))
                                If rs.eof Then Throw New ESCustomedException("CreBarcode: no field " & fld, -1)
                                sh = CInt(rs(0)) : rf = CInt(rs(1)) : cf = CInt(rs(2)) : style = CInt(rs(3)) : headMark = CInt(rs(4)) : codeType = CInt(rs(5)) : sep = CStr(rs(6))
                            End Using
                            Using rs = local.ExecQuery("select b.BindRtfId, f.RttId from es.ESRtFldStdBind b join es.ESRtField f on f.Id=b.BindRtfId where b.RtfId=? order by b.no", SqliteAccessor.Params(fld))
                                While Not rs.eof
                                    binds.Add("F" & CStr(rs(0)) & " from main." & If(CStr(rs(1)) = t.Groups(2).Value, t.Groups(1).Value, "T" & CStr(rs(1))))
                                    rs.MoveNext()
                                End While
                            End Using
                            Dim records = local.ExecQuery("select ifnull(rn,1) from main." & t.Groups(1).Value & " where kk=? order by rn", SqliteAccessor.Params(kk)).GetRows()
                            For i As Integer = 0 To records.GetUpperBound(1)
                                Dim rn = CInt(records(0, i))
                                Dim text = String.Join(sep, binds.Select(Function(b) CStr(local.ExecQuery("select " & b & " where kk=? order by ifnull(rn,1)=? desc, rn limit 1", SqliteAccessor.Params(kk, rn)).fields(0, ""))))
                                ' records go down the rows of a by-row table (or a cross table's row head), across the columns of a by-column one
                                Dim r = rf + If(style = 2 OrElse (style = 4 AndAlso headMark = 1), rn - 1, 0), c = cf + If(style = 3 OrElse (style = 4 AndAlso headMark = 2), rn - 1, 0)
                                Dim no = "barcode_" & kk & "_" & fld & "_" & r & "_" & c
                                Dim writer As New ZXing.BarcodeWriter With {
                                    .Format = {ZXing.BarcodeFormat.CODE_128, ZXing.BarcodeFormat.QR_CODE, ZXing.BarcodeFormat.PDF_417, ZXing.BarcodeFormat.DATA_MATRIX}(codeType),
                                    .Options = New ZXing.Common.EncodingOptions With {.Width = CInt(m.Groups(2).Value), .Height = CInt(m.Groups(3).Value), .Margin = 1}}
                                writer.Options.Hints(ZXing.EncodeHintType.CHARACTER_SET) = "UTF-8"
                                Using bmp = writer.Write(text)
                                    bmp.Save(Path.Combine(DBHelper.FileStore, "barcode", no & ".png"), System.Drawing.Imaging.ImageFormat.Png)
                                End Using
                                local.ExecSql("insert or replace into es.es_file(no, kk, kind, name, path) values(?, ?, 'barcode', ?, ?)", SqliteAccessor.Params(no, kk, no & ".png", Path.Combine("barcode", no & ".png")))
                                local.ExecSql("delete from main.case_pic where kk=? and rtfId=? and r=? and c=?", SqliteAccessor.Params(kk, fld, r, c))
                                local.ExecSql("insert into main.case_pic(kk,no,state,name,type,path,rtfId,sh,r,c,haveThumbnail,thumbnailName,thumbnailPath) values(?, ?, 1, ?, '.png', ?, ?, ?, ?, ?, 0, '', '')",
                                    SqliteAccessor.Params(kk, no, no & ".png", ESCasePic.FileToLocal(local, no, dir), fld, sh, r, c))
                            Next
                        Next
                    Next
                End Using
                Return True
            Catch ex As Exception
                SetError(ex)
                Return False
            End Try
        End Function
        ''' <summary>The fields whose actors the workflow step after field fldId names (store table es_wftactor).</summary>
        Public Function GetFldIdNextWftActor(ByVal fldId As Integer, ByRef fldIds As String) As Boolean
            Try
                Reset()
                Using rs = Dba.ExecQuery("select nextFldIds from es_wftactor where fldId=?", SqliteAccessor.Params(fldId))
                    fldIds = CStr(rs.fields(0, ""))
                End Using
                Return True
            Catch ex As Exception
                SetError(ex)
                Return False
            End Try
        End Function
        ''' <summary>Puts the user's columns (ESUser) into the dictionary by column name.</summary>
        Public Sub getUserInfo(ByVal dicParams As Dictionary(Of String, Object), ByVal userId As Object, Optional ByVal p3 As Boolean = True)
            Using rs = Dba.ExecQuery("select * from ESUser where Id=?", SqliteAccessor.Params(userId))
                For i As Integer = 0 To rs.fieldCount - 1
                    dicParams(rs.fieldName(i)) = rs(i)
                Next
            End Using
        End Sub
        ''' <summary>True when version is newer than the form's saved one (store table es_formversion), which it then becomes.</summary>
        Public Function UseNewVersionOfSaveForm(ByVal formKey As String, ByVal version As Integer, ByRef message As String) As Boolean
            message = ""
            Dim last = CInt(Dba.ExecQuery("select ifnull(max(version),0) from es_formversion where formKey=?", SqliteAccessor.Params(formKey))(0))
            If version <= last Then Return False
            Dba.ExecSql("insert or replace into es_formversion(formKey, version) values(?, ?)", SqliteAccessor.Params(formKey, version))
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Rule evaluation for a case. A condition spec is a SQL select over the case's local tables, with @kk for the
    ''' case key: its answer is true when its first value is a non-zero number or non-empty text.
    ''' </summary>
    Public Class cRuleAgent
        Inherits ESRepo
        Private m_rules As New cRules
        Private m_pending As New List(Of cRuleBase)
        Private m_kk As String = ""

        Public Overloads Sub Connect(ByVal cs As CESTypeConnState, ByVal p2 As String, ByVal ConnectionString As String)
            ConnState = cs
            Dba = DBHelper.CreateDba2Local(ConnectionString)
        End Sub
        Public Sub InitForApp(ByVal rtId As String, ByVal userId As Object, ByVal userName As String, ByVal kk As String, ByVal sessionKey As String, ByVal p6 As Object, ByVal rules As cRules, Optional ByVal p8 As Boolean = True)
            m_kk = kk
            m_rules = If(rules, New cRules)
        End Sub
        ''' <summary>Adds the store's rules of the comma list ids.</summary>
        Public Sub AppendRules(ByVal ids As String, Optional ByVal p2 As Boolean = False, Optional ByVal p3 As Boolean = False, Optional ByVal p4 As Integer = 0, Optional ByVal p5 As Boolean = True)
            Dim repo As New cRuleBaseRepo
            repo.Connect(ConnState)
            Dim found = repo.GetAll(New CESType_FilterRule With {.Ids = ids})
            If found Is Nothing Then SetError(repo) : Exit Sub
            For Each r In found.ToArray()
                AppendRuleObj(If(m_rules.ContainsKey(CStr(r.RuleId)), m_rules.Item(CStr(r.RuleId)), r))
            Next
        End Sub
        ''' <summary>Adds the rule and puts it once in the queue of rules waiting to run.</summary>
        Public Sub AppendRuleObj(ByVal rule As cRuleBase, Optional ByVal p2 As Boolean = True)
            If Not m_rules.ContainsKey(CStr(rule.RuleId)) Then m_rules.Add(rule.RuleId, rule)
            If Not m_pending.Exists(Function(r) r.RuleId = rule.RuleId) Then m_pending.Add(rule)
        End Sub
        ''' <summary>Takes the waiting rule that applies first (AppOrder), or Nothing when none waits.</summary>
        Public Function NextRule() As cRuleBase
            If m_pending.Count = 0 Then Return Nothing
            NextRule = m_pending.OrderBy(Function(r) r.AppOrder).First()
            m_pending.Remove(NextRule)
        End Function
        ''' <summary>
        ''' Runs a query rule: its Spec, a select over the case's local database (@kk: the case key), gives the rows
        ''' of its destination table: a simple table (style 1) takes the first row's fields, the others get the rows as
        ''' the case's records 1..n. Returns the number of rows written, or -1 (ErrDescription).
        ''' </summary>
        Public Function ApplyRule(ByVal rule As cRuleQry) As Integer
            Try
                Dim n As Integer = 0, cols As New List(Of String), isRec As Boolean
                Using rs = Dba.ExecQuery("select count(*) from ESRtTable where 'T'||Id=? and Style=1", SqliteAccessor.Params(rule.DestTabLocalName))
                    isRec = CInt(rs.fields(0)) = 0
                End Using
                Using rs = ApplySimple(rule.Spec, 0, 0, "", "", rule.RtId, m_kk, Nothing)
                    For i = 0 To rs.fieldCount - 1
                        If Not String.Equals(rs.fieldName(i), "rn", StringComparison.OrdinalIgnoreCase) Then cols.Add(rs.fieldName(i))
                    Next
                    If isRec Then Dba.ExecSql("delete from " & rule.DestTabLocalName & " where kk=?", SqliteAccessor.Params(m_kk))
                    While Not rs.eof AndAlso (isRec OrElse n = 0)
                        n += 1
                        Dim vals As New List(Of Object)(cols.Select(Function(c) rs.fields(c)))
                        If isRec Then
                            vals.InsertRange(0, {m_kk, n})
                            Dba.ExecSql("insert into " & rule.DestTabLocalName & "(kk,rn," & String.Join(",", cols) & ") values(" &
                                String.Join(",", vals.Select(Function(v) "?")) & ")", SqliteAccessor.Params(vals.ToArray()))
                        Else
                            vals.Add(m_kk)
                            Dba.ExecSql("update " & rule.DestTabLocalName & " set " & String.Join(",", cols.Select(Function(c) c & "=?")) &
                                " where kk=?", SqliteAccessor.Params(vals.ToArray()))
                        End If
                        rs.MoveNext()
                    End While
                End Using
                Return n
            Catch ex As Exception
                SetError(ex)
                Return -1
            End Try
        End Function
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return m_rules.Count = 0
            End Get
        End Property
        ''' <summary>
        ''' The tables and fields a spec reads (T(id).F(id)), as the rtts list the case saves before asking: a simple
        ''' table lists them in fid ("table|field,..."), other tables as f children.
        ''' </summary>
        Public Function getRepVar(ByVal spec As Object) As String
            Dim tabs As New Dictionary(Of String, List(Of String))
            For Each m As Match In Regex.Matches(CStr(If(spec, "")), "\bT(\d+)\.F(\d+)\b")
                If Not tabs.ContainsKey(m.Groups(1).Value) Then tabs(m.Groups(1).Value) = New List(Of String)
                If Not tabs(m.Groups(1).Value).Contains(m.Groups(2).Value) Then tabs(m.Groups(1).Value).Add(m.Groups(2).Value)
            Next
            Return "<rtts>" & String.Join("", tabs.Select(Function(t) If(IsSimple(t.Key),
                "<t id=""" & t.Key & """ name=""T" & t.Key & """ fid=""" & String.Join(",", t.Value.Select(Function(f) t.Key & "|" & f)) & """/>",
                "<t id=""" & t.Key & """ name=""T" & t.Key & """>" & String.Join("", t.Value.Select(Function(f) "<f id=""" & f & """ name=""F" & f & """/>")) & "</t>"))) & "</rtts>"
        End Function
        Private Function IsSimple(ByVal tableId As String) As Boolean
            Using rs = Dba.ExecQuery("select count(*) from ESRtTable where Id=? and Style=1", SqliteAccessor.Params(tableId))
                Return CInt(rs.fields(0)) > 0
            End Using
        End Function
        ''' <summary>Runs the spec on the case's local database (@kk: the case key).</summary>
        Public Function ApplySimple(ByVal spec As String, ByVal p2 As Integer, ByVal p3 As Integer, ByVal p4 As String, ByVal p5 As String, ByVal rtId As String, ByVal kk As String, ByVal p8 As Object, Optional ByVal distinct As Boolean = False) As IESRecordset
            Reset()
            Return Dba.ExecQuery(spec.Replace("@kk", "'" & kk.Replace("'", "''") & "'"), Nothing)
        End Function
        Public Function AnswerIsTrue(ByVal spec As Object, ByVal rtId As String, ByVal userName As String, ByVal kk As String, ByVal sessionKey As String) As Boolean
            Try
                Using rs = ApplySimple(CStr(spec), 0, 0, "", "", rtId, kk, Nothing)
                    Dim v = rs.fields(0, "")
                    Return If(IsNumeric(v), CDbl(v) <> 0, CStr(v) <> "")
                End Using
            Catch ex As Exception
                SetError(ex)
                Return False
            End Try
        End Function
    End Class
End Namespace
