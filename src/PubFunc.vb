' Static helpers for shrinking images under a size limit, treating delimited strings as sets,
' resolving versioned file names, running shell commands, and small conversions. The set routines
' share one convention: a list is a single string of items joined by a separator (comma by
' default), and whole-item matches are found by wrapping both the list and the item in that
' separator. CompressImage reads its byte limit through GetLimitFileSize and its JPEG codec
' through GetEncoder. RealFileName and CaxFileComp switch on the document type and pass one type
' to private helpers. Those helpers rely on cstProFileTypeExts.
Imports System.Xml
Imports System.Drawing
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Public Class PubFunc
    Public Const cstSplitChar = "##@+__+@##"
    ''' <summary>
    ''' Pipe-joined extension list in both cases; callers test it with String.Contains, so any
    ''' listed substring counts as a match, e.g. ".prt" taken from "a.prt".
    ''' </summary>
    Public Const cstProFileTypeExts = ".prt|.asm|.drw|.frm|.lay|.sec|.dgm|.rep|.mrk|.igs|.des|.stl|.wrl|.set|.vda|.stp|.stl|.obj|.PRT|.ASM|.DRW|.FRM|.LAY|.SEC|.DGM|.REP|.MRK|.IGS|.DES|.STL|.WRL|.SET|.VDA|.STP|.STL|.OBJ"
    ''' <summary>
    ''' Checked by FileIsImage through substring containment of the lowercased extension, which has
    ''' no leading dot.
    ''' </summary>
    Public Const cstImageFileTypeExts = ".png|.jpg|.jpeg|.bmp|.gif|.tiff|.tga|.exif|.fpx|.ico"

    ''' <summary>
    ''' Two phases. First it halves nothing but steps the width down by 20% toward dftWidth,
    ''' re-encoding to JPEG in memory each time, and writes the first result under the limit. Then
    ''' it lowers JPEG quality on the last reduced image. Example for width 4000 and dftWidth 1080:
    ''' the widths are 3200, 2560, 2048, 1638, 1310, then 1080, because 1048 is raised to the floor.
    ''' Returns False without writing if quality 1 is still too large.
    ''' </summary>
    Public Shared Function CompressImage(ByVal sourcePath As String, ByVal targetPath As String, ByVal fileSizeLimit As System.String, Optional ByVal dftWidth As Integer = 1080) As Boolean
        Dim limitFileSize As Double = GetLimitFileSize(fileSizeLimit)
        ' A zero limit means no limit; it also results from an unrecognised unit letter. Nothing
        ' is written to targetPath in this case.
        If (limitFileSize = 0) Then
            targetPath = sourcePath
            Return True
        End If
        Dim sourceStream As New FileStream(sourcePath, FileMode.Open, FileAccess.Read)
        Dim sourceFileSize As Long = sourceStream.Length
        ' A file already under the limit is not copied; only the size was read.
        If (sourceFileSize < limitFileSize) Then
            sourceStream.Close()
            targetPath = sourcePath
            Return True
        End If
        ' The probe stream is released before Bitmap.FromFile opens the same file.
        sourceStream.Dispose()
        sourceStream.Close()
        Dim sourceImage As Bitmap = Bitmap.FromFile(sourcePath)

        Dim targetMS As New MemoryStream()

        Dim destWidth As Integer = sourceImage.Width
        Dim destHeight As Integer = sourceImage.Height
        ' The aspect ratio is kept so each step scales the height to match. Example: 4000x3000
        ' gives r = 0.75, so the first step is 3200x2400.
        Dim r As Single = destHeight * 1.0F / destWidth
        While True
            If (destWidth <= dftWidth) Then Exit While
            'no need to compress
            ' Cal the destWidth
            destWidth = Math.Max(CInt(destWidth * 0.8), dftWidth)
            destHeight = destWidth * r

            Dim destImage As Image = New Bitmap(destWidth, destHeight)
            Dim g As Graphics = Graphics.FromImage(destImage)
            g.InterpolationMode = InterpolationMode.High
            g.SmoothingMode = SmoothingMode.HighQuality
            g.DrawImage(sourceImage, 0, 0, destWidth, destHeight)
            g.Flush()

            ' The buffer is cleared before each encode, so after the loop it holds the encoding at
            ' the smallest width tried.
            targetMS.SetLength(0)

            destImage.Save(targetMS, Imaging.ImageFormat.Jpeg)
            g.Dispose()
            destImage.Dispose()
            If (targetMS.Length < limitFileSize) Then
                sourceImage.Dispose()
                sourceStream = New FileStream(targetPath, FileMode.Create)
                targetMS.WriteTo(sourceStream)
                targetMS.Close()
                sourceStream.Close()
                Return True
            End If
        End While

        Dim nfsImg As MemoryStream = Nothing
        ' When resizing happened, quality reduction starts from that last reduced JPEG instead of
        ' the original bitmap.
        If (sourceImage.Width <> destWidth) Then
            sourceImage.Dispose()
            ' GDI+ needs the stream behind Bitmap.FromStream to stay open while the bitmap is
            ' used, so nfsImg is only disposed after the quality loop.
            nfsImg = New MemoryStream
            targetMS.WriteTo(nfsImg)
            nfsImg.Position = 0
            sourceImage = Bitmap.FromStream(nfsImg)
        End If
        Dim jgpEncoder As ImageCodecInfo = GetEncoder(Imaging.ImageFormat.Jpeg)
        Dim myEncoder As System.Drawing.Imaging.Encoder = System.Drawing.Imaging.Encoder.Quality
        Dim myEncoderParameters As New EncoderParameters(1)
        Dim myEncoderParameter As EncoderParameter

        ' Quality falls 80, 64, 51, 40, 32, 25, 20, 16, 12, 9, 7, 5, 4, 3, 2, 1 by flooring 80% of
        ' the previous value. The last encode uses quality 1. sourceFileSize starts as the
        ' original file length and then tracks each new encoding.
        Dim value As Long = 80
        While (sourceFileSize > limitFileSize)
            myEncoderParameter = New EncoderParameter(myEncoder, value)
            myEncoderParameters.Param(0) = myEncoderParameter
            targetMS.SetLength(0)

            sourceImage.Save(targetMS, jgpEncoder, myEncoderParameters)
            sourceFileSize = targetMS.Length
            If (value <= 1) Then Exit While
            value = Math.Floor(value * 0.8)
        End While
        sourceImage.Dispose()
        If (nfsImg IsNot Nothing) Then nfsImg.Dispose()

        If (sourceFileSize > limitFileSize) Then
            targetMS.Dispose()
            Return False
        End If
        sourceStream = New FileStream(targetPath, FileMode.Create)
        targetMS.WriteTo(sourceStream)
        targetMS.Close()
        sourceStream.Close()
        targetMS.Dispose()
        Return True
    End Function
    ''' <summary>
    ''' Scans the installed GDI+ codecs for the one whose format GUID matches, or returns Nothing.
    ''' </summary>
    Public Shared Function GetEncoder(ByVal format As ImageFormat) As ImageCodecInfo

        Dim codecs As ImageCodecInfo() = ImageCodecInfo.GetImageDecoders()

        Dim codec As ImageCodecInfo
        For Each codec In codecs
            If codec.FormatID = format.Guid Then
                Return codec
            End If
        Next codec
        Return Nothing

    End Function
    ''' <summary>
    ''' The last character is the unit and the rest is parsed by Double.Parse. "500K" gives 512000
    ''' and "1.5M" gives 1572864. Units are matched in upper case only, so "500k" leaves the result
    ''' at 0. The input needs at least one character before Substring can run.
    ''' </summary>
    Public Shared Function GetLimitFileSize(ByVal fileSizeLimit As System.String) As Double
        Dim digStr As String = fileSizeLimit.Substring(fileSizeLimit.Length - 1)
        Dim strNumLen As String = fileSizeLimit.Substring(0, fileSizeLimit.Length - 1)
        Dim num As Double = Double.Parse(strNumLen)

        Dim lfs As Double

        Select Case digStr
            Case "B"
                lfs = num
            Case "K"
                lfs = num * 1024
            Case "M"
                lfs = num * 1024 * 1024
            Case "G"
                lfs = num * 1024 * 1024 * 1024
            Case "T"
                lfs = num * 1024 * 1024 * 1024 * 1024
        End Select
        Return lfs
    End Function
    ''' <summary>
    ''' True only for a fixed set of five error codes.
    ''' </summary>
    Public Shared Function IsSocketError(ByVal errNumber As Integer)
        If errNumber = 10061 OrElse errNumber = 10060 OrElse errNumber = 10054 OrElse errNumber = 10051 OrElse errNumber = 294 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Two checks on the extension without its dot. First, an exact case-insensitive match against
    ''' the list via ItemExists. Second, a regex matching the start of the extension, so variants
    ''' such as "php5" or "json" (starts with "js") are also rejected. Files with no extension pass.
    ''' </summary>
    Public Shared Function IsForbiddonUploadFile(ByVal fileName As String) As Boolean
        Dim extendName As String = Path.GetExtension(fileName).Trim()
        If String.IsNullOrEmpty(extendName) Then
            Return False
        End If
        If extendName.StartsWith(".") Then
            extendName = extendName.Substring(1)
        End If
        If Not String.IsNullOrEmpty(extendName) AndAlso PubFunc.ItemExists(extendName.ToLower(), "asp|aspx|ashx|asmx|cs|vb|vbs|js|jsp|php|htm|html|css|pl|py|shtml|sh|cgi", "|") Then
            Return True
        End If
        Dim pattern = "^(asp|aspx|ashx|asmx|cs|vb|vbs|js|jsp|php|htm|html|css|pl|py|shtml|sh|cgi)"
        Dim reg As Match = Regex.Match(extendName, pattern)
        If reg.Success Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Empty input or any unparsable text yields 0, since a failed TryParse leaves i at 0.
    ''' </summary>
    Public Shared Function Str2Int(ByVal v As String) As Integer
        If String.IsNullOrEmpty(v) Then
            Return 0
        End If
        Dim i As Integer = 0
        Integer.TryParse(v, i)
        Return i
    End Function
    ''' <summary>
    ''' Feeds the command to an interactive cmd.exe through redirected standard input, then sends
    ''' "exit". It returns without waiting, so the command may still be running when the handle is
    ''' disposed.
    ''' </summary>
    Public Shared Sub RunCommand(ByVal command As String)

        Dim proc As Process = New Process()
        proc.StartInfo.FileName = "cmd.exe"
        proc.StartInfo.UseShellExecute = False
        proc.StartInfo.RedirectStandardInput = True
        proc.StartInfo.RedirectStandardOutput = False
        proc.StartInfo.RedirectStandardError = False
        proc.StartInfo.CreateNoWindow = True

        proc.Start()

        proc.StandardInput.WriteLine(command)
        proc.StandardInput.WriteLine("exit")
        proc.Dispose()

    End Sub

    ''' <summary>
    ''' The "runas" verb asks Windows for elevation and only works with UseShellExecute True. Unlike
    ''' RunCommand, this blocks until cmd exits.
    ''' </summary>
    Public Shared Sub RunCommandAdm(ByVal command As String)
        Dim psi As ProcessStartInfo = New ProcessStartInfo()
        psi.FileName = "cmd.exe"
        psi.Arguments = "/C " + """" + command + """"
        psi.Verb = "runas"
        psi.UseShellExecute = True
        psi.CreateNoWindow = True
        Dim p As Process = Process.Start(psi)
        p.WaitForExit()
    End Sub

    ''' <summary>
    ''' True when any of the eleven listed punctuation characters appears; a Nothing string throws.
    ''' </summary>
    Public Shared Function HasSpecialChar(ByVal s As String) As Boolean
        Dim specialCharList = New Char() {","c, "!"c, "@"c, "#"c, "$"c, "%"c, "^"c, "&"c, "*"c, "|"c, "?"c}
        HasSpecialChar = s.IndexOfAny(specialCharList) >= 0
    End Function
    ''' <summary>
    ''' Repeats the text n times joined by the separator. CharList("?", 3) gives "?,?,?", and n
    ''' &lt;= 0 gives "".
    ''' </summary>
    Public Shared Function CharList(ByVal [char] As String, ByVal n As Integer, Optional ByVal spliter As String = ",") As String
        Dim ls As String = ""
        For i As Integer = 1 To n
            If i = 1 Then
                ls = [char]
            Else
                ls = ls & spliter & [char]
            End If
        Next
        Return ls
    End Function
    ''' <summary>
    ''' Updates itemList in place and also returns it. An empty item leaves the list unchanged, and
    ''' an empty list becomes just the item. Duplicates are skipped case-insensitively unless
    ''' ignoreChkRepeat is set. Example: adding "B" to "a,b" keeps "a,b".
    ''' </summary>
    Public Shared Function AppItemToList(ByVal itemName As String, ByRef itemList As String, Optional ByVal splitChar As String = ",", Optional ByVal ignoreChkRepeat As Boolean = False) As String
        AppItemToList = itemList
        If String.IsNullOrEmpty(itemName) Then
            Exit Function
        End If

        If String.IsNullOrEmpty(itemList) Then
            itemList = itemName
            AppItemToList = itemList
            Exit Function
        End If

        Dim doAppend As Boolean = True
        If Not ignoreChkRepeat Then
            doAppend = Not ItemExists(itemName, itemList, splitChar)
        End If
        If doAppend Then
            itemList = itemList & splitChar & itemName
        End If
        AppItemToList = itemList
    End Function

    Public Shared Function ItemExists(ByVal itemName As String, ByVal itemList As String, Optional ByVal splitChar As String = ",") As Boolean
        If String.IsNullOrEmpty(itemList) Then
            ItemExists = False
            Exit Function
        End If

        ' Wrapping both sides in the separator restricts matches to whole items. Looking for "ab"
        ' in "a,abc" searches ",a,abc," for ",ab," and finds nothing. The comparison ignores case.
        Dim tmpSet As String = splitChar & itemList & splitChar

        ItemExists = (tmpSet.IndexOf(splitChar & itemName & splitChar, StringComparison.OrdinalIgnoreCase) >= 0)
    End Function
    '从set1集中扣去set2集
    Public Shared Function SetMinus(ByVal set1 As String, ByVal set2 As String, Optional ByVal splitChar As String = ",") As String
        Dim ls As String = ""
        Dim i As Integer, Max As Integer, t As String
        ' Any runtime error, such as a Nothing set1, jumps to L0 and yields an empty string.
        On Error GoTo L0
        Dim s1 As String = splitChar & set2 & splitChar
        ' Empty entries are dropped, so "a,,b" minus "b" gives "a". Each remaining item is kept
        ' only if its wrapped form is absent from the wrapped set2.
        Dim arr = set1.Split(New String() {splitChar}, StringSplitOptions.RemoveEmptyEntries)
        Max = UBound(arr)
        For i = 0 To Max
            t = splitChar & arr(i) & splitChar
            If InStr(1, s1, t) = 0 Then
                If ls = "" Then
                    ls = arr(i)
                Else
                    ls = ls & splitChar & arr(i)
                End If
            End If
        Next
        Return ls
L0:
        Return ""
    End Function
    '从集中去掉项
    Public Shared Function RemoveItemFromList(ByVal itemName As String, ByRef itemList As String, Optional ByVal splitChar As String = ",") As String
        If String.IsNullOrEmpty(itemList) Then
            Return itemList
        End If

        Dim l, t As String
        Dim p As Integer
        ' Every whole-item occurrence is collapsed to one separator and the outer wrappers are
        ' then stripped. "a,b,c" minus "b" goes ",a,b,c," to ",a,c," to "a,c". Removing the sole
        ' item leaves just "," and so "". The match is case-sensitive, unlike ItemExists.
        l = splitChar & itemList & splitChar
        t = splitChar & itemName & splitChar
        p = l.IndexOf(t)
        If p >= 0 Then
            l = l.Replace(t, splitChar)
            If l = splitChar Then
                itemList = ""
            Else
                itemList = l.Substring(1, l.Length - 2)
            End If
        End If
        Return itemList
    End Function
    '两个集合是否有交集
    Public Shared Function SetsHasIntersection(ByVal set1 As String, ByVal set2 As String, Optional ByVal splitChar As String = ",") As Boolean
        If String.IsNullOrEmpty(set1) OrElse String.IsNullOrEmpty(set2) Then
            Return False
        End If
        ' Each item of set2 is looked up in set1 with ItemExists, so the test ignores case.
        Dim arr = Split(set2, splitChar)
        For i = 0 To arr.Length - 1
            If ItemExists(arr(i), set1, splitChar) Then
                Return True
            End If
        Next
        Return False
    End Function
    '清除特殊字符
    Public Shared Function ClearSpecChar(ByVal s As String) As String
        ' Trims the ends, then removes every line feed and carriage return anywhere in the string.
        s = Trim(s)
        s = Replace(s, vbLf, "")
        s = Replace(s, vbCr, "")
        s = Replace(s, vbCrLf, "")
        Return s
    End Function
    Public Shared Sub AppendPathSplitChar(ByRef s As String, Optional ByVal splitChar As String = "\")
        ' Reads the last character, so an empty string throws; the separator is added only when
        ' missing.
        If s(s.Length - 1) <> splitChar Then
            s = s & splitChar
        End If
    End Sub

    ''' <summary>
    ''' Normalises overflow upward before formatting. g=0, m=1500, b=2100 becomes b=52, m=1502, then
    ''' g=1, m=478, giving "1G 478M 52KB". Zero parts are omitted, and all zeros give "0 KB".
    ''' </summary>
    Public Shared Function GetFileSizeSpec(ByVal g As Integer, ByVal m As Integer, ByVal b As Integer) As String
        KBToM(m, b)
        KBToM(g, m)
        GetFileSizeSpec = ""
        If g > 0 Then
            GetFileSizeSpec = GetFileSizeSpec & g.ToString() & "G "
        End If
        If m > 0 Then
            GetFileSizeSpec = GetFileSizeSpec & m.ToString() & "M "
        End If
        If b > 0 Then
            GetFileSizeSpec = GetFileSizeSpec & b.ToString() & "KB"
        End If
        If String.IsNullOrEmpty(GetFileSizeSpec) Then
            GetFileSizeSpec = "0 KB"
        End If
    End Function

    ''' <summary>
    ''' Moves whole 1024 units of the lower value into the upper one and keeps the remainder.
    ''' </summary>
    Private Shared Sub KBToM(ByRef upper As Integer, ByRef lower As Integer)
        upper = upper + lower \ 1024
        lower = lower Mod 1024
    End Sub

    Public Shared Function GetFileExtend(ByVal fileName As String) As String
        GetFileExtend = ""
        Dim p = fileName.LastIndexOf(".")
        ' No dot, or a dot only at the start as in ".config", gives "". Otherwise the text after
        ' the last dot is returned, so "a." gives "".
        If p <= 0 AndAlso p <= fileName.Length - 1 Then
            Exit Function
        End If
        GetFileExtend = fileName.Substring(p + 1)
    End Function

    Public Shared Function FileIsImage(ByVal fileName As String) As Boolean
        Dim ext As String = GetFileExtend(fileName)
        If ext = "" Then
            Return False
        End If
        Return cstImageFileTypeExts.Contains(ext.ToLower())
    End Function
    Public Shared Function GetFileName(ByVal filePath As String) As String
        ' Only backslashes count as separators. A path with none, or one ending in a backslash,
        ' gives "".
        Dim p As Integer = filePath.LastIndexOf("\")
        If p >= 0 AndAlso p < filePath.Length - 1 Then
            GetFileName = filePath.Substring(p + 1)
        Else
            GetFileName = ""
        End If
    End Function

    Public Shared Function RealFileName(ByVal caxDocType As Integer, ByVal path As String, ByVal fileName As String) As String
        RealFileName = fileName
        ' Only the SprintProFile type gets version resolution; any other type returns the name
        ' unchanged.
        Select Case caxDocType
            Case DBDefine.EnumCaxDocType.SprintProFile
                RealFileName = RealFileNameProFile(path, fileName)
        End Select
    End Function

    Private Shared Function RealFileNameProFile(ByVal folderPath As String, ByVal fileName As String) As String
        Dim verNo As Integer = 0
        Dim name As String = ""
        Dim tVerFileName As String = ""
        Dim tNoVerFile As String = ""
        ' If the name ends in a listed extension it is already the unversioned base. Otherwise the
        ' last dot segment is taken as a version and dropped, so "part.prt.3" becomes "part.prt".
        If cstProFileTypeExts.Contains(fileName.Substring(fileName.Length - 4, 4)) Then
            tNoVerFile = fileName
        Else
            If fileName.Contains(".") Then
                tNoVerFile = fileName.Substring(0, fileName.LastIndexOf("."))
            End If
        End If
        ' The prefix joins the folder with one backslash, so it only lines up with
        ' Directory.GetFiles results when folderPath has no trailing backslash.
        tVerFileName = folderPath.ToLower() + "\" + tNoVerFile.ToLower()
        Try
            ' Finds the highest numeric suffix among files named base plus a separator and number.
            ' With part.prt.1 and part.prt.3 present, the result is "part.prt.3". When no numbered
            ' file exists, the base is returned. Any exception, such as a missing folder, returns
            ' the input name.
            For Each f As String In Directory.GetFiles(folderPath)
                If f.Length >= tVerFileName.Length AndAlso f.ToLower().Substring(0, tVerFileName.Length) = tVerFileName Then
                    Dim tv As String
                    If f.ToLower() = tVerFileName Then
                        verNo = 0
                    Else
                        tv = f.ToLower().Substring(tVerFileName.Length + 1)
                        If IsNumeric(tv) Then
                            verNo = IIf(verNo < CInt(tv), CInt(tv), verNo)
                        End If

                    End If

                End If
            Next
            If verNo = 0 Then
                Return tNoVerFile
            Else
                Return tNoVerFile + "." + CStr(verNo)
            End If

        Catch ex As Exception

        End Try
        Return fileName
    End Function
    '判断文件名是否相同
    Public Shared Function CaxFileComp(ByVal caxDocType As Integer, ByVal file1 As String, ByVal file2 As String) As Boolean
        ' Both names are uppercased first, so every comparison ignores case. For SprintProFile the
        ' numeric version suffix is ignored, so "part.prt.2" equals "PART.PRT.5".
        Select Case caxDocType
            Case DBDefine.EnumCaxDocType.SprintProFile
                Return CaxFileCompProFile(file1.ToUpper(), file2.ToUpper())
            Case Else
                Return String.Compare(file1.ToUpper(), file2.ToUpper()) = 0
        End Select

    End Function

    Private Shared Function CaxFileCompProFile(ByVal file1 As String, ByVal file2 As String) As Boolean
        Return ProFileNameNoVer(file1) = ProFileNameNoVer(file2)
    End Function

    ''' <summary>
    ''' Strips a final dot segment only if it is numeric and the name doesn't end in a listed
    ''' extension. "part.prt.12" gives "part.prt", and "part.txt" is returned as is.
    ''' </summary>
    Public Shared Function ProFileNameNoVer(ByVal fileName As String) As String
        ProFileNameNoVer = fileName
        If Not fileName.Contains(".") Then Exit Function
        If fileName.Length < 5 Then Exit Function
        If cstProFileTypeExts.Contains(fileName.Substring(fileName.Length - 4, 4)) Then
            Exit Function
        End If

        If Not IsNumeric(fileName.Substring(fileName.LastIndexOf(".") + 1)) Then Exit Function
        Return fileName.Substring(0, fileName.LastIndexOf("."))
    End Function

    ''' <summary>
    ''' Splits the length into whole GiB, leftover MiB and leftover KiB rounded up. Example:
    ''' 1,600,000 bytes gives 0 G, 1 M and 539 KB, since 1562.5 KiB rounds up to 1563, and 1563 mod
    ''' 1024 is 539. On any error the three outputs are zeroed and False is returned.
    ''' </summary>
    Public Shared Function GetFileSpace(ByVal filePath As String, ByRef sizeG As Long, ByRef sizeM As Long, ByRef sizeKB As Long) As Boolean
        Dim b As Boolean = False
        Try
            Dim fi As New IO.FileInfo(filePath)
            sizeG = fi.Length \ 1073741824
            sizeM = fi.Length \ 1048576 Mod 1024
            sizeKB = Math.Ceiling(fi.Length / 1024) Mod 1024
            b = True
        Catch ex As Exception
            sizeG = 0 : sizeM = 0 : sizeKB = 0
            b = False
        End Try
        Return b
    End Function

    '生成随机签出时间戳
    Public Shared Function GetRandDocCheckOut() As String
        Dim tNow As DateTime = DateTime.Now
        ' The milliseconds are appended without padding, so the result is 15 to 17 characters
        ' long. It comes from the clock alone, so two calls within one millisecond return the same
        ' text.
        Return Format(tNow, "yyyyMMddHHmmss") + CStr(tNow.Millisecond)
    End Function

    '释放COM对象
    Public Shared Sub ReleaseComObject(ByRef obj As Object)
        If obj Is Nothing Then
            Return
        End If
        ' FinalReleaseComObject drops the runtime wrapper's count to zero. The caller's variable
        ' is then set to Nothing so the released object is not touched again.
        Runtime.InteropServices.Marshal.FinalReleaseComObject(obj)
        obj = Nothing
    End Sub
    '集合合并
    Public Shared Sub MergeSet(ByRef set1 As String, ByVal set2 As String, Optional ByVal splitChar As String = ",")
        If set2 = "" Then
            Exit Sub
        End If
        If set1 = "*" OrElse set2 = "*" Then
            set1 = "*"
            Exit Sub
        End If
        If set1 = "" Then
            set1 = set2
            Exit Sub
        End If
        Dim arr = Split(set2, splitChar)
        For i = 0 To UBound(arr)
            AppItemToList(Trim(arr(i)), set1, splitChar, False)
        Next i
    End Sub

    '替换单引号与双引号，防止SQL注入式入侵
    Public Shared Function Instead(ByVal str As String, ByVal k As Integer) As String
        If String.IsNullOrEmpty(str) Then
            Return ""
        End If
        Dim r As String = str
        Instead = RTrim(r)
        ' k = 1 doubles single quotes, k = 2 doubles double quotes, and any other value doubles
        ' both. "O'Brien" with k = 1 gives "O''Brien". The returned value is not right-trimmed.
        If k = 1 Then
            r = Replace(r, "'", "''")
        ElseIf k = 2 Then
            r = Replace(r, Chr(34), Chr(34) + Chr(34))
        Else
            r = Replace(r, "'", "''")
            r = Replace(r, Chr(34), Chr(34) + Chr(34))
        End If
        Instead = r
    End Function

    ' 向上取整
    Public Shared Function Ceiling(ByVal n As Object) As Integer
        If IsNumeric(n) Then
            Dim i As Double = CType(n, Double)
            ' Math.Round uses banker's rounding by default, so this adds 1 whenever rounding went
            ' down. 2.3 rounds to 2, giving 3. 2.5 also rounds to 2, giving 3. 3.5 rounds to 4 and
            ' stays 4. Non-numeric input returns 0.
            Return IIf(Math.Round(i) >= i, Math.Round(i), Math.Round(i) + 1)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns the zero-based position of the first item that matches exactly and case-sensitively,
    ''' or -1. This differs from ItemExists, which ignores case.
    ''' </summary>
    Public Shared Function ItemExistsIndex(ByVal itemName As String, ByVal itemList As String, Optional ByVal splitChar As Char = ","c) As Integer
        If String.IsNullOrEmpty(itemList) Then
            ItemExistsIndex = -1
            Exit Function
        End If

        Dim itemArr As String() = itemList.Split(splitChar)

        For i As Integer = 0 To itemArr.Length - 1
            If itemName.Equals(itemArr(i)) Then
                Return i
            End If
        Next
        ItemExistsIndex = -1
    End Function
    Public Shared Function getNodeAttr(ByVal node As XmlElement, ByVal attrName As String, ByVal dftValue As String) As String
        getNodeAttr = dftValue
        ' Falls back to dftValue only when the attribute is absent; a present but empty attribute
        ' returns "".
        If Not node.Attributes.GetNamedItem(attrName) Is Nothing Then
            getNodeAttr = node.GetAttribute(attrName)
        End If
    End Function
    Public Shared Sub IgnoreChar(ByVal ignoreChar As String, ByRef v As Object)
        If String.IsNullOrEmpty(ignoreChar) Then
            Exit Sub
        End If
        If v Is Nothing Then
            Exit Sub
        End If
        If String.IsNullOrEmpty(v.ToString()) Then
            Exit Sub
        End If
        ' Tokens are comma-separated, so a comma itself cannot be removed. "CHAR(10)" removes line
        ' feeds, "CHAR(32)" removes spaces, and any other token is removed literally. v ends up as
        ' a String.
        Dim arr() As String = ignoreChar.Split(","c)
        For Each s As String In arr
            If s.ToUpper() = "CHAR(10)" Then
                v = v.ToString().Replace(vbLf, "")
            ElseIf s.ToUpper() = "CHAR(32)" Then
                v = v.ToString().Replace(" ", "")
            Else
                v = v.ToString().Replace(s, "")
            End If

        Next
    End Sub
    ''' <summary>
    ''' Builds len random decimal digits; len &lt;= 0 gives "".
    ''' </summary>
    Public Shared Function RandomString(ByVal len As Integer) As String
        Dim subs As String = ""
        Dim r As New Random
        For i As Integer = 0 To len - 1

            Dim t As Integer, Max As Integer

            Dim Arr As Char() = {"0"c, "1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c}
            Max = Arr.Length ' 取得数组长度
            t = r.Next(Max)  ' 产生随机数
            subs &= Arr(t)

        Next
        Return subs
    End Function

    Public Shared Sub PdfToJPG(ByVal pdfInputPath As String, ByVal imageOutputPath As String, ByRef ImagePath As String, Optional ByVal startPageNum As Integer = 1, Optional ByVal endPageNum As Integer = 1)
        ' The name segment keeps its leading backslash and is cut at the first dot.
        ' "C:\in\report.v2.pdf" gives "\report", so the image is imageOutputPath plus
        ' "\report.jpeg".
        Dim SelectFileNameWithSuffix = pdfInputPath.Substring(pdfInputPath.LastIndexOf("\"c))
        Dim FileName As String() = SelectFileNameWithSuffix.Split("."c)
        SpireHelper.SpireHelper.PdfToImage(pdfInputPath, imageOutputPath & FileName(0) & ".jpeg")
        ImagePath = imageOutputPath & FileName(0) & ".jpeg"
    End Sub
    '文件转换为base64格式
    Public Shared Function File2Base64(ByVal path As String) As String
        ' An empty path, a missing file, a zero-length file or any read error all return "".
        ' Otherwise the whole file is read in one Read call and encoded.
        If String.IsNullOrEmpty(path) Then
            Return ""
        End If
        If Not IO.File.Exists(path) Then
            Return ""
        End If
        Dim base As String = ""
        Try
            Using streamObj As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read)
                If streamObj.Length = 0 Then
                    Return ""
                End If
                Dim buffer As Byte() = New Byte(streamObj.Length - 1) {}
                streamObj.Read(buffer, 0, buffer.Length)
                base = Convert.ToBase64String(buffer)
                Return base
            End Using
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Public Shared Function AreBracketMatched(ByVal input As String) As Boolean
        If String.IsNullOrEmpty(input) Then
            Return True
        End If
        ' Classic stack check: each opener is pushed, and each closer must pop its partner. "([)]"
        ' fails when ")" pops "[". Empty input and a string with no brackets both count as
        ' matched.
        Dim bracketStack = New Stack()
        Dim s = ""
        Dim Open = "(,[,{"
        Dim Close = "),],}"
        For i = 0 To input.Length - 1
            s = input.Substring(i, 1)
            If ItemExists(s, Open) Then
                bracketStack.Push(s)
            ElseIf ItemExists(s, Close) Then
                If (bracketStack.Count = 0 OrElse Not IsOpen(bracketStack.Pop().ToString(), s)) Then
                    Return False
                End If
            End If
        Next i
        Return (bracketStack.Count = 0)
    End Function

    ''' <summary>
    ''' True only when s1 is the opening bracket for the closing bracket s2.
    ''' </summary>
    Private Shared Function IsOpen(ByVal s1 As String, ByVal s2 As String) As Boolean
        If (s1 = "(" AndAlso s2 = ")") Then
            Return True
        End If
        If (s1 = "[" AndAlso s2 = "]") Then
            Return True
        End If
        If (s1 = "{" AndAlso s2 = "}") Then
            Return True
        End If
        Return False
    End Function

End Class
