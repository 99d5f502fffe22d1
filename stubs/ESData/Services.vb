' Stands in for the maker's data library's template, sheet-property, table and server-side services
' (ESIntefaces): cTmpRepo, ESRtTableRepo, ESSheetPropRepo, cTmpOpGroupRepo, cRepCaseRepo, cACMgr,
' ESSysSettingRepo, ESHome and the SM4 text cipher of the share-doc channel.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Paddings
Imports Org.BouncyCastle.Crypto.Parameters

Namespace ESIntefaces
    ''' <summary>Templates (cTmp) with their properties (cTmpProp) and print template (column Css).</summary>
    Public Class cTmpRepo
        Inherits ESRepo
        Private Function WithProp(ByVal t As cTmp) As cTmp
            If t IsNot Nothing Then GetProp(t)
            Return t
        End Function
        Private Sub GetProp(ByVal t As cTmp)
            Dim p = Fill(Of ESList(Of cTmpProp))("cTmpProp", "RtId=?", "", {t.RtId})
            If p IsNot Nothing AndAlso p.Count > 0 Then t.Prop = p(0)
        End Sub
        ''' <summary>By RtId (keyName 1) or by name (2).</summary>
        Public Function GetOne(ByVal tmpKey As String, Optional ByVal keyName As Integer = 1, Optional ByVal p3 As Boolean = False, Optional ByVal p4 As Boolean = False) As cTmp
            Return WithProp(One(Of cTmp)("cTmp", If(keyName = 2, "Name=?", "RtId=?"), tmpKey))
        End Function
        ''' <summary>The template as the case's local database sees it (the store attached).</summary>
        Public Function GetOne_Local(ByVal rtId As String, ByVal ConnectionString As String) As cTmp
            ConnectLocal(ConnectionString)
            Return One(Of cTmp)("cTmp", "RtId=?", rtId)
        End Function
        Public Sub GetProp_Local(ByVal ConnectionString As String, ByVal template As cTmp)
            ConnectLocal(ConnectionString)
            GetProp(template)
        End Sub
        ''' <summary>GetAll(name, classId, ""): by name and class (0: any); GetAll(start, end, ...): rows start..end by name.</summary>
        Public Function GetAll(ByVal p1 As Object, ByVal p2 As Object, Optional ByVal p3 As Object = Nothing, Optional ByVal p4 As Boolean = False, Optional ByVal p5 As Boolean = False) As cTmps
            If TypeOf p1 Is String Then Return Fill(Of cTmps)("cTmp", "Name like ? and (?=0 or ClassId=?)", "Name", {"%" & CStr(p1) & "%", p2, p2})
            Return Fill(Of cTmps)("cTmp", "1=1", "Name limit ? offset ?", {CInt(p2) - CInt(p1) + 1, CInt(p1)})
        End Function
        Public Function GetAll_WithWorkflow() As cTmps
            Return Fill(Of cTmps)("cTmp", "HasWorkflow=1", "Name")
        End Function
        Public Function GetAll_WithoutWorkflow() As cTmps
            Return Fill(Of cTmps)("cTmp", "HasWorkflow=0", "Name")
        End Function
        Public Function GetAllForDesigner(ByVal designerId As Integer, ParamArray flags() As Boolean) As cTmps
            Return Fill(Of cTmps)("cTmp", "DesignerId=0 or DesignerId=?", "Name", {designerId})
        End Function
        ''' <summary>Registers a template (with a new RtId when it has none) and its default properties.</summary>
        Public Function Add(ByVal t As cTmp) As Boolean
            Try
                Reset()
                If t.RtId = "" Then t.RtId = "RT" & DBHelper.GetSysId(ConnState, CESEnum_SysId.TmpKey, 1, "")
                Dba.ExecSql("insert into cTmp(RtId, Name, RtName, ClassId, DesignerId) values(?, ?, ?, ?, ?)", SqliteAccessor.Params(t.RtId, t.Name, t.RtName, t.ClassId, t.DesignerId))
                Dba.ExecSql("insert or ignore into cTmpProp(RtId) values(?)", SqliteAccessor.Params(t.RtId))
                Return True
            Catch ex As Exception
                SetError(ex)
                Return False
            End Try
        End Function
        ''' <summary>The template's print layout (web XML), "" when it has none.</summary>
        Public Function GetCss(ByVal rtId As String, Optional ByVal p2 As Boolean = False) As String
            Try
                Using rs = Dba.ExecQuery("select Css from cTmp where RtId=?", SqliteAccessor.Params(rtId))
                    Return CStr(rs.fields(0, ""))
                End Using
            Catch ex As Exception
                SetError(ex)
                Return ""
            End Try
        End Function
    End Class

    ''' <summary>A template's data tables and fields; also the session's bulk tables S(sesId)_(local name) in the store.</summary>
    Public Class ESRtTableRepo
        Inherits ESRepo
        ''' <summary>The tables of the templates in rtIds (a comma list, or a CESType_FilterRtTable), each with its fields.</summary>
        Public Function GetAll(ByVal rtIds As Object, Optional ByVal p2 As Boolean = True, Optional ByVal p3 As Boolean = False, Optional ByVal p4 As Boolean = False, Optional ByVal local As Boolean = False) As ESRtTables
            If TypeOf rtIds Is CESType_FilterRtTable Then rtIds = CType(rtIds, CESType_FilterRtTable).RtId
            Dim tables = Fill(Of ESRtTables)("ESRtTable", InList("RtId", rtIds), "Id")
            If tables Is Nothing Then Return Nothing
            For Each t As ESRtTable In tables
                Dim fields = Fill(Of ESList(Of ESRtField))("ESRtField", "RttId=?", "Id", {t.Id})
                If fields Is Nothing Then Return Nothing
                t.Fields = fields
                For Each f As ESRtField In fields
                    f.FldLinks = Fill(Of ESRtFldLinks)("ESRtFldLink", "RtfId=?", "", {f.Id})
                    f.FldStdList = Fill(Of ESRtFldStds)("ESRtFldStd", "RtfId=?", "", {f.Id})
                    f.FldIdBinds = Fill(Of ESRtFldStdBindList)("ESRtFldStdBind", "RtfId=?", "", {f.Id})
                    f.PropBinds = Fill(Of ESRtFldPropBinds)("ESRtFldPropBind", "RtfId=?", "", {f.Id})
                Next
            Next
            Return tables
        End Function
        Public Function GetRtTablesOnRt(ByVal rtId As String, Optional ByVal p2 As Boolean = True) As ESRtTables
            Return GetAll(rtId)
        End Function
        ''' <summary>True when every field of the table lies inside the table's range.</summary>
        Public Function ValidFldsRng(ByVal table As ESRtTable) As Boolean
            Reset()
            For Each f As ESRtField In table.Fields
                If f.Rf < table.Rf OrElse f.Rt > table.Rt OrElse f.Cf < table.Cf OrElse f.Ct > table.Ct Then
                    SetError(-1, table.Name & "." & f.Name & " (" & f.DataRng & ") lies outside its table")
                    Return False
                End If
            Next
            Return True
        End Function

        Private Function BulkName(ByVal localName As String) As String
            Return "S" & ConnState.loginInfo.sesId & "_" & localName
        End Function
        Private Function CreateBulk(ByVal localNames As IEnumerable(Of String), ByVal table As ESRtTable) As Boolean
            Try
                Dim cols = String.Join("", table.Fields.ToArray().Select(Function(f) ",F" & f.Id))
                For Each n In localNames
                    Dba.ExecSql("drop table if exists " & BulkName(n), Nothing)
                    Dba.ExecSql("create table " & BulkName(n) & "(kk,rn,cn,mark" & cols & ")", Nothing)
                Next
                Return True
            Catch ex As Exception
                SetError(ex)
                Return False
            End Try
        End Function
        Private Sub DropBulk(ByVal localNames As IEnumerable(Of String))
            For Each n In localNames
                Dba.ExecSql("drop table if exists " & BulkName(n), Nothing)
            Next
        End Sub
        Private Shared Function CrossParts(ByVal t As ESRtTable) As String()
            Return {"T" & t.Id & "_0", "T" & t.Id & "_1", "T" & t.Id & "_2"}
        End Function
        Public Function CreateBigCrossTable(ByVal table As ESRtTable) As Boolean
            Return CreateBulk(CrossParts(table), table)
        End Function
        Public Function CreateBigDetailTable(ByVal table As ESRtTable) As Boolean
            Return CreateBulk({"T" & table.Id}, table)
        End Function
        Public Sub RemoveBigCrossTable(ByVal table As ESRtTable)
            DropBulk(CrossParts(table))
        End Sub
        Public Sub RemoveBigDetailTable(ByVal table As ESRtTable)
            DropBulk({"T" & table.Id})
        End Sub
    End Class

    ''' <summary>
    ''' A template's sheet properties, kept as one XML document per template (store table ESSheetPropXml):
    ''' root/RT[@RtId]/Sheet[@sh]/Prop ..., PageBreaks, WaterMarking[@word].
    ''' </summary>
    Public Class ESSheetPropRepo
        Inherits ESRepo
        Private m_rtId As String = ""
        Private m_xml As String = ""
        Public Sub Init(ByVal rtId As String, Optional ByVal p2 As Integer = 0)
            m_rtId = rtId
        End Sub
        Public Sub Load(Optional ByVal p1 As Boolean = False)
            Try
                Reset()
                Using rs = Dba.ExecQuery("select Xml from ESSheetPropXml where RtId=?", SqliteAccessor.Params(m_rtId))
                    m_xml = CStr(rs.fields(0, "<root><RT RtId=""" & SecurityElement(m_rtId) & """/></root>"))
                End Using
            Catch ex As Exception
                SetError(ex)
            End Try
        End Sub
        Private Shared Function SecurityElement(ByVal s As String) As String
            Return System.Security.SecurityElement.Escape(s)
        End Function
        Public Function Prop() As String
            Return m_xml
        End Function
        Public Function Save(ByVal xml As String, Optional ByVal p2 As Boolean = True) As Boolean
            Try
                Dba.ExecSql("insert or replace into ESSheetPropXml(RtId, Xml) values(?, ?)", SqliteAccessor.Params(m_rtId, xml))
                m_xml = xml
                Return True
            Catch ex As Exception
                SetError(ex)
                Return False
            End Try
        End Function
        ''' <summary>The watermark of sheet sheetIndex of template sheetKey (an empty one when none is set).</summary>
        Public Function GetWaterMarking(ByVal sheetKey As String, ByVal sheetIndex As Integer) As ESWaterMarking
            Init(sheetKey)
            Load()
            If ErrNumber <> 0 Then Return Nothing
            Dim doc As New XmlDocument
            doc.LoadXml(m_xml)
            Dim wm = CType(doc.SelectSingleNode("//Sheet[@sh='" & sheetIndex & "']/WaterMarking"), XmlElement)
            Return New ESWaterMarking With {.Word = If(wm Is Nothing, "", wm.GetAttribute("word"))}
        End Function
    End Class

    ''' <summary>A template's operation groups (cTmpOpGroup; TId is the workflow step, 0 for all).</summary>
    Public Class cTmpOpGroupRepo
        Inherits ESRepo
        Public Function GetAll(ByVal rtIds As String, ByVal tid As Integer) As List(Of cTmpOpGroup)
            Dim groups = Fill(Of ESList(Of cTmpOpGroup))("cTmpOpGroup", InList("RtId", rtIds) & " and (?=0 or TId=?)", "Id", {tid, tid})
            Return If(groups Is Nothing, Nothing, groups.ToArray().ToList())
        End Function
    End Class

    ''' <summary>How often a user printed a case (store table cRepCase: kk, UserName, PrintSeq, PrintUser, Times).</summary>
    Public Class cRepCaseRepo
        Inherits ESRepo
        ''' <summary>Counts one more print of the case kk (the rtId argument of CheckPrintTimes) by the user.</summary>
        Public Function setPrintTime(ByVal kk As String, ByVal printSeq As Integer, ByVal printUser As String) As Boolean
            Try
                Dba.ExecSql("insert or ignore into cRepCase(kk, PrintSeq, PrintUser, Times) values(?, ?, ?, 0)", SqliteAccessor.Params(kk, printSeq, printUser))
                Dba.ExecSql("update cRepCase set Times = Times + 1 where kk=? and PrintSeq=? and PrintUser=?", SqliteAccessor.Params(kk, printSeq, printUser))
                Return True
            Catch ex As Exception
                SetError(ex)
                Return False
            End Try
        End Function
        ''' <summary>True while the case's prints stay under the template's limit (cTmpProp.MaxPrintTimes, 0: none).</summary>
        Public Function CheckPrintTimes(ByVal rtId As String, ByVal kk As String, ByVal printSeq As Integer) As Boolean
            Try
                Using rs = Dba.ExecQuery("select ifnull((select MaxPrintTimes from cTmpProp where RtId=?),0), ifnull((select sum(Times) from cRepCase where kk=? and PrintSeq=?),0)", SqliteAccessor.Params(rtId, kk, printSeq))
                    Return CInt(rs(0)) = 0 OrElse CInt(rs(1)) < CInt(rs(0))
                End Using
            Catch ex As Exception
                SetError(ex)
                Return False
            End Try
        End Function
    End Class

    ''' <summary>Access control: a user's rights on a template (store table cUserTmpAcl).</summary>
    Public Class cACMgr
        Inherits ESRepo
        Public Function UserTmpAcl(ByVal userId As Object, ByVal rtId As String, ByRef acl As cUserTmpAcl) As Boolean
            acl = One(Of cUserTmpAcl)("cUserTmpAcl", "UserId=? and RtId=?", userId, rtId)
            Return acl IsNot Nothing
        End Function
    End Class

    Public Class ESShareDocSetting
        Public Property UseShareDoc As Boolean
        Public Property ShareDocServerUrl As String = ""
        Public Function GetShareDocServerUrl(ByVal cs As CESTypeConnState) As String
            Return ShareDocServerUrl
        End Function
    End Class
    ''' <summary>System settings (one row of ESShareDocSetting).</summary>
    Public Class ESSysSettingRepo
        Inherits ESRepo
        Public Function GetShareDocSetting() As ESShareDocSetting
            Return If(Fill(Of ESList(Of ESShareDocSetting))("ESShareDocSetting").ToArray().FirstOrDefault(), New ESShareDocSetting)
        End Function
    End Class

    ''' <summary>The server's home settings for the session (one row of ESHome).</summary>
    Public Class ESHome
        Inherits ESRepo
        Public Property UseFingerPrint As Boolean
        Public Property WorkSectionPromptStyle As String = ""
        ''' <summary>Loads the settings row.</summary>
        Public Sub Load(ByVal cs As CESTypeConnState)
            Connect(cs)
            Using rs = Dba.ExecQuery("select * from ESHome", Nothing)
                If Not rs.eof Then MapRow(rs, Me)
            End Using
        End Sub
        ''' <summary>
        ''' Checks a file against a size limit in KB (limit "" or 0: none); True when it may be kept. Over the
        ''' limit: False with error 55604, the file's size and the limit.
        ''' </summary>
        Public Function CheckFileLimit(ByVal file As String, ByVal kind As String, ByVal limit As String) As Boolean
            Reset()
            If Val(limit) <= 0 OrElse Not System.IO.File.Exists(file) Then Return True
            Dim kb = New FileInfo(file).Length / 1024
            If kb <= Val(limit) Then Return True
            SetError(55604, Path.GetFileName(file) & ": " & CLng(kb) & " KB > " & limit & " KB")
            Return False
        End Function
    End Class

    ''' <summary>SM4 (ECB, PKCS7, Base64 text) with the first 16 bytes of the key.</summary>
    Friend Module SM4
        Private Function Cipher(ByVal forEncryption As Boolean, ByVal key As String, ByVal data As Byte()) As Byte()
            Dim k(15) As Byte
            Dim kb = Encoding.UTF8.GetBytes(key)
            Array.Copy(kb, k, Math.Min(16, kb.Length))
            Dim c As New PaddedBufferedBlockCipher(New SM4Engine(), New Pkcs7Padding())
            c.Init(forEncryption, New KeyParameter(k))
            Return c.DoFinal(data)
        End Function
        Public Function Encrypt(ByVal text As String, ByVal key As String) As String
            Return Convert.ToBase64String(Cipher(True, key, Encoding.UTF8.GetBytes(text)))
        End Function
        Public Function Decrypt(ByVal text As String, ByVal key As String) As String
            Return Encoding.UTF8.GetString(Cipher(False, key, Convert.FromBase64String(text)))
        End Function
    End Module
End Namespace
