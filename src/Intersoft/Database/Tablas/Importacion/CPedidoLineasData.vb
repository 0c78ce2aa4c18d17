' Handles the order-line import file as fixed-width records keyed by order number and note type,
' and returns all lines of one order. Both constructors run Inicializar, which sets 11 columns,
' the record size, a clustered index and an 11-character text key over the first two columns.
' BuscarPorNumPedido fills that key from its arguments and asks the index for every match,
' optionally opening and closing the file around the search. Inicializado writes sample lines the
' same way, rebuilding the key from each row before its ordered insert.
Option Strict Off
Option Explicit On

Imports System.IO
Imports PocketPC.Intersoft.Database.Busqueda
Imports PocketPC.Intersoft.Preventa.Config
Imports PocketPC.Intersoft.Errors


Namespace Intersoft.Database.Tablas.Importacion
    Public Class CPedidoLineasData
        Inherits CFileTable


        'Usar estos campos para el método de búsqueda por código
        Public Enum CampoIndex
            ''' <summary>
            ''' Members follow the column numbers set in Inicializar, from c_NUM_PEDIDO at 0 to
            ''' c_COD_TIPO_LINEA at 10.
            ''' </summary>
            c_NUM_PEDIDO
            c_COD_TIPO_NOTA
            c_COD_ARTICULO
            c_PRECIO
            c_DESC_1
            c_DESC_2
            c_DESC_3
            c_UNIDADES_1
            c_UNIDADES_2
            c_UNIDADES_3
            c_COD_TIPO_LINEA
        End Enum

        ''' <summary>
        ''' Both BuscarPorNumPedido and Inicializado overwrite TextoABuscar on this one object, so a
        ''' search on an instance replaces whatever key that instance last held.
        ''' </summary>
        Protected m_BusquedaCodigo As CBusquedaTexto

        Shared ReadOnly Property Directorio() As String
            Get

                Return CTablasImportacion.Dir

            End Get
        End Property

        'usado en la transferencia de datos
        Shared ReadOnly Property NombreFichero() As String
            Get

                Return CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get
        End Property

        Protected Shared m_ExtensionFichero As String = "DAT"
        Protected Shared m_NombreFichero As String = "PEL"

        Public Sub New(ByVal strDir As String, ByVal strFichero As String, ByVal strExtension As String)
            MyBase.New(strDir, strFichero, strExtension, False)
            Me.Inicializar()
        End Sub

        'Usar un directorio por defecto y tambien un fichero
        'por defecto dependiendo de la clase que herede
        Public Sub New()
            MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, False)
            Me.Inicializar()

        End Sub

        ''' <summary>
        ''' Widths are 10, 1, 18, 7, 7, 5, 5, 7, 7, 7 and 1, starting at offsets 0, 10, 11, 29 and
        ''' onward up to 74, so a record is 75 characters. The key is 10 + 1 = 11 characters and
        ''' leaves out the article code in column 2, so every line of one order and note type shares
        ''' a single key.
        ''' </summary>
        Private Sub Inicializar()

            ReDim m_Columnas(11)
            m_Columnas(0) = New CFileColumn(0, 0, 10, DbType.String, True, , CFileColumn.eAlineacion.Derecha)
            m_Columnas(1) = New CFileColumn(1, 10, 1, DbType.String, False, , CFileColumn.eAlineacion.Izquierda)
            m_Columnas(2) = New CFileColumn(2, 11, 18, DbType.String, True, , CFileColumn.eAlineacion.Derecha)
            m_Columnas(3) = New CFileColumn(3, 29, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(4) = New CFileColumn(4, 36, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(5) = New CFileColumn(5, 43, 5, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(6) = New CFileColumn(6, 48, 5, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(7) = New CFileColumn(7, 53, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(8) = New CFileColumn(8, 60, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(9) = New CFileColumn(9, 67, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(10) = New CFileColumn(10, 74, 1, DbType.String, True, , CFileColumn.eAlineacion.Izquierda)

            TamanoRegistro(m_TamanoReg)
            ReDim m_DBIndex(1)
            m_DBIndex(0) = New CClusteredIndex(Me)

            'inicializar los objetos para la busqueda
            m_BusquedaCodigo = New CBusquedaTexto(0, m_Columnas(0).Ancho + m_Columnas(1).Ancho)

        End Sub

        'sirve para rellenar los ficheros con datos
        'reales para las pruebas
        Private Function Inicializado() As IErrorDesc

            ' Three lines are written for order "1" with note type "1", for articles "34", "57"
            ' and "765", reusing one row object. All three carry the same 11-character key, so
            ' their relative placement depends on how InsertarOrdenado handles equal keys.
            Dim Err As New CErrorDesc

            Dim dr As CFileRow

            Const cFuncionName As String = "CArticuloData::Inicializado()"

            Try
                Err = CrearFileRow(dr)
                If Err.IsError Then
                    Return Err
                End If

                Err = AbrirFichero(True, FileMode.OpenOrCreate)
                If Err.IsError Then
                    Return Err
                End If

                dr.Value(0) = "1"
                dr.Value(1) = "1"
                dr.Value(2) = "34"
                dr.Value(3) = 45.67D
                dr.Value(4) = 1D
                dr.Value(5) = 2D
                dr.Value(6) = 3D
                dr.Value(7) = 4D
                dr.Value(8) = 5D
                dr.Value(9) = 6D
                ' The line type text comes from CNotaLineaData for a normal sale and goes into the
                ' one-character column 10.
                dr.Value(10) = Temporales.CNotaLineaData.TipoLineaToString(Temporales.CNotaLineaData.eNotaLineaTipo.eNLT_VentaNormal)


                m_BusquedaCodigo.TextoABuscar = m_Columnas(0).FormatToString(dr.Value(0)) & _
                                                m_Columnas(1).FormatToString(dr.Value(1))
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, True)
                If Err.IsError Then
                    CerrarFichero()
                    Return Err
                End If

                dr.Value(0) = "1"
                dr.Value(1) = "1"
                dr.Value(2) = "57"
                dr.Value(3) = 76.54D
                dr.Value(4) = 1D
                dr.Value(5) = 2D
                dr.Value(6) = 3D
                dr.Value(7) = 4D
                dr.Value(8) = 5D
                dr.Value(9) = 6D
                dr.Value(10) = Temporales.CNotaLineaData.TipoLineaToString(Temporales.CNotaLineaData.eNotaLineaTipo.eNLT_VentaNormal)
                m_BusquedaCodigo.TextoABuscar = m_Columnas(0).FormatToString(dr.Value(0)) & _
                                                m_Columnas(1).FormatToString(dr.Value(1))
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, True)
                If Err.IsError Then
                    CerrarFichero()
                    Return Err
                End If

                dr.Value(0) = "1"
                dr.Value(1) = "1"
                dr.Value(2) = "765"
                dr.Value(3) = 12.89D
                dr.Value(4) = 9D
                dr.Value(5) = 8D
                dr.Value(6) = 7D
                dr.Value(7) = 6D
                dr.Value(8) = 5D
                dr.Value(9) = 4D
                dr.Value(10) = Temporales.CNotaLineaData.TipoLineaToString(Temporales.CNotaLineaData.eNotaLineaTipo.eNLT_VentaNormal)
                m_BusquedaCodigo.TextoABuscar = m_Columnas(0).FormatToString(dr.Value(0)) & _
                                                m_Columnas(1).FormatToString(dr.Value(1))
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, True)
                If Err.IsError Then
                    CerrarFichero()
                    Return Err
                End If

            Catch e As Exception
                Err.Publish(e, cFuncionName)
            Finally
                ' Finally also runs after the early Returns inside the Try, so the file is closed
                ' on every path.
                CerrarFichero()
            End Try

            Return Err

        End Function

        ''' <summary>
        ''' Example: NumPedido "1" and CodTipoNota "1" are formatted to widths 10 and 1, giving the
        ''' 11-character key that matches all three sample lines. The file is opened and closed only
        ''' when bAbrirFichero is True; otherwise the method uses the file as the caller left it.
        ''' </summary>
        Public Function BuscarPorNumPedido(ByVal NumPedido As String, ByVal CodTipoNota As String, ByRef drs As CFileRows, Optional ByVal bAbrirFichero As Boolean = False) As IErrorDesc

            Dim Err As New CErrorDesc

            If bAbrirFichero Then
                Err = AbrirFichero(True, FileMode.OpenOrCreate)
                If Err.IsError Then
                    Return Err
                End If
            End If

            m_BusquedaCodigo.TextoABuscar = m_Columnas(0).FormatToString(NumPedido) & m_Columnas(1).FormatToString(CodTipoNota)

            ' BuscarTodos collects every line whose leading 11 characters match the key, and its
            ' error result is returned unchanged.
            Err = m_DBIndex(0).BuscarTodos(m_BusquedaCodigo, drs)

            If bAbrirFichero Then
                CerrarFichero()
            End If

            Return Err

        End Function
    
    End Class

End Namespace
