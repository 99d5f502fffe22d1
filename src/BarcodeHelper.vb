Imports System.Drawing

''' <summary>
''' Reads the text of a barcode or 2D code (QR, Data Matrix, PDF417 and the 1D kinds) from a picture.
''' </summary>
Friend Class BarcodeHelper

    ''' <summary>
    ''' The text of the first code found in the picture file, or "" when it holds none.
    ''' </summary>
    Friend Function DecodeFile(ByVal picfilename As String) As String
        Dim reader As New ZXing.BarcodeReader()
        reader.Options.TryHarder = True
        Using bmp As New Bitmap(picfilename)
            Dim result As ZXing.Result = reader.Decode(bmp)
            If result Is Nothing Then Return ""
            Return result.Text
        End Using
    End Function

End Class
