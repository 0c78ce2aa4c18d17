' Maps the fixed-width note lines file onto a CFileTable: note number and type, article code and
' name, price, three discounts, three unit quantities and a line type, spanning positions 0 to
' 105. Inicializar builds the columns, a clustered index and a text search over the first 11
' characters, which hold note number plus note type. Inicializado writes two sample lines for the
' same note through that key, and BuscarPorCodigo rebuilds the same key from a note number and
' type and returns all matching lines. Because one note has several lines, a key here identifies a
' note, not a single line.
Option Explicit On

Imports System.Data
Imports System.IO

Imports PocketPC.Intersoft
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Busqueda
Imports PocketPC.Intersoft.Preventa.Config

Namespace Intersoft.Database.Tablas.Importacion

    ''' <summary>
    ''' Decripción de Campos:
    ''' </summary>
    ''' <remarks>
    ''' Fichero: @DIR\HILxx.DAT
    ''' Formato: 
    ''' </remarks>
    Public Class CHistoricoLineasData
        Inherits CFileTable

        ''' <summary>
        ''' The order gives each column's index in m_Columnas; c_COD_TIPO_LINEA is last and sets the
        ''' array size.
        ''' </summary>
        Public Enum CampoIndex
            c_NUM_NOTA
            c_COD_TIPO_NOTA
            c_COD_ARTICULO
            c_NOMBRE
            c_PRECIO
            c_DESC_1
            c_DESC_2
            c_DESC_3
            c_UNIDADES_1
            c_UNIDADES_2
            c_UNIDADES_3
            c_COD_TIPO_LINEA
        End Enum

        Protected Shared m_ExtensionFichero As [String] = "DAT"
        Protected Shared m_NombreFichero As String = "HIL"

        Public Shared ReadOnly Property Directorio() As String
            Get
                Return CTablasImportacion.Dir
            End Get
        End Property

        Public Shared ReadOnly Property NombreFichero() As String
            Get
                Return CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get
        End Property

        ''' <summary>
        ''' A search over note number plus note type, shared by Inicializado and BuscarPorCodigo,
        ''' which each overwrite its text.
        ''' </summary>
        Protected m_BusquedaCodigo As CBusquedaTexto

        Public Sub New(ByVal strDir As String, ByVal strFichero As String, ByVal strExtension As String)
            MyBase.New(strDir, strFichero, strExtension, False)

            Inicializar()
        End Sub

        Public Sub New()
            MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, False)

            Inicializar()
        End Sub

        Private Sub Inicializar()

            ' Redimensionamiento de array de columnas
            ReDim m_Columnas(CampoIndex.c_COD_TIPO_LINEA + 1)
            ' Note number (10 characters, left-aligned) and note type (1 character) have the same
            ' widths and alignment as in the header file. They open the record, so together they
            ' can serve as its key.
            m_Columnas(CampoIndex.c_NUM_NOTA) = New CFileColumn(CampoIndex.c_NUM_NOTA, 0, 10, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_COD_TIPO_NOTA) = New CFileColumn(CampoIndex.c_COD_TIPO_NOTA, 10, 1, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_COD_ARTICULO) = New CFileColumn(CampoIndex.c_COD_ARTICULO, 11, 18, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_NOMBRE) = New CFileColumn(CampoIndex.c_NOMBRE, 29, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            ' Price and the first discount are 7 characters wide and the other two discounts 5.
            ' The quantities take 7 each, from 83 to 103, leaving position 104 for the
            ' one-character line type.
            m_Columnas(CampoIndex.c_PRECIO) = New CFileColumn(CampoIndex.c_PRECIO, 59, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_DESC_1) = New CFileColumn(CampoIndex.c_DESC_1, 66, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_DESC_2) = New CFileColumn(CampoIndex.c_DESC_2, 73, 5, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_DESC_3) = New CFileColumn(CampoIndex.c_DESC_3, 78, 5, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_UNIDADES_1) = New CFileColumn(CampoIndex.c_UNIDADES_1, 83, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_UNIDADES_2) = New CFileColumn(CampoIndex.c_UNIDADES_2, 90, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_UNIDADES_3) = New CFileColumn(CampoIndex.c_UNIDADES_3, 97, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            ' The line type is a string column, but unlike the other string columns it has the
            ' default "0".
            m_Columnas(CampoIndex.c_COD_TIPO_LINEA) = New CFileColumn(CampoIndex.c_COD_TIPO_LINEA, 104, 1, DbType.String, True, "0", CFileColumn.eAlineacion.Izquierda)

            'Inicialización del tamaño del registro
            TamanoRegistro(m_TamanoReg)

            ' Creación Indice
            '   Índice de artículo, código y nombre
            ReDim m_DBIndex(1)

            '   Creamos el indice primario(por codigo) para la lectura secuencial
            m_DBIndex(CFileIndexBase.eTipoIndice.Clusterizado) = New CClusteredIndex(Me)

            ' The key spans 10 + 1 = 11 characters from position 0, so changing either column's
            ' width or position also changes the key.
            m_BusquedaCodigo = New CBusquedaTexto(m_Columnas(CampoIndex.c_NUM_NOTA).Posicion, m_Columnas(CampoIndex.c_NUM_NOTA).Ancho + m_Columnas(CampoIndex.c_COD_TIPO_NOTA).Ancho)

        End Sub

        ''' <summary>
        ''' Writes two sample lines. CrearFileRow runs before the file is opened, and the single row
        ''' object is refilled for each line. The Finally block closes the file on every exit,
        ''' including the early returns. An exception is published into objError and returned
        ''' through FinError.
        ''' </summary>
        Private Function Inicializado() As IErrorDesc
            Dim objError As New CErrorDesc
            Dim DataRow As CFileRow

            Const strFunction As [String] = "CArticuloData::Inicializado()"

            Try
                '   Creamos el dataRow
                objError = CrearFileRow(DataRow)
                If objError.IsError Then
                    Return objError
                End If

                '   Apertura del fichero y comprobación que 
                '   no estén ocupados los ficheros.
                objError = AbrirFichero(True, FileMode.OpenOrCreate)
                If objError.IsError Then
                    Return objError
                End If

                '------------------------------------------------------------------------------------------------------------------
                DataRow.Value(CampoIndex.c_NUM_NOTA) = "123"
                DataRow.Value(CampoIndex.c_COD_TIPO_NOTA) = "1"
                DataRow.Value(CampoIndex.c_COD_ARTICULO) = "10"
                DataRow.Value(CampoIndex.c_NOMBRE) = "Refresco Naranja"
                DataRow.Value(CampoIndex.c_PRECIO) = 123.56D
                DataRow.Value(CampoIndex.c_DESC_1) = 0D
                DataRow.Value(CampoIndex.c_DESC_2) = 0D
                DataRow.Value(CampoIndex.c_DESC_3) = 0D
                DataRow.Value(CampoIndex.c_UNIDADES_1) = 1D
                DataRow.Value(CampoIndex.c_UNIDADES_2) = 2D
                DataRow.Value(CampoIndex.c_UNIDADES_3) = 3D
                DataRow.Value(CampoIndex.c_COD_TIPO_LINEA) = "1"

                ' Both sample lines belong to note "123" type "1", so they produce the same
                ' 11-character key and differ only in article, name and price.
                m_BusquedaCodigo.TextoABuscar = Me(CampoIndex.c_NUM_NOTA).FormatToString(DataRow.Value(CampoIndex.c_NUM_NOTA)) & _
                    Me(CampoIndex.c_COD_TIPO_NOTA).FormatToString(DataRow.Value(CampoIndex.c_COD_TIPO_NOTA))

                objError = InsertarOrdenado(DataRow, m_BusquedaCodigo, True)

                If objError.IsError Then
                    CerrarFichero()
                    Return objError
                End If

                '------------------------------------------------------------------------------------------------------------------
                DataRow.Value(CampoIndex.c_NUM_NOTA) = "123"
                DataRow.Value(CampoIndex.c_COD_TIPO_NOTA) = "1"
                DataRow.Value(CampoIndex.c_COD_ARTICULO) = "11"
                DataRow.Value(CampoIndex.c_NOMBRE) = "Refresco Limon"
                DataRow.Value(CampoIndex.c_PRECIO) = 23.56D
                DataRow.Value(CampoIndex.c_DESC_1) = 0D
                DataRow.Value(CampoIndex.c_DESC_2) = 0D
                DataRow.Value(CampoIndex.c_DESC_3) = 0D
                DataRow.Value(CampoIndex.c_UNIDADES_1) = 1D
                DataRow.Value(CampoIndex.c_UNIDADES_2) = 2D
                DataRow.Value(CampoIndex.c_UNIDADES_3) = 3D
                DataRow.Value(CampoIndex.c_COD_TIPO_LINEA) = "1"

                m_BusquedaCodigo.TextoABuscar = Me(CampoIndex.c_NUM_NOTA).FormatToString(DataRow.Value(CampoIndex.c_NUM_NOTA)) & _
                    Me(CampoIndex.c_COD_TIPO_NOTA).FormatToString(DataRow.Value(CampoIndex.c_COD_TIPO_NOTA))

                objError = InsertarOrdenado(DataRow, m_BusquedaCodigo, True)

                If objError.IsError Then
                    CerrarFichero()
                    Return objError
                End If

            Catch ex As Exception
                objError.Publish(ex, strFunction)
                GoTo FinError
            Finally
                CerrarFichero()
            End Try

FinError:
            Return objError

        End Function

        ''' <summary>
        ''' Builds the key with StringToFormat on each column, in column order, giving the same
        ''' 11-character shape as the key used when lines are inserted. BuscarTodos then fills drs
        ''' with every line of that note. With bAbrirFichero True, the file is opened before the
        ''' search and closed after it, and an opening error is returned before searching. With
        ''' False, the caller keeps the file open.
        ''' </summary>
        Public Function BuscarPorCodigo(ByVal NumNota As String, ByVal CodTipoNota As String, ByRef drs As CFileRows, Optional ByVal bAbrirFichero As Boolean = False) As IErrorDesc
            Dim objError As New CErrorDesc

            '   Abrimos el fichero
            If bAbrirFichero Then
                objError = AbrirFichero(True, FileMode.OpenOrCreate)
                If objError.IsError() Then
                    Return objError
                End If
            End If

            '   asignamos a la busqueda el campo concreto
            m_BusquedaCodigo.TextoABuscar = m_Columnas(CampoIndex.c_NUM_NOTA).StringToFormat(NumNota, True) & _
              m_Columnas(CampoIndex.c_COD_TIPO_NOTA).StringToFormat(CodTipoNota, True)

            '   realizamos la búsqueda
            objError = m_DBIndex(CFileIndexBase.eTipoIndice.Clusterizado).BuscarTodos(m_BusquedaCodigo, drs)

            '   Cerramos el fichero
            If bAbrirFichero Then
                CerrarFichero()
            End If

            Return objError
        End Function

    End Class


End Namespace
