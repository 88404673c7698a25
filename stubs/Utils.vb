' Stand-in for SAPStudio.Utils: encoding detection is handed on to the UTF.Unknown package.
Imports System.Text
Imports UtfUnknown

Namespace SAPStudio.Utils

    Public Class Utils
        ''' <summary>
        ''' Plain ASCII, undetectable data and UTF-8 without a BOM give UTF-8 without a BOM, so
        ''' such files are saved as they came and new names outside ASCII survive.
        ''' </summary>
        Public Shared Function DetectEncoding(ByVal data As Byte()) As Encoding
            Dim detected As DetectionDetail = CharsetDetector.DetectFromBytes(data).Detected
            If detected Is Nothing OrElse detected.Encoding Is Nothing OrElse detected.EncodingName = "ascii" _
                OrElse (detected.Encoding.CodePage = Encoding.UTF8.CodePage AndAlso Not detected.HasBOM) Then Return New UTF8Encoding(False)
            Return detected.Encoding
        End Function
    End Class

End Namespace
