Namespace Intersoft.Text
    ''' <summary>
    ''' Codificación de los ficheros de datos: un byte por carácter (Latin-1), de modo que el
    ''' tamaño de un registro en caracteres es su tamaño en bytes.
    ''' </summary>
    Public Class FileEncoding
        Inherits System.Text.Encoding

        ''' <summary>
        ''' The index is ignored because only the count matters when each char takes exactly one
        ''' byte.
        ''' </summary>
        Public Overrides Function GetByteCount(ByVal chars() As Char, ByVal index As Integer, ByVal count As Integer) As Integer
            Return count
        End Function

        Public Overrides Function GetBytes(ByVal chars() As Char, ByVal charIndex As Integer, ByVal charCount As Integer, ByVal bytes() As Byte, ByVal byteIndex As Integer) As Integer
            For i As Integer = 0 To charCount - 1
                Dim c As Integer = AscW(chars(charIndex + i))
                ' A char above 255 cannot fit in one byte and is written as '?' (63), so the byte
                ' count still equals the char count. For example, '€' (U+20AC, 8364) is stored as
                ' 63.
                If c > 255 Then c = AscW("?"c)
                bytes(byteIndex + i) = CByte(c)
            Next
            Return charCount
        End Function

        Public Overrides Function GetCharCount(ByVal bytes() As Byte, ByVal index As Integer, ByVal count As Integer) As Integer
            Return count
        End Function

        Public Overrides Function GetChars(ByVal bytes() As Byte, ByVal byteIndex As Integer, ByVal byteCount As Integer, ByVal chars() As Char, ByVal charIndex As Integer) As Integer
            For i As Integer = 0 To byteCount - 1
                ' Each byte from 0 to 255 maps to the char with the same code, so decoding never
                ' fails. Chars that were replaced by '?' on writing come back as '?'.
                chars(charIndex + i) = ChrW(bytes(byteIndex + i))
            Next
            ' No room check is made; if the destination array is too short, the runtime throws
            ' IndexOutOfRangeException.
            Return byteCount
        End Function

        Public Overrides Function GetMaxByteCount(ByVal charCount As Integer) As Integer
            ' The maximum is exact: the mapping is one to one, with no preamble and no state
            ' between calls.
            Return charCount
        End Function

        Public Overrides Function GetMaxCharCount(ByVal byteCount As Integer) As Integer
            Return byteCount
        End Function
    End Class
End Namespace
