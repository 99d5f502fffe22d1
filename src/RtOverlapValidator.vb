''' <summary>
''' Finds field areas that overlap and asks the user, through a Yes/No message, whether to continue
''' saving. ConfirmFieldOverlap relies on the tables object to report overlaps, while
''' ConfirmRtOverlap queries es_v_rtfs for one table's fields against other fields on the same
''' sheet. Both functions return True when nothing overlaps or when the user answers Yes.
''' </summary>
Friend Module RtOverlapValidator

    '检查重叠字段
    'B-FIX-2013032700002
    Public Function ConfirmFieldOverlap(ByVal objRtts As ESRtTables) As Boolean

        Dim p_strOverlapDetail As String = ""

        If objRtts.FldsOverlap(p_strOverlapDetail) Then
            ' The detail text filled in by FldsOverlap is shown under the R21312 prompt, and this
            ' overload makes No the default button.
            If ErrorControl.EchoMsg(Localizer.GetText("R21312", "本表字段与其他表字段区域有重叠，是否继续保存？重叠区域如下: ") & vbCrLf & p_strOverlapDetail, MessageBoxButtons.YesNo) = DialogResult.Yes Then
                ConfirmFieldOverlap = True
            Else
                ConfirmFieldOverlap = False
            End If

        Else
            ConfirmFieldOverlap = True
        End If

    End Function


    '只检查指定表
    Public Function ConfirmRtOverlap(ByVal objTable As ESRtTable) As Boolean
        Dim p_strSQL As String = ""
        Dim p_objESDba As CLDBCommon.IDBAccessor
        Dim p_objPara As CLDBCommon.cESParams
        Dim p_objRst As CLDBCommon.IESRecordset
        Dim p_intRttId As Integer
        Dim p_strTmpStr2 As String
        Dim p_strSearch1 As String
        Dim p_strSearch2 As String
        Dim p_strOverlapDetail As String


        p_objESDba = DBHelper.CreateDba2Local(SharedState.ConnectionState.db, "")
        p_objPara = New CLDBCommon.cESParams
        ' Parameters are bound by position, so RtId must be added before RttId to match the two
        ' placeholders.
        DBHelper.SetCol(p_objPara, "RtId", objTable.RtId, CLDBCommon.ESDataTypes.Cst_dt_string, False, Nothing, False, -1)
        'B-FIX-2013032100002
        p_intRttId = objTable.Id
        DBHelper.SetCol(p_objPara, "RttId", p_intRttId, CLDBCommon.ESDataTypes.Cst_dt_number, False, Nothing, False, -1)

        ' Two areas overlap when, on both rows (Rf to Rt) and columns (Cf to Ct), the distance
        ' between their centres is at most the sum of their half-spans. For example, rows 1 to 3
        ' and rows 3 to 5 have centres 2 and 4, a distance of 2 and half-spans of 1 + 1, so areas
        ' that only touch still count.
        p_strSQL = "select t1.DtName as DtName1,t1.FldName as FldName1,t1.DataRng as DataRng1," & _
                    "t2.DtName as DtName2,t2.FldName as FldName2,t2.DataRng as DataRng2 " & _
                    "from es_v_rtfs t1, es_v_rtfs t2 where abs((t1.Rt + t1.Rf)/2.0 - (t2.rt + t2.rf)/2.0) <= (t1.Rt - t1.Rf)/2.0 + (t2.rt - t2.rf)/2.0 " & _
                    "and abs((t1.Ct+t1.Cf)/2.0-(t2.Ct+t2.Cf)/2.0)<=(t1.Ct-t1.Cf)/2.0+(t2.Ct-t2.Cf)/2.0 and t1.rtId=t2.rtId " & _
                    "and t1.rtId= ? and t1.RttId =? and t1.sheetId =t2.sheetId and t1.rtfId<>t2.rtfId"

        p_objRst = p_objESDba.ExecQuery(p_strSQL, p_objPara, Nothing)

        p_strOverlapDetail = ""
        Using p_objRst
            If p_objRst.rowCount > 0 Then
                p_strTmpStr2 = ""
                Do While Not p_objRst.eof
                    'B-FIX-2013032700002
                    p_strSearch1 = p_objRst.Fields("DtName1") & "." & p_objRst.Fields("FldName1") & "[" & p_objRst.Fields("DataRng1") & "]"
                    p_strSearch2 = p_objRst.Fields("DtName2") & "." & p_objRst.Fields("FldName2") & "[" & p_objRst.Fields("DataRng2") & "]"
                    ' The same pair can come back in both orders. A row is skipped when
                    ' PubFunc.ItemExists finds the reversed key in p_strOverlapDetail; otherwise a
                    ' readable pair joined by the R27543 text is added to the message list.
                    If PubFunc.ItemExists(p_strSearch2 & p_strSearch1, p_strOverlapDetail, ",") Then
                        p_objRst.MoveNext()
                    Else
                        PubFunc.AppItemToList(p_strSearch1 & p_strSearch2, p_strOverlapDetail, ",", False)
                        p_strTmpStr2 = PubFunc.AppItemToList(p_strSearch1 & Localizer.GetText("R27543", "和") & p_strSearch2, p_strTmpStr2, ",", False)
                        p_objRst.MoveNext()
                    End If
                Loop
                If ErrorControl.EchoMsg(Localizer.GetText("R21312", "本表字段与其他表字段区域有重叠，是否继续保存？重叠区域如下: ") & vbCrLf & _
                    p_strTmpStr2, MessageBoxButtons.YesNo) <> DialogResult.Yes Then
                    ' Only a refusal returns False, and leaving the Using block through GoTo still
                    ' disposes the recordset.
                    GoTo Verification_Fail
                End If
            End If
            p_objRst.Close()
        End Using
        ' A query with no rows shows no prompt and returns True.
        Return True
Verification_Fail:
        Return False
    End Function

End Module
