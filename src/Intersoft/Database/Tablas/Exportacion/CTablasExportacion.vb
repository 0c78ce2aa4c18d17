' Defines the fixed-width record files for expenses, incidents, note headers and note lines that
' are written to the sales directory. Each table builds its column layout in its constructor on
' top of CFileTable, and all of them share CTablasExportacion.Dir and the export encryption flag.
' The write helpers open the file with OpenOrCreate, create a blank row, fill it through the
' CampoIndex enum and append it at the end. They report failures through a returned CErrorDesc
' rather than by throwing. Expense numbers come from a counter that is saved back only after the
' row is appended. Note lines are read back through a clustered index keyed on note number plus
' note type.
Imports System
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Preventa.Config
Imports PocketPC.Intersoft.Database.Tablas.Configuracion
Imports PocketPC.Intersoft.Database.Busqueda

Namespace Intersoft.Database.Tablas.Exportacion


    ''' <summary>
    ''' Clase que contendrá todo lo necesario para el aprovechamiento de las tablas
    ''' </summary>
    ''' <remarks></remarks>
    Public Class CTablasExportacion

#Region "Atributos"

        ''' <summary>
        ''' Every table class in this file returns this value from its own Directorio property, so
        ''' changing it moves all four files together.
        ''' </summary>
        Public Shared ReadOnly Property Dir() As String
            Get
                Return CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_VENTA)
            End Get
        End Property

#End Region

        Public Shared Function Inicializar() As IErrorDesc

            Dim objErrorDesc As CErrorDesc = New CErrorDesc

            Try

            Catch ex As Exception
                objErrorDesc.Publish(ex)
            End Try

            Return objErrorDesc

        End Function

    End Class


    ''' <summary>
    ''' Expense table: one fixed-width record per expense, written through AgregarGasto.
    ''' </summary>
    Public Class CGastoData
        Inherits CFileTable


#Region " Devuelve Columna "

        ''' <summary>
        ''' The enum values double as column indices. The constructor builds columns 0 to 4 in this
        ''' same order, and AgregarGasto writes dr.Value through these names, so reordering the
        ''' members would put values in the wrong columns.
        ''' </summary>
        Public Enum CampoIndex

            c_NUM_GASTO
            c_COD_TIPO_GASTO
            c_IMPORTE
            c_FECHA
            c_OBSERVACIONES

        End Enum

#End Region

#Region "********************** COMPONENTES COMUNES PARA TODA LA CLASE **********************"

