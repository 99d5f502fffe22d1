' Turns the borders of an Excel range into a compact string of border ids, and collects each
' distinct border style as a child element of a shared XML node. BuildBorderSpec picks the six
' borders (four edges and two diagonals). It can override edges from an outer Borders collection
' or recheck merged areas through FindEdgeBorder, then hands each border to GetBorderId.
' GetBorderId deduplicates by a style, weight and color key stored on each element, so the same
' bordersNode must be passed across calls for ids to be reused. Errors are appended to the
' caller's errorLog string rather than raised.
Imports System.Xml
Imports Microsoft.Office.Interop.Excel

Partial Module ChartXmlExporter


    ''' <summary>
    ''' Returns six space-separated ids in the order top, bottom, left, right, diagonal down,
    ''' diagonal up, for example "2 2 0 0 0 0" when only top and bottom carry the same line. Mode 0
    ''' returns an empty string when no border has a line. Mode 1 expects outerBorders to be set.
    ''' Any other mode uses the cell's borders as they are. On an error the message is appended to
    ''' errorLog and the function returns Nothing.
    ''' </summary>
    Private Function BuildBorderSpec(ByVal cellBorders As Microsoft.Office.Interop.Excel.Borders, _
                         ByRef bordersNode As XmlElement, Optional ByRef errorLog As String = "", _
                         Optional ByVal mode As Int32 = 0, _
                         Optional ByVal outerBorders As Microsoft.Office.Interop.Excel.Borders = Nothing _
                        ) _
                        As String


        Dim bottomBorder As Microsoft.Office.Interop.Excel.Border
        Dim diagonalDownBorder As Microsoft.Office.Interop.Excel.Border
        Dim diagonalUpBorder As Microsoft.Office.Interop.Excel.Border
        Dim leftBorder As Microsoft.Office.Interop.Excel.Border
        Dim rightBorder As Microsoft.Office.Interop.Excel.Border
        Dim topBorder As Microsoft.Office.Interop.Excel.Border
        Dim result As String = ""

        ' From here any failure, including an error reading a border property, jumps to the
        ' handler at L0.
        On Error GoTo L0


        ' A DBNull line style is treated like no line, so a range whose six borders are all
        ' unlined or DBNull yields the empty string without touching bordersNode.
        If mode = 0 Then

            If Not IsDBNull(cellBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeTop).LineStyle) Then
                If CInt(cellBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeTop).LineStyle) <> XlLineStyle.xlLineStyleNone Then GoTo L1
            End If

            If Not IsDBNull(cellBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom).LineStyle) Then
                If CInt(cellBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom).LineStyle) <> XlLineStyle.xlLineStyleNone Then GoTo L1
            End If

            If Not IsDBNull(cellBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft).LineStyle) Then
                If CInt(cellBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft).LineStyle) <> XlLineStyle.xlLineStyleNone Then GoTo L1
            End If


            If Not IsDBNull(cellBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight).LineStyle) Then
                If CInt(cellBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight).LineStyle) <> XlLineStyle.xlLineStyleNone Then GoTo L1
            End If

            If Not IsDBNull(cellBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlDiagonalDown).LineStyle) Then
                If CInt(cellBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlDiagonalDown).LineStyle) <> XlLineStyle.xlLineStyleNone Then GoTo L1
            End If

            If Not IsDBNull(cellBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlDiagonalUp).LineStyle) Then
                If CInt(cellBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlDiagonalUp).LineStyle) <> XlLineStyle.xlLineStyleNone Then GoTo L1
            End If

            Return result

        End If

' Reached directly in every mode other than 0, and in mode 0 once any border has a line.
L1:
        topBorder = cellBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeTop)

        ' In mode 1 the outer collection's edge wins only when it has a real line; otherwise the
        ' cell's own edge stays.
        If (mode = 1) Then

            If Not IsDBNull(outerBorders(-4160).LineStyle) Then
                If CInt(outerBorders(-4160).LineStyle) <> XlLineStyle.xlLineStyleNone Then
                    topBorder = outerBorders(-4160)
                End If
            End If

        End If

        bottomBorder = cellBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeBottom)

        If (mode = 1) Then

            If Not IsDBNull(outerBorders(-4107).LineStyle) Then
                If CInt(outerBorders(-4107).LineStyle) <> XlLineStyle.xlLineStyleNone Then
                    bottomBorder = outerBorders(-4107)
                End If
            End If

        End If

        leftBorder = cellBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeLeft)

        If (mode = 1) Then

            If Not IsDBNull(outerBorders(-4131).LineStyle) Then
                If CInt(outerBorders(-4131).LineStyle) <> XlLineStyle.xlLineStyleNone Then
                    leftBorder = outerBorders(-4131)
                End If
            End If

        End If

        rightBorder = cellBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlEdgeRight)

        If (mode = 1) Then
            If Not IsDBNull(outerBorders(-4152).LineStyle) Then
                If CInt(outerBorders(-4152).LineStyle) <> XlLineStyle.xlLineStyleNone Then
                    rightBorder = outerBorders(-4152)
                End If
            End If

        End If


        ' The diagonals are never taken from outerBorders.
        diagonalDownBorder = cellBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlDiagonalDown)

        diagonalUpBorder = cellBorders(Microsoft.Office.Interop.Excel.XlBordersIndex.xlDiagonalUp)

        ' For a merged range in mode 0, unless ExcelHost.FullCalcOnStart is set, each border that
        ' shows a line is rechecked cell by cell along the merge area. An edge then counts only if
        ' every cell on it has the line.
        If (mode = 0) AndAlso cellBorders.Parent.MergeCells AndAlso Not ExcelHost.FullCalcOnStart Then

            ' Row and Column of the merged range give its top-left cell, fetched through the
            ' worksheet so that FindEdgeBorder can index from it.
            Dim firstCell As Microsoft.Office.Interop.Excel.Range = _
                                DirectCast(cellBorders.Parent.Parent.Cells(cellBorders.Parent.Row, _
                                                                 cellBorders.Parent.Column), _
                                                                 Microsoft.Office.Interop.Excel.Range)

            If Not IsDBNull(topBorder.LineStyle) Then
                If CInt(topBorder.LineStyle) <> XlLineStyle.xlLineStyleNone Then
                    topBorder = FindEdgeBorder(firstCell, topBorder, ESClient10.CESBordersIndex.CESEdgeTop)
                End If
            End If

            If Not IsDBNull(bottomBorder.LineStyle) Then
                If CInt(bottomBorder.LineStyle) <> XlLineStyle.xlLineStyleNone Then
                    bottomBorder = FindEdgeBorder(firstCell, bottomBorder, ESClient10.CESBordersIndex.CESEdgeBottom)
                End If
            End If

            If Not IsDBNull(leftBorder.LineStyle) Then
                If CInt(leftBorder.LineStyle) <> XlLineStyle.xlLineStyleNone Then
                    leftBorder = FindEdgeBorder(firstCell, leftBorder, ESClient10.CESBordersIndex.CESEdgeLeft)
                End If
            End If

            If Not IsDBNull(rightBorder.LineStyle) Then
                If CInt(rightBorder.LineStyle) <> XlLineStyle.xlLineStyleNone Then
                    rightBorder = FindEdgeBorder(firstCell, rightBorder, ESClient10.CESBordersIndex.CESEdgeRight)
                End If
            End If

            ' FindEdgeBorder has no branch for the diagonals, so these two calls return the border
            ' passed in.
            If Not IsDBNull(diagonalDownBorder.LineStyle) Then
                If CInt(diagonalDownBorder.LineStyle) <> XlLineStyle.xlLineStyleNone Then
                    diagonalDownBorder = FindEdgeBorder(firstCell, diagonalDownBorder, ESClient10.CESBordersIndex.CESDiagonalDown)
                End If
            End If

            If Not IsDBNull(diagonalUpBorder.LineStyle) Then
                If CInt(diagonalUpBorder.LineStyle) <> XlLineStyle.xlLineStyleNone Then
                    diagonalUpBorder = FindEdgeBorder(firstCell, diagonalUpBorder, ESClient10.CESBordersIndex.CESDiagonalUp)
                End If
            End If

        End If

        ' The order of these six calls fixes the position of each id in the result. A new border
        ' style gets the next id in the order it is first met.
        result = result & GetBorderId(topBorder, bordersNode, errorLog) & " "
        result = result & GetBorderId(bottomBorder, bordersNode, errorLog) & " "
        result = result & GetBorderId(leftBorder, bordersNode, errorLog) & " "
        result = result & GetBorderId(rightBorder, bordersNode, errorLog) & " "
        result = result & GetBorderId(diagonalDownBorder, bordersNode, errorLog) & " "
        result = result & GetBorderId(diagonalUpBorder, bordersNode, errorLog)

        Return result

' Error exit: result is never returned, so the function yields Nothing and the caller sees only
' the appended message.
L0:
        errorLog = errorLog & vbCrLf & "get borders error at "

    End Function


    ''' <summary>
    ''' Walks the cells along one edge of the merge area and returns the first cell border on that
    ''' edge with no line, or fallback when every cell has one. Cells(r, c) is counted from cell, so
    ''' cell must be the top-left of the merge area. For a 2-by-3 area and the bottom edge it checks
    ''' (2,1), (2,2) and (2,3). The diagonal indexes match no branch and fall through to fallback.
    ''' </summary>
    Private Function FindEdgeBorder(ByVal cell As Microsoft.Office.Interop.Excel.Range, _
                         ByVal fallback As Microsoft.Office.Interop.Excel.Border, _
                         ByVal edge As ESClient10.CESBordersIndex) _
                         As Microsoft.Office.Interop.Excel.Border

        Dim edgeBorder As Microsoft.Office.Interop.Excel.Border
        Dim rowCount As Int32
        Dim columnCount As Int32

        rowCount = cell.MergeArea.Rows.Count
        columnCount = cell.MergeArea.Columns.Count

        Dim columnIndex As Int32
        Dim rowIndex As Int32

        If edge = ESClient10.CESBordersIndex.CESEdgeTop Then

            For columnIndex = 1 To columnCount

                edgeBorder = cell.Cells(1, columnIndex).Borders(edge)

                ' A single unlined cell makes the whole edge count as unlined, because its border
                ' is returned and GetBorderId turns it into id 0.
                If CInt(edgeBorder.LineStyle) = XlLineStyle.xlLineStyleNone Then

                    Return edgeBorder

                End If

            Next

        End If

        If edge = ESClient10.CESBordersIndex.CESEdgeBottom Then
            For columnIndex = 1 To columnCount

                edgeBorder = cell.Cells(rowCount, columnIndex).Borders(edge)

                If CInt(edgeBorder.LineStyle) = XlLineStyle.xlLineStyleNone Then

                    Return edgeBorder

                End If

            Next

        End If

        If edge = ESClient10.CESBordersIndex.CESEdgeLeft Then
            For rowIndex = 1 To rowCount

                edgeBorder = cell.Cells(rowIndex, 1).Borders(edge)

                If CInt(edgeBorder.LineStyle) = XlLineStyle.xlLineStyleNone Then

                    Return edgeBorder

                End If

            Next

        End If

        If edge = ESClient10.CESBordersIndex.CESEdgeRight Then
            For rowIndex = 1 To rowCount

                edgeBorder = cell.Cells(rowIndex, columnCount).Borders(edge)

                If CInt(edgeBorder.LineStyle) = XlLineStyle.xlLineStyleNone Then

                    Return edgeBorder

                End If

            Next

        End If


        Return fallback

    End Function


    ''' <summary>
    ''' Returns "0" for a border with no line or a DBNull style. Otherwise it finds or creates a
    ''' border element in bordersNode, keyed by style, weight and color, and returns that element's
    ''' id.
    ''' </summary>
    Private Function GetBorderId(ByVal border As Microsoft.Office.Interop.Excel.Border, _
                         ByRef bordersNode As XmlElement, _
                         Optional ByRef errorLog As String = "") As String


        Dim defaultLineStyle As ESClient10.CESLineStyle
        Dim defaultWeight As ESClient10.CESBorderWeight
        Dim colorHex As String
        Dim lineStyle As Object
        Dim colorValue As Int32
        Dim weight As Int32
        Dim borderNode As XmlElement
        Dim attributeKey As String = ""
        Dim borderId As String


        defaultWeight = ESClient10.CESBorderWeight.CESThin
        defaultLineStyle = ESClient10.CESLineStyle.CESContinuous
        On Error GoTo L0

        borderId = "0"

        If Not IsDBNull(border.LineStyle) AndAlso CInt(border.LineStyle) <> XlLineStyle.xlLineStyleNone Then

            With border

                lineStyle = .LineStyle
                weight = .Weight

                ' Black is stored as an empty color, so black borders share a key and get no color
                ' attributes.
                colorHex = BgrToHexColor(.Color)
                colorValue = .Color
                If colorHex = "#000000" Then colorHex = ""

            End With


            ' The key has the form style_weight_color_, with an empty color part for black.
            attributeKey = attributeKey & CStr(lineStyle) & "_"

            attributeKey = attributeKey & weight & "_"

            attributeKey = attributeKey & colorHex & "_"


            ' The lookup runs only when the key holds something besides its three underscores.
            If attributeKey <> New String("_"c, 3) Then

                ' The key is stored in the att attribute, so this XPath lookup finds an earlier
                ' element with identical style, weight and color.
                borderNode = bordersNode.SelectSingleNode("border" & "[@att='" & attributeKey & "']")

                If borderNode Is Nothing Then

                    ' New ids follow the child count: with two elements already present, the new
                    ' one gets "3". This keeps ids unique only while bordersNode holds nothing but
                    ' elements added here.
                    borderId = CStr(bordersNode.ChildNodes.Count + 1)

                    borderNode = _xmlDocument.CreateElement("border")
                    bordersNode.AppendChild(borderNode)

                    With borderNode
                        .SetAttribute("id", borderId)
                        .SetAttribute("style", CStr(lineStyle))
                        .SetAttribute("weight", CStr(weight))

                        ' color_RGB keeps the raw Color value beside its hex form.
                        If colorHex <> "" Then
                            .SetAttribute("color", colorHex)
                            .SetAttribute("color_RGB", CStr(colorValue))
                        End If

                        .SetAttribute("att", attributeKey)
                    End With

                Else
                    borderId = borderNode.GetAttribute("id")
                End If

            End If

        End If

        GetBorderId = borderId

        borderNode = Nothing

        Exit Function

' On error GetBorderId is never assigned, so Nothing is returned and the caller concatenates an
' empty id.
L0:
        errorLog = errorLog & vbCrLf & "get border error. "


    End Function


End Module
