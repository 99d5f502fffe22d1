' Reads pictures, hyperlinks and specially tagged names out of the active Excel workbook through
' Interop and hands them back through ByRef arrays and strings. Sheets are always identified by
' their worksheet Index, and pictures by the top-left cell of the merge area under their top-left
' corner. getTmpPics copies each picture shape's screen image through the clipboard into a bitmap
' file. It then calls ExportPngPictures, which saves the workbook as an xlsx copy, follows its
' drawing XML to each picture's media file and overwrites the capture with the original PNG when
' the picture can be identified. ChangePicNames uses the same sheet/row/column key to rename
' shapes.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Xml
Imports ICSharpCode.SharpZipLib.Zip
Imports System.IO
Imports System.Windows.Forms
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Partial Public Class xlOperator
    Inherits StandardOleMarshalObject
    Implements IOperator


    ''' <summary>
    ''' Scans every worksheet's Names for names ending in "!_ES" plus a one-letter suffix and a
    ''' numeric tag. A "T" name adds "tag:sheetIndex" to dtSheet and an "F" name adds "tag:address"
    ''' to fldRng, entries separated by commas. Example: sheet name "Sheet1!_ESF3" referring to
    ''' =Sheet1!$B$2:$D$5 gives "3:B2:D5". Interop errors are not caught here.
    ''' </summary>
    Public Function GetDtRng(ByRef dtSheet As String, ByRef fldRng As String) As Boolean Implements IOperator.GetDtRng
        ' Both outputs are cleared first, so an empty string tells the caller nothing matched; the
        ' function returns True whenever it completes.
        dtSheet = ""
        fldRng = ""
        Dim sheet As Worksheet
        Dim nms As Names
        Dim nm As Name
        Dim nmName As String
        Dim kp As Integer, suffix As String
        Dim strDt As String = ""
        Dim strFld As String = ""


        Dim sr As String, sn As String
        For Each sheet In ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets
            nms = sheet.Names
            For Each nm In nms
                nmName = nm.Name
                sr = CType(nm.RefersTo, String)
                ' A reference ending in "#REF!" points at deleted cells; the empty Then branch
                ' skips such names.
                If Len(sr) > 5 And Right(sr, 5) = "#REF!" Then
                Else
                    ' InStrRev finds the last marker so a sheet-scoped name's "Sheet!" prefix is
                    ' passed over; the match is case-sensitive. The kp+3 test skips names that end
                    ' right at "S".
                    kp = InStrRev(nmName, "!_ES", , CompareMethod.Binary)
                    If kp = 0 Or kp + 3 >= Len(nmName) Then
                        Continue For
                    End If
                    sn = Mid(nmName, kp + 5)
                    ' sn is everything after the suffix letter, so "_EST" with no digits gives an
                    ' empty string and is skipped, as is "_ESFx1".
                    If Not IsNumeric(sn) Then
                        Continue For
                    End If
                    suffix = Mid(nmName, kp + 4, 1)

                    ' The name belongs to sheet but may refer to another sheet; the loop picks the
                    ' worksheet whose plain or quoted name prefixes the reference and falls back
                    ' to the owning sheet.
                    Dim wsTmp As Worksheet = sheet
                    If Not sr.StartsWith("=" & sheet.Name & "!") AndAlso Not sr.StartsWith("='" & sheet.Name & "'!") Then
                        For Each ws2 As Worksheet In ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets
                            If sr.StartsWith("=" & ws2.Name & "!") OrElse sr.StartsWith("='" & ws2.Name & "'!") Then
                                wsTmp = ws2
                                Exit For
                            End If
                        Next
                    End If

                    If suffix = "T" Then
                        strDt &= "," & sn & ":" & CType(wsTmp, _Worksheet).Index
                    ElseIf suffix = "F" Then
                        ' Drops the leading "=" so the remaining "Sheet1!$B$2:$D$5" text can be
                        ' passed to Range.
                        Dim adr As String = Right(sr, Len(sr) - 1)
                        Dim rg As Range = CType(wsTmp, _Worksheet).Range(adr)
                        strFld &= "," & sn & ":" & Replace(rg.Address, "$", "")
                    End If
                End If
            Next
        Next

        ' Each entry was prefixed with a comma, so Mid from position 2 removes only the first one.
        If Len(strDt) > 1 Then
            dtSheet = Mid(strDt, 2)
        End If
        If Len(strFld) > 1 Then
            fldRng = Mid(strFld, 2)
        End If

        Return True
    End Function


    ''' <summary>
    ''' Collects each msoHyperlinkRange hyperlink across all worksheets into arrLink rows 0–4: sheet
    ''' index, "sheetIndex:address", row, column and display text. num is a count. The array is
    ''' sized for every hyperlink on a sheet, including skipped kinds, so it can hold more columns
    ''' than num.
    ''' </summary>
    Public Sub GetLinks(ByRef arrLink As Object(,), ByRef num As Integer) Implements IOperator.GetLinks
        Try
            Dim cnt As Integer = 0

            For Each sheet As Worksheet In ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets
                Dim hlinks As Hyperlinks = sheet.Hyperlinks
                If hlinks.Count > 0 Then
                    ' ReDim Preserve allocates an unallocated array and otherwise only enlarges
                    ' the second dimension, so a caller's larger array keeps its size.
                    If Not IsArray(arrLink) Then
                        ReDim Preserve arrLink(4, cnt + hlinks.Count - 1)
                    Else
                        If cnt + hlinks.Count - 1 > UBound(arrLink, 2) Then
                            ReDim Preserve arrLink(4, cnt + hlinks.Count - 1)
                        End If
                    End If

                    Dim hlink As Hyperlink
                    Dim rng As Range, adr As String
                    For Each hlink In hlinks
                        If hlink.Type = MsoHyperlinkType.msoHyperlinkRange Then
                            adr = hlink.Address
                            arrLink(0, cnt) = CType(sheet, _Worksheet).Index
                            ' The merge area of the link's first cell is used, so a link in a
                            ' merged block reports the whole block and its top-left row and
                            ' column.
                            rng = CType(hlink.Range.Cells(1, 1), Range).MergeArea
                            arrLink(1, cnt) = CType(sheet, _Worksheet).Index & ":" & Replace(rng.Address, "$", "")
                            arrLink(2, cnt) = rng.Row
                            arrLink(3, cnt) = rng.Column
                            rng = Nothing

                            arrLink(4, cnt) = hlink.TextToDisplay
                            cnt = cnt + 1
                        End If
                    Next
                End If
            Next

            ' If any Interop call throws, the empty Catch leaves num at the caller's value while
            ' arrLink may be partly filled.
            num = cnt

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Saves each picture, linked picture or OLE control shape as
    ''' path\pic_&lt;sheetIndex&gt;_&lt;row&gt;_&lt;col&gt;.bmp. It fills arrPic rows 0 sheet index,
    ''' 1–2 anchor row and column, 3 Left, 4 Top, 5 Height, 6 Width and 7 shape name. Unlike
    ''' GetLinks, num is the last column index, -1 when nothing was saved.
    ''' </summary>
    Public Sub getTmpPics(path As String, ByRef arrPic As Object(,), ByRef num As Integer) Implements IOperator.getTmpPics
        Dim bRet As Boolean
        '插图的名称可能会重复(网上有如此反映的,我们自己的模板中也有),为避免保存图片时出现覆盖情况,采用一张图片一个名称的方法
        Dim nms As Dictionary(Of String, String) = New Dictionary(Of String, String)
        ' Starting at -1 makes the first ReDim create column 0.
        Dim num2 As Integer = -1
        Dim img As Image
        Dim shps As Shapes
        Dim shapeName As String
        Dim shp As Shape
        Dim tmpPath As String

        For Each sheet As Worksheet In ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets
            shps = sheet.Shapes
            If shps.Count > 0 Then
                For Each shp In shps
                    '解决“插入批注图片不能显示”问题,增加msoOLEControlObject
                    If Not (shp.Type = MsoShapeType.msoPicture OrElse shp.Type = MsoShapeType.msoLinkedPicture OrElse shp.Type = MsoShapeType.msoOLEControlObject) Then
                        bRet = False
                    Else
                        bRet = True
                    End If
                    If Not bRet Then Continue For
                    If shp.Type = MsoShapeType.msoOLEControlObject Then
                        ' OLE controls are copied in picture format and other shapes as bitmaps;
                        ' either way the result is read back from the clipboard.
                        shp.CopyPicture(XlPictureAppearance.xlScreen, XlCopyPictureFormat.xlPicture)
                    Else
                        shp.CopyPicture(XlPictureAppearance.xlScreen, XlCopyPictureFormat.xlBitmap)
                    End If
                    img = Clipboard.GetImage
                    ' A shape that leaves no image on the clipboard gets no file and no array
                    ' column.
                    If img Is Nothing Then Continue For
                    ' The key uses the merge area's first cell, so shapes anchored anywhere in one
                    ' merged block share a file name.
                    Dim rng As Range = CType(CType(shp.TopLeftCell.Cells(1, 1), Range).MergeArea.Cells(1, 1), Range)
                    tmpPath = "pic_" & CType(sheet, _Worksheet).Index & "_" & rng.Row & "_" & rng.Column & ".bmp"
                    ' Only the first shape per key is kept. Example: two pictures anchored at B2
                    ' on sheet 1 both map to "pic_1_2_2.bmp", and the second is dropped.
                    If nms.ContainsKey(tmpPath) Then
                        '-----重名处理
                        img.Dispose()
                        Continue For
                    End If
                    ' Maps file name to shape name; ExportPngPictures looks that shape name up in
                    ' the drawing XML.
                    nms.Add(tmpPath, shp.Name)
                    rng = Nothing
                    num2 = num2 + 1
                    ReDim Preserve arrPic(7, num2)
                    arrPic(0, num2) = CType(sheet, _Worksheet).Index
                    rng = CType(CType(shp.TopLeftCell.Cells(1, 1), Range).MergeArea.Cells(1, 1), Range)
                    arrPic(1, num2) = rng.Row
                    arrPic(2, num2) = rng.Column
                    shapeName = path & "\" & tmpPath
                    rng = Nothing
                    img.Save(shapeName)
                    img.Dispose()
                    ' Rows 5 and 6 hold Height and Width in that order.
                    arrPic(3, num2) = shp.Left
                    arrPic(4, num2) = shp.Top
                    arrPic(6, num2) = shp.Width
                    arrPic(5, num2) = shp.Height
                    arrPic(7, num2) = shp.Name
                Next
            End If
        Next
        If nms.Count > 0 Then
            ' Runs only after every bitmap is on disk, because ExportPngPictures reads each saved
            ' file's pixel size.
            ExportPngPictures(nms, path)
        End If

        num = num2
    End Sub

    ''' <summary>
    ''' For each captured file, follows its shape name through the drawing XML and relationships to
    ''' an xl/media entry. When that target is a PNG, it redraws it onto a transparent canvas of the
    ''' captured pixel size and saves it as PNG data over the .bmp file. Any error silently ends the
    ''' export, leaving the remaining captures unchanged.
    ''' </summary>
    Private Sub ExportPngPictures(nms As Dictionary(Of String, String), picFolder As String)
        '切换到新建文件名字(可以是xls/ xlsx)
        Dim tmpFile As String = Nothing
        Dim zComp As ZipFile = Nothing
        Try
            '----拷贝临时文件(保存为xlsx后缀)
            tmpFile = System.IO.Path.GetTempFileName
            ' SaveCopyAs writes the workbook in its current format to a temp file. Non-.xlsx
            ' copies are reopened and saved as OpenXML so the result is a zip package, and the
            ' first temp file is deleted.
            ExcelHost.ExcelApplication.ActiveWorkbook.SaveCopyAs(tmpFile)
            If Not ExcelHost.ExcelApplication.ActiveWorkbook.FullName.EndsWith(".xlsx") Then
                Dim bk As Workbook = ExcelHost.ExcelApplication.Workbooks.Open(tmpFile)
                Dim firstTmp As String = tmpFile
                '-----另名----最好是以xlsx保存
                tmpFile = System.IO.Path.GetTempFileName
                bk.SaveAs(tmpFile, XlFileFormat.xlOpenXMLWorkbook, , , , , XlSaveAsAccessMode.xlNoChange)
                bk.Close()
                File.Delete(firstTmp)
            End If
            zComp = New ZipFile(tmpFile)
            Dim dXmlContent As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim zDraw As ZipEntry
            Dim msIn As MemoryStream
            Dim strIn As String
            ' Only parts under xl/drawings/ ending in .xml or .rels are read, as UTF-8 text keyed
            ' by entry path, e.g. "xl/drawings/_rels/drawing1.xml.rels".
            For Each zDraw In zComp
                If zDraw.IsFile Then
                    If zDraw.Name.StartsWith("xl/drawings/") Then
                        If zDraw.Name.EndsWith(".xml") OrElse zDraw.Name.EndsWith(".rels") Then
                            msIn = ReadZipEntry(zComp, zDraw)
                            dXmlContent.Add(zDraw.Name, System.Text.Encoding.UTF8.GetString(msIn.ToArray))
                            msIn.Close()
                        End If
                    End If
                End If
            Next
            '-----分析xml信息
            Dim DI As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim DR As Dictionary(Of String, String) = New Dictionary(Of String, String)
            Dim xmlDoc As XmlDocument = New XmlDocument
            ' With no resolver, LoadXml fetches no external resources.
            xmlDoc.XmlResolver = Nothing
            Dim node As XmlNode
            Dim nm As XmlNamespaceManager
            Dim xmlFile As String
            Dim idName As String, idEmbed As String, id As String, relTarget As String
            For Each xmlFile In dXmlContent.Keys
                If xmlFile.EndsWith(".xml") Then
                    xmlDoc.LoadXml(dXmlContent(xmlFile))
                    nm = BuildNamespaceManager(xmlDoc)
                    ' The xdr, a and r prefixes must be declared on each drawing's root element,
                    ' because BuildNamespaceManager registers only those; "r:embed" is matched by
                    ' its literal qualified name.
                    For Each nodePic As XmlNode In xmlDoc.SelectNodes("//xdr:pic", nm)
                        node = nodePic.SelectSingleNode("xdr:nvPicPr/xdr:cNvPr", nm)
                        If node IsNot Nothing Then
                            If node.Attributes("name") IsNot Nothing Then
                                idName = node.Attributes("name").Value
                                node = nodePic.SelectSingleNode("xdr:blipFill/a:blip", nm)
                                If node IsNot Nothing Then
                                    If node.Attributes("r:embed") IsNot Nothing Then
                                        idEmbed = node.Attributes("r:embed").Value
                                        If DI.ContainsKey(idName) Then
                                            ' The name is on more than one drawing, so which picture it
                                            ' names is unknown: those keep the captured image.
                                            DI(idName) = ""
                                        Else
                                            DI.Add(idName, Path.GetFileName(xmlFile) & ".rels." & idEmbed)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                ElseIf xmlFile.EndsWith(".rels") Then
                    xmlDoc.LoadXml(dXmlContent(xmlFile))
                    ' Each child of the rels root with Id and Target attributes becomes one DR
                    ' entry.
                    For Each node In xmlDoc.DocumentElement.ChildNodes
                        If node IsNot Nothing AndAlso node.Attributes("Id") IsNot Nothing AndAlso node.Attributes("Target") IsNot Nothing Then
                            id = Path.GetFileName(xmlFile) & "." & node.Attributes("Id").Value
                            relTarget = node.Attributes("Target").Value
                            DR.Add(id, relTarget)
                        End If
                    Next
                End If
            Next
            For Each strKey As String In nms.Keys
                idName = nms(strKey)
                If DI.ContainsKey(idName) Then
                    '是有图片
                    id = DI(idName)
                    If DR.ContainsKey(id) Then
                        strIn = DR(id)
                        ' Only PNG targets are replaced; captures of other formats stay as
                        ' clipboard bitmaps.
                        If strIn.ToLower.EndsWith(".png") Then
                            '图片的类型
                            For Each zDraw In zComp
                                If zDraw.IsFile Then
                                    If zDraw.Name.StartsWith("xl/media/") Then
                                        ' Matching is by file name alone, so "../media/image1.png"
                                        ' matches "xl/media/image1.png".
                                        If Path.GetFileName(zDraw.Name) = Path.GetFileName(strIn) Then
                                            ' The capture is opened only for its size and disposed
                                            ' at once, releasing the file lock before the file is
                                            ' overwritten below.
                                            Dim img As Image = Bitmap.FromFile(picFolder & "\" & strKey)
                                            Dim sz As Size = img.Size
                                            img.Dispose()
                                            Dim msPic As MemoryStream = ReadZipEntry(zComp, zDraw)
                                            img = Bitmap.FromStream(msPic)

                                            ' The original is scaled to the capture's size.
                                            ' Example: an 800x600 PNG shown as a 200x150 capture
                                            ' is drawn into a transparent 200x150 bitmap.
                                            Dim bmp As Bitmap = New Bitmap(sz.Width, sz.Height)
                                            Dim g As Graphics = Graphics.FromImage(bmp)
                                            g.Clear(Color.Transparent)
                                            g.CompositingQuality = CompositingQuality.HighQuality
                                            g.InterpolationMode = InterpolationMode.HighQualityBicubic
                                            g.SmoothingMode = SmoothingMode.HighQuality
                                            g.DrawImage(img, New System.Drawing.Rectangle(0, 0, sz.Width, sz.Height), 0, 0, img.Width, img.Height, GraphicsUnit.Pixel)
                                            g.Dispose()
                                            img.Dispose()
                                            ' PNG data is written under the existing .bmp name, so
                                            ' callers keep the paths getTmpPics produced.
                                            bmp.Save(picFolder & "\" & strKey, ImageFormat.Png)
                                            bmp.Dispose()
                                            msPic.Close()
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next
        Catch ex As Exception

        Finally
            ' Runs whether or not the export failed; a failed temp-file delete is ignored.
            If zComp IsNot Nothing Then zComp.Close()
            Try
                If tmpFile IsNot Nothing Then File.Delete(tmpFile)
            Catch
            End Try
        End Try
    End Sub


    ''' <summary>
    ''' Registers every xmlns:prefix declared on the root element under the same prefix. The default
    ''' namespace goes under "", which XPath does not apply to unprefixed names, so queries must use
    ''' prefixes.
    ''' </summary>
    Private Function BuildNamespaceManager(doc As XmlDocument) As XmlNamespaceManager
        Dim manager As New XmlNamespaceManager(doc.NameTable)
        For Each attr As XmlAttribute In doc.DocumentElement.Attributes
            If attr.Name.StartsWith("xmlns:") Then
                manager.AddNamespace(attr.Name.Substring("xmlns:".Length), attr.Value)
            End If
        Next
        If Not String.IsNullOrEmpty(doc.DocumentElement.NamespaceURI) Then
            manager.AddNamespace("", doc.DocumentElement.NamespaceURI)
        End If
        Return manager
    End Function
    ''' <summary>
    ''' Copies the entry's decompressed bytes in 10001-byte chunks until Read returns 0, then
    ''' rewinds the result to position 0; the caller closes it.
    ''' </summary>
    Private Function ReadZipEntry(zf As ZipFile, oZip As ZipEntry) As MemoryStream
        Dim msOut As MemoryStream = New MemoryStream
        Dim bytes(10000) As Byte
        Dim bRead As Integer
        Dim steamIn As System.IO.Stream = zf.GetInputStream(oZip)
        bRead = steamIn.Read(bytes, 0, bytes.Length)
        While bRead > 0
            msOut.Write(bytes, 0, bRead)
            bRead = steamIn.Read(bytes, 0, bytes.Length)
        End While
        steamIn.Close()
        msOut.Position = 0
        Return msOut
    End Function

    ''' <summary>
    ''' Takes "key:newName" pairs separated by ";", where key is "sheetIndex_row_col_shapeName".
    ''' Example: "1_3_2_Picture 1:Logo" renames "Picture 1", anchored at B3 on sheet 1, to "Logo".
    ''' Each pair needs a colon and distinct keys, or Split indexing or Hashtable.Add throws out of
    ''' this Sub.
    ''' </summary>
    Public Sub ChangePicNames(picChangedNames As String)
        If String.IsNullOrEmpty(picChangedNames) Then Return
        Dim delimChan() As Char = {";"c}
        Dim delimSp() As Char = {":"c}
        Dim bRet As Boolean

        Dim arrChgName As String() = picChangedNames.Split(delimChan)
        Dim htChgName As Hashtable = New Hashtable
        Dim arrNames As String(), newName As String
        For Each sPic As String In arrChgName
            arrNames = sPic.Split(delimSp)
            ' Text after a second colon in a pair is dropped.
            htChgName.Add(arrNames(0), arrNames(1))
        Next
        Dim shps As Shapes
        Dim shp As Shape
        Dim sheetIndex As String
        For Each sheet As Worksheet In ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets
            '这里不筛选
            shps = sheet.Shapes
            sheetIndex = CStr(CType(sheet, _Worksheet).Index)
            If shps.Count > 0 Then
                For Each shp In shps
                    If Not (shp.Type = MsoShapeType.msoPicture OrElse shp.Type = MsoShapeType.msoLinkedPicture OrElse shp.Type = MsoShapeType.msoOLEControlObject) Then
                        bRet = False
                    Else
                        bRet = True
                    End If
                    If Not bRet Then Continue For
                    Dim rng As Range = CType(CType(shp.TopLeftCell.Cells(1, 1), Range).MergeArea.Cells(1, 1), Range)
                    ' Builds the key from the same merge-area anchor getTmpPics uses, followed by
                    ' the shape's current name.
                    newName = sheetIndex & "_" & rng.Row & "_" & rng.Column & "_" & shp.Name
                    rng = Nothing
                    If htChgName.ContainsKey(newName) Then
                        shp.Name = CStr(htChgName(newName))
                    End If
                Next
            End If
        Next
    End Sub
    '保存一个图片
    Public Function SavePicToTmpPath(name As String, path As String, shId As Integer, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer) As Boolean Implements IOperator.SavePicToTmpPath
        ' Finds the first msoPicture on sheet shId whose name equals name and writes its clipboard
        ' bitmap to path. It returns True only after a successful save.
        Try
            Dim shp As Shape, shps As Shapes
            Dim sheet As Worksheet = CType(ExcelHost.ExcelApplication.ActiveWorkbook.Worksheets(shId), Worksheet)
            Dim rng As Range = sheet.Range(sheet.Cells(r1, c1), sheet.Cells(r2, c2))
            If Not IsDBNull(rng.MergeCells) AndAlso CBool(rng.MergeCells) Then
                If rng.Address <> CType(rng.Cells(1, 1), Range).MergeArea.Address Then
                    rng = CType(rng.Cells(1, 1), Range).MergeArea
                End If
            End If

            shps = sheet.Shapes
            If shps.Count > 0 Then
                For Each shp In shps
                    If shp.Type = MsoShapeType.msoPicture AndAlso shp.Name = name Then
                        shp.CopyPicture(Appearance.Button, XlCopyPictureFormat.xlBitmap)
                        Dim dataObject As IDataObject = Clipboard.GetDataObject()
                        ' Only Bitmap clipboard data is accepted; otherwise the loop goes on to
                        ' any later shape.
                        If dataObject.GetDataPresent(DataFormats.Bitmap) Then
                            Dim img As Image = CType(dataObject.GetData(DataFormats.Bitmap), Image)
                            If img IsNot Nothing Then
                                img.Save(path)
                                img.Dispose()
                                Return True
                            End If
                        End If
                    End If
                Next

            End If

        Catch ex As Exception

        End Try
        ' Reached when no shape matched, no bitmap was produced, or an exception was swallowed.
        Return False
    End Function
End Class
