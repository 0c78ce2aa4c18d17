' Handles the order-header import file as a fixed-width table and looks headers up by client. Both
' constructors give the file location to CFileTable and then run Inicializar. Inicializar lays out
' 14 text, decimal and date columns, fixes the record size, and attaches a clustered index and a
' reusable text key over the first three columns. BuscarPorCodigoCliente searches that index on
' the client code alone and can open and close the file around the query. Inicializado writes
' sample headers and rebuilds the key from each row before each ordered insert.
Option Strict Off
Option Explicit On

Imports System.IO
Imports PocketPC.Intersoft.Database.Busqueda
Imports PocketPC.Intersoft.Preventa.Config
Imports PocketPC.Intersoft.Errors


Namespace Intersoft.Database.Tablas.Importacion
    Public Class CPedidoCabeceraData
        Inherits CFileTable
  
        ''' <summary>
        ''' Members follow the column numbers set in Inicializar, from c_COD_CLIENTE at 0 to
        ''' c_OBSERVACIONES at 13, so each member value matches a position in m_Columnas and in a
        ''' row's values.
        ''' </summary>
        Public Enum CampoIndex
            c_COD_CLIENTE
            c_NUM_PEDIDO
            c_COD_TIPO_NOTA
            c_DESCRIPCION
            c_COD_PROVEEDOR
            c_SU_PEDIDO
            c_SU_PROVEEDOR
            c_DESC_1
            c_DESC_2
            c_DESC_3
            c_COD_FORMA_PAGO
            c_FECHA
            c_OFERTAS
            c_OBSERVACIONES
        End Enum
    
        'Usar estos campos para el método de búsqueda por código
        Protected m_BusquedaCodigo As CBusquedaTexto
    
        ''' <summary>
        ''' Shared, because the parameterless constructor passes it to MyBase.New, and there only
        ''' shared members can be used.
        ''' </summary>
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

        ''' <summary>
        ''' Shared defaults for the parameterless constructor, common to every instance;
        ''' NombreFichero hands the base name to CConfigDir.NombreFichero.
        ''' </summary>
        Protected Shared m_ExtensionFichero As String = "DAT"
        Protected Shared m_NombreFichero As String = "PEC"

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
        ''' Each column is given its number, start offset and width, and each start is the previous
        ''' start plus its width. For example, the date column begins at 84 and the next column at
        ''' 84 + 10 = 94, and the last column ends at 95 + 60 = 155. The search key is built last
        ''' because it reads the widths of columns 0, 1 and 2.
        ''' </summary>
        Private Sub Inicializar()

            ReDim m_Columnas(14)
            m_Columnas(0) = New CFileColumn(0, 0, 10, DbType.String, True, , CFileColumn.eAlineacion.Derecha)
            m_Columnas(1) = New CFileColumn(1, 10, 10, DbType.String, False, , CFileColumn.eAlineacion.Derecha)
            m_Columnas(2) = New CFileColumn(2, 20, 1, DbType.String, True, , CFileColumn.eAlineacion.Izquierda)
            m_Columnas(3) = New CFileColumn(3, 21, 20, DbType.String, False, , CFileColumn.eAlineacion.Izquierda)
            m_Columnas(4) = New CFileColumn(4, 41, 7, DbType.String, False, , CFileColumn.eAlineacion.Derecha)
            m_Columnas(5) = New CFileColumn(5, 48, 10, DbType.String, False, , CFileColumn.eAlineacion.Izquierda)
            m_Columnas(6) = New CFileColumn(6, 58, 10, DbType.String, False, , CFileColumn.eAlineacion.Izquierda)
            m_Columnas(7) = New CFileColumn(7, 68, 5, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(8) = New CFileColumn(8, 73, 5, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(9) = New CFileColumn(9, 78, 5, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(10) = New CFileColumn(10, 83, 1, DbType.String, True, , CFileColumn.eAlineacion.Izquierda)
            m_Columnas(11) = New CFileColumn(11, 84, 10, DbType.Date, True, , CFileColumn.eAlineacion.Izquierda)
            m_Columnas(12) = New CFileColumn(12, 94, 1, DbType.String, True, , CFileColumn.eAlineacion.Izquierda)
            m_Columnas(13) = New CFileColumn(13, 95, 60, DbType.String, False, , CFileColumn.eAlineacion.Izquierda)


            TamanoRegistro(m_TamanoReg)
            ReDim m_DBIndex(1)
            m_DBIndex(0) = New CClusteredIndex(Me)

            'inicializar los objetos para la busqueda
            m_BusquedaCodigo = New CBusquedaTexto(0, m_Columnas(0).Ancho + m_Columnas(1).Ancho + m_Columnas(2).Ancho)

        End Sub

        'sirve para rellenar los ficheros con datos
        'reales para las pruebas
        Private Function Inicializado() As IErrorDesc

            ' One row object is reused for two headers of client "10": order numbers "1" and "2",
            ' both with note type "1". OpenOrCreate creates the file if it is missing.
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

                dr.Value(0) = "10" 'código de cliente
                dr.Value(1) = "1"
                dr.Value(2) = "1"
                dr.Value(3) = "Pedido de prueba"
                dr.Value(4) = ""
                dr.Value(5) = "PED123"
                dr.Value(6) = ""
                dr.Value(7) = decimal.Zero
                dr.Value(8) = decimal.Zero
                dr.Value(9) = decimal.Zero
                dr.Value(10) = "1"
                dr.Value(11) = Date.Now
                dr.Value(12) = ""
                dr.Value(13) = ""

                ' The formatted values of columns 0, 1 and 2 are joined into a key of 10 + 10 + 1
                ' = 21 characters. This matches the length given to m_BusquedaCodigo in
                ' Inicializar, and the ordered insert places the row by this key.
                m_BusquedaCodigo.TextoABuscar = m_Columnas(0).FormatToString(dr.Value(0)) & _
                                                m_Columnas(1).FormatToString(dr.Value(1)) & _
                                                m_Columnas(2).FormatToString(dr.Value(2))
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
                If Err.IsError Then
                    CerrarFichero()
                    Return Err
                End If


                dr.Value(0) = "10"
                dr.Value(1) = "2"
                dr.Value(2) = "1"
                dr.Value(3) = "Pedido de prueba"
                dr.Value(4) = ""
                dr.Value(5) = "PED123"
                dr.Value(6) = ""
                dr.Value(7) = decimal.Zero
                dr.Value(8) = decimal.Zero
                dr.Value(9) = decimal.Zero
                dr.Value(10) = "1"
                dr.Value(11) = Date.Now
                dr.Value(12) = ""
                dr.Value(13) = ""

                m_BusquedaCodigo.TextoABuscar = m_Columnas(0).FormatToString(dr.Value(0)) & _
                                                m_Columnas(1).FormatToString(dr.Value(1)) & _
                                                m_Columnas(2).FormatToString(dr.Value(2))
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
                If Err.IsError Then
                    CerrarFichero()
                    Return Err
                End If

            Catch e As Exception
                Err.Publish(e, cFuncionName)
            Finally
                ' Finally runs on every exit from the Try, including the early Returns, so the
                ' file is closed however the method ends.
                CerrarFichero()
            End Try

            Return Err

        End Function

        ''' <summary>
        ''' Only column 0 is matched here, not the 21-character composite key. The search therefore
        ''' returns every header of the client across all orders and note types, and with the sample
        ''' data, "10" yields both orders. The file is opened and closed only when bAbrirFichero is
        ''' True; otherwise the method relies on the state the caller set up. The result of
        ''' BuscarTodos is returned as it comes.
        ''' </summary>
        Public Function BuscarPorCodigoCliente(ByVal CodCliente As String, ByRef drs As CFileRows, Optional ByVal bAbrirFichero As Boolean = False) As IErrorDesc

            Dim Err As New CErrorDesc

            If bAbrirFichero Then

                Err = AbrirFichero(True, FileMode.OpenOrCreate)

                If Err.IsError Then
                    Return Err
                End If
            End If

            Dim sbusq As Busqueda.CBusquedaCampo
            ' A new CBusquedaCampo is built on each call, so this search leaves m_BusquedaCodigo
            ' untouched.
            sbusq = New Busqueda.CBusquedaCampo(Me.m_Columnas(0))

            sbusq.Valor = CodCliente

           
            Err = Me.m_DBIndex(0).BuscarTodos(sbusq, drs)

            If bAbrirFichero Then
                CerrarFichero()
            End If

            Return Err

        End Function
    
    End Class

End Namespace