#Region " Atributos y Propiedades "

        ' ****** Atributos Estadicos ****** 

        Protected Shared m_ExtensionFichero As String = "DES"

        ''' <summary>
        ''' Shared by every instance. NombreFichero resolves it through CConfigDir together with
        ''' False, and only that resolved name reaches the base constructor, alongside the DES
        ''' extension.
        ''' </summary>
        Protected Shared m_NombreFichero As String = "GAS"

        Public Shared ReadOnly Property Directorio() As String
            Get
                Return CTablasExportacion.Dir
            End Get
        End Property

        Public Shared ReadOnly Property NombreFichero() As String
            Get
                Return CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get

        End Property

        ' ****** Atributos de Instancia ****** 

        Public Sub New()

            ' Directory, resolved name, extension and encryption flag are fixed here, so every
            ' instance addresses the same expense file; EncriptarExportacion is read each time an
            ' instance is built.
            MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, PocketPC.Intersoft.Crypto.Licencia.CGlobalData.EncriptarExportacion)

            ReDim m_Columnas(5)

            ' Columns sit end to end, with each start equal to the previous start plus its width
            ' (0+10=10, 10+2=12, 12+8=20, 20+16=36, 36+60=96). Widening one column therefore means
            ' shifting every later start.
            m_Columnas(0) = New CFileColumn(0, 0, 10, DbType.String, True, "")
            m_Columnas(1) = New CFileColumn(1, 10, 2, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            ' The amount is decimal and right-aligned with "0" as default text; the 16-wide date
            ' below defaults to 1000/01/01 00:00.
            m_Columnas(2) = New CFileColumn(2, 12, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(3) = New CFileColumn(3, 20, 16, DbType.DateTime, True, "1000/01/01 00:00")
            m_Columnas(4) = New CFileColumn(4, 36, 60, DbType.String, True, "")

            TamanoRegistro(m_TamanoReg)

        End Sub

#End Region

#End Region

        ''' <summary>
        ''' Appends one expense stamped with the current time and numbered from the expense counter.
        ''' It returns the error of the first failing step, or a descriptor holding any published
        ''' exception.
        ''' </summary>
        Public Shared Function AgregarGasto(ByVal Importe As Decimal, ByVal CodTipoGasto As String, ByVal Observaciones As String) As CErrorDesc

            Dim objErrorDesc As CErrorDesc = New CErrorDesc
            ' Built before anything can fail, so a published exception records the exact arguments
            ' of the call.
            Dim strFuncion As String = GetType(CGastoData).Name + "::AgregarGasto('" + Importe.ToString() + "', '" + CodTipoGasto + "', '" + Observaciones + "')"
            Dim objGastoData As CGastoData

            Try

                Dim dr As CFileRow
                Dim strNumGasto As String
                Dim lNumGasto As Long

                ' The counter is read before the file is opened: strNumGasto goes into the record
                ' and lNumGasto is what is saved back later. If this read fails, the method
                ' returns while objGastoData is still Nothing.
                objErrorDesc = CContadorData.GetValor(CContadorData.CodContador.c_CONTADOR_GASTOS, strNumGasto, lNumGasto)

                If objErrorDesc.IsError() Then Return objErrorDesc

                objGastoData = New CGastoData()

                ' OpenOrCreate lets the first expense create the file; an open failure returns
                ' before any row is built or the counter changes.
                objErrorDesc = objGastoData.AbrirFichero(True, System.IO.FileMode.OpenOrCreate)

                If objErrorDesc.IsError() Then Return objErrorDesc

                ' The row is created by the table itself, so it follows this table's column
                ' layout.
                objErrorDesc = objGastoData.CrearFileRow(dr)
                If objErrorDesc.IsError() Then Return objErrorDesc

                ' Fields are set by enum name, so the assignment order does not matter; the date
                ' comes from the device clock at the moment of saving.
                dr.Value(CampoIndex.c_NUM_GASTO) = strNumGasto
                dr.Value(CampoIndex.c_COD_TIPO_GASTO) = CodTipoGasto
                dr.Value(CampoIndex.c_IMPORTE) = Importe
                dr.Value(CampoIndex.c_FECHA) = DateTime.Now
                dr.Value(CampoIndex.c_OBSERVACIONES) = Observaciones

                objErrorDesc = objGastoData.AgregarAlFinal(dr)
                If objErrorDesc.IsError() Then Return objErrorDesc

                ' This only runs once the append has succeeded, so a failed open, row creation or
                ' append leaves the expense counter as it was.
                objErrorDesc = CContadorData.SetValor(CContadorData.CodContador.c_CONTADOR_GASTOS, lNumGasto)
                If objErrorDesc.IsError() Then Return objErrorDesc

            Catch ex As Exception

                ' Exceptions are published into the descriptor instead of being rethrown, so
                ' callers must test IsError rather than catch.
                objErrorDesc.Publish(ex, strFuncion)

            Finally

                ' The Nothing check is needed because a counter failure returns before the table
                ' exists; Finally also runs on each early Return above, so the file is disposed on
                ' every exit path.
                If Not (objGastoData Is Nothing) Then
                    objGastoData.Dispose()
                    objGastoData = Nothing
                End If

            End Try

            Return objErrorDesc

        End Function

    End Class

    ''' <summary>
    ''' Incident table: one fixed-width record per customer incident, written through
    ''' GuardarIncidencia.
    ''' </summary>
    Public Class CIncidenciaData
        Inherits CFileTable


#Region " Devuelve Columna "

        ''' <summary>
        ''' The order must match columns 0 to 3 in the constructor, because rows are filled through
        ''' these members.
        ''' </summary>
        Public Enum CampoIndex

            c_COD_CLIENTE
            c_COD_INCIDENCIA
            c_FECHA
            c_OBSERVACIONES

        End Enum

#End Region

#Region "********************** COMPONENTES COMUNES PARA TODA LA CLASE **********************"

