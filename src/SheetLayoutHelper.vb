' Assigns every "rc" element of an XML layout a numeric "deep" level and, for ranges spanning
' several rows or columns, a per-cell "step" increment. The level comes from the ranges its child
' references point at. ComputeAllDepths drives the recursive getDeep over every rc, and getDeep
' stores its results as attributes so later calls reuse them. When a range's step comes out
' negative, getDeep marks it "wait". A second pass then clears and recomputes those ranges and any
' with step 0.
Imports System.Xml

Module SheetLayoutHelper

    ''' <summary>
    ''' Errors from every getDeep call are appended to ferr rather than raised, so callers should
    ''' inspect ferr afterwards.
    ''' </summary>
    Public Sub ComputeAllDepths(ByRef fmout As Xml.XmlElement, Optional ByRef ferr As String = "")
        Dim rc As XmlElement
        Dim rcs As XmlNodeList
        rcs = fmout.GetElementsByTagName("rc")
        For Each rc In rcs
            getDeep(fmout, rc, ferr)
        Next
        ' A "wait" mark means a step was clamped, so the ranges with wait or step 0 get their
        ' attributes removed. They are then recomputed against the levels already fixed by the
        ' first pass.
        Dim rcs1 As XmlNodeList = fmout.SelectNodes(".//rc[@wait]")
        If rcs1.Count > 0 Then
            rcs = fmout.SelectNodes(".//rc[@wait or @step=0]")
            For Each rc In rcs
                rc.RemoveAttribute("deep")
                rc.RemoveAttribute("step")
                rc.RemoveAttribute("wait")
            Next
            For Each rc In rcs
                getDeep(fmout, rc, ferr)
            Next

        End If
    End Sub

    ''' <summary>
    ''' Returns rc's level: the highest level any referenced cell reaches, plus one per cycle hit,
    ''' plus one. links carries the comma-separated "i" values on the current recursion path.
    ''' </summary>
    Private Function getDeep(ByRef fmout As XmlElement, ByRef rc As XmlElement, ByRef ferr As String, Optional links As String = "") As Integer
        ' Stored levels are reused, which also ends recursion into ranges already finished.
        If rc.Attributes.GetNamedItem("deep") IsNot Nothing Then
            getDeep = rc.GetAttribute("deep")
            Exit Function
        End If
        Dim iR As Integer
        Dim iC As Integer
        Dim s1 As String = ""
        On Error GoTo trycatch
        Dim max As Integer = 0
        Dim rc1 As XmlElement
        Dim rc2 As XmlElement
        Dim r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer
        Dim cnt As Integer
        Dim ld As Integer
        Dim s As Integer
        Dim sh As Integer
        Dim step_ As Integer

        Dim i As String = rc.GetAttribute("i")
        If links.Length = 0 Then
            links = i
        Else
            links = links & "," & i
        End If
        ' Each child holds a cell range r1..r2, c1..c2 on sheet sh, and every cell in it is
        ' scanned.
        For Each rc1 In rc.ChildNodes
            r1 = rc1.GetAttribute("r1")
            c1 = rc1.GetAttribute("c1")
            r2 = rc1.GetAttribute("r2")
            c2 = rc1.GetAttribute("c2")
            sh = rc1.GetAttribute("sh")
            For iR = r1 To r2
                For iC = c1 To c2
                    ' Finds the rc on the same sheet whose rectangle contains the cell; a cell
                    ' covered by no rc contributes 0.
                    rc2 = fmout.SelectSingleNode("fm/rcs/rc[@sh='" & sh & "' and @r1<=" & iR & " and " & iR & "<=@r2 and @c1<=" & iC & " and " & iC & "<=@c2]")
                    If rc2 Is Nothing Then
                        s = 0
                    Else
                        If rc2.Attributes.GetNamedItem("deep") Is Nothing Then
                            i = rc2.GetAttribute("i")
                            ' Commas around both strings keep an id such as 7 from matching inside
                            ' 17. A range already on the path counts as a cycle rather than being
                            ' recursed into.
                            If InStr("," & links & ",", "," & i & ",") > 0 Then
                                s = 0
                                cnt += 1
                            Else
                                s = getDeep(fmout, rc2, ferr, links)
                            End If
                        Else
                            s = CInt(rc2.GetAttribute("deep"))
                        End If
                        ' Inside a multi-cell range the level grows per row or column. With deep
                        ' 3, step 2 and rows starting at 5, cell row 7 gives 3 + (7-5)*2 = 7.
                        If s > 0 Then
                            If CInt(rc2.GetAttribute("r2")) > CInt(rc2.GetAttribute("r1")) Then
                                step_ = rc2.GetAttribute("step")
                                s = s + (iR - rc2.GetAttribute("r1")) * step_
                            ElseIf CInt(rc2.GetAttribute("c2")) > CInt(rc2.GetAttribute("c1")) Then
                                step_ = rc2.GetAttribute("step")
                                s = s + (iC - rc2.GetAttribute("c1")) * step_
                            End If
                        End If
                    End If
                    If max < s Then max = s
                Next
            Next
        Next
        ' For example, a highest cell level of 4 plus one cycle gives deep 4+1+1 = 6.
        max = max + cnt + 1
        rc.SetAttribute("deep", max)
        getDeep = max
        ' Only a range longer than one row or one column needs a step; rows are checked before
        ' columns.
        If CInt(rc.GetAttribute("r2")) > CInt(rc.GetAttribute("r1")) Then
            s1 = "r"
        ElseIf CInt(rc.GetAttribute("c2")) > CInt(rc.GetAttribute("c1")) Then
            s1 = "c"
        End If
        If s1 <> "" Then
            ld = max
            max = 0
            cnt = 0
            ' While the step pass runs, any reference back to this range reads -1 as its step.
            rc.SetAttribute("step", -1)
            For Each rc1 In rc.ChildNodes
                r1 = rc1.GetAttribute("r1")
                c1 = rc1.GetAttribute("c1")
                r2 = rc1.GetAttribute("r2")
                c2 = rc1.GetAttribute("c2")
                sh = rc1.GetAttribute("sh")
                ' Where an r1_n/r2_n (or c1_n/c2_n) value exceeds the original bound, that bound
                ' moves by one cell. The rescan then sees the references as they would be from the
                ' next row or column.
                If s1 = "r" Then
                    If rc1.Attributes.GetNamedItem("r1_n") IsNot Nothing Then
                        If CInt(rc1.GetAttribute("r1_n")) > CInt(rc1.GetAttribute("r1")) Then
                            r1 = r1 + 1
                        End If
                        If CInt(rc1.GetAttribute("r2_n")) > CInt(rc1.GetAttribute("r2")) Then
                            r2 = r2 + 1
                        End If
                    End If
                Else
                    If rc1.Attributes.GetNamedItem("c1_n") IsNot Nothing Then
                        If CInt(rc1.GetAttribute("c1_n")) > CInt(rc1.GetAttribute("c1")) Then
                            c1 = c1 + 1
                        End If
                        If CInt(rc1.GetAttribute("c2_n")) > CInt(rc1.GetAttribute("c2")) Then
                            c2 = c2 + 1
                        End If
                    End If
                End If
                For iR = r1 To r2
                    For iC = c1 To c2
                        rc2 = fmout.SelectSingleNode("fm/rcs/rc[@sh='" & sh & "' and @r1<=" & iR & " and " & iR & "<=@r2 and @c1<=" & iC & " and " & iC & "<=@c2]")
                        If rc2 Is Nothing Then
                            s = 0
                        Else
                            If rc2.Attributes.GetNamedItem("deep") Is Nothing Then
                                i = rc2.GetAttribute("i")
                                If InStr("," & links & ",", "," & i & ",") > 0 Then
                                    s = 0
                                    cnt += 1
                                Else
                                    s = getDeep(fmout, rc2, ferr, links)
                                End If
                            Else
                                s = CInt(rc2.GetAttribute("deep"))
                            End If
                            If s > 0 Then
                                If CInt(rc2.GetAttribute("r2")) > CInt(rc2.GetAttribute("r1")) Then
                                    step_ = rc2.GetAttribute("step")
                                    s = s + (iR - rc2.GetAttribute("r1")) * step_
                                ElseIf CInt(rc2.GetAttribute("c2")) > CInt(rc2.GetAttribute("c1")) Then
                                    step_ = rc2.GetAttribute("step")
                                    s = s + (iC - rc2.GetAttribute("c1")) * step_
                                End If
                            End If
                        End If
                        If max < s Then max = s
                    Next
                Next
            Next
            ' The step is the second pass's level minus the first: 8 against a first level of 6
            ' gives step 2.
            max = max + cnt + 1
            s = max - ld
            ' A drop is clamped to 0 and flagged so ComputeAllDepths recomputes this range.
            If s < 0 Then
                rc.SetAttribute("step", 0)
                rc.SetAttribute("wait", 1)
            Else
                rc.SetAttribute("step", s)
            End If
        End If
done:
        rc2 = Nothing : rc1 = Nothing
        Exit Function
' Any failure, such as a missing numeric attribute that cannot convert, is logged to ferr. The
' function then returns whatever level was assigned before the failure.
trycatch:
        ferr = ferr & "getDeep error :" & Err.Description & vbCrLf
        Resume done
    End Function

End Module
