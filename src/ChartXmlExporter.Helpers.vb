    ' Helpers for chart XML export. One function finds which merged formatting area in a page XML
    ' node contains a given sheet cell, and returns that area's index and its group number. The
    ' other converts Excel's BGR integer colour to an HTML-style hex string. The two functions
    ' share no state.
    Partial Friend Module ChartXmlExporter


#Region "合并区域时，计算权重"

        ''' <summary>
        ''' Holds an index ID together with its order, title and label, for a cell's place inside a
        ''' merged area.
        ''' </summary>
        Private Structure CellBounds  '记录某个单元格（索引ID）在合并区域内的位置信息
            Dim Id As Integer
            Dim Order As Integer
            Dim Title As String
            Dim Label As String
        End Structure

        ''' <summary>
        ''' Members are numbered from 1, so a zero value matches none of them.
        ''' </summary>
        Private Enum ChartGroupKind           '移植自Word10，占位
            AreaGroups = 1
            BarGroups = 2
            ColumnGroups = 3
            DoughnutGroups = 4
            LineGroups = 5
            PieGroups = 6
        End Enum

        ''' <summary>
        ''' Returns True unless an error is raised. A True result with rtnLngGrid of 0 means either
        ''' nodePage was Nothing or no area matched; in both cases rtnLngAreaGroup keeps whatever
        ''' value the caller passed in.
        ''' </summary>
        Private Function TryFindFormatRange(ByVal sheetIndex As Integer, ByVal r1 As Integer, ByVal c1 As Integer, ByRef rtnLngGrid As Integer, _
                                            Optional ByRef rtnLngAreaGroup As Integer = 0 _
                                            , Optional ByRef nodePage As System.Xml.XmlElement = Nothing _
                                            , Optional ByRef errNumber As Integer = 0 _
                                            , Optional ByRef errDescription As System.String = "") As Boolean
            TryFindFormatRange = True

            rtnLngGrid = 0

            On Error GoTo ErrLine

            Dim nodeAreas As System.Xml.XmlElement
            If nodePage Is Nothing Then
            Else
                ' Picks the first f under a t child whose sh equals sheetIndex and whose r1..r2
                ' and c1..c2 ranges both contain the cell. For example, r1=5, c1=2 matches an f
                ' with r1=3, r2=7, c1=1, c2=4.
                nodeAreas = nodePage.SelectSingleNode("t/f[./@sh=" & sheetIndex & " and ./@r1<=" & r1 & " and ./@r2>=" & r1 & " and ./@c1<=" & c1 & " and ./@c2>=" & c1 & "]")
                If nodeAreas Is Nothing Then

                Else
                    ' i is the area's index and s on the enclosing t is its group. A missing
                    ' attribute makes CInt or .Value raise, which routes to ErrLine.
                    rtnLngGrid = CInt(nodeAreas.GetAttribute("i"))
                    rtnLngAreaGroup = CInt(nodeAreas.ParentNode.Attributes.GetNamedItem("s").Value)
                End If
            End If
OnExit:
            nodeAreas = Nothing
            Exit Function
ErrLine:
            ' Any error sets the result to False and hands Err's number and text back through the
            ' ByRef parameters before the normal exit runs.
            TryFindFormatRange = False
            errNumber = Err.Number
            errDescription = Err.Description
            Resume OnExit

        End Function

#End Region

        ''' <summary>
        ''' 把R，G,B字节转为颜色
        ''' </summary>
        ''' <param name="lngClr"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function BgrToHexColor(ByVal lngClr As Integer) As String
            Dim hexClr As String, strClr As String

            ' Hex adds no leading zeros, so the string is padded to six digits before slicing. For
            ' example, 255 gives "FF", padded to "0000FF", which ends as "#FF0000".
            hexClr = Hex(lngClr)

            If Len(hexClr) < 6 Then
                hexClr = New String("0"c, 6 - Len(hexClr)) & hexClr
            End If
            ' The first and last digit pairs are swapped to turn Excel's red-in-low-byte order
            ' into RGB. With more than six hex digits, as for negative input, the slices no longer
            ' line up with the three low bytes.
            strClr = "#" & Right(hexClr, 2) & Mid(hexClr, 3, 2) & Left(hexClr, 2)

            Return strClr

        End Function

    End Module
