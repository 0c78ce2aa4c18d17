' Maps the fixed-width note header file onto a CFileTable: client code, note number, note type,
' date, amount, three discounts and remarks, laid end to end from position 0 to 114. Inicializar
' defines the columns, one clustered index and a text search over the first 21 characters, which
' cover client, note number and note type. Inicializado writes five sample headers through that
' composite key, while BuscarPorCodigoCliente searches on the client column alone and returns
' every match. The note number and note type columns have the same widths and alignment as the
' leading key of the lines file, so a header's values can be used to look up its lines.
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
    ''' Fichero: @DIR\HICxx.DAT
    ''' Formato: 
    ''' </remarks>
    Public Class CHistoricoCabeceraData
        Inherits CFileTable

        ''' <summary>
        ''' The values index m_Columnas and are also passed as each column's first constructor
        ''' argument, so the order here must match the layout.
        ''' </summary>
        Public Enum CampoIndex
            c_COD_CLIENTE
            c_NUM_NOTA
            c_COD_TIPO_NOTA
            c_FECHA
            c_IMPORTE
            c_DESC_1
            c_DESC_2
            c_DESC_3
            c_OBSERVACIONES
        End Enum

        Protected Shared m_ExtensionFichero As [String] = "DAT"
        Protected Shared m_NombreFichero As String = "HIC"

        ''' <summary>
        ''' The directory comes from CTablasImportacion.Dir and the name from
        ''' CConfigDir.NombreFichero applied to "HIC"; the parameterless constructor passes both to
        ''' the base table.
        ''' </summary>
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
        ''' A composite search shared by Inicializado; its text is rebuilt before every insert.
        ''' </summary>
        Protected m_BusquedaCodigo As CBusquedaTexto

        ''' <summary>
        ''' Lets a caller point the same layout at another directory, file name or extension;
        ''' Inicializar builds the identical layout either way.
        ''' </summary>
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
            ReDim m_Columnas(CampoIndex.c_OBSERVACIONES + 1)
            ' Offsets are cumulative, with each column starting where the previous one ends. For
            ' example, the date starts at 21 = 10 + 10 + 1, and the remarks start at 54 and end at
            ' 114.
            m_Columnas(CampoIndex.c_COD_CLIENTE) = New CFileColumn(CampoIndex.c_COD_CLIENTE, 0, 10, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_NUM_NOTA) = New CFileColumn(CampoIndex.c_NUM_NOTA, 10, 10, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_COD_TIPO_NOTA) = New CFileColumn(CampoIndex.c_COD_TIPO_NOTA, 20, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            ' Unlike the string columns, the date and numeric columns carry a default text,
            ' "1000/01/01" or "0", passed as the sixth argument.
            m_Columnas(CampoIndex.c_FECHA) = New CFileColumn(CampoIndex.c_FECHA, 21, 10, DbType.Date, True, "1000/01/01", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_IMPORTE) = New CFileColumn(CampoIndex.c_IMPORTE, 31, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_DESC_1) = New CFileColumn(CampoIndex.c_DESC_1, 39, 5, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_DESC_2) = New CFileColumn(CampoIndex.c_DESC_2, 44, 5, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_DESC_3) = New CFileColumn(CampoIndex.c_DESC_3, 49, 5, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_OBSERVACIONES) = New CFileColumn(CampoIndex.c_OBSERVACIONES, 54, 60, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)

            'Inicialización del tamaño del registro
            TamanoRegistro(m_TamanoReg)

            ' Creación Indice
            '   Índice de artículo, código y nombre
            ReDim m_DBIndex(1)

            '   Creamos el indice primario(por codigo) para la lectura secuencial
            m_DBIndex(CFileIndexBase.eTipoIndice.Clusterizado) = New CClusteredIndex(Me)

            ' A start of 0 and a width of 10 + 10 + 1 = 21 make the search cover client code, note
            ' number and note type at once. This works only because the three columns are adjacent
            ' and in that order; moving or resizing any of them changes the key.
            m_BusquedaCodigo = New CBusquedaTexto(m_Columnas(CampoIndex.c_COD_CLIENTE).Posicion, m_Columnas(CampoIndex.c_COD_CLIENTE).Ancho + m_Columnas(CampoIndex.c_NUM_NOTA).Ancho + m_Columnas(CampoIndex.c_COD_TIPO_NOTA).Ancho)
        End Sub

        ''' <summary>
        ''' Writes five sample headers into the file. The row is created before the file is opened,
        ''' and one CFileRow is reused, with every field overwritten for each record. Every exit
        ''' from the Try, including the early returns, runs the Finally block, so the file is closed
        ''' whichever way the method ends. An exception is published into objError and returned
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

                ' The sample values are strings for the text columns, Date.Now for the date and
                ' Decimal literals for the numeric columns, matching each column's DbType.
                DataRow.Value(CampoIndex.c_COD_CLIENTE) = "10"
                DataRow.Value(CampoIndex.c_NUM_NOTA) = "123"
                DataRow.Value(CampoIndex.c_COD_TIPO_NOTA) = "1"
                DataRow.Value(CampoIndex.c_FECHA) = Date.Now()
                DataRow.Value(CampoIndex.c_IMPORTE) = 1232.34D
                DataRow.Value(CampoIndex.c_DESC_1) = 0D
                DataRow.Value(CampoIndex.c_DESC_2) = 0D
                DataRow.Value(CampoIndex.c_DESC_3) = 0D
                DataRow.Value(CampoIndex.c_OBSERVACIONES) = ""


                '   asignamos a la busqueda el campo concreto 
                m_BusquedaCodigo.TextoABuscar = Me(CampoIndex.c_COD_CLIENTE).FormatToString(DataRow.Value(CampoIndex.c_COD_CLIENTE)) & _
                      Me(CampoIndex.c_NUM_NOTA).FormatToString(DataRow.Value(CampoIndex.c_NUM_NOTA)) & _
                      Me(CampoIndex.c_COD_TIPO_NOTA).FormatToString(DataRow.Value(CampoIndex.c_COD_TIPO_NOTA))

                ' The key handed to InsertarOrdenado is the three column-formatted values joined
                ' in column order, filling the 21 characters the search object spans. For this
                ' record the parts are client "10", note "123" and type "1".
                objError = InsertarOrdenado(DataRow, m_BusquedaCodigo, False)
                If objError.IsError Then
                    CerrarFichero()
                    Return objError
                End If

                '-----------------------SEGUNDO REGISTRO---------------------
                DataRow.Value(CampoIndex.c_COD_CLIENTE) = "10"
                ' Same client as the first record but note "124" and type "2", so the two keys
                ' differ only in their last 11 characters.
                DataRow.Value(CampoIndex.c_NUM_NOTA) = "124"
                DataRow.Value(CampoIndex.c_COD_TIPO_NOTA) = "2"
                DataRow.Value(CampoIndex.c_FECHA) = Date.Now()
                DataRow.Value(CampoIndex.c_IMPORTE) = 1232.34D
                DataRow.Value(CampoIndex.c_DESC_1) = 0D
                DataRow.Value(CampoIndex.c_DESC_2) = 0D
                DataRow.Value(CampoIndex.c_DESC_3) = 0D
                DataRow.Value(CampoIndex.c_OBSERVACIONES) = ""


                '   asignamos a la busqueda el campo concreto 
                m_BusquedaCodigo.TextoABuscar = Me(CampoIndex.c_COD_CLIENTE).FormatToString(DataRow.Value(CampoIndex.c_COD_CLIENTE)) & _
                      Me(CampoIndex.c_NUM_NOTA).FormatToString(DataRow.Value(CampoIndex.c_NUM_NOTA)) & _
                      Me(CampoIndex.c_COD_TIPO_NOTA).FormatToString(DataRow.Value(CampoIndex.c_COD_TIPO_NOTA))

                objError = InsertarOrdenado(DataRow, m_BusquedaCodigo, False)
                If objError.IsError Then
                    CerrarFichero()
                    Return objError
                End If

                '------------------------------------------------
                DataRow.Value(CampoIndex.c_COD_CLIENTE) = "0"
                ' The five sample keys are supplied in no particular order of client (10, 10, 0,
                ' 20, 20), and each insert receives its own freshly built key.
                DataRow.Value(CampoIndex.c_NUM_NOTA) = "121"
                DataRow.Value(CampoIndex.c_COD_TIPO_NOTA) = "1"
                DataRow.Value(CampoIndex.c_FECHA) = Date.Now()
                DataRow.Value(CampoIndex.c_IMPORTE) = 1232.34D
                DataRow.Value(CampoIndex.c_DESC_1) = 0D
                DataRow.Value(CampoIndex.c_DESC_2) = 0D
                DataRow.Value(CampoIndex.c_DESC_3) = 0D
                DataRow.Value(CampoIndex.c_OBSERVACIONES) = ""


                '   asignamos a la busqueda el campo concreto 
                m_BusquedaCodigo.TextoABuscar = Me(CampoIndex.c_COD_CLIENTE).FormatToString(DataRow.Value(CampoIndex.c_COD_CLIENTE)) & _
                      Me(CampoIndex.c_NUM_NOTA).FormatToString(DataRow.Value(CampoIndex.c_NUM_NOTA)) & _
                      Me(CampoIndex.c_COD_TIPO_NOTA).FormatToString(DataRow.Value(CampoIndex.c_COD_TIPO_NOTA))

                objError = InsertarOrdenado(DataRow, m_BusquedaCodigo, False)
                If objError.IsError Then
                    CerrarFichero()
                    Return objError
                End If

                '------------------------------------------------
                DataRow.Value(CampoIndex.c_COD_CLIENTE) = "20"
                DataRow.Value(CampoIndex.c_NUM_NOTA) = "123"
                DataRow.Value(CampoIndex.c_COD_TIPO_NOTA) = "2"
                DataRow.Value(CampoIndex.c_FECHA) = Date.Now()
                DataRow.Value(CampoIndex.c_IMPORTE) = 1232.34D
                DataRow.Value(CampoIndex.c_DESC_1) = 0D
                DataRow.Value(CampoIndex.c_DESC_2) = 0D
                DataRow.Value(CampoIndex.c_DESC_3) = 0D
                DataRow.Value(CampoIndex.c_OBSERVACIONES) = ""


                '   asignamos a la busqueda el campo concreto 
                m_BusquedaCodigo.TextoABuscar = Me(CampoIndex.c_COD_CLIENTE).FormatToString(DataRow.Value(CampoIndex.c_COD_CLIENTE)) & _
                      Me(CampoIndex.c_NUM_NOTA).FormatToString(DataRow.Value(CampoIndex.c_NUM_NOTA)) & _
                      Me(CampoIndex.c_COD_TIPO_NOTA).FormatToString(DataRow.Value(CampoIndex.c_COD_TIPO_NOTA))

                objError = InsertarOrdenado(DataRow, m_BusquedaCodigo, False)
                If objError.IsError Then
                    CerrarFichero()
                    Return objError
                End If

                '------------------------------------------------
                DataRow.Value(CampoIndex.c_COD_CLIENTE) = "20"
                ' Note "120" for client 20 comes after that client's note "123", so within one
                ' client the notes are also supplied out of order.
                DataRow.Value(CampoIndex.c_NUM_NOTA) = "120"
                DataRow.Value(CampoIndex.c_COD_TIPO_NOTA) = "2"
                DataRow.Value(CampoIndex.c_FECHA) = Date.Now()
                DataRow.Value(CampoIndex.c_IMPORTE) = 1232.34D
                DataRow.Value(CampoIndex.c_DESC_1) = 0D
                DataRow.Value(CampoIndex.c_DESC_2) = 0D
                DataRow.Value(CampoIndex.c_DESC_3) = 0D
                DataRow.Value(CampoIndex.c_OBSERVACIONES) = ""


                '   asignamos a la busqueda el campo concreto 
                m_BusquedaCodigo.TextoABuscar = Me(CampoIndex.c_COD_CLIENTE).FormatToString(DataRow.Value(CampoIndex.c_COD_CLIENTE)) & _
                      Me(CampoIndex.c_NUM_NOTA).FormatToString(DataRow.Value(CampoIndex.c_NUM_NOTA)) & _
                      Me(CampoIndex.c_COD_TIPO_NOTA).FormatToString(DataRow.Value(CampoIndex.c_COD_TIPO_NOTA))

                objError = InsertarOrdenado(DataRow, m_BusquedaCodigo, False)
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
        ''' Builds a fresh CBusquedaCampo on the client column for each call instead of using the
        ''' shared composite search. Only the client code is compared, so every note of that client,
        ''' whatever its number or type, is gathered into drs. With bAbrirFichero True, the file is
        ''' opened first and closed afterwards, and an opening failure is returned before searching.
        ''' With False, the file must already be open.
        ''' </summary>
        Public Function BuscarPorCodigoCliente(ByVal CodCliente As String, ByRef drs As CFileRows, Optional ByVal bAbrirFichero As Boolean = False) As IErrorDesc
            Dim objError As New CErrorDesc

            '   Abrimos el fichero
            If bAbrirFichero Then
                objError = AbrirFichero(True, FileMode.OpenOrCreate)
                If objError.IsError() Then
                    Return objError
                End If
            End If

            '   asignamos a la busqueda el campo concreto 
            Dim BusquedaCodigoCliente As New CBusquedaCampo(m_Columnas(CampoIndex.c_COD_CLIENTE))
            BusquedaCodigoCliente.Valor = CodCliente

            '   realizamos la búsqueda
            objError = m_DBIndex(CFileIndexBase.eTipoIndice.Clusterizado).BuscarTodos(BusquedaCodigoCliente, drs)

            '   Cerramos el fichero
            If bAbrirFichero Then
                CerrarFichero()
            End If

            Return objError
        End Function

    End Class


End Namespace
