' Records which source fields or literal values feed each target field, resolves them against a
' set of source tables, and then either describes the referenced tables as XML or writes the
' values into a local database. InitData loads the source tables and AddValue fills cellSources.
' BuildRttsXml and SaveData both read cellSources back through FindField, which fills fieldCache,
' and SaveData also uses FindXlField to reach the destination tables. SaveData opens a transaction
' on the local connection only when none is open, and commits only that one. RollbackPending rolls
' back whatever transaction is still open.
Imports ESCommonDef
Imports CLDBCommon
Imports System.Xml
Imports CESEnum
Imports ESIntefaces

Public Class RtDataExporter
    ''' <summary>
    ''' Used only to create elements. The XML trees built in BuildRttsXml and SaveData hang off
    ''' detached root elements and are never appended to this document.
    ''' </summary>
    Dim xmlDoc As New Xml.XmlDocument
    '用来加速FindField中的遍历
    Dim fieldCache As New Generic.Dictionary(Of String, ESRtField)
    ''' <summary>
    ''' Key is a target field address and the value holds its sources in the order added. Items
    ''' added with bUMR carry a string key, and SaveData treats those as literal values and all
    ''' others as source field addresses.
    ''' </summary>
    Dim cellSources As New Generic.Dictionary(Of String, Collection)

    ''' <summary>
    ''' Variable name to value. It survives InitData for the same report id and is cleared by Reset.
    ''' </summary>
    Dim customValues As New Generic.Dictionary(Of String, Object)

    Public m_oSrcTabs As ESRtTables
    Public m_bHasInitData As Boolean   '是否已初始化了数据
    Public RtId As String    '已初始化的数据所在的报表id

    Private dbName As String

    Private localDb As CLDBCommon.IDBAccessor    ' 这是个本地库的连接, 用于往本地库中写数据

    ''' <summary>
    ''' Clears all per-report state. The local connection, dbName and xmlDoc are kept.
    ''' </summary>
    Friend Sub Reset()

        m_bHasInitData = False
        RtId = ""
        fieldCache.Clear()
        cellSources.Clear()

        m_oSrcTabs = Nothing
        customValues.Clear()
    End Sub

    ''' <summary>
    ''' The ByRef argument is only read. The constructor calls this, so every instance has a local
    ''' connection from the start.
    ''' </summary>
    Friend Sub InitDbConnection(ByRef db As String)

        dbName = db

        localDb = DBHelper.CreateDba2Local(dbName, "")

    End Sub

    ''' <summary>
    ''' 初始化源表结构集
    ''' </summary>
    Friend Sub InitData(ByVal sRtId As String, Optional ByRef oSrcTabs As ESRtTables = Nothing)

        ' For the same report id the existing tables and caches are kept and any oSrcTabs passed
        ' in is ignored. A new id resets everything first.
        If sRtId <> RtId Then
            Call Reset()

            RtId = sRtId

            ' Because the parameter is ByRef, tables loaded through the repository are also handed
            ' back to the caller's variable.
            If oSrcTabs Is Nothing Then
                Dim GetSource As New ESIntefaces.ESRtTableRepo
                GetSource.Connect(SharedState.ConnectionState, "", "")
                oSrcTabs = GetSource.GetRtTablesOnRt(sRtId, True)
            End If

            m_oSrcTabs = oSrcTabs
        End If

        ' Set even when the report id did not change.
        m_bHasInitData = True

    End Sub

    ''' <summary>
    ''' Appends one source to a target field's list, creating the list on first use. A Nothing
    ''' source is stored as an empty string.
    ''' </summary>
    Friend Sub AddValue(ByVal cellAdr As String, ByVal srcAdr As String, Optional ByVal bUMR As Boolean = False)

        If srcAdr Is Nothing Then srcAdr = ""

        Dim coll As Collection

        If cellSources.ContainsKey(cellAdr) Then
            coll = cellSources.Item(cellAdr)    '指定键将返回一个集合引用 （在添加之后再次赋值好像也没问题，但稳妥起见这样做）

            If bUMR Then
                ' The key is the collection's hash code plus its size before the add, which is the
                ' new item's position minus one. Adding a third item (count 2) gives hash+2, which
                ' is what SaveData looks up for j=3.
                coll.Add(srcAdr, CStr(coll.GetHashCode + coll.Count))
            Else
                coll.Add(srcAdr)
            End If
            cellSources.Item(cellAdr) = coll
            Return
        End If

        coll = New Collection

        If bUMR Then
            ' The first item of a new list gets hash+0, matching SaveData's lookup for j=1.
            coll.Add(srcAdr, CStr(coll.GetHashCode))
        Else
            coll.Add(srcAdr)
        End If
        cellSources.Add(cellAdr, coll)

    End Sub

    ''' <summary>
    ''' Resolves "table.field" by table name, or a bare "field" by scanning the tables in index
    ''' order and taking the first table that has it. It returns Nothing when nothing matches,
    ''' leaving oSrcTab unchanged; otherwise oSrcTab is set to the field's own table.
    ''' </summary>
    Friend Function FindField(ByVal sField As String, ByRef oSrcTabs As ESRtTables, ByRef oSrcTab As ESRtTable) As ESRtField

        Dim sTbName As String
        Dim sFldName As String
        Dim oFld As ESRtField
        Dim i As Integer
        Dim oField2 As ESRtField
        Dim oSrcTab2 As ESRtTable
        Dim oTempFld As ESRtField

        sTbName = String.Empty
        sFldName = String.Empty
        If InStr(sField, ".") > 0 Then

            ' Only qualified names read the cache. A bare name always rescans, though its result
            ' is cached under its qualified form.
            If fieldCache.ContainsKey(sField) Then
                oTempFld = fieldCache.Item(sField)
                oSrcTab = oSrcTabs.ItemById(oTempFld.RttId)
                Return oTempFld
            End If

            ' Only the first two dot-separated parts are used, so "a.b.c" looks up field b in
            ' table a.
            sTbName = Split(sField, ".")(0)   ' 取得源表名
            sFldName = Split(sField, ".")(1)
        Else
            sFldName = sField
        End If

        oSrcTab2 = Nothing
        oField2 = Nothing

        If Len(sTbName) > 0 Then
            ' 如果带有源表名，则不遍历整个集合，只从一个源表或多个源表中找到第一个存在sSrcFld的
            If Not oSrcTabs.ContainsKey(sTbName) Then
                Return Nothing
            End If

            oSrcTab2 = oSrcTabs.Item(sTbName)
            If Not oSrcTab2.Fields.Exists(sFldName) Then Return Nothing
            oField2 = oSrcTab2.Fields.Item(sFldName)
        Else
            ' 遍历整个集合 ，只能取第一个
            For i = 0 To oSrcTabs.Count - 1
                oSrcTab2 = oSrcTabs.Item(i)
                If oSrcTab2.Fields.Exists(sFldName) Then
                    oField2 = oSrcTab2.Fields.Item(sFldName)
                    Exit For
                End If
            Next i

        End If

        If oField2 Is Nothing Then Return Nothing

        If sTbName = "" Then sTbName = oSrcTab2.Name

        If Not fieldCache.ContainsKey(sTbName & "." & sFldName) Then
            fieldCache.Add(sTbName & "." & sFldName, oField2)
        End If

        oFld = oField2

        ' The table handed back comes from the field's RttId rather than from the table the search
        ' passed through.
        oSrcTab = oSrcTabs.ItemById(oFld.RttId)
        Return oFld

    End Function

    ''' <summary>
    ''' Maps a source field to its destination field by naming convention. Table id 12 and field id
    ''' 7 give table "T12" and field "F7". A cross-style table adds "_" and the field's HeadMark,
    ''' giving for example "T12_A". It returns Nothing when the field is Nothing or that table is
    ''' absent.
    ''' </summary>
    Friend Function FindXlField(ByRef oSrcFld As ESRtField, ByVal oSrcTab As ESRtTable, ByRef oDestTabs As XlTables) As XlField

        Dim sHxbName As String
        Dim oDestTab As XlTable
        Dim oDestFld As XlField
        Dim oFld As XlField

        If oSrcFld Is Nothing Then Return Nothing

        sHxbName = "T" & oSrcTab.Id
        If oSrcTab.Style = CESEnum_TabStyle.cross Then
            sHxbName = sHxbName & "_" & oSrcFld.HeadMark
        End If
        If Not oDestTabs.Exists(sHxbName) Then Return Nothing

        oDestTab = oDestTabs.Item(sHxbName)
        oDestFld = oDestTab("F" & oSrcFld.Id)

        oFld = oDestFld
        Return oFld

    End Function

    ''' <summary>
    ''' Produces an "rtts" element with one "t" child per referenced table, or an empty string when
    ''' nothing was added. Simple-table fields are collected as "tableId|fieldId" entries in the t
    ''' element's comma-separated fid attribute. Fields of other table styles become "f" children.
    ''' Items that FindField cannot resolve, such as literal values, are skipped.
    ''' </summary>
    Friend Function BuildRttsXml() As String

        Dim result As String

        Dim count As Integer

        If cellSources.Count = 0 Then
            Return ""
        End If

        Dim rttsElem As XmlElement = xmlDoc.CreateElement("rtts")
        count = cellSources.Count

        Dim fld As ESRtField
        Dim tbl As ESRtTable = Nothing
        Dim i As Integer
        Dim tblElem As XmlElement
        Dim fidList As String = ""

        For Each coll As Collection In cellSources.Values
            For i = 1 To coll.Count
                ' tbl is ByRef and receives the field's table for the style check below.
                fld = FindField(CStr(coll.Item(i)), m_oSrcTabs, tbl)
                If fld IsNot Nothing Then
                    If tbl.Style = CESEnum_TabStyle.simple Then

                        tblElem = Me.GetTableElement(tbl.Id, tbl.Name, rttsElem)
                        fidList = tblElem.GetAttribute("fid")
                        PubFunc.AppItemToList(tbl.Id.ToString & "|" & fld.Id.ToString, fidList, ",", False)
                        tblElem.SetAttribute("fid", fidList)
                    Else
                        tblElem = Me.GetTableElement(tbl.Id, tbl.Name, rttsElem)
                        Call AddFieldElement(fld.Id, fld.Name, tblElem)
                    End If
                End If
            Next
        Next

        result = (rttsElem.OuterXml)
        Return result

    End Function

    ''' <summary>
    ''' Find-or-create by numeric id, so each table id appears once under the parent however many of
    ''' its fields are referenced.
    ''' </summary>
    Private Function GetTableElement(ByVal id As Integer, ByVal name As String, ByRef parent As XmlElement) As XmlElement

        Dim elem As XmlElement
        elem = parent.SelectSingleNode("t[@id=" & id & "]")

        If elem Is Nothing Then
            elem = Me.xmlDoc.CreateElement("t")
            parent.AppendChild(elem)
            elem.SetAttribute("id", id)
            elem.SetAttribute("name", name)
        End If

        Return elem

    End Function

    ''' <summary>
    ''' Same find-or-create rule as GetTableElement, applied to fields within one table element.
    ''' </summary>
    Private Sub AddFieldElement(ByVal id As Integer, ByVal name As String, ByRef parent As XmlElement)

        Dim elem As XmlElement
        elem = parent.SelectSingleNode("f[@id=" & id & "]")

        If elem Is Nothing Then
            elem = Me.xmlDoc.CreateElement("f")
            parent.AppendChild(elem)
            elem.SetAttribute("id", id)
            elem.SetAttribute("name", name)
        End If

    End Sub

    ''' <summary>
    ''' 取所有的行mk的字段值，写入报表的源头表中
    ''' </summary>
    Friend Sub SaveData(ByVal kk As String, ByVal srckk As String,
        ByRef oSrcTabs As ESRtTables, ByRef oDestTabs As XlTables, ByRef oDestTabsSrc As XlTables, ByRef sInitDcIds As String)
        ' Does nothing until InitData or SetCustomValue has run.
        If Not m_bHasInitData Then Exit Sub

        Dim s() As String
        Dim oExeParams As cESParams
        Dim bInTrans As Boolean
        Dim bMulti As Boolean
        Dim v As Object
        Dim oRsDc As IESRecordset
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim m As Integer
        Dim oField As XlField
        Dim oField2 As XlField = Nothing
        Dim oTable As XlTable
        Dim oSrcFld As ESRtField
        Dim oSrcTab As ESRtTable = Nothing
        Dim oSrcFld2 As ESRtField = Nothing
        Dim oSrcTab2 As ESRtTable = Nothing
        Dim oTable2 As XlTable = Nothing
        Dim oTempNode As XmlElement
        Dim oXeField As XmlElement
        Dim oXeValue As XmlElement
        Dim v_kk As String
        Dim FldValue As String
        ' Single quotes are doubled because both keys are embedded in SQL string literals below.
        Dim kkSql As String = Replace(kk, "'", "''")
        Dim srckkSql As String = Replace(srckk, "'", "''")

        Dim oDcIdsDesc As Generic.Dictionary(Of String, String)

        oExeParams = New cESParams
        oDcIdsDesc = New Generic.Dictionary(Of String, String)

        ' 刚打开表单会触发一次，此时sInitDcIds为空，跳过

        If Len(sInitDcIds) > 0 Then

            ' Expects "table:fields;table:fields". An entry without a colon causes an index error,
            ' and a repeated table name makes Dictionary.Add throw.
            s = Split(sInitDcIds, ";")
            For m = 0 To UBound(s)
                oDcIdsDesc.Add(Split(s(m), ":")(0), Split(s(m), ":")(1))
            Next
        End If

        ' 数据库事务:
        bInTrans = localDb.inTrans

        ' A transaction already open on entry is left to the caller, and bInTrans stops this
        ' method from committing it. Nothing here catches errors, so an exception leaves the
        ' transaction open for RollbackPending.
        If Not bInTrans Then localDb.BeginTrans()

        bMulti = False
        v = Nothing

        '生成一个xml文档，将将要写入本地数据库的指令存于一个xml中
        Dim root = xmlDoc.CreateElement("Datas")

        ' Each target key is resolved through oSrcTabs and mapped into oDestTabs. Keys with no
        ' destination field are skipped entirely.
        For Each v_kk In cellSources.Keys

            If v_kk = "" Then Continue For
            oSrcFld = FindField(v_kk, oSrcTabs, oSrcTab)
            oField = FindXlField(oSrcFld, oSrcTab, oDestTabs)
            If oField Is Nothing Then Continue For
            oTable = oField.Parent

            For j = 1 To cellSources.Item(v_kk).Count

                ' A simple table stores one value, so only the last source of the key is used.
                ' With three sources only j=3 is processed.
                If oTable.Style = CESEnum_TabStyle.simple AndAlso j < cellSources.Item(v_kk).Count Then Continue For

                ' 单记录多源表, 不及simple表格严谨, OK
                If (oTable.Style <> CESEnum_TabStyle.simple AndAlso oTable.Style <> CESEnum_TabStyle.cross) OrElse
                         (oTable.Style = CESEnum_TabStyle.simple AndAlso j = cellSources.Item(v_kk).Count) Then

                    '以是否已经有此键值 作为标志
                    If cellSources.Item(v_kk).Contains(CStr(cellSources.Item(v_kk).GetHashCode + j - 1)) Then

                        ' Item j carries the key hash+j-1 only if it was added with bUMR, so it is
                        ' taken as a literal value. Otherwise it is a field address, looked up in
                        ' m_oSrcTabs and mapped into oDestTabsSrc.
                        bMulti = True
                        v = cellSources.Item(v_kk).Item(j)

                    Else
                        '如果表,表名不同，取新表名的属性，以防止有的是cross怎么表，有的是simple表
                        oSrcFld2 = FindField(cellSources(v_kk)(j), m_oSrcTabs, oSrcTab2)
                        bMulti = False
                        oField2 = FindXlField(oSrcFld2, oSrcTab2, oDestTabsSrc)
                        ' Sources with no counterpart in oDestTabsSrc contribute nothing.
                        If oField2 Is Nothing Then Continue For
                        oTable2 = oField2.Parent
                    End If

                End If

                ' Simple tables are updated immediately on the row for kk. List-style tables are
                ' buffered into XML and inserted after the loop, and cross tables are not written
                ' here.
                If oTable.Style = CESEnum_TabStyle.simple Then

                    If bMulti Then
                        '单记录写数时，把v（存于集合中的项数据）写入源头表
                        If v IsNot Nothing AndAlso CStr(v).Length > 0 Then

                            Dim querySql = "update " & oTable.LocalName &
                                " set " & oField.LocalName & "='" & CStr(v).Replace("'", "''") & "'" &
                                " where kk='" & kkSql & "' "

                            localDb.ExecSql(querySql, oExeParams, Nothing, False, Nothing)

                        End If
                    Else

                        ' Only the first returned row is checked for emptiness.
                        Dim sqlSrc = "select " & oField2.LocalName & " from " & oTable2.LocalName &
                            " where kk='" & srckkSql & "'"

                        oRsDc = localDb.ExecQuery(sqlSrc, oExeParams, Nothing)
                        Using oRsDc
                            If CStr(oRsDc.fields(0, "")) <> "" Then
                                ' 根据用户配置，生成一条 Update 指令:

                                Dim querySql = "update @t1 set @f1=(select @f0 from @t0 where kk='@kk0') where kk='@kk1' "
                                ' The update copies the value inside the database through a
                                ' subquery rather than reusing the value just read.
                                Dim querySql2 = Replace(querySql, "@t1", oTable.LocalName)
                                querySql2 = Replace(querySql2, "@f1", oField.LocalName)
                                querySql2 = Replace(querySql2, "@kk1", kkSql)
                                querySql2 = Replace(querySql2, "@t0", oTable2.LocalName)
                                querySql2 = Replace(querySql2, "@f0", oField2.LocalName)
                                querySql2 = Replace(querySql2, "@kk0", srckkSql)

                                localDb.ExecSql(querySql2, oExeParams, Nothing, False, Nothing)
                            End If
                        End Using

                    End If

                ElseIf oTable.Style <> CESEnum_TabStyle.cross Then

                    '建表 生成临时表
                    oTempNode = root.SelectSingleNode("Table[@name='" & oTable.LocalName & "']")

                    ' Buffers one "Table" element per destination table, with a Flds list of
                    ' columns, one "Field" child per target key holding "Value" entries numbered
                    ' from 1, and recordNum set to the highest number seen.
                    Dim iRecordNum As Integer
                    Dim iField As Integer

                    If oTempNode Is Nothing Then

                        oTempNode = xmlDoc.CreateElement("Table")
                        root.AppendChild(oTempNode)
                        oTempNode.SetAttribute("name", oTable.LocalName)
                        oTempNode.SetAttribute("style", oTable.Style)

                        '添加记录数
                        oTempNode.SetAttribute("recordNum", 0)
                        iRecordNum = 0

                        FldValue = ""

                    Else

                        ' recordNum only ever grows, so it always equals the longest Field column.
                        iRecordNum = CInt(oTempNode.GetAttribute("recordNum"))
                        FldValue = oTempNode.GetAttribute("Flds")

                    End If

                    '在此遍历所有的字段，!!插入所有字段名称!!
                    PubFunc.AppItemToList(oField.LocalName, FldValue, ",", False)
                    ' The insert later pairs Flds entries with Field children by position, so both
                    ' must grow in the same order.
                    oTempNode.SetAttribute("Flds", FldValue)
                    oXeField = oTempNode.SelectSingleNode("Field[@name='" & v_kk & "']")
                    If oXeField Is Nothing Then
                        oXeField = xmlDoc.CreateElement("Field")
                        oTempNode.AppendChild(oXeField)
                        oXeField.SetAttribute("name", v_kk)
                        iField = 0
                    Else
                        ' Values continue numbering after the ones already there. A field holding
                        ' 2 values followed by a query returning 3 rows gets values i=3 to 5, and
                        ' recordNum becomes 5.
                        iField = oXeField.ChildNodes.Count
                    End If

                    If bMulti Then

                        oXeValue = xmlDoc.CreateElement("Value")
                        oXeField.AppendChild(oXeValue)
                        oXeValue.SetAttribute("v", IIf(v IsNot Nothing AndAlso CStr(v) <> "", CStr(v), ""))
                        oXeValue.SetAttribute("i", iField + 1)

                        iField = iField + 1

                    Else
                        Dim sqlSrc = "select " & oField2.LocalName & " from " & oTable2.LocalName & " where kk='" & srckkSql & "'"
                        oRsDc = localDb.ExecQuery(sqlSrc, oExeParams, Nothing)
                        Using oRsDc
                            ' Every returned row becomes one numbered Value.
                            If Not oRsDc.eof AndAlso oRsDc.rowCount > 0 Then

                                '记录数据

                                '多了一步可能效率不是很高，但是节省内存
                                For k = 1 To oRsDc.rowCount

                                    oXeValue = xmlDoc.CreateElement("Value")
                                    oXeField.AppendChild(oXeValue)
                                    oXeValue.SetAttribute("v", oRsDc.fields(0, ""))
                                    oXeValue.SetAttribute("i", iField + k)

                                    oRsDc.MoveNext()
                                Next k

                                iField = iField + oRsDc.rowCount
                            End If
                        End Using
                    End If

                    '赋记录数
                    If iRecordNum < iField Then

                        oTempNode.SetAttribute("recordNum", iField)

                    End If

                End If

            Next j

            ' Records the destination column under its table's local name, merged with the entries
            ' parsed from sInitDcIds.
            If oTable.Style <> CESEnum_TabStyle.cross Then

                Dim sTbName = oTable.LocalName

                If oDcIdsDesc.ContainsKey(sTbName) Then
                    FldValue = oDcIdsDesc(sTbName)
                    PubFunc.AppItemToList(oField.LocalName, FldValue, ",", False)
                    oDcIdsDesc(sTbName) = FldValue
                Else
                    oDcIdsDesc.Add(sTbName, oField.LocalName)
                End If
            End If

        Next

        '组织数字典配置， 在DB 窗体中要使用，用于切换到本表单时配置
        If oDcIdsDesc.Count > 0 Then

            ' Rebuilt with ';' between entries and ':' inside each, then returned to the caller
            ' through the ByRef parameter.
            sInitDcIds = ReportHelpers.JoinDictionaryItems(oDcIdsDesc, ";", ":", True)

        End If

        '执行xml文档的指令
        If Not root.HasChildNodes Then
            ' 不生成 Update: 源头与目标都相同的情况, 不生成Update
            If Not bInTrans Then

                ' With nothing buffered, only the simple-table updates were made, and they are
                ' committed here if this method opened the transaction.
                If localDb.inTrans Then

                    localDb.CommitTrans()

                End If

            End If

            Exit Sub
        End If

        Dim iRecordNum2 As Integer
        Dim FldValue2 As String
        Dim querySql3 As String

        ' Writes one row per record number from 1 to recordNum for each buffered table, followed
        ' by kk and rn. If field A has i=1,2 and B has only i=1, the rows are ('a1','b1',kk,1) and
        ' ('a2','',kk,2).
        For Each oTempNode2 As XmlElement In root.ChildNodes
            '取该临时表的行数
            iRecordNum2 = CInt(oTempNode2.GetAttribute("recordNum"))
            querySql3 = "insert into " & oTempNode2.GetAttribute("name") & "(" & oTempNode2.GetAttribute("Flds") & ",kk,rn)"

            '遍历所有记录
            For i = 1 To iRecordNum2
                '取所有字段的第i行的数据到msg中
                FldValue2 = ""
                For Each oXeField2 As XmlElement In oTempNode2.ChildNodes
                    oXeValue = oXeField2.SelectSingleNode("Value[@i='" & i & "']")
                    ' A field with fewer values than recordNum gets an empty string for the
                    ' missing rows.
                    If oXeValue Is Nothing Then
                        v = ""
                    Else
                        v = oXeValue.GetAttribute("v")
                    End If

                    PubFunc.AppItemToList("'" & Replace(CStr(v), "'", "''") & "'", FldValue2, ",", True)
                Next
                '将msg写入到相应的表-不加判断数据库结构
                FldValue2 = FldValue2 & ",'" & kkSql & "'," & i
                '执行一条生成的sql写入本地库
                localDb.ExecSql(querySql3 & " values(" & FldValue2 & ")", oExeParams, Nothing, False, Nothing)
            Next
        Next

        ' Commits only a transaction this call began.
        If Not bInTrans Then

            If localDb.inTrans Then

                localDb.CommitTrans()

            End If

        End If

    End Sub

    ''' <summary>
    ''' The connection uses the database named in the shared connection state at construction time.
    ''' </summary>
    Public Sub New()
        InitDbConnection(SharedState.ConnectionState.db)
    End Sub

    ''' <summary>
    ''' Rolls back any open transaction on the local connection, including one the caller began
    ''' before SaveData.
    ''' </summary>
    Friend Sub RollbackPending()
        If localDb.inTrans Then
            localDb.RollbackTrans()
        End If
    End Sub

    ' 用一个字典存储变量名和值。在运行Initdatas时，存入初始化值。在DB窗体执行任务指令时和其他需要使用值的时候，从这个字典里面取值。
    Friend Sub SetCustomValue(ByVal sVarName As String, ByVal v As Object)
        If customValues.ContainsKey(sVarName) Then
            customValues.Item(sVarName) = v
        Else
            customValues.Add(sVarName, v)
        End If

        m_bHasInitData = True
    End Sub

    Friend Function GetCustomValues() As Generic.Dictionary(Of String, Object)
        ' Returns Nothing before initialisation or when no values were set. Otherwise it returns
        ' the live dictionary, so later SetCustomValue and Reset calls show through it.
        Return CType(IIf(m_bHasInitData AndAlso customValues.Count > 0, customValues, Nothing), Generic.Dictionary(Of String, Object))
    End Function
End Class
