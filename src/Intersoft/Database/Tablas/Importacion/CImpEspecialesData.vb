' Maps a fixed-width file of per-article amounts onto a CFileTable. Each record holds an
' 18-character right-aligned article code, a one-character amount type, a 7-character decimal
' amount and a 2-character code, 28 characters in all. Inicializar builds those columns, one
' clustered index and a field search on the article code. Inicializado writes two sample rows for
' the same article, and BuscarPorCodigo returns every row of one article, so an article may carry
' several amounts distinguished by type.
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
    ''' Fichero: @DIR\IMIxx.DAT
    ''' Formato: 
    ''' </remarks>
    Public Class CImpEspecialesData
        Inherits CFileTable

        ''' <summary>
        ''' The values are indices into m_Columnas and must follow the column order built in
        ''' Inicializar.
        ''' </summary>
        Public Enum CampoIndex
            c_COD_ARTICULO
            c_TIPO_IMPORTE
            c_IMPORTE
            c_COD_IMPUESTO_NOMBRE
        End Enum

        Protected Shared m_ExtensionFichero As [String] = "DAT"
        Protected Shared m_NombreFichero As String = "IMI"

        Public Shared ReadOnly Property Directorio() As String
            Get
                Return CTablasImportacion.Dir
            End Get
        End Property

        ''' <summary>
        ''' The name comes from CConfigDir.NombreFichero applied to "IMI"; the parameterless
        ''' constructor uses it together with CTablasImportacion.Dir.
        ''' </summary>
        Public Shared ReadOnly Property NombreFichero() As String
            Get
                Return CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get
        End Property

        ''' <summary>
        ''' A field search on the article code only, shared between Inicializado and
        ''' BuscarPorCodigo, each of which overwrites its value.
        ''' </summary>
        Protected m_BusquedaCodigo As CBusquedaCampo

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
            ReDim m_Columnas(CampoIndex.c_COD_IMPUESTO_NOMBRE + 1)
            ' The positions run 0, 18, 19 and 26, each column starting where the previous one
            ' ends: 0 + 18 = 18, 18 + 1 = 19 and 19 + 7 = 26, ending at 28.
            m_Columnas(CampoIndex.c_COD_ARTICULO) = New CFileColumn(CampoIndex.c_COD_ARTICULO, 0, 18, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_TIPO_IMPORTE) = New CFileColumn(CampoIndex.c_TIPO_IMPORTE, 18, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_IMPORTE) = New CFileColumn(CampoIndex.c_IMPORTE, 19, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_COD_IMPUESTO_NOMBRE) = New CFileColumn(CampoIndex.c_COD_IMPUESTO_NOMBRE, 26, 2, DbType.String, False, "", CFileColumn.eAlineacion.Derecha)

            'Inicialización del tamaño del registro
            TamanoRegistro(m_TamanoReg)

            ' Creación Indice
            '   Índice de artículo, código y nombre
            ReDim m_DBIndex(1)

            '   Creamos el indice primario(por codigo) para la lectura secuencial
            m_DBIndex(CFileIndexBase.eTipoIndice.Clusterizado) = New CClusteredIndex(Me)

            m_BusquedaCodigo = New CBusquedaCampo(m_Columnas(CampoIndex.c_COD_ARTICULO))
        End Sub

        ''' <summary>
        ''' Writes two sample rows. Here the file is opened before the row is created, the reverse
        ''' of the two history tables, so if CrearFileRow fails the Finally block still closes the
        ''' file. The early returns after a failed insert also rely on that Finally block to close
        ''' it.
        ''' </summary>
        Private Function Inicializado() As IErrorDesc
            Dim objError As New CErrorDesc
            Dim DataRow As CFileRow

            Const strFunction As [String] = "CImpEspecialesData::Inicializado()"

            Try
                '   Apertura del fichero y comprobación que 
                '   no estén ocupados los ficheros.
                objError = AbrirFichero(True, FileMode.OpenOrCreate)
                If objError.IsError Then
                    Return objError
                End If

                '   Creamos el dataRow
                objError = CrearFileRow(DataRow)
                If objError.IsError Then
                    Return objError
                End If

                ''------------------------------------------------------------------------------------------------------------------
                DataRow.Value(CampoIndex.c_COD_ARTICULO) = "100"
                DataRow.Value(CampoIndex.c_TIPO_IMPORTE) = "1"
                DataRow.Value(CampoIndex.c_IMPORTE) = 10D
                DataRow.Value(CampoIndex.c_COD_IMPUESTO_NOMBRE) = "1"

                ' The search value is set from the literal "100" directly rather than being built
                ' through the column's formatting. Both samples use it, so they share one key and
                ' differ only in type, amount and code.
                m_BusquedaCodigo.Valor = "100"
                objError = InsertarOrdenado(DataRow, m_BusquedaCodigo, True)
                If objError.IsError Then
                    Return objError
                End If


                ''------------------------------------------------------------------------------------------------------------------
                DataRow.Value(CampoIndex.c_COD_ARTICULO) = "100"
                DataRow.Value(CampoIndex.c_TIPO_IMPORTE) = "2"
                DataRow.Value(CampoIndex.c_IMPORTE) = 12.34D
                DataRow.Value(CampoIndex.c_COD_IMPUESTO_NOMBRE) = "2"

                m_BusquedaCodigo.Valor = "100"
                objError = InsertarOrdenado(DataRow, m_BusquedaCodigo, True)
                If objError.IsError Then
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
        ''' BuscarTodos fills drs with all rows for the article, such as both sample rows for "100".
        ''' With bAbrirFichero True, the file is opened and closed around the search, and an opening
        ''' error is returned before searching. With False, the caller must already have it open.
        ''' </summary>
        Public Function BuscarPorCodigo(ByVal CodArticulo As String, ByRef drs As CFileRows, Optional ByVal bAbrirFichero As Boolean = False) As IErrorDesc
            Dim objError As New CErrorDesc

            '   Abrimos el fichero
            If bAbrirFichero Then
                objError = AbrirFichero(True, FileMode.OpenOrCreate)
                If objError.IsError() Then
                    Return objError
                End If
            End If

            '   asignamos a la busqueda el campo concreto 
            m_BusquedaCodigo.Valor = CodArticulo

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
