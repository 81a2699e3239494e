' Stand-in for the maker's PrePrint COM helper. There is no COM here: CreateObject("PrePrint.ClsPrePrinting")
' finds this class by its ProgId.

Namespace PrePrint
    <ProgId("PrePrint.ClsPrePrinting")>
    Public Class ClsPrePrinting
        ''' <summary>Each character's UTF-16 code as four upper-case hex digits, with nothing between them.</summary>
        Public Function getHexCode(ByVal text As String) As String
            Return String.Concat(text.Select(Function(c) AscW(c).ToString("X4")))
        End Function

        ''' <summary>The text in UTF-8 form: one character for each of its UTF-8 bytes.</summary>
        Public Function getUNI8Format(ByVal text As String) As String
            Return Encoding.GetEncoding(28591).GetString(Encoding.UTF8.GetBytes(text))
        End Function
    End Class
End Namespace
