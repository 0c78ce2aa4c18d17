' Holds the fixed-width configuration table of note types and the helpers that read it. The
' constructor lays out the columns by offset and width, then builds a clustered index and a search
' object on the code column. If the file does not exist yet, the constructor seeds it with five
' default types. BuscarPorCodigo and the shared NombreTipoNota find rows through that search
' object, and EsIndirecto and EsPedido classify a row by its code alone. EsNotaValorada combines a
' customer row's valuation setting with the note type row to decide whether a note is valued.
' Seeded rows go in through InsertarOrdenado with the same search object later used for lookups,
' so the code column is the key for both.
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Database.Busqueda
Imports PocketPC.Intersoft.Database
Namespace Intersoft.Database.Tablas.Configuracion
Public Class CTipoNotaData
    Inherits CFileTable
    ''' <summary>
    ''' Built over the c_CODIGO column in the constructor and shared by every insert and lookup of
    ''' this instance. Each call overwrites its Valor just before use, so two searches on one
    ''' instance cannot interleave without clobbering each other's key.
    ''' </summary>
    Protected m_BusquedaCodigo As CBusquedaCampo

    ''' <summary>
    ''' Shared and not ReadOnly, so changing this or m_NombreFichero affects every instance created
    ''' afterwards. The extension is passed to the base constructor separately from the file name.
    ''' </summary>
    Protected Shared m_ExtensionFichero As String = "CFG"
    Protected Shared m_NombreFichero As String = "CTN"
    ''' <summary>
    ''' Members are 0-based, running from c_CODIGO = 0 to c_TARIFA = 65. They serve both as column
    ''' ids and as indexes into m_Columnas, so inserting a member shifts every later index and must
    ''' be matched in the constructor.
    ''' </summary>
    Public Enum CampoIndex
        c_CODIGO
        c_ORDEN
        c_DESCRIPCION
        c_COD_CONTADOR
        c_CONFIG_IMPRESION
        c_IVA
        c_IMP_ESPECIALES
        c_IMP_ESPECIALES_DETALLE
        c_IMP_ESPECIALES_TOTAL
        c_ENVASES
        c_OFERTAS
        c_PRECIOS_ESPECIALES
        c_STOCK
        c_ESTADISTICAS
        c_PEDIDOS
        c_HISTORICO
        c_CONSUMO
        c_REGALO
        c_EXCLUSIVIDAD
        c_VALORACION_NOTA
        c_ALTERNATIVO
        c_SIN_UNIDADES
        c_REPARTIDOR
        c_SU_PROVEEDOR
        c_SU_PEDIDO
        c_FECHA_ENTREGA
        c_ASK_IMPRIMIR_FORMA_PAGO
        c_C_FORMA_PAGO
        c_FORMA_PAGO_1
        c_FORMA_PAGO_2
        c_FORMA_PAGO_3
        c_FORMA_PAGO_4
        c_FORMA_PAGO_5
        c_FORMA_PAGO_6
        c_MOD_FIN_DESC_1
        c_MOD_FIN_DESC_2
        c_MOD_FIN_DESC_3
        c_MOD_PRECIO
        c_MOD_LINEA_DESC_1
        c_MOD_LINEA_DESC_2
        c_MOD_LINEA_DESC_3
        c_OBSERV_LINEAS
        c_OBSERV_FIN
        c_UNID_VENTA
        c_DEVOL_1
        c_DEVOL_2
        c_DEVOL_3
        c_DEVOL_4
        c_DEVOL_5
        c_DEVOL_6
        c_L_PRECIO
        c_L_DESC_1
        c_L_DESC_2
        c_L_DESC_3
        c_L_UNID_1
        c_L_UNID_2
        c_L_UNID_3
        c_IMPRIMIR
        c_DEJAR_ABIERTA
        c_MODIFICAR
        c_ANULAR
        c_CONFIRMAR
        c_NUM_COPIAS
        c_CALCULOS_PESOS
        c_FIRMA
        c_TARIFA
    End Enum


    ''' <summary>
    ''' Read on each access rather than cached, so the constructor picks up whatever
    ''' CTablasConfiguracion.Dir holds at construction time.
    ''' </summary>
    Public Shared ReadOnly Property Directorio() As String
        Get
            Return CTablasConfiguracion.Dir
        End Get
    End Property
    Public Shared ReadOnly Property NombreFichero() As String
        Get
            ' The base name "CTN" goes through CConfigDir.NombreFichero. The "CFG" extension is
            ' not included here; the constructor supplies it separately.
            Return Preventa.Config.CConfigDir.NombreFichero(m_NombreFichero, False)
        End Get
    End Property
    ''' <summary>
    ''' Exposed so shared helpers such as NombreTipoNota can set Valor and call BusquedaDicotomica
    ''' on an instance they created.
    ''' </summary>
    Public ReadOnly Property ObjetoBusquedaDicotomica() As CBusquedaCampo
        Get
            Return m_BusquedaCodigo
        End Get
    End Property
    ''' <summary>
    ''' Returns True only for codes "4" and "8", compared as exact strings. The caller must pass a
    ''' non-Nothing row.
    ''' </summary>
    Public Shared ReadOnly Property EsIndirecto(ByVal drTipoNota As CFileRow) As Boolean
        Get
            Dim CodTipoNota As String

            CodTipoNota = CStr(drTipoNota.Value(CampoIndex.c_CODIGO))
            EsIndirecto = CodTipoNota = "4" Or CodTipoNota = "8"
        End Get
    End Property
    ''' <summary>
    ''' Returns True for codes "5" to "8". Code "8" is also indirect, so a row can satisfy both
    ''' EsPedido and EsIndirecto. Of the seeded codes (1, 2, 3, 4, 9), none is a pedido.
    ''' </summary>
    Public Shared ReadOnly Property EsPedido(ByVal drTipoNota As CFileRow) As Boolean
        Get
            Dim CodTipoNota As String

            CodTipoNota = CStr(drTipoNota.Value(CampoIndex.c_CODIGO))
            EsPedido = CodTipoNota = "5" Or CodTipoNota = "6" _
                                        Or CodTipoNota = "7" Or CodTipoNota = "8"
        End Get
    End Property
    ''' <summary>
    ''' Steps run in a fixed order: base setup, column layout, record size, index, search object,
    ''' and then seeding. The index and search object read m_Columnas, so they cannot be built
    ''' before the columns exist.
    ''' </summary>
    Public Sub New()
        MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, False)
        Dim err As New CErrorDesc
        ' Assignments below fill the slots by enum value, not in file order, although here the two
        ' orders coincide.
        ReDim m_Columnas(66)
        ' Columns are packed back to back: each offset equals the previous offset plus its width.
        ' For example, c_ORDEN starts at 1 with width 4, so c_DESCRIPCION starts at 5. Widening
        ' any column means shifting every later offset.
        m_Columnas(CampoIndex.c_CODIGO) = New CFileColumn(CampoIndex.c_CODIGO, 0, 1, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
        m_Columnas(CampoIndex.c_ORDEN) = New CFileColumn(CampoIndex.c_ORDEN, 1, 4, DbType.Int32, True, "", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_DESCRIPCION) = New CFileColumn(CampoIndex.c_DESCRIPCION, 5, 20, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_COD_CONTADOR) = New CFileColumn(CampoIndex.c_COD_CONTADOR, 25, 2, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
        m_Columnas(CampoIndex.c_CONFIG_IMPRESION) = New CFileColumn(CampoIndex.c_CONFIG_IMPRESION, 27, 2, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_IVA) = New CFileColumn(CampoIndex.c_IVA, 29, 1, DbType.String, True, "S", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_IMP_ESPECIALES) = New CFileColumn(CampoIndex.c_IMP_ESPECIALES, 30, 1, DbType.String, True, "0", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_IMP_ESPECIALES_DETALLE) = New CFileColumn(CampoIndex.c_IMP_ESPECIALES_DETALLE, 31, 1, DbType.String, True, "S", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_IMP_ESPECIALES_TOTAL) = New CFileColumn(CampoIndex.c_IMP_ESPECIALES_TOTAL, 32, 1, DbType.String, True, "S", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_ENVASES) = New CFileColumn(CampoIndex.c_ENVASES, 33, 1, DbType.String, True, "N", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_OFERTAS) = New CFileColumn(CampoIndex.c_OFERTAS, 34, 1, DbType.String, True, "S", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_PRECIOS_ESPECIALES) = New CFileColumn(CampoIndex.c_PRECIOS_ESPECIALES, 35, 1, DbType.String, True, "S", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_STOCK) = New CFileColumn(CampoIndex.c_STOCK, 36, 1, DbType.String, True, "S", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_ESTADISTICAS) = New CFileColumn(CampoIndex.c_ESTADISTICAS, 37, 1, DbType.String, True, "S", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_PEDIDOS) = New CFileColumn(CampoIndex.c_PEDIDOS, 38, 1, DbType.String, True, "S", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_HISTORICO) = New CFileColumn(CampoIndex.c_HISTORICO, 39, 1, DbType.String, True, "S", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_CONSUMO) = New CFileColumn(CampoIndex.c_CONSUMO, 40, 1, DbType.String, True, "S", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_REGALO) = New CFileColumn(CampoIndex.c_REGALO, 41, 1, DbType.String, True, "S", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_EXCLUSIVIDAD) = New CFileColumn(CampoIndex.c_EXCLUSIVIDAD, 42, 1, DbType.String, True, "0", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_VALORACION_NOTA) = New CFileColumn(CampoIndex.c_VALORACION_NOTA, 43, 1, DbType.String, True, "S", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_ALTERNATIVO) = New CFileColumn(CampoIndex.c_ALTERNATIVO, 44, 1, DbType.String, True, "S", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_SIN_UNIDADES) = New CFileColumn(CampoIndex.c_SIN_UNIDADES, 45, 1, DbType.String, True, "N", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_REPARTIDOR) = New CFileColumn(CampoIndex.c_REPARTIDOR, 46, 1, DbType.String, True, "S", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_SU_PROVEEDOR) = New CFileColumn(CampoIndex.c_SU_PROVEEDOR, 47, 1, DbType.String, True, "S", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_SU_PEDIDO) = New CFileColumn(CampoIndex.c_SU_PEDIDO, 48, 1, DbType.String, True, "S", CFileColumn.eAlineacion.Izquierda)
        ' Numeric field of width 2 at offset 49, so the next column starts at 51.
        m_Columnas(CampoIndex.c_FECHA_ENTREGA) = New CFileColumn(CampoIndex.c_FECHA_ENTREGA, 49, 2, DbType.Int32, True, "1", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_ASK_IMPRIMIR_FORMA_PAGO) = New CFileColumn(CampoIndex.c_ASK_IMPRIMIR_FORMA_PAGO, 51, 1, DbType.String, True, "2", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_C_FORMA_PAGO) = New CFileColumn(CampoIndex.c_C_FORMA_PAGO, 52, 1, DbType.String, True, "0", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_FORMA_PAGO_1) = New CFileColumn(CampoIndex.c_FORMA_PAGO_1, 53, 1, DbType.String, True, "1", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_FORMA_PAGO_2) = New CFileColumn(CampoIndex.c_FORMA_PAGO_2, 54, 1, DbType.String, True, "2", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_FORMA_PAGO_3) = New CFileColumn(CampoIndex.c_FORMA_PAGO_3, 55, 1, DbType.String, True, "3", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_FORMA_PAGO_4) = New CFileColumn(CampoIndex.c_FORMA_PAGO_4, 56, 1, DbType.String, True, "4", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_FORMA_PAGO_5) = New CFileColumn(CampoIndex.c_FORMA_PAGO_5, 57, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_FORMA_PAGO_6) = New CFileColumn(CampoIndex.c_FORMA_PAGO_6, 58, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_MOD_FIN_DESC_1) = New CFileColumn(CampoIndex.c_MOD_FIN_DESC_1, 59, 1, DbType.String, True, "M", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_MOD_FIN_DESC_2) = New CFileColumn(CampoIndex.c_MOD_FIN_DESC_2, 60, 1, DbType.String, True, "M", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_MOD_FIN_DESC_3) = New CFileColumn(CampoIndex.c_MOD_FIN_DESC_3, 61, 1, DbType.String, True, "M", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_MOD_PRECIO) = New CFileColumn(CampoIndex.c_MOD_PRECIO, 62, 1, DbType.String, True, "M", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_MOD_LINEA_DESC_1) = New CFileColumn(CampoIndex.c_MOD_LINEA_DESC_1, 63, 1, DbType.String, True, "M", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_MOD_LINEA_DESC_2) = New CFileColumn(CampoIndex.c_MOD_LINEA_DESC_2, 64, 1, DbType.String, True, "M", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_MOD_LINEA_DESC_3) = New CFileColumn(CampoIndex.c_MOD_LINEA_DESC_3, 65, 1, DbType.String, True, "M", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_OBSERV_LINEAS) = New CFileColumn(CampoIndex.c_OBSERV_LINEAS, 66, 1, DbType.String, True, "M", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_OBSERV_FIN) = New CFileColumn(CampoIndex.c_OBSERV_FIN, 67, 1, DbType.String, True, "M", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_UNID_VENTA) = New CFileColumn(CampoIndex.c_UNID_VENTA, 68, 1, DbType.String, True, "2", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_DEVOL_1) = New CFileColumn(CampoIndex.c_DEVOL_1, 69, 1, DbType.String, True, "1", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_DEVOL_2) = New CFileColumn(CampoIndex.c_DEVOL_2, 70, 1, DbType.String, True, "2", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_DEVOL_3) = New CFileColumn(CampoIndex.c_DEVOL_3, 71, 1, DbType.String, True, "3", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_DEVOL_4) = New CFileColumn(CampoIndex.c_DEVOL_4, 72, 1, DbType.String, True, "4", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_DEVOL_5) = New CFileColumn(CampoIndex.c_DEVOL_5, 73, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_DEVOL_6) = New CFileColumn(CampoIndex.c_DEVOL_6, 74, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
        ' Seven 10-character text columns, c_L_PRECIO through c_L_UNID_3, occupy offsets 75 to
        ' 144. The arithmetic is 75 + 7 × 10 = 145, which is where c_IMPRIMIR begins.
        m_Columnas(CampoIndex.c_L_PRECIO) = New CFileColumn(CampoIndex.c_L_PRECIO, 75, 10, DbType.String, True, "Precio", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_L_DESC_1) = New CFileColumn(CampoIndex.c_L_DESC_1, 85, 10, DbType.String, True, "D", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_L_DESC_2) = New CFileColumn(CampoIndex.c_L_DESC_2, 95, 10, DbType.String, True, "D%", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_L_DESC_3) = New CFileColumn(CampoIndex.c_L_DESC_3, 105, 10, DbType.String, True, "D%", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_L_UNID_1) = New CFileColumn(CampoIndex.c_L_UNID_1, 115, 10, DbType.String, True, "Cajas", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_L_UNID_2) = New CFileColumn(CampoIndex.c_L_UNID_2, 125, 10, DbType.String, True, "Unidades", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_L_UNID_3) = New CFileColumn(CampoIndex.c_L_UNID_3, 135, 10, DbType.String, True, "Peso", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_IMPRIMIR) = New CFileColumn(CampoIndex.c_IMPRIMIR, 145, 1, DbType.String, True, "3", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_DEJAR_ABIERTA) = New CFileColumn(CampoIndex.c_DEJAR_ABIERTA, 146, 1, DbType.String, True, "3", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_MODIFICAR) = New CFileColumn(CampoIndex.c_MODIFICAR, 147, 1, DbType.String, True, "3", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_ANULAR) = New CFileColumn(CampoIndex.c_ANULAR, 148, 1, DbType.String, True, "3", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_CONFIRMAR) = New CFileColumn(CampoIndex.c_CONFIRMAR, 149, 1, DbType.String, True, "3", CFileColumn.eAlineacion.Izquierda)
        ' Numeric field of width 4 at offset 150, so c_CALCULOS_PESOS starts at 154.
        m_Columnas(CampoIndex.c_NUM_COPIAS) = New CFileColumn(CampoIndex.c_NUM_COPIAS, 150, 4, DbType.Int32, True, "1", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_CALCULOS_PESOS) = New CFileColumn(CampoIndex.c_CALCULOS_PESOS, 154, 2, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(CampoIndex.c_FIRMA) = New CFileColumn(CampoIndex.c_FIRMA, 156, 1, DbType.String, True, "3", CFileColumn.eAlineacion.Izquierda)
        ' Last column: it starts at 157 with width 1, so the laid-out fields end at offset 158.
        m_Columnas(CampoIndex.c_TARIFA) = New CFileColumn(CampoIndex.c_TARIFA, 157, 1, DbType.String, True, "N", CFileColumn.eAlineacion.Izquierda)

        ' Called only after every column has been assigned, so it sees the complete layout.
        TamanoRegistro(m_TamanoReg)
        ReDim m_DBIndex(1)
        ' Only slot 0 is given an index here, and it is built on this instance once the columns
        ' are set.
        m_DBIndex(0) = New CClusteredIndex(Me)
        ' Depends on m_Columnas(c_CODIGO) having been created above.
        m_BusquedaCodigo = New CBusquedaCampo(m_Columnas(CampoIndex.c_CODIGO))


        ' Seeding happens only when the file is absent. A failure turns the error description into
        ' an exception, so construction fails rather than returning an instance over an unseeded
        ' file.
        If Not System.IO.File.Exists(Ruta) Then
            err = Inicializado()
            If err.IsError Then Throw New Exception(err.ToString)
        End If
    End Sub
    ''' <summary>
    ''' Writes five default note types (codes 1, 2, 3, 4, 9) into the file and returns the error
    ''' description. Every path, including the early returns inside Try, passes through Finally,
    ''' which closes the file.
    ''' </summary>
    Public Function Inicializado() As IErrorDesc
        Dim err As New CErrorDesc
        Dim sMethod As String = GetType(CContadorData).Name & "::Inicializado()"
        Dim dr As CFileRow

        Try


            ' OpenOrCreate lets this run against a file that does not exist yet, which is the case
            ' when the constructor calls it.
            err = AbrirFichero(True, System.IO.FileMode.OpenOrCreate)
            If err.IsError Then Return err

            'Creamos un Registro
            err = CrearFileRow(dr)
            ' Without a row object none of the inserts can proceed, so the method stops at this
            ' point.
            If err.IsError Then
                CerrarFichero()
                Return err
            End If

            ' Only the fields set below change from row to row. Every other field keeps whatever
            ' CrearFileRow put in the row.
            dr.Value(CampoIndex.c_CODIGO) = "1"
            dr.Value(CampoIndex.c_ORDEN) = 1
            dr.Value(CampoIndex.c_DESCRIPCION) = CIdiomaData.TRANS("Factura")
            dr.Value(CampoIndex.c_COD_CONTADOR) = "01"
            ' Set only for the first row. Because the same dr is reused and these fields are never
            ' reassigned, the later rows are inserted with these values still in the row.
            dr.Value(CampoIndex.c_HISTORICO) = "C"
            dr.Value(CampoIndex.c_CONSUMO) = "C"

            ' The key must equal the row's code before each insert so InsertarOrdenado places the
            ' row by code; the same applies to each of the following inserts.
            m_BusquedaCodigo.Valor = dr.Value(CampoIndex.c_CODIGO)
            err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
            If err.IsError Then
                CerrarFichero()
                Return err
            End If

            ' Same row object, now relabelled with code "2". The first row has already been
            ' written by InsertarOrdenado.
            dr.Value(CampoIndex.c_CODIGO) = "2"
            dr.Value(CampoIndex.c_ORDEN) = 2
            dr.Value(CampoIndex.c_DESCRIPCION) = CIdiomaData.TRANS("Albaran")
            dr.Value(CampoIndex.c_COD_CONTADOR) = "02"
            m_BusquedaCodigo.Valor = dr.Value(CampoIndex.c_CODIGO)
            err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
            If err.IsError Then
                CerrarFichero()
                Return err
            End If

            dr.Value(CampoIndex.c_CODIGO) = "3"
            dr.Value(CampoIndex.c_ORDEN) = 3
            dr.Value(CampoIndex.c_DESCRIPCION) = CIdiomaData.TRANS("Adicional")
            dr.Value(CampoIndex.c_COD_CONTADOR) = "03"
            m_BusquedaCodigo.Valor = dr.Value(CampoIndex.c_CODIGO)
            err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
            If err.IsError Then
                CerrarFichero()
                Return err
            End If

            dr.Value(CampoIndex.c_CODIGO) = "4"
            dr.Value(CampoIndex.c_ORDEN) = 4
            dr.Value(CampoIndex.c_DESCRIPCION) = CIdiomaData.TRANS("Indirecto")
            dr.Value(CampoIndex.c_COD_CONTADOR) = "04"
            m_BusquedaCodigo.Valor = dr.Value(CampoIndex.c_CODIGO)
            err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
            If err.IsError Then
                CerrarFichero()
                Return err
            End If

            ' Code "9" follows "4" directly. Codes 5 to 8, which EsPedido and EsIndirecto test
            ' for, are therefore not part of the seed.
            dr.Value(CampoIndex.c_CODIGO) = "9"
            dr.Value(CampoIndex.c_ORDEN) = 9
            dr.Value(CampoIndex.c_DESCRIPCION) = CIdiomaData.TRANS("Pedidos General")
            dr.Value(CampoIndex.c_COD_CONTADOR) = "09"
            m_BusquedaCodigo.Valor = dr.Value(CampoIndex.c_CODIGO)
            err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
            If err.IsError Then
                CerrarFichero()
                Return err
            End If


        Catch ex As Exception
            ' An exception is recorded into err, and err is then returned after Finally has closed
            ' the file.
            err.Publish(ex, sMethod)
        Finally

            'Cerramos el fichero
            CerrarFichero()

        End Try

        Return err

    End Function
    ''' <summary>
    ''' Looks up one note type by code and returns the row through dr. With bAbrirFichero False, the
    ''' caller must already have the file open; with True, the method opens and closes it itself.
    ''' </summary>
    Public Function BuscarPorCodigo(ByVal Codigo As String, ByRef dr As CFileRow, Optional ByVal bAbrirFichero As Boolean = False) As IErrorDesc
        Dim err As New CErrorDesc
        Dim sMethod As String = "CFormaPagoData::BuscarPorCodigo('" & Codigo & "')"

        Try
            ' Opening and closing are tied to the same flag, so a file opened by the caller is
            ' never closed here.
            If (bAbrirFichero) Then
                err = AbrirFichero(True, System.IO.FileMode.OpenOrCreate)
                If err.IsError Then Return err
            End If

            m_BusquedaCodigo.Valor = Codigo
            ' Uses the search object whose key was just set, so dr reflects whatever
            ' BusquedaDicotomica returns for this code.
            err = BusquedaDicotomica(m_BusquedaCodigo, dr)
        Catch ex As Exception
            err.Publish(ex, sMethod)
        Finally
            'Cerramos el fichero
            If (bAbrirFichero) Then
                CerrarFichero()
            End If
        End Try

        Return err

    End Function

    ''' <summary>
    ''' Shared convenience that creates its own instance, opens the file, finds the code and returns
    ''' the trimmed description in Nombre.
    ''' </summary>
    Public Shared Function NombreTipoNota(ByVal CodTipoNota As String, ByRef Nombre As String) As IErrorDesc
        Dim err As New CErrorDesc
        Dim sMethod As String = "CFormaPagoData::BuscarPorCodigo('" & CodTipoNota & "')"
        Dim drTipoNota As CFileRow
        Dim oTipoNota As CTipoNotaData

        Try
            ' Cleared first, so any error or a missing code leaves Nombre as an empty string.
            Nombre = ""

            ' Running the constructor here means a missing table file gets seeded as a side effect
            ' of this lookup.
            oTipoNota = New CTipoNotaData
            err = oTipoNota.AbrirFichero(True, System.IO.FileMode.OpenOrCreate)
            If err.IsError Then Return err

            oTipoNota.ObjetoBusquedaDicotomica.Valor = CodTipoNota
            err = oTipoNota.BusquedaDicotomica(oTipoNota.ObjetoBusquedaDicotomica, drTipoNota)
            If err.IsError Then Return err

            ' A search with no error but no row leaves Nombre empty rather than failing.
            If Not drTipoNota Is Nothing Then
                Nombre = CStr(drTipoNota.Value(CampoIndex.c_DESCRIPCION)).Trim
            End If

        Catch ex As Exception
            err.Publish(ex, sMethod)
        Finally
            'Cerramos el fichero
            If Not oTipoNota Is Nothing Then oTipoNota.Dispose() : oTipoNota = Nothing
        End Try

        Return err
    End Function

    ''' <summary>
    ''' Decides whether a note of type CodTipoNota is valued for the customer row drCliente. The
    ''' customer's valuation setting is taken first; only "D" or "0" defers to the note type's own
    ''' flag. Callers should check the returned error before trusting Valorado, since error paths
    ''' leave it unset.
    ''' </summary>
    Public Shared Function EsNotaValorada(ByVal CodTipoNota As String, _
                                          ByVal drCliente As CFileRow, _
                                          ByRef Valorado As Boolean) As IErrorDesc
        Dim err As New CErrorDesc
        Dim sMethod As String = "CFormaPagoData::EsNotaValorada('" & CodTipoNota & "')"
        Dim oTipoNota As CTipoNotaData
        Dim drTipoNota As CFileRow
        Dim sValorado As String
        Dim iValorado As Long

        Try

            ' ToUpper lets lowercase settings such as "d", "s" or "n" match the branches below.
            sValorado = CStr(drCliente.Value(Importacion.CClienteData.CampoIndex.c_VALORACION_NOTA)).ToUpper
            ' "0" is caught here, so the bitmask branch further down never receives zero.
            If sValorado = "D" Or sValorado = "0" Then
                oTipoNota = New CTipoNotaData
                ' Passing True makes BuscarPorCodigo open and close the file around the search.
                err = oTipoNota.BuscarPorCodigo(CodTipoNota, drTipoNota, True)
                If err.IsError Then Return err

                If Not drTipoNota Is Nothing Then
                    ' Only an explicit "N" on the note type gives False. Any other value, and also
                    ' a code with no row, counts as valued.
                    If CStr(drTipoNota.Value(CampoIndex.c_VALORACION_NOTA)).ToUpper = "N" Then
                        Valorado = False
                    Else
                        Valorado = True
                    End If
                Else
                    Valorado = True
                End If

            ElseIf sValorado = "S" Then
                ' "S" and "N" on the customer override the note type entirely.
                Valorado = True
            ElseIf sValorado = "N" Then
                Valorado = False
            Else
                'Codigo's 0, 1, 2, 3, 4, 5 ->
                If CodTipoNota = "2" Then
                    ' A non-numeric setting makes Convert.ToInt32 throw; the Catch below turns
                    ' that into an error result.
                    iValorado = Convert.ToInt32(sValorado)
                    Valorado = ((iValorado And 1) <> 1)
                ElseIf CodTipoNota = "3" Then
                    iValorado = Convert.ToInt32(sValorado)
                    Valorado = ((iValorado And 2) <> 2)
                ElseIf CodTipoNota = "4" Then
                    iValorado = Convert.ToInt32(sValorado)
                    Valorado = ((iValorado And 4) <> 4)
                Else
                    ' Codes outside 2 to 4 ignore the bitmask and are always treated as valued.
                    Valorado = True
                End If
            End If

        Catch ex As Exception
            ' This also catches a Nothing drCliente or a failed conversion; Valorado keeps
            ' whatever value the caller passed in.
            err.Publish(ex, sMethod)
        Finally
            'Cerramos el fichero
            If Not oTipoNota Is Nothing Then oTipoNota.Dispose() : oTipoNota = Nothing
        End Try

        Return err
    End Function

End Class
End Namespace
