' Maps a two-column fixed-width file, base name "COD", that pairs an alternative code with an
' article code, and looks rows up by the alternative code. Construction builds the layout, a
' clustered index in slot 0 and a search field bound to the first column. BuscarPorCodigo fills
' that field and searches the index, opening and closing the file only when asked to.
Namespace Intersoft.Database.Tablas.Importacion

    Public Class CCod2ArticuloData
        Inherits CFileTable

#Region " Definiciones "
        Public Enum CampoIndex
            c_CODIGO_ALTERNATIVO
            c_CODIGO_ARTICULO
        End Enum
#End Region
        ' Campos de busqueda predefinidos
        Protected m_BusquedaCodigo As Busqueda.CBusquedaCampo
#Region " Variables miembro"
        Protected Shared m_ExtensionFichero As String = "DAT"
        Protected Shared m_NombreFichero As String = "COD"
#End Region

#Region " Propiedades "
        Public Shared ReadOnly Property Directorio() As String
            Get
                Directorio = CTablasImportacion.Dir
            End Get
        End Property
        Public Shared ReadOnly Property NombreFichero() As String
            Get
                NombreFichero = PocketPC.Intersoft.Preventa.Config.CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get
        End Property
#End Region


#Region " Constructores "
        Public Sub New(ByVal strDir As String, ByVal strFichero As String, ByVal strExtension As String)
            MyBase.New(strDir, strFichero, strExtension, False)
            Inicializar()
        End Sub
        Public Sub New()
            MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, False)
            Inicializar()
        End Sub
#End Region
        Private Sub Inicializar()
            ' Both columns are 18 wide, and the second starts at 18 where the first ends, so a
            ' record spans 36 characters. Only the first column is bound to the search field.
            ReDim m_Columnas(2)
            m_Columnas(CampoIndex.c_CODIGO_ALTERNATIVO) = New CFileColumn(CampoIndex.c_CODIGO_ALTERNATIVO, 0, 18, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_CODIGO_ARTICULO) = New CFileColumn(CampoIndex.c_CODIGO_ARTICULO, 18, 18, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)

            TamanoRegistro(m_TamanoReg)

            ReDim m_DBIndex(1)
            m_DBIndex(0) = New CClusteredIndex(Me)

            ' Asignar los punteros de m_BusquedaCodigo
            m_BusquedaCodigo = New Database.Busqueda.CBusquedaCampo(m_Columnas(CampoIndex.c_CODIGO_ALTERNATIVO))
        End Sub

        ''' <summary>
        ''' The Try exits at once, so the only work done is CerrarFichero in Finally. Ret is
        ''' returned just as it was created.
        ''' </summary>
        Private Function Inicializado() As Errors.IErrorDesc
            Dim Ret As New Errors.CErrorDesc
            Const METHOD_NAME_C As String = "CArticuloData::Inicializado()"
            Try
                Exit Try

            Catch ex As Exception
                Ret.Publish(ex, METHOD_NAME_C)
            Finally
                CerrarFichero()
            End Try
            Inicializado = Ret
        End Function

        '-------------------------------------------------------------------------------  
        ' BuscarPorCodigo   
        '-------------------------------------------------------------------------------  
        Public Function BuscarPorCodigo(ByVal Codigo As String, ByRef dr As CFileRow, Optional ByVal bAbrirFichero As Boolean = False) As Errors.IErrorDesc
            ' Codigo is written into the shared search field before each lookup, so an earlier
            ' call leaves nothing behind. If the open fails, the method returns before any search
            ' or close.
            Dim Ret As New Errors.CErrorDesc

            If bAbrirFichero Then
                Ret = AbrirFichero(True)
                If Ret.IsError Then
                    BuscarPorCodigo = Ret : Exit Function
                End If
            End If
            m_BusquedaCodigo.Valor = Codigo
            Ret = m_DBIndex(0).BuscarPrimero(m_BusquedaCodigo, dr)

            ' Only a file opened here is closed; a caller that opened it keeps it open.
            If bAbrirFichero Then CerrarFichero()
            BuscarPorCodigo = Ret
        End Function
    End Class
End Namespace
