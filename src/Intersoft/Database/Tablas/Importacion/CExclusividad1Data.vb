' Maps a fixed-width file with base name "EX1" whose key is the combination of TIPO, CODIGO_1 and
' CODIGO_2, followed by an ALTERNATIVO column. Instead of a field search, it uses a text search
' over the leading key span of the record. BuscarPorCodigo formats each key part with its own
' column, concatenates the parts into the text to find and asks the slot-0 clustered index for the
' first match. The lookup never opens or closes the file itself.
Namespace Intersoft.Database.Tablas.Importacion

    Public Class CExclusividad1Data
        Inherits CFileTable

#Region " Variables miembro"
        Protected Shared m_ExtensionFichero As String = "DAT"
        Protected Shared m_NombreFichero As String = "EX1"
        Protected m_BusquedaCodigo As Busqueda.CBusquedaTexto

#End Region

#Region " Definiciones "
        Public Enum CampoIndex
            c_TIPO = 0
            c_CODIGO_1 = 1
            c_CODIGO_2 = 2
            c_ALTERNATIVO = 3
        End Enum
#End Region


#Region " Propiedades "
        Public Shared ReadOnly Property Directorio() As String
            Get
                Directorio = CTablasImportacion.Dir
            End Get
        End Property
        Public Shared ReadOnly Property NombreFichero() As String
            Get
                Return PocketPC.Intersoft.Preventa.Config.CConfigDir.NombreFichero(m_NombreFichero, False)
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
            ' TIPO starts at 0 and is 1 wide. CODIGO_1 runs from 1 for 10 characters, CODIGO_2
            ' from 11 for 18, and ALTERNATIVO from 29 for 18. A record is therefore 47 characters,
            ' and the three key columns sit next to each other from position 0.
            ReDim m_Columnas(4)
            m_Columnas(CampoIndex.c_TIPO) = New CFileColumn(CampoIndex.c_TIPO, 0, 1, DbType.String, True, "1", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_CODIGO_1) = New CFileColumn(CampoIndex.c_CODIGO_1, 1, 10, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_CODIGO_2) = New CFileColumn(CampoIndex.c_CODIGO_2, 11, 18, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_ALTERNATIVO) = New CFileColumn(CampoIndex.c_ALTERNATIVO, 29, 18, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)

            TamanoRegistro(m_TamanoReg)

            ReDim m_DBIndex(1)
            ' Slot 0 is the index BuscarPorCodigo searches. The text search created next is given
            ' 0 and 1+10+18=29, exactly the span from the start of TIPO to the end of CODIGO_2.
            ' Because the length is summed from the column widths, it follows any change to them.
            m_DBIndex(0) = New CClusteredIndex(Me)

            ' Asignar los punteros de m_BusquedaCodigo
            m_BusquedaCodigo = _
            New Database.Busqueda.CBusquedaTexto(0, m_Columnas(CampoIndex.c_TIPO).Ancho + m_Columnas(CampoIndex.c_CODIGO_1).Ancho + m_Columnas(CampoIndex.c_CODIGO_2).Ancho)
        End Sub


        '-------------------------------------------------------------------------------  
        ' Inicializado   
        '-------------------------------------------------------------------------------  
        Private Function Inicializado() As Errors.IErrorDesc
            ' The Try exits at once, so the only work done is CerrarFichero in Finally. Ret is
            ' returned just as it was created.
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


        Public Function BuscarPorCodigo(ByVal Tipo As Int32, ByVal Codigo1 As String, ByVal Codigo2 As String, ByRef dr As CFileRow) As Errors.IErrorDesc
            ' Tipo is an Int32 but is formatted by the String column TIPO. Each part goes through
            ' its own column's FormatToString and is joined in record order: TIPO, then CODIGO_1,
            ' then CODIGO_2. There is no open-file flag, so the search runs with the file in
            ' whatever state the caller left it.
            Dim Ret As New Errors.CErrorDesc
            ' asignar los valores ...

            m_BusquedaCodigo.TextoABuscar = m_Columnas(CampoIndex.c_TIPO).FormatToString(Tipo) _
            & m_Columnas(CampoIndex.c_CODIGO_1).FormatToString(Codigo1) _
            & m_Columnas(CampoIndex.c_CODIGO_2).FormatToString(Codigo2)
            Ret = m_DBIndex(0).BuscarPrimero(m_BusquedaCodigo, dr)
            Return Ret
        End Function
    End Class

End Namespace
