Namespace Intersoft.Preventa.Config

    ''' <summary>
    ''' File extensions by kind, without the dot and in upper case.
    ''' </summary>
    Public Class CConfigExtension

        ''' <summary>
        ''' The names match CConfigDir.eCodDir but the numbering does not: c_DIR_VENTA is 3 here and
        ''' 4 there, so a value must never be cast from one enum to the other.
        ''' </summary>
        Public Enum eCodExtension
            c_DIR_CONFIG = 0
            c_DIR_DATOS
            c_DIR_TEMP
            c_DIR_VENTA
            c_DIR_FIRMA
            c_DIR_INFORME
            c_DIR_PLANTILLA
            c_DIR_ZIP
        End Enum

        Public Shared Function GetExtension(ByVal e As eCodExtension) As String
            Select Case e
                Case eCodExtension.c_DIR_CONFIG : Return "CFG"
                Case eCodExtension.c_DIR_DATOS : Return "DAT"
                Case eCodExtension.c_DIR_TEMP : Return "TMP"
                Case eCodExtension.c_DIR_VENTA : Return "DES"
                Case eCodExtension.c_DIR_FIRMA : Return "BMP"
                Case eCodExtension.c_DIR_INFORME : Return "INF"
                Case eCodExtension.c_DIR_PLANTILLA : Return "PLA"
                ' Case Else covers c_DIR_ZIP and any value outside the enum, so an invalid code
                ' yields "ZIP" instead of failing.
                Case Else : Return "ZIP"
            End Select
        End Function

        Private Shared Function Extension(ByVal NombreFichero As String) As String
            ' Drops the dot and upper-cases the result: "Art01.i00" gives "I00", and a name
            ' without a dot gives "". The result therefore compares directly with the values of
            ' GetExtension.
            Return System.IO.Path.GetExtension(NombreFichero).TrimStart("."c).ToUpper
        End Function

        ''' <summary>
        ''' Index files of the tables: "I" and two digits ("I00", "I01", ...).
        ''' </summary>
        Public Shared Function IsIndex(ByVal NombreFichero As String) As Boolean
            Dim Ext As String = Extension(NombreFichero)
            ' Length is tested first so Chars(1) and Chars(2) never read past the end; "I07"
            ' passes, while "I0" and "IDX" fail.
            Return Ext.Length = 3 AndAlso Ext.StartsWith("I") AndAlso Char.IsDigit(Ext.Chars(1)) AndAlso Char.IsDigit(Ext.Chars(2))
        End Function

        Public Shared Function IsFoto(ByVal NombreFichero As String) As Boolean
            Select Case Extension(NombreFichero)
                ' The comparison is on the upper-cased extension, so "foto.jpg" and "FOTO.JPG"
                ' both count.
                Case "JPG", "JPEG", "GIF", "BMP" : Return True
            End Select
            Return False
        End Function

        Public Shared Function IsZIP(ByVal NombreFichero As String) As Boolean
            Return Extension(NombreFichero) = GetExtension(eCodExtension.c_DIR_ZIP)
        End Function

        Public Shared Function IsEjecutable(ByVal NombreFichero As String) As Boolean
            Return Extension(NombreFichero) = "EXE"
        End Function

    End Class

End Namespace