#Region " Atributos y Propiedades "

        ' ****** Atributos Estadicos ****** 

        Protected Shared m_ExtensionFichero As String = "DES"

        Protected Shared m_NombreFichero As String = "INC"

        Public Shared ReadOnly Property Directorio() As String
            Get
                Return CTablasExportacion.Dir
            End Get
        End Property

        Public Shared ReadOnly Property NombreFichero() As String
            Get
                Return CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get

        End Property

        ' ****** Atributos de Instancia ****** 

        Public Sub New()

            MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, PocketPC.Intersoft.Crypto.Licencia.CGlobalData.EncriptarExportacion)

            ReDim m_Columnas(4)

            ' Columns sit end to end (0+10=10, 10+2=12, 12+16=28, 28+60=88). Only the customer
            ' code and the date pass True as the fifth argument, whereas every expense column
            ' does.
            m_Columnas(0) = New CFileColumn(0, 0, 10, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(1) = New CFileColumn(1, 10, 2, DbType.String, False, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(2) = New CFileColumn(2, 12, 16, DbType.DateTime, True, "1000/01/01 00:00")
            m_Columnas(3) = New CFileColumn(3, 28, 60, DbType.String, False, "")

            TamanoRegistro(m_TamanoReg)

        End Sub

#End Region

#End Region

        ''' <summary>
        ''' Appends one incident for a customer with the current time. No counter is involved, so
        ''' repeated calls with the same customer and code simply add more records.
        ''' </summary>
        Public Shared Function GuardarIncidencia(ByVal CodCliente As String, ByVal CodIncidencia As String, ByVal Observaciones As String) As CErrorDesc

            Dim objErrorDesc As CErrorDesc = New CErrorDesc
            Dim strFuncion As String = "CIncidenciaData::GuardarIncidencia('" + CodCliente + "', '" + CodIncidencia + "','" + Observaciones + "')"
            Dim objIncidencia As CIncidenciaData

            Try

                objIncidencia = New CIncidenciaData()

                objErrorDesc = objIncidencia.AbrirFichero(True, System.IO.FileMode.OpenOrCreate)

                If objErrorDesc.IsError() Then Return objErrorDesc

                Dim dr As CFileRow
                ' If row creation fails, the file is closed here before the error is returned.
                objErrorDesc = objIncidencia.CrearFileRow(dr)
                If objErrorDesc.IsError() Then

                    objIncidencia.CerrarFichero()

                    Return objErrorDesc
                End If

                ' Values are assigned by enum name, so listing them out of column order has no
                ' effect.
                dr.Value(CampoIndex.c_COD_INCIDENCIA) = CodIncidencia
                dr.Value(CampoIndex.c_COD_CLIENTE) = CodCliente
                dr.Value(CampoIndex.c_FECHA) = DateTime.Now
                dr.Value(CampoIndex.c_OBSERVACIONES) = Observaciones

                objErrorDesc = objIncidencia.AgregarAlFinal(dr)

                If objErrorDesc.IsError() Then

                    objIncidencia.CerrarFichero()

                    Return objErrorDesc
                End If

            Catch ex As Exception

                objErrorDesc.Publish(ex, strFuncion)

            Finally

                ' Runs after every Return inside the Try as well, and after a failed constructor.
                If Not objIncidencia Is Nothing Then objIncidencia.CerrarFichero()

            End Try

            Return objErrorDesc

        End Function

    End Class

    ''' <summary>
    ''' Note header table: 42 fixed-width columns, with no index or search helper declared here.
    ''' </summary>
    Public Class CNotaCabeceraData
        Inherits CFileTable

        'Esta clase es la que se utilizará para almacenar las Facturas, los Presupuestos, las Devoluciones, los Albaranes ...

#Region " Devuelve Columna "

        ''' <summary>
        ''' Members 0 to 41 match m_Columnas(0) to m_Columnas(41) in the constructor, so inserting a
        ''' member means inserting a column and shifting every later start.
        ''' </summary>
        Public Enum CampoIndex

            c_COD_CLIENTE
            c_NUM_NOTA
            c_COD_TIPO_NOTA
            c_COD_PROVEEDOR
            c_NUM_PEDIDO
            c_SU_PEDIDO
            c_SU_PROVEEDOR
            c_DESC_1
            c_DESC_2
            c_DESC_3
            c_BRUTO_1
            c_BRUTO_2
            c_BRUTO_3
            c_BRUTO_4
            c_BRUTO_5
            c_BASE_IMPONIBLE_1
            c_BASE_IMPONIBLE_2
            c_BASE_IMPONIBLE_3
            c_BASE_IMPONIBLE_4
            c_BASE_IMPONIBLE_5
            c_IVA_1
            c_IVA_2
            c_IVA_3
            c_IVA_4
            c_IVA_5
            c_RECARGO_1
            c_RECARGO_2
            c_RECARGO_3
            c_RECARGO_4
            c_RECARGO_5
            c_IMPUESTOS_ESPECIALES
            c_IMPUESTO_INCLUIDO
            c_IMPORTE
            c_COBRADO
            c_COD_FORMA_PAGO_1
            c_COD_FORMA_PAGO_2
            c_FECHA
            c_FECHA_ENTREGA
            c_REPARTIDOR
            c_IMPRESA
            c_STATUS
            c_OBSERVACIONES

        End Enum

#End Region

#Region "********************** COMPONENTES COMUNES PARA TODA LA CLASE **********************"

#Region " Atributos y Propiedades "

        ' ****** Atributos Estadicos ****** 

        Protected Shared m_ExtensionFichero As String = "DES"

        Protected Shared m_NombreFichero As String = "NOC"

        Public Shared ReadOnly Property Directorio() As String
            Get
                Return CTablasExportacion.Dir
            End Get
        End Property

        Public Shared ReadOnly Property NombreFichero() As String
            Get
                Return CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get

        End Property

        ' ****** Atributos de Instancia ****** 

        Public Sub New()

            MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, PocketPC.Intersoft.Crypto.Licencia.CGlobalData.EncriptarExportacion)

            ReDim m_Columnas(42)

            ' Starts are contiguous, each being the previous start plus its width. For example,
            ' the five 8-wide gross amounts start at 73, 81, 89, 97 and 105, and the last column
            ' runs from 292 to 352.
            m_Columnas(0) = New CFileColumn(0, 0, 10, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(1) = New CFileColumn(1, 10, 10, DbType.String, False, "")
            m_Columnas(2) = New CFileColumn(2, 20, 1, DbType.String, True, "")
            m_Columnas(3) = New CFileColumn(3, 21, 7, DbType.String, False, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(4) = New CFileColumn(4, 28, 10, DbType.String, False, "")
            m_Columnas(5) = New CFileColumn(5, 38, 10, DbType.String, False, "")
            m_Columnas(6) = New CFileColumn(6, 48, 10, DbType.String, False, "")
            ' The three discounts are 5 wide. From the gross block through COBRADO, every amount
            ' is 8 wide, decimal, right-aligned and defaults to "0", except the one-character text
            ' at 241.
            m_Columnas(7) = New CFileColumn(7, 58, 5, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(8) = New CFileColumn(8, 63, 5, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(9) = New CFileColumn(9, 68, 5, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(10) = New CFileColumn(10, 73, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(11) = New CFileColumn(11, 81, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(12) = New CFileColumn(12, 89, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(13) = New CFileColumn(13, 97, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(14) = New CFileColumn(14, 105, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(15) = New CFileColumn(15, 113, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(16) = New CFileColumn(16, 121, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(17) = New CFileColumn(17, 129, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(18) = New CFileColumn(18, 137, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(19) = New CFileColumn(19, 145, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(20) = New CFileColumn(20, 153, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(21) = New CFileColumn(21, 161, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(22) = New CFileColumn(22, 169, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(23) = New CFileColumn(23, 177, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(24) = New CFileColumn(24, 185, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(25) = New CFileColumn(25, 193, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(26) = New CFileColumn(26, 201, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(27) = New CFileColumn(27, 209, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(28) = New CFileColumn(28, 217, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(29) = New CFileColumn(29, 225, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(30) = New CFileColumn(30, 233, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(31) = New CFileColumn(31, 241, 1, DbType.String, False, "")
            m_Columnas(32) = New CFileColumn(32, 242, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(33) = New CFileColumn(33, 250, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(34) = New CFileColumn(34, 258, 1, DbType.String, False, "")
            m_Columnas(35) = New CFileColumn(35, 259, 1, DbType.String, False, "")
            ' The issue timestamp is 16 characters with an empty default, and the delivery date at
            ' 276 is a 10-character Date; neither carries the 1000/01/01 default used by the
            ' expense and incident dates.
            m_Columnas(36) = New CFileColumn(36, 260, 16, DbType.DateTime, True, "")
            m_Columnas(37) = New CFileColumn(37, 276, 10, DbType.Date, True, "")
            m_Columnas(38) = New CFileColumn(38, 286, 3, DbType.String, False, "")
            m_Columnas(39) = New CFileColumn(39, 289, 1, DbType.String, False, "")
            m_Columnas(40) = New CFileColumn(40, 290, 2, DbType.String, False, "")
            m_Columnas(41) = New CFileColumn(41, 292, 60, DbType.String, False, "")

            TamanoRegistro(m_TamanoReg)

        End Sub

#End Region

#End Region


    End Class

    ''' <summary>
    ''' Note line table: one record per article line, looked up by note number plus note type
    ''' through a clustered index.
    ''' </summary>
    Public Class CNotaLineaData
        Inherits CFileTable

#Region " Devuelve Columna "

        ''' <summary>
        ''' Used directly as array indices in the constructor. The search key there also takes the
        ''' widths of m_Columnas(0) and m_Columnas(1), so c_NUM_NOTA and c_COD_TIPO_NOTA must stay
        ''' the first two members.
        ''' </summary>
        Public Enum CampoIndex

            c_NUM_NOTA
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
            c_COD_TIPO_IVA
            c_IMPUESTO_ESPECIAL_1
            c_COD_IMPUESTO_NOMBRE1
            c_IMPUESTO_ESPECIAL_2
            c_COD_IMPUESTO_NOMBRE2
            c_IMPUESTO_ESPECIAL_3
            c_COD_IMPUESTO_NOMBRE3
            c_IMPRESA
            c_OBSERVACIONES

        End Enum

#End Region

#Region "********************** COMPONENTES COMUNES PARA TODA LA CLASE **********************"

#Region " Atributos y Propiedades "

        ' ****** Atributos Estadicos ****** 

        Protected Shared m_ExtensionFichero As String = "DES"

        Protected Shared m_NombreFichero As String = "NOL"

        Public Shared ReadOnly Property Directorio() As String
            Get
                Return CTablasExportacion.Dir
            End Get
        End Property

        Public Shared ReadOnly Property NombreFichero() As String
            Get
                Return CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get

        End Property

        ''' <summary>
        ''' A single search object per instance. BuscarPorNumNotaCodTipoNota overwrites its
        ''' TextoABuscar on each call, and ObjetoBusquedaDicotomica hands out this same instance, so
        ''' callers see the last key searched.
        ''' </summary>
        Protected m_BusquedaCodigo As CBusquedaTexto

        Public ReadOnly Property ObjetoBusquedaDicotomica() As CBusquedaTexto
            Get
                Return m_BusquedaCodigo
            End Get
        End Property

        ' ****** Atributos de Instancia ****** 

        Public Sub New()

            MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, PocketPC.Intersoft.Crypto.Licencia.CGlobalData.EncriptarExportacion)

            ReDim m_Columnas(20)

            ' Starts are contiguous and the layout ends at 104+60=164. DESC_1 is 7 wide, while
            ' DESC_2 and DESC_3 are 5.
            m_Columnas(CampoIndex.c_NUM_NOTA) = New CFileColumn(CampoIndex.c_NUM_NOTA, 0, 10, DbType.String, True, "")
            m_Columnas(CampoIndex.c_COD_TIPO_NOTA) = New CFileColumn(CampoIndex.c_COD_TIPO_NOTA, 10, 1, DbType.String, False, "")
            m_Columnas(CampoIndex.c_COD_ARTICULO) = New CFileColumn(CampoIndex.c_COD_ARTICULO, 11, 18, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_PRECIO) = New CFileColumn(CampoIndex.c_PRECIO, 29, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_DESC_1) = New CFileColumn(CampoIndex.c_DESC_1, 36, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_DESC_2) = New CFileColumn(CampoIndex.c_DESC_2, 43, 5, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_DESC_3) = New CFileColumn(CampoIndex.c_DESC_3, 48, 5, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_UNIDADES_1) = New CFileColumn(CampoIndex.c_UNIDADES_1, 53, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_UNIDADES_2) = New CFileColumn(CampoIndex.c_UNIDADES_2, 60, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_UNIDADES_3) = New CFileColumn(CampoIndex.c_UNIDADES_3, 67, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_COD_TIPO_LINEA) = New CFileColumn(CampoIndex.c_COD_TIPO_LINEA, 74, 1, DbType.String, True, "")
            m_Columnas(CampoIndex.c_COD_TIPO_IVA) = New CFileColumn(CampoIndex.c_COD_TIPO_IVA, 75, 1, DbType.String, True, "")
            m_Columnas(CampoIndex.c_IMPUESTO_ESPECIAL_1) = New CFileColumn(CampoIndex.c_IMPUESTO_ESPECIAL_1, 76, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_COD_IMPUESTO_NOMBRE1) = New CFileColumn(CampoIndex.c_COD_IMPUESTO_NOMBRE1, 83, 2, DbType.String, False, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_IMPUESTO_ESPECIAL_2) = New CFileColumn(CampoIndex.c_IMPUESTO_ESPECIAL_2, 85, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_COD_IMPUESTO_NOMBRE2) = New CFileColumn(CampoIndex.c_COD_IMPUESTO_NOMBRE2, 92, 2, DbType.String, False, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_IMPUESTO_ESPECIAL_3) = New CFileColumn(CampoIndex.c_IMPUESTO_ESPECIAL_3, 94, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_COD_IMPUESTO_NOMBRE3) = New CFileColumn(CampoIndex.c_COD_IMPUESTO_NOMBRE3, 101, 2, DbType.String, False, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_IMPRESA) = New CFileColumn(CampoIndex.c_IMPRESA, 103, 1, DbType.String, False, "")
            m_Columnas(CampoIndex.c_OBSERVACIONES) = New CFileColumn(CampoIndex.c_OBSERVACIONES, 104, 60, DbType.String, False, "")

            TamanoRegistro(m_TamanoReg)

            ReDim m_DBIndex(1)

            ' This is the index that every search in this class uses, through m_DBIndex(0).
            m_DBIndex(0) = New CClusteredIndex(Me)

            ' The key starts at NUM_NOTA's position (0) and spans 10+1=11 characters, covering the
            ' note number and the one-character note type together.
            m_BusquedaCodigo = New CBusquedaTexto(m_Columnas(CampoIndex.c_NUM_NOTA).Posicion, m_Columnas(0).Ancho + m_Columnas(1).Ancho)

        End Sub

#End Region

#End Region

        ''' <summary>
        ''' Fills drs with every line whose note number and type match. With bAbrirFichero the file
        ''' is opened and closed around the search; otherwise the caller must already have it open.
        ''' </summary>
        Public Function BuscarPorNumNotaCodTipoNota(ByVal NumNota As String, ByRef CodTipoNota As String, ByRef drs As CFileRows, Optional ByVal bAbrirFichero As Boolean = False) As IErrorDesc

            Dim objErrorDesc As CErrorDesc = New CErrorDesc

            If bAbrirFichero Then

                objErrorDesc = AbrirFichero(True, System.IO.FileMode.OpenOrCreate)

                If objErrorDesc.IsError Then
                    Return objErrorDesc
                End If

            End If

            ' Each part is formatted by its own column definition and the parts are joined in
            ' record order, so the key lines up with the first 11 characters of a record.
            ' CodTipoNota is only read, even though it is ByRef.
            m_BusquedaCodigo.TextoABuscar = m_Columnas(CampoIndex.c_NUM_NOTA).FormatToString(NumNota) + m_Columnas(CampoIndex.c_COD_TIPO_NOTA).FormatToString(CodTipoNota)

            ' BuscarTodos takes the key from m_BusquedaCodigo and adds every match to drs; its
            ' descriptor becomes the return value.
            objErrorDesc = m_DBIndex(0).BuscarTodos(m_BusquedaCodigo, drs)

            ' The file is closed only when this call opened it, so a file opened by the caller
            ' stays open for further searches.
            If bAbrirFichero Then CerrarFichero()

            Return objErrorDesc

        End Function

    End Class

End Namespace
