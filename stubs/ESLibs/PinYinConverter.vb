' Stands in for Microsoft.International.Converters.PinYinConverter (not served here). The readings come
' from the Unicode Han database (Debian's unicode-data: Unihan_Readings.txt.bz2, field kMandarin).
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports ICSharpCode.SharpZipLib.BZip2

Namespace Microsoft.International.Converters.PinYinConverter

    ''' <summary>
    ''' The Mandarin readings of one Chinese character, upper-case with the tone digit: 中 gives "ZHONG1",
    ''' 绿 "LV4" (ü is written V).
    ''' </summary>
    Public Class ChineseChar
        Public Shared UnihanReadingsFile As String = "/usr/share/unicode/Unihan_Readings.txt.bz2"
        Private Shared s_readings As Dictionary(Of Char, String())
        Private Shared ReadOnly s_lock As New Object()
        Private ReadOnly m_pinyins As ReadOnlyCollection(Of String)

        ''' <exception cref="NotSupportedException">ch is not a character the database gives a reading for.</exception>
        Public Sub New(ByVal ch As Char)
            Dim list As String() = Nothing
            If Not Readings().TryGetValue(ch, list) Then
                Throw New NotSupportedException("No Mandarin reading for " & ch)
            End If
            m_pinyins = New ReadOnlyCollection(Of String)(list)
        End Sub

        Public ReadOnly Property Pinyins As ReadOnlyCollection(Of String)
            Get
                Return m_pinyins
            End Get
        End Property

        Private Shared Function Readings() As Dictionary(Of Char, String())
            SyncLock s_lock
                If s_readings Is Nothing Then s_readings = LoadReadings(UnihanReadingsFile)
                Return s_readings
            End SyncLock
        End Function

        ''' <summary>
        ''' Lines look like "U+4E2D&#9;kMandarin&#9;zhōng zhòng"; only characters of the Basic Multilingual
        ''' Plane fit a Char.
        ''' </summary>
        Private Shared Function LoadReadings(ByVal file As String) As Dictionary(Of Char, String())
            Dim result As New Dictionary(Of Char, String())
            Using fs As New FileStream(file, FileMode.Open, FileAccess.Read), bz As New BZip2InputStream(fs), reader As New StreamReader(bz, Encoding.UTF8)
                Dim line As String = reader.ReadLine()
                While line IsNot Nothing
                    Dim parts As String() = line.Split(ControlChars.Tab)
                    If parts.Length = 3 AndAlso parts(1) = "kMandarin" Then
                        Dim code As Integer = Integer.Parse(parts(0).Substring(2), NumberStyles.HexNumber)
                        If code <= &HFFFF Then
                            result(ChrW(code)) = Array.ConvertAll(parts(2).Split(" "c), AddressOf ToNumbered)
                        End If
                    End If
                    line = reader.ReadLine()
                End While
            End Using
            Return result
        End Function

        ''' <summary>
        ''' "zhòng" gives "ZHONG4", "lǜ" "LV4", a syllable without a tone mark the neutral tone 5.
        ''' </summary>
        Private Shared Function ToNumbered(ByVal syllable As String) As String
            Dim tone As Integer = 5
            Dim sb As New StringBuilder()
            For Each c As Char In syllable.Normalize(NormalizationForm.FormD)
                Select Case AscW(c)
                    Case &H304 : tone = 1
                    Case &H301 : tone = 2
                    Case &H30C : tone = 3
                    Case &H300 : tone = 4
                    Case &H308 : sb.Length -= 1 : sb.Append("V"c)
                    Case Else
                        If Char.GetUnicodeCategory(c) <> UnicodeCategory.NonSpacingMark Then sb.Append(Char.ToUpperInvariant(c))
                End Select
            Next
            Return sb.ToString() & tone
        End Function
    End Class

End Namespace
