Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Preventa.Config

Namespace Intersoft.Database.Tablas.Configuracion

    ''' <summary>
    ''' Translations of the screens' Spanish texts: IDI.CFG in the CONFIG folder, one record per
    ''' text: Spanish text 0-59 (60), translation 60-119 (60). Spanish is the program's own
    ''' language, so a text without a translation comes back as it is.
    ''' </summary>
    Public Class CIdiomaData
        Inherits CFileTable

        Private Shared m_Traducciones As Hashtable
        Private Shared m_DirCargado As String

        Public Sub New()
            MyBase.New(CTablasConfiguracion.Dir, "IDI", "CFG", False)
            ReDim m_Columnas(2)
            m_Columnas(0) = New CFileColumn(0, 0, 60, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(1) = New CFileColumn(1, 60, 60, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            Me.TamanoRegistro(m_TamanoReg)
        End Sub

        ''' <summary>
        ''' The table is read once per CONFIG folder. Before a company is loaded (forms may be
        ''' built first) the text is returned untouched.
        ''' </summary>
        Public Shared Function TRANS(ByVal Texto As String) As String
            If CEmpresaData.Empresa Is Nothing Then Return Texto
            If CTablasConfiguracion.Dir <> m_DirCargado Then
                Using Tabla As New CIdiomaData
                    m_Traducciones = Tabla.LeerTraducciones()
                End Using
                m_DirCargado = CTablasConfiguracion.Dir
            End If
            Dim Traduccion As Object = m_Traducciones(Texto)
            If Traduccion Is Nothing Then Return Texto
            Return CStr(Traduccion)
        End Function

        Private Function LeerTraducciones() As Hashtable
            Dim Lista As New Hashtable
            Dim dr As CFileRow
            Dim i As Integer
            Dim Err As New CErrorDesc
            If Not System.IO.File.Exists(Me.Ruta) Then Return Lista
            Try
                Err = AbrirFichero(False, System.IO.FileMode.Open)
                If Err.IsError Then Return Lista
                Do
                    Err = LeerAleatorio(i, dr)
                    If Err.IsError OrElse dr Is Nothing Then Exit Do
                    Lista(CStr(dr.Value(0)).Trim) = CStr(dr.Value(1)).Trim
                    i += 1
                Loop
            Finally
                Me.CerrarFichero()
            End Try
            Return Lista
        End Function

    End Class

End Namespace
