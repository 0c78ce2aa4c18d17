' Maps a fixed-width file with base name "EX2" keyed by TIPO, CODIGO_1 and CODIGO_2, with
' EXCLUSIVIDAD, VALORACION_NOTA and SU_PROVEEDOR after the key. Like the EX1 table, it searches by
' text rather than by a bound field. BuscarPorCodigo formats the three key parts with their own
' columns, concatenates them and asks the slot-0 clustered index for the first match. It never
' opens or closes the file itself.
Namespace Intersoft.Database.Tablas.Importacion

    Public Class CExclusividad2Data
        Inherits CFileTable

#Region " Variables miembro"
        Protected Shared m_ExtensionFichero As String = "DAT"
        Protected Shared m_NombreFichero As String = "EX2"
        Protected m_BusquedaCodigo As Busqueda.CBusquedaTexto

#End Region

#Region " Definiciones "
        Public Enum CampoIndex
            c_TIPO = 0
            c_CODIGO_1 = 1
            c_CODIGO_2 = 2
            c_EXCLUSIVIDAD = 3
            c_VALORACION_NOTA = 4
            c_SU_PROVEEDOR = 5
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
            ' TIPO covers 0 to 1 and CODIGO_1 covers 1 to 11. CODIGO_2 runs from 11 for only 7
            ' characters, then EXCLUSIVIDAD sits at 18, VALORACION_NOTA at 19, and SU_PROVEEDOR
            ' runs from 20 for 10, ending at 30. CODIGO_2 is 7 wide here against 18 in the EX1
            ' table, so the same call arguments give a shorter key in this file.
            ReDim m_Columnas(6)
            m_Columnas(CampoIndex.c_TIPO) = New CFileColumn(CampoIndex.c_TIPO, 0, 1, DbType.String, True, "1", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_CODIGO_1) = New CFileColumn(CampoIndex.c_CODIGO_1, 1, 10, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_CODIGO_2) = New CFileColumn(CampoIndex.c_CODIGO_2, 11, 7, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_EXCLUSIVIDAD) = New CFileColumn(CampoIndex.c_EXCLUSIVIDAD, 18, 1, DbType.String, True, "D", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_VALORACION_NOTA) = New CFileColumn(CampoIndex.c_VALORACION_NOTA, 19, 1, DbType.String, True, "D", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_SU_PROVEEDOR) = New CFileColumn(CampoIndex.c_SU_PROVEEDOR, 20, 10, , False, "", CFileColumn.eAlineacion.Izquierda)

            TamanoRegistro(m_TamanoReg)

            ReDim m_DBIndex(1)
            ' Slot 0 is the index BuscarPorCodigo searches. The text search assigned next is given
            ' 0 and 1+10+7=18, the span of the three adjacent key columns. Because that length is
            ' summed from the widths, it follows any change to them.
            m_DBIndex(0) = New CClusteredIndex(Me)

            ' Asignar los punteros de m_BusquedaCodigo
            m_BusquedaCodigo = New Database.Busqueda.CBusquedaTexto(0, m_Columnas(CampoIndex.c_TIPO).Ancho + m_Columnas(CampoIndex.c_CODIGO_1).Ancho + m_Columnas(CampoIndex.c_CODIGO_2).Ancho)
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
            ' Tipo, an Int32, is formatted by the String column TIPO. Each key part is formatted
            ' by its own column and joined in the order TIPO, CODIGO_1, CODIGO_2, the same order
            ' those columns sit in within the 18-character span given to the search object. There
            ' is no open-file flag, so the file must already be in the state the search needs.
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
