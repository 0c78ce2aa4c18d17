' Keeps the print settings for each document type (description, printer and report file) in a
' fixed-width configuration table keyed by a two-character code. It also translates between
' document types, codes, note and load type strings, and localized descriptions. The constructor
' builds the column layout and a clustered index, and creates the file through Inicializado when
' it does not exist yet. Every search and ordered insert goes through one shared search object,
' whose Valor is set just before each index call. BuscarPorCodigo adds a default row for a
' supported code that is not stored yet, so HayInforme on a type that was never configured reports
' false rather than failing.
Namespace Intersoft.Database.Tablas.Configuracion
''' -----------------------------------------------------------------------------
''' Project	 : Preventa_ScanPocket
''' Class	 : CDocImprimirData
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Indica los documentos disponibles para su impresion. Y su ruta y su impresora
''' </summary>
''' -----------------------------------------------------------------------------
Public Class CDocImprimirData
    Inherits CFileTable

    ''' <summary>
    ''' Returns the same search object that the methods below reuse. Each of them sets Valor before
    ''' searching or inserting, so a value set through this property is overwritten by the next
    ''' call.
    ''' </summary>
    Public ReadOnly Property ObjetoBusquedaDicotomica() As PocketPC.Intersoft.Database.Busqueda.CBusquedaCampo
        Get
            Return Me.m_BusquedaCodigo
        End Get
    End Property
 
    ''' <summary>
    ''' Column numbers of the record layout built in the constructor. Each member is used both as
    ''' the index into m_Columnas and as the index into CFileRow.Value, so its order must match the
    ''' CFileColumn definitions.
    ''' </summary>
    Public Enum CampoIndex
        c_CODIGO = 0
        c_DESCRIPCION
        c_IMPRESORA
        c_FICHERO
        c_RESERVADO
    End Enum
 
    ''' <summary>
    ''' Values run from c_Unknown = 0 to c_Nota_Inventario = 24. The code and description tables
    ''' below are written out case by case and are not derived from these values, so a new member
    ''' needs a case in GetCodigoDocPorTipo, GetDescDocPorTipo and GetTipoDocPorCodigo, and an entry
    ''' in GetColeccionDocumentos.
    ''' </summary>
    Public Enum eTipoDocumento
        c_Unknown = 0
        c_Recibo_Cobros
        c_Listado_Cobros_pendientes

        c_Listado_Clientes
        c_Listado_Articulos
        c_Listado_Proveedores
        c_Listado_Familias
        c_Listado_Stock
        c_Listado_Carga
        c_Listado_Devoluciones
        c_Liquidacion_Detallada
        c_Liquidacion_Resumen
        c_Factura
        c_Albaran
        c_Adicional
        c_Indirecto
        c_Pedidos_Factura
        c_Pedidos_Albaran
        c_Pedidos_Adicional
        c_Pedidos_Indirecto
        c_Pedidos_General
        c_Nota_Carga
        c_Nota_Descarga
        c_Nota_Pedido_Almacen
        c_Nota_Inventario
    End Enum
    '------------------------------------
    Protected m_BusquedaCodigo As Busqueda.CBusquedaCampo
 
    ''' <summary>
    ''' Base name and extension of the table file. The name goes through CConfigDir.NombreFichero
    ''' before it reaches the base constructor, while the extension is passed unchanged.
    ''' </summary>
    Protected Shared m_ExtensionFichero As String = "CFG"
    Protected Shared m_NombreFichero As String = "DOC"

    ''' <summary>
    ''' Folder for the table, taken from the configuration directory entry of CConfigDir and
    ''' evaluated on each access.
    ''' </summary>
    Public Shared ReadOnly Property Directorio() As String
        Get
            Return PocketPC.Intersoft.Preventa.Config.CConfigDir.GetDirectorio(Preventa.Config.CConfigDir.eCodDir.c_DIR_CONFIG)
        End Get
    End Property

    Public Shared ReadOnly Property NombreFichero() As String
        Get
            Return PocketPC.Intersoft.Preventa.Config.CConfigDir.NombreFichero(m_NombreFichero, False)
        End Get
    End Property

    ''' <summary>
    ''' Every instance describes the same file, so the static helpers can simply create their own
    ''' instance, open it, work on it and release it.
    ''' </summary>
    Public Sub New()
        MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, False)
        Dim oErr As New Errors.CErrorDesc

        ReDim m_Columnas(5)

        ' Fixed-width layout where each start is the previous start plus its length: code 0–1,
        ' description 2–31, printer 32–36, report file 37–66, reserved 67–76. That gives 77
        ' characters per record (2+30+5+30+10). Only the reserved column defaults to "0".
        m_Columnas(0) = New CFileColumn(0, 0, 2, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
        m_Columnas(1) = New CFileColumn(1, 2, 30, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(2) = New CFileColumn(2, 32, 5, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(3) = New CFileColumn(3, 37, 30, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(4) = New CFileColumn(4, 67, 10, DbType.String, True, "0", CFileColumn.eAlineacion.Derecha)
        TamanoRegistro(m_TamanoReg)
        ReDim m_DBIndex(1)

        ' Slot 0 holds the clustered index that BuscarPorCodigo searches with m_BusquedaCodigo.
        m_DBIndex(0) = New CClusteredIndex(Me)

        m_BusquedaCodigo = New Busqueda.CBusquedaCampo(m_Columnas(CampoIndex.c_CODIGO))

        ' Ruta comes from the base class. The file is seeded only when it is missing, and a
        ' failure there aborts construction with an exception carrying the error text.
        If Not System.IO.File.Exists(Ruta) Then
            oErr = Inicializado()
            If oErr.IsError Then Throw New Exception(oErr.ToString)
        End If

    End Sub

    ''' <summary>
    ''' Opens or creates the file, inserts one row as CrearFileRow builds it, and closes the file in
    ''' Finally on every path. It passes False to InsertarOrdenado, where the other inserts in this
    ''' class pass True.
    ''' </summary>
    Public Function Inicializado() As Errors.IErrorDesc

        Dim oErr As New Errors.CErrorDesc
        Dim dr As CFileRow
        Dim sFuncion As String = GetType(CContadorData).Name & "::Inicializado()"

        Try

            oErr = AbrirFichero(True, System.IO.FileMode.OpenOrCreate)
            If oErr.IsError Then Return oErr

            oErr = CrearFileRow(dr)
            If oErr.IsError Then
                CerrarFichero()
                Return oErr
            End If

            ' The search key is taken from the new row's own code value, so the ordered insert
            ' positions it by whatever code CrearFileRow left in it.
            m_BusquedaCodigo.Valor = dr.Value(CampoIndex.c_CODIGO)
            oErr = InsertarOrdenado(dr, m_BusquedaCodigo, False)

        Catch ex As Exception
            oErr.Publish(ex, sFuncion)
        Finally
            CerrarFichero()
        End Try

        Return oErr


    End Function


    ''' <summary>
    ''' Fills drs with every row whose code equals Codigo. When bAbrirFichero is False, the caller
    ''' must already have opened the file and must close it. Exceptions are published into the
    ''' returned error object rather than thrown.
    ''' </summary>
    Public Function BuscarPorCodigo(ByVal Codigo As String, ByRef drs As CFileRows, Optional ByVal bAbrirFichero As Boolean = False) As Errors.IErrorDesc

        Dim oErr As New Errors.CErrorDesc
        Dim CFR As CFileRow
        Dim sFuncion As String = "CDocImprimirData::BuscarPorCodigo('" & Codigo & "')"

        Try
            If bAbrirFichero Then
                oErr = AbrirFichero(True, System.IO.FileMode.OpenOrCreate)
                If oErr.IsError Then Return oErr
            End If

            m_BusquedaCodigo.Valor = Codigo
            m_DBIndex(0).BuscarTodos(m_BusquedaCodigo, drs)
            If oErr.IsError Then Return oErr

            ' A supported code with no stored row gets a default row added to the file, so later
            ' lookups find it directly.
            If drs Is Nothing OrElse drs.Count = 0 Then

                oErr = CrearFileRow(CFR)
                If oErr.IsError Then Return oErr

                ' Checks that the code is known. For example, "12" maps to c_Factura and gets the
                ' description TRANS("Factura"). "99" maps to c_Unknown, whose description is
                ' empty, so the exception is raised, caught below and returned as an error, and
                ' nothing is inserted.
                If GetDescDocPorTipo(GetTipoDocPorCodigo(Codigo)).Length = 0 Then
                    Throw New Exception("CDocImprimirData:BuscarPorCodigo - Codigo de documento no soportado: '" & Codigo & "'")
                End If

                ' The printer and file columns start empty, so a row created here never counts as
                ' printable in HayInforme until GrabarDocumento stores values for it.
                CFR.Value(CampoIndex.c_CODIGO) = Codigo
                CFR.Value(CampoIndex.c_DESCRIPCION) = GetDescDocPorTipo(GetTipoDocPorCodigo(Codigo))
                CFR.Value(CampoIndex.c_IMPRESORA) = ""
                CFR.Value(CampoIndex.c_FICHERO) = ""
                CFR.Value(CampoIndex.c_RESERVADO) = ""


                m_BusquedaCodigo.Valor = Codigo
                oErr = InsertarOrdenado(CFR, m_BusquedaCodigo, True)
                If oErr.IsError Then Return oErr

                ' The new row is appended to the caller's results, so the caller sees it just as
                ' if it had been found.
                drs.Agregar(CFR)
            End If

        Catch ex As Exception
            oErr.Publish(ex, sFuncion)
        Finally
            If bAbrirFichero Then CerrarFichero()
        End Try

        Return oErr

    End Function

    ''' <summary>
    ''' Sets bOk when the stored configuration for TipoDoc names both a printer and a report file.
    ''' bOk is cleared first, so it stays False on any error.
    ''' </summary>
    Public Shared Function HayInforme(ByVal TipoDoc As eTipoDocumento, ByRef bOk As Boolean) As Errors.IErrorDesc
        Dim oErr As New Errors.CErrorDesc
        Dim sFuncion As String = "CDocImprimirData:HayInforme"
        Try
            bOk = False
            Dim dt As New PocketPC.Intersoft.Database.Tablas.Configuracion.CDocImprimirData
            Dim drs As CFileRows
            dt = New PocketPC.Intersoft.Database.Tablas.Configuracion.CDocImprimirData

            ' Passing True makes BuscarPorCodigo open and close the file itself. For a type with
            ' no row yet, this call also adds the default row with empty printer and file.
            oErr = dt.BuscarPorCodigo(GetCodigoDocPorTipo(TipoDoc), drs, True)
            If oErr.IsError Then Return oErr

            If drs.Count > 0 Then

                Dim CFR As CFileRow
                Dim fichero As String
                Dim impresora As String

                ' The first row whose trimmed file and printer are both non-empty sets bOk and
                ' returns. A printer of only spaces trims to length 0, so that row does not count.
                For Each CFR In drs
                    fichero = CStr(CFR.Value(CampoIndex.c_FICHERO)).Trim
                    impresora = CStr(CFR.Value(CampoIndex.c_IMPRESORA)).Trim
                    If fichero.Length > 0 And impresora.Length > 0 Then
                        bOk = True
                        Return oErr
                    End If
                Next

            End If

        Catch ex As Exception
            oErr.Publish(ex, sFuncion)
        End Try
        Return oErr

    End Function


    ''' <summary>
    ''' Writes one row for Tipo with the given description, printer and report file through its own
    ''' table instance. The instance is disposed in Finally, and there is no separate CerrarFichero
    ''' call.
    ''' </summary>
    Public Shared Function GrabarDocumento(ByVal Tipo As eTipoDocumento, ByVal Descripcion As String, ByVal Impresora As String, ByVal Fichero As String) As Errors.IErrorDesc
        Dim df As PocketPC.Intersoft.Database.Tablas.Configuracion.CDocImprimirData
        Dim dr As CFileRow
        Dim oErr As New Errors.CErrorDesc
        Dim sFuncion As String = "CDocImprimirData::GrabarDocumento"
        Try

            df = New PocketPC.Intersoft.Database.Tablas.Configuracion.CDocImprimirData
            oErr = df.AbrirFichero(True, System.IO.FileMode.OpenOrCreate)
            If oErr.IsError Then Return oErr
            oErr = df.CrearFileRow(dr)
            If oErr.IsError Then Return oErr

            ' The code comes from Tipo, so c_Unknown produces an empty code. The description is
            ' stored as passed, not taken from GetDescDocPorTipo.
            dr.Value(CampoIndex.c_CODIGO) = GetCodigoDocPorTipo(Tipo)
            dr.Value(CampoIndex.c_DESCRIPCION) = Descripcion
            dr.Value(CampoIndex.c_IMPRESORA) = Impresora
            dr.Value(CampoIndex.c_FICHERO) = Fichero
            dr.Value(CampoIndex.c_RESERVADO) = ""

            df.m_BusquedaCodigo.Valor = GetCodigoDocPorTipo(Tipo)
            oErr = df.InsertarOrdenado(dr, df.m_BusquedaCodigo, True)
            If oErr.IsError Then Return oErr

        Catch ex As Exception
            oErr.Publish(ex, sFuncion)
        Finally
            ' Checked for Nothing because the constructor can throw before df is assigned, and the
            ' Finally block still runs.
            If Not df Is Nothing Then
                df.Dispose()
                df = Nothing
            End If
        End Try
        Return oErr
    End Function

    ''' <summary>
    ''' Returns the two-character key stored in the code column. For each known type it equals the
    ''' enum value padded to two digits (c_Nota_Carga = 21 gives "21"). c_Unknown and any other
    ''' value give "".
    ''' </summary>
    Public Shared Function GetCodigoDocPorTipo(ByVal Tipo As eTipoDocumento) As String
        Select Case Tipo
            Case eTipoDocumento.c_Recibo_Cobros
                Return "01"
            Case eTipoDocumento.c_Listado_Cobros_pendientes
                Return "02"
            Case eTipoDocumento.c_Listado_Clientes
                Return "03"
            Case eTipoDocumento.c_Listado_Articulos
                Return "04"
            Case eTipoDocumento.c_Listado_Proveedores
                Return "05"
            Case eTipoDocumento.c_Listado_Familias
                Return "06"
            Case eTipoDocumento.c_Listado_Stock
                Return "07"
            Case eTipoDocumento.c_Listado_Carga
                Return "08"
            Case eTipoDocumento.c_Listado_Devoluciones
                Return "09"
            Case eTipoDocumento.c_Liquidacion_Detallada
                Return "10"
            Case eTipoDocumento.c_Liquidacion_Resumen
                Return "11"
            Case eTipoDocumento.c_Factura
                Return "12"
            Case eTipoDocumento.c_Albaran
                Return "13"
            Case eTipoDocumento.c_Adicional
                Return "14"
            Case eTipoDocumento.c_Indirecto
                Return "15"
            Case eTipoDocumento.c_Pedidos_Factura
                Return "16"
            Case eTipoDocumento.c_Pedidos_Albaran
                Return "17"
            Case eTipoDocumento.c_Pedidos_Adicional
                Return "18"
            Case eTipoDocumento.c_Pedidos_Indirecto
                Return "19"
            Case eTipoDocumento.c_Pedidos_General
                Return "20"
            Case eTipoDocumento.c_Nota_Carga
                Return "21"
            Case eTipoDocumento.c_Nota_Descarga
                Return "22"
            Case eTipoDocumento.c_Nota_Pedido_Almacen
                Return "23"
            Case eTipoDocumento.c_Nota_Inventario
                Return "24"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Default description for each type, passed through CIdiomaData.TRANS. An empty result for
    ''' c_Unknown or any other unlisted value is what BuscarPorCodigo uses to reject unsupported
    ''' codes.
    ''' </summary>
    Public Shared Function GetDescDocPorTipo(ByVal Tipo As eTipoDocumento) As String
        Select Case Tipo
            Case eTipoDocumento.c_Recibo_Cobros
                Return CIdiomaData.TRANS("Recibo de Cobros")
            Case eTipoDocumento.c_Listado_Cobros_pendientes
                Return CIdiomaData.TRANS("Listado Cobros pendientes")
            Case eTipoDocumento.c_Listado_Clientes
                Return CIdiomaData.TRANS("Listado de Clientes")
            Case eTipoDocumento.c_Listado_Articulos
                Return CIdiomaData.TRANS("Listado de Articulos")
            Case eTipoDocumento.c_Listado_Proveedores
                Return CIdiomaData.TRANS("Listado de Proveedores")
            Case eTipoDocumento.c_Listado_Familias
                Return CIdiomaData.TRANS("Listado de Familias")
            Case eTipoDocumento.c_Listado_Stock
                Return CIdiomaData.TRANS("Listado de Stock")
            Case eTipoDocumento.c_Listado_Carga
                Return CIdiomaData.TRANS("Listado de Carga")
            Case eTipoDocumento.c_Listado_Devoluciones
                Return CIdiomaData.TRANS("Listado de Devoluciones")
            Case eTipoDocumento.c_Liquidacion_Detallada
                Return CIdiomaData.TRANS("Liquidacion Detallada")
            Case eTipoDocumento.c_Liquidacion_Resumen
                Return CIdiomaData.TRANS("Liquidacion Resumen")
            Case eTipoDocumento.c_Factura
                Return CIdiomaData.TRANS("Factura")
            Case eTipoDocumento.c_Albaran
                Return CIdiomaData.TRANS("Albaran")
            Case eTipoDocumento.c_Adicional
                Return CIdiomaData.TRANS("Adicional")
            Case eTipoDocumento.c_Indirecto
                Return CIdiomaData.TRANS("Indirecto")
            Case eTipoDocumento.c_Pedidos_Factura
                Return CIdiomaData.TRANS("Pedidos Factura")
            Case eTipoDocumento.c_Pedidos_Albaran
                Return CIdiomaData.TRANS("Pedidos Albaran")
            Case eTipoDocumento.c_Pedidos_Adicional
                Return CIdiomaData.TRANS("Pedidos Adicional")
            Case eTipoDocumento.c_Pedidos_Indirecto
                Return CIdiomaData.TRANS("Pedidos Indirecto")
            Case eTipoDocumento.c_Pedidos_General
                Return CIdiomaData.TRANS("Pedido General")
            Case eTipoDocumento.c_Nota_Carga
                Return CIdiomaData.TRANS("Nota Carga")
            Case eTipoDocumento.c_Nota_Descarga
                Return CIdiomaData.TRANS("Nota Descarga")
            Case eTipoDocumento.c_Nota_Pedido_Almacen
                Return CIdiomaData.TRANS("Nota Pedido Almacen")
            Case eTipoDocumento.c_Nota_Inventario
                Return CIdiomaData.TRANS("Nota Inventario")
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Inverse of GetCodigoDocPorTipo using exact string comparison. "1" or " 1" therefore return
    ''' c_Unknown, and only "01" returns c_Recibo_Cobros.
    ''' </summary>
    Public Shared Function GetTipoDocPorCodigo(ByVal Codigo As String) As eTipoDocumento
        Select Case Codigo
            Case "01" : Return eTipoDocumento.c_Recibo_Cobros

            Case "02" : Return eTipoDocumento.c_Listado_Cobros_pendientes

            Case "03" : Return eTipoDocumento.c_Listado_Clientes
            Case "04" : Return eTipoDocumento.c_Listado_Articulos
            Case "05" : Return eTipoDocumento.c_Listado_Proveedores
            Case "06" : Return eTipoDocumento.c_Listado_Familias
            Case "07" : Return eTipoDocumento.c_Listado_Stock
            Case "08" : Return eTipoDocumento.c_Listado_Carga
            Case "09" : Return eTipoDocumento.c_Listado_Devoluciones
            Case "10" : Return eTipoDocumento.c_Liquidacion_Detallada
            Case "11" : Return eTipoDocumento.c_Liquidacion_Resumen
            Case "12" : Return eTipoDocumento.c_Factura
            Case "13" : Return eTipoDocumento.c_Albaran
            Case "14" : Return eTipoDocumento.c_Adicional
            Case "15" : Return eTipoDocumento.c_Indirecto
            Case "16" : Return eTipoDocumento.c_Pedidos_Factura
            Case "17" : Return eTipoDocumento.c_Pedidos_Albaran
            Case "18" : Return eTipoDocumento.c_Pedidos_Adicional
            Case "19" : Return eTipoDocumento.c_Pedidos_Indirecto
            Case "20" : Return eTipoDocumento.c_Pedidos_General

            Case "21" : Return eTipoDocumento.c_Nota_Carga
            Case "22" : Return eTipoDocumento.c_Nota_Descarga
            Case "23" : Return eTipoDocumento.c_Nota_Pedido_Almacen
            Case "24" : Return eTipoDocumento.c_Nota_Inventario

            Case Else
                Return eTipoDocumento.c_Unknown

        End Select
    End Function


    ''' <summary>
    ''' Maps note type "1" to "9" onto c_Factura through c_Pedidos_General, so each enum value is
    ''' the note type plus 11 ("5" gives 16, c_Pedidos_Factura). Any other string throws instead of
    ''' returning c_Unknown.
    ''' </summary>
    Public Shared Function GetTipoDocPorTipoNota(ByVal TipoNota As String) As eTipoDocumento
        Select Case TipoNota
            Case "1" : Return eTipoDocumento.c_Factura
            Case "2" : Return eTipoDocumento.c_Albaran
            Case "3" : Return eTipoDocumento.c_Adicional
            Case "4" : Return eTipoDocumento.c_Indirecto

            Case "5" : Return eTipoDocumento.c_Pedidos_Factura
            Case "6" : Return eTipoDocumento.c_Pedidos_Albaran
            Case "7" : Return eTipoDocumento.c_Pedidos_Adicional
            Case "8" : Return eTipoDocumento.c_Pedidos_Indirecto

            Case "9" : Return eTipoDocumento.c_Pedidos_General

            Case Else : Throw New Exception("El tipo de nota ('" & TipoNota & "') No tiene documento asociado")
        End Select
    End Function

    ''' <summary>
    ''' Load types do not follow enum order: "3" gives c_Nota_Inventario (24) and "4" gives
    ''' c_Nota_Pedido_Almacen (23). Any other string throws.
    ''' </summary>
    Public Shared Function GetTipoDocPorTipoCarga(ByVal TipoNota As String) As eTipoDocumento
        Select Case TipoNota
            Case "1" : Return eTipoDocumento.c_Nota_Carga
            Case "2" : Return eTipoDocumento.c_Nota_Descarga
            Case "3" : Return eTipoDocumento.c_Nota_Inventario
            Case "4" : Return eTipoDocumento.c_Nota_Pedido_Almacen
            Case Else : Throw New Exception("El tipo de Carga('" & TipoNota & "') No tiene documento asociado")
        End Select
    End Function

    ''' <summary>
    ''' Returns every type except c_Unknown, 24 entries in enum order, as boxed values in a
    ''' one-based Visual Basic Collection.
    ''' </summary>
    Public Shared Function GetColeccionDocumentos() As Collection
        Dim coll As New Collection
        coll.Add(eTipoDocumento.c_Recibo_Cobros)
        coll.Add(eTipoDocumento.c_Listado_Cobros_pendientes)

        coll.Add(eTipoDocumento.c_Listado_Clientes)
        coll.Add(eTipoDocumento.c_Listado_Articulos)
        coll.Add(eTipoDocumento.c_Listado_Proveedores)
        coll.Add(eTipoDocumento.c_Listado_Familias)
        coll.Add(eTipoDocumento.c_Listado_Stock)
        coll.Add(eTipoDocumento.c_Listado_Carga)
        coll.Add(eTipoDocumento.c_Listado_Devoluciones)
        coll.Add(eTipoDocumento.c_Liquidacion_Detallada)
        coll.Add(eTipoDocumento.c_Liquidacion_Resumen)
        coll.Add(eTipoDocumento.c_Factura)
        coll.Add(eTipoDocumento.c_Albaran)
        coll.Add(eTipoDocumento.c_Adicional)
        coll.Add(eTipoDocumento.c_Indirecto)

        coll.Add(eTipoDocumento.c_Pedidos_Factura)
        coll.Add(eTipoDocumento.c_Pedidos_Albaran)
        coll.Add(eTipoDocumento.c_Pedidos_Adicional)
        coll.Add(eTipoDocumento.c_Pedidos_Indirecto)
        coll.Add(eTipoDocumento.c_Pedidos_General)

        coll.Add(eTipoDocumento.c_Nota_Carga)
        coll.Add(eTipoDocumento.c_Nota_Descarga)
        coll.Add(eTipoDocumento.c_Nota_Pedido_Almacen)
        coll.Add(eTipoDocumento.c_Nota_Inventario)
        Return coll
    End Function
End Class
End Namespace
