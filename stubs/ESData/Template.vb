' Stands in for the template metadata and rule objects of the maker's data library (ESIntefaces): a template's
' data tables with their fields (store tables ESRtTable, ESRtField and the field's links, standards and binds)
' and its rules (cRuleBase, cRuleQry, cRuleProcedure ...).
Imports System.Xml

Namespace ESIntefaces
    ''' <summary>
    ''' Stub template metadata: ESRtTables holds a template's data tables and searches across them,
    ''' and the other classes are mostly plain property bags for fields, links, standards, binds and
    ''' rules. ItemById compares ids as strings, and FindFld walks every field of every table,
    ''' returning the first whose Id matches or Nothing. FldsOverlap compares each pair of fields
    ''' once and treats the row span Rf..Rt and column span Cf..Ct as inclusive, so on one sheet
    ''' rows 2-4 and rows 4-6 with shared columns overlap at row 4. GenerateXML writes one t element
    ''' per table with an f child per field, and HasSpecialFld gathers its flags and comma lists of
    ''' filtered field ids in one pass. FldSign and FillManner return the object itself, NotNullCond
    ''' builds a fresh ESNotNullCond on each read, and the rule lists key on RuleId, with
    ''' cRuleProcedures converting its index argument to a string.
    ''' </summary>
    Public Class ESRtTables
        Inherits ESList(Of ESRtTable)

        Public Function ItemById(ByVal id As Object) As ESRtTable
            Return Items.Find(Function(t) CStr(t.Id) = CStr(id))
        End Function
        Public Function FindFld(ByVal rtfId As Integer) As ESRtField
            For Each t In Items
                For Each f As ESRtField In t.Fields
                    If f.Id = rtfId Then Return f
                Next
            Next
            Return Nothing
        End Function
        Private Iterator Function AllFields() As IEnumerable(Of KeyValuePair(Of ESRtTable, ESRtField))
            For Each t In Items
                For Each f As ESRtField In t.Fields
                    Yield New KeyValuePair(Of ESRtTable, ESRtField)(t, f)
                Next
            Next
        End Function

        ''' <summary>True when two fields on one sheet share a cell; detail lists each pair "T.F(range) - T.F(range)".</summary>
        Public Function FldsOverlap(ByRef detail As String) As Boolean
            Dim all = AllFields().ToList()
            detail = ""
            For i As Integer = 0 To all.Count - 1
                For j As Integer = i + 1 To all.Count - 1
                    Dim a = all(i).Value, b = all(j).Value
                    If a.SheetId = b.SheetId AndAlso a.Rf <= b.Rt AndAlso b.Rf <= a.Rt AndAlso a.Cf <= b.Ct AndAlso b.Cf <= a.Ct Then
                        detail &= all(i).Key.Name & "." & a.Name & "(" & a.DataRng & ") - " & all(j).Key.Name & "." & b.Name & "(" & b.DataRng & ")" & vbCrLf
                    End If
                Next
            Next
            Return detail <> ""
        End Function

        ''' <summary>The tables' places: ts/t[@i, @s, @sh, @r1, @c1, @r2, @c2]/f[@i, @hm, @sh, @r1, @c1, @r2, @c2].</summary>
        Public Function GenerateXML(Optional ByVal p1 As Boolean = False, Optional ByVal p2 As String = "", Optional ByVal p3 As String = "", Optional ByVal p4 As Object = Nothing) As String
            Dim doc As New XmlDocument
            Dim ts = doc.AppendChild(doc.CreateElement("ts"))
            For Each t In Items
                Dim te = CType(ts.AppendChild(doc.CreateElement("t")), XmlElement)
                SetAttrs(te, "i", t.Id, "s", t.Style, "sh", t.SheetId, "r1", t.Rf, "c1", t.Cf, "r2", t.Rt, "c2", t.Ct)
                For Each f As ESRtField In t.Fields
                    SetAttrs(CType(te.AppendChild(doc.CreateElement("f")), XmlElement), "i", f.Id, "bt", f.BaseType, "hm", f.HeadMark, "sh", f.SheetId, "r1", f.Rf, "c1", f.Cf, "r2", f.Rt, "c2", f.Ct)
                Next
            Next
            Return doc.OuterXml
        End Function
        Private Shared Sub SetAttrs(ByVal e As XmlElement, ByVal ParamArray nameValues() As Object)
            For k As Integer = 0 To nameValues.Length - 1 Step 2
                e.SetAttribute(CStr(nameValues(k)), CStr(nameValues(k + 1)))
            Next
        End Sub

        ''' <summary>
        ''' What kinds of field the template holds: pictures, filtered standards, linked cells, charts (a
        ''' picture map), fill prompts; specialCondition and fieldIdList list the ids of fields with a
        ''' standard filter.
        ''' </summary>
        Public Sub HasSpecialFld(ByRef hasPictures As Boolean, ByRef hasSpecialFilters As Boolean, ByRef lockLinkCells As Boolean, ByRef specialCondition As String, ByRef hasCharts As Boolean, ByRef fieldIdList As String, ByRef fillPromptEnabled As Boolean)
            hasPictures = False : hasSpecialFilters = False : lockLinkCells = False : hasCharts = False : fillPromptEnabled = False
            specialCondition = "" : fieldIdList = ""
            For Each p In AllFields()
                Dim f = p.Value
                hasPictures = hasPictures OrElse f.BaseType = CESEnum_BaseType.Picture
                lockLinkCells = lockLinkCells OrElse f.LinkType <> Enum_LinkType.None
                hasCharts = hasCharts OrElse f.BaseType = CESEnum_BaseType.estImageMap
                fillPromptEnabled = fillPromptEnabled OrElse f.FillPrompt <> ""
                If f.StdFilter <> "" Then
                    hasSpecialFilters = True
                    specialCondition &= If(specialCondition = "", "", ",") & f.Id
                    fieldIdList &= If(fieldIdList = "", "", ",") & f.Id
                End If
            Next
        End Sub
    End Class

    Public Class ESRtTable
        Public Property Id As Integer
        Public Property RtId As String = ""
        Public Property Name As String = ""
        Public Property Style As Integer
        Public Property SheetId As Integer
        Public Property Rf As Integer
        Public Property Cf As Integer
        Public Property Rt As Integer
        Public Property Ct As Integer
        Public Property Created As Boolean
        Public Property Required As Boolean
        Public Property ExtRightward As Boolean
        Public Property ExtDownward As Boolean
        Public Property Fields As New ESList(Of ESRtField)
    End Class

    Public Class ESRtField
        Public Property Id As Integer
        Public Property RttId As Integer
        Public Property Name As String = ""
        Public Property HeadMark As Integer
        Public Property BaseType As CESEnum_BaseType
        Public Property SpecialBaseType As CESEnum_SpecialBaseType
        Public Property StdType As CESEnum_StdType
        Public Property StdId As Integer
        Public Property StdName As String = ""
        Public Property SheetId As Integer
        Public Property Rf As Integer
        Public Property Cf As Integer
        Public Property Rt As Integer
        Public Property Ct As Integer
        Public Property DataRng As String = ""
        Public Property L As Integer
        Public Property LocType As CESEnum_LocType
        Public Property LinkType As Enum_LinkType
        Public Property NotNull As Boolean
        Public Property NotNullCondSpec As String = ""
        Public Property NotNullCondDistinct As Boolean
        Public Property IsPk As Boolean
        Public Property IsIdentity As Boolean
        Public Property Prompt As String = ""
        Public Property FillPrompt As String = ""
        Public Property OpCondSpec As String = ""
        Public Property OpCondSpecLinkRt As String = ""
        Public Property FilterNoMatch As Boolean
        Public Property TreeSeparateFill As Boolean
        Public Property StdFilter As String = ""
        Public Property StdFilterSpec As String = ""
        Public Property StdMia As Boolean
        Public Property ListFill As String = ""
        Public Property MultiSel As Boolean
        Public Property ListGrpSpec As String = ""
        Public Property CheckDescendant As Boolean
        Public Property IsUrl As Boolean
        Public Property Is2dBarcode As Boolean
        Public Property IsSignature As Boolean
        Public Property NoClear As Boolean
        Public Property IsMerge As Boolean
        Public Property MergeDependFld As Integer
        Public Property FldSpecial As Boolean
        Public Property InputFingerPrint As Boolean
        Public Property RtnTypeOnFpMatched As CESEnum_RtnTypeOnFpMatched
        Public Property RtnOnFpMatched As String = ""
        Public Property RtnOnFpMatchFail As String = ""
        Public Property ScopeOfFpMatch As CESEnum_ScopeOfFpMatch
        Public Property RtfIdForFpMatch As Integer
        Public Property FldMeanForFpMatch As CESEnum_FldMeanForFpMatch
        Public Property FileSizeLimit As String = ""
        Public Property FileExt As String = ""
        Public Property TimeFmt As Integer
        Public Property AutoCompress As Boolean
        Public Property IgnoreChar As String = ""
        Public Property DateAutoPopup As Boolean
        Public Property FldLinks As New ESRtFldLinks
        Public Property FldStdList As New ESRtFldStds
        Public Property FldIdBinds As New ESRtFldStdBindList
        Public Property PropBinds As New ESRtFldPropBinds
        ''' <summary>The condition under which a not-null field must be filled (Spec, Distinct).</summary>
        Public ReadOnly Property NotNullCond As ESNotNullCond
            Get
                Return New ESNotNullCond With {.Spec = NotNullCondSpec, .Distinct = NotNullCondDistinct}
            End Get
        End Property
    End Class
    Public Class ESNotNullCond
        Public Property Spec As String = ""
        Public Property Distinct As Boolean
    End Class

    Public Class ESRtFldLink
        Public Property RtfId As Integer
        Public Property LinkRtId As String = ""
        Public Property LinkRtName As String = ""
        Public Property LinkToUrl As String = ""
        Public Property LinkPara As String = ""
        Public Property LinkEditMode As Integer
        Public Property LinkIgnoreFill As Boolean
        Public Property CheckAuth As Boolean
        Public Property CloseOriCase As Boolean
    End Class
    Public Class ESRtFldLinks : Inherits ESList(Of ESRtFldLink) : End Class
    ''' <summary>A field's standard (drop-down, tree, barcode ...); FldSign gives its signature's bound fields.</summary>
    Public Class ESRtFldStd
        Public Property RtfId As Integer
        Public Property StdId As Integer
        Public Property TreeRtnType As Integer
        Public Property SortByNode As Boolean
        Public Property BarcodeMia As Boolean
        Public Property UseTypeOf2dBarcode As CesEnum_UseTypeOf2dBarcode
        Public Property BindRtfIds As String = ""
        Public ReadOnly Property FldSign As ESRtFldStd
            Get
                Return Me
            End Get
        End Property
    End Class
    Public Class ESRtFldStds : Inherits ESList(Of ESRtFldStd) : End Class
    Public Class ESRtFldStdBind
        Public Property RtfId As Integer
        Public Property BindRtfId As Integer
    End Class
    Public Class ESRtFldStdBindList : Inherits ESList(Of ESRtFldStdBind) : End Class
    Public Class ESRtFldPropBind
        Public Property RtfId As Integer
        Public Property Type As FldPropType
        Public Property BindRtfId As Integer
    End Class
    Public Class ESRtFldPropBinds : Inherits ESList(Of ESRtFldPropBind) : End Class

    ' Rules. Every kind is a row of the store's cRuleBase table (RuleKind tells the kinds apart).
    Public Class cRuleBase
        Public Property RuleId As Integer
        Public Property RuleName As String = ""
        Public Property RuleKind As String = ""
        Public Property RtId As String = ""
        Public Property RuleType As CESEnum_RuleType
        Public Property SuperRuleType As CESEnum_SuperRuleType
        Public Property Op As String = ""
        Public Property AppOrder As Integer
        Public Property AppVBA As Boolean
        Public Property Disabled As Boolean
        Public Property Spec As String = ""
    End Class
    ''' <summary>A query (fill) rule: where it writes, how, and when it runs again.</summary>
    Public Class cRuleQry
        Inherits cRuleBase
        Public Property DestTabLocalName As String = ""
        Public Property IfClearDataFld As Boolean
        Public Property HasMatchOp As Boolean
        Public Property IfDelRow As Boolean
        Public Property IsNullLock As Boolean
        Public Property IsUnLock As Boolean
        Public Property HasCurUserParam As Boolean
        Public Property HInterval As Integer
        Public Property IntervalUnit As CESEnum_TimeUnit
        Public Property StartCondSpec As String = ""
        Public Property StopCondSpec As String = ""
        Public Property StopCondJudgeAt As CESEnum_RuleQryStopCondJudgeAt
        Public Property OrientPartn As String = ""
        Public Property FillOp As Enum_RuleFillOp
        Public Property FillContent As String = ""
        Public Property SubOp As String = ""
        Public Property OverwriteSpace As Boolean
        Public Property BackFromStr As Boolean
        Public Property OpCondSpec As String = ""
        Public Property ActionDef As String = ""
        Public ReadOnly Property FillManner As cRuleQry
            Get
                Return Me
            End Get
        End Property
        Public Sub GetInfo(ByRef orientPartn As String, ByRef fillOp As Enum_RuleFillOp, ByRef fillContent As String, ByRef subOp As String, ByRef overwriteSpace As Boolean, ByRef backFromStr As Boolean, ByRef opCondSpec As String, ByRef actionDef As String)
            orientPartn = Me.OrientPartn : fillOp = Me.FillOp : fillContent = Me.FillContent : subOp = Me.SubOp
            overwriteSpace = Me.OverwriteSpace : backFromStr = Me.BackFromStr : opCondSpec = Me.OpCondSpec : actionDef = Me.ActionDef
        End Sub
    End Class
    Public Class cRuleProcedure : Inherits cRuleQry : End Class
    Public Class cRules
        Inherits ESList(Of cRuleBase)
        Protected Overrides ReadOnly Property KeyName As String
            Get
                Return "RuleId"
            End Get
        End Property
    End Class
    Public Class cRuleQrys
        Inherits ESList(Of cRuleQry)
        Protected Overrides ReadOnly Property KeyName As String
            Get
                Return "RuleId"
            End Get
        End Property
    End Class
    ''' <summary>Procedure rules, looked up by rule id.</summary>
    Public Class cRuleProcedures
        Inherits ESList(Of cRuleProcedure)
        Protected Overrides ReadOnly Property KeyName As String
            Get
                Return "RuleId"
            End Get
        End Property
        Default Public Shadows ReadOnly Property Item(ByVal ruleId As Object) As cRuleProcedure
            Get
                Return MyBase.Item(CStr(ruleId))
            End Get
        End Property
    End Class
    Public Class cRuleInsDTs : Inherits cRuleQrys : End Class
    Public Class cRuleUpds : Inherits cRuleQrys : End Class
    Public Class cRuleDelDetails : Inherits cRuleQrys : End Class
    Public Class cRuleInsDetails : Inherits cRuleQrys : End Class
    Public Class cRuleNewCases : Inherits cRuleQrys : End Class
    Public Class cRuleDelCases : Inherits cRuleQrys : End Class
    Public Class cRuleNewWords : Inherits cRuleQrys : End Class
    Public Class cRuleWebApiWriters : Inherits cRuleQrys : End Class
    Public Class cRuleWebApiReaders : Inherits cRuleQrys : End Class
End Namespace
