Namespace Intersoft.Crypto
    ''' <summary>
    ''' Cifrado de texto
    ''' </summary>
    Public Interface ICrypto
        ''' <summary>
        ''' Encrypt and Decrypt hand their result back through the ByRef argument instead of
        ''' returning it, and Decrypt is the inverse of Encrypt for the same password.
        ''' </summary>
        Sub Encrypt(ByVal Texto As String, ByRef TextoCifrado As String)
        Sub Decrypt(ByVal TextoCifrado As String, ByRef Texto As String)
    End Interface

    ''' <summary>
    ''' RC4 con la clave de la contraseña. El texto cifrado se escribe con tres dígitos
    ''' decimales por byte ("000"-"255"): n caracteres dan 3n caracteres.
    ''' </summary>
    Public Class CRC4
        Implements ICrypto

        ''' <summary>
        ''' Key bytes come from the low byte of each password character's code. Cifrar takes i Mod
        ''' the key length, so the password must have at least one character.
        ''' </summary>
        Private m_Clave() As Byte

        Public Sub New(ByVal Password As String)
            ReDim m_Clave(Password.Length - 1)
            For i As Integer = 0 To Password.Length - 1
                m_Clave(i) = CByte(AscW(Password.Chars(i)) And &HFF)
            Next
        End Sub

        ''' <summary>Aplica el flujo RC4 a los bytes</summary>
        Private Function Cifrar(ByVal Datos() As Byte) As Byte()
            ' The RC4 state S is rebuilt from the key on every call, so each Encrypt or Decrypt
            ' starts the keystream from the beginning. The same password and text therefore always
            ' give the same output.
            Dim S(255) As Integer, i As Integer, j As Integer, t As Integer
            Dim Resultado(Datos.Length - 1) As Byte

            For i = 0 To 255
                S(i) = i
            Next
            j = 0
            ' Key scheduling: the key bytes are reused cyclically. For example, a 3-byte key feeds
            ' bytes 0, 1, 2, 0, 1, 2 and so on through the 256 swaps.
            For i = 0 To 255
                j = (j + S(i) + m_Clave(i Mod m_Clave.Length)) And 255
                t = S(i) : S(i) = S(j) : S(j) = t
            Next
            i = 0 : j = 0
            ' Each output byte is the data byte XOR the next keystream byte. Because XOR undoes
            ' itself, this one function serves both to cipher and to decipher.
            For k As Integer = 0 To Datos.Length - 1
                i = (i + 1) And 255
                j = (j + S(i)) And 255
                t = S(i) : S(i) = S(j) : S(j) = t
                Resultado(k) = CByte(Datos(k) Xor S((S(i) + S(j)) And 255))
            Next
            Return Resultado
        End Function

        Public Sub Encrypt(ByVal Texto As String, ByRef TextoCifrado As String) Implements ICrypto.Encrypt
            Dim Datos(Texto.Length - 1) As Byte
            Dim sb As New System.Text.StringBuilder(Texto.Length * 3)

            For i As Integer = 0 To Texto.Length - 1
                ' Only the low byte of each character is kept, so Decrypt restores characters 0 to
                ' 255 only.
                Datos(i) = CByte(AscW(Texto.Chars(i)) And &HFF)
            Next
            For Each b As Byte In Cifrar(Datos)
                ' The format "000" pads every byte to exactly three digits, for example 7 becomes
                ' "007" and 200 stays "200". This lets Decrypt split the text into fixed groups.
                sb.Append(b.ToString("000"))
            Next
            TextoCifrado = sb.ToString
        End Sub

        Public Sub Decrypt(ByVal TextoCifrado As String, ByRef Texto As String) Implements ICrypto.Decrypt
            ' Integer division drops any trailing one or two characters, for example 10 characters
            ' give 3 bytes. An empty string gives an empty array and an empty result.
            Dim Datos(TextoCifrado.Length \ 3 - 1) As Byte
            Dim sb As New System.Text.StringBuilder(Datos.Length)

            For i As Integer = 0 To Datos.Length - 1
                ' CByte throws if a group is not numeric or is above 255.
                Datos(i) = CByte(TextoCifrado.Substring(i * 3, 3))
            Next
            For Each b As Byte In Cifrar(Datos)
                sb.Append(ChrW(b))
            Next
            Texto = sb.ToString
        End Sub
    End Class
End Namespace

Namespace Intersoft.Crypto.Licencia
    ''' <summary>
    ''' Datos de la licencia. No hay fichero de licencia: sin número de serie.
    ''' </summary>
    Public Class CGlobalData
        ''' <summary>
        ''' The value is shared across the whole process and starts as False.
        ''' </summary>
        Private Shared m_bEncriptarExportacion As Boolean = False

        Public Shared ReadOnly Property NumeroSerie() As String
            Get
                Return ""
            End Get
        End Property

        Public Shared Property EncriptarExportacion() As Boolean
            Get
                Return m_bEncriptarExportacion
            End Get
            Set(ByVal Value As Boolean)
                m_bEncriptarExportacion = Value
            End Set
        End Property
    End Class
End Namespace
