' Maps a fixed-width client record file onto 28 named columns and offers ordered insertion and
' lookup by client code. The parameterless constructor takes the directory from
' CTablasImportacion.Dir and the file name from CConfigDir.NombreFichero with base name "CLI". The
' other constructor accepts any location. Both then call Inicializar, which builds the column
' layout, a clustered index in slot 0 and a search field bound to the code column. AnadirCliente
' and BuscarPorCodigo share that one search field and rewrite its Valor before each use.
' Inicializado fills the file with ten sample clients through AnadirCliente and always closes the
' file at the end.
Namespace Intersoft.Database.Tablas.Importacion

    Public Class CClienteData
        Inherits CFileTable

#Region " Definiciones "
        ''' <summary>
        ''' Each member's value is the slot it occupies in m_Columnas, so the enum order and the
        ''' array indices must stay in step. Inicializar also passes that same value as each
        ''' column's first constructor argument.
        ''' </summary>
        Public Enum CampoIndex
            c_CODIGO = 0
            c_NOMBRE_COMERCIAL = 1
            c_RAZON_SOCIAL = 2
            c_DIRECCION = 3
            c_POBLACION = 4
            c_CIF = 5
            c_TELEFONOS = 6
            c_CONTACTO = 7
            c_IMPUESTOS = 8
            c_IMPUESTOS_ESPECIALES = 9
            c_TARIFA = 10
            c_VALORACION_NOTA = 11
            c_DESC1 = 12
            c_DESC2 = 13
            c_DESC3 = 14
            c_GRUPO = 15
            c_RIESGO = 16
            c_TIPO_RIESGO = 17
            c_COD_TIPO_NOTA = 18
            c_C_TIPO_NOTA = 19
            c_COD_FORMA_PAGO = 20
            c_C_FORMA_PAGO = 21
            c_EXCLUSIVIDAD = 22
            c_MOD_DESC1 = 23
            c_MOD_DESC2 = 24
            c_MOD_DESC3 = 25
            c_ALTERNATIVO = 26
            c_SU_PROVEEDOR = 27
        End Enum
#End Region
        ' Campos de busqueda predefinidos
        Protected m_BusquedaCodigo As Busqueda.CBusquedaCampo
#Region " Variables miembro"
        ''' <summary>
        ''' These are shared, so every instance reads the same extension and base name. The
        ''' parameterless constructor passes the extension straight to the base class and the base
        ''' name through NombreFichero.
        ''' </summary>
        Protected Shared m_ExtensionFichero As String = "DAT"
        Protected Shared m_NombreFichero As String = "CLI"
#End Region

#Region " Propiedades "
        Public Shared ReadOnly Property Directorio() As String
            Get
                Directorio = CTablasImportacion.Dir
            End Get
        End Property
        ''' <summary>
        ''' Resolves the base name "CLI" through CConfigDir.NombreFichero with False, so the final
        ''' name depends on that configuration helper rather than on this class.
        ''' </summary>
        Public Shared ReadOnly Property NombreFichero() As String
            Get
                NombreFichero = PocketPC.Intersoft.Preventa.Config.CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get
        End Property
#End Region


#Region " Constructores "
        Public Sub New(ByVal strDir As String, ByVal strFichero As String, ByVal strExtension As String)
            MyBase.New(strDir, strFichero, strExtension, False)
            Inicializar()
        End Sub
        ''' <summary>
        ''' Uses the shared Directorio, NombreFichero and m_ExtensionFichero, so every instance
        ''' built this way points at the same file.
        ''' </summary>
        Public Sub New()
            MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, False)
            Inicializar()
        End Sub
#End Region
        Private Sub Inicializar()
            ' Read as start position and width, the second and third arguments of the columns tile
            ' the record without gaps: 0+10=10, 10+30=40, 40+30=70 and so on, up to SU_PROVEEDOR
            ' starting at 232 with width 10 and ending at 242. Changing one width means shifting
            ' the start of every later column.
            ReDim m_Columnas(28)
            m_Columnas(CampoIndex.c_CODIGO) = New CFileColumn(CampoIndex.c_CODIGO, 0, 10, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_NOMBRE_COMERCIAL) = New CFileColumn(CampoIndex.c_NOMBRE_COMERCIAL, 10, 30, , False)
            m_Columnas(CampoIndex.c_RAZON_SOCIAL) = New CFileColumn(CampoIndex.c_RAZON_SOCIAL, 40, 30, , False)
            m_Columnas(CampoIndex.c_DIRECCION) = New CFileColumn(CampoIndex.c_DIRECCION, 70, 30, , False)
            m_Columnas(CampoIndex.c_POBLACION) = New CFileColumn(CampoIndex.c_POBLACION, 100, 30, , False)
            m_Columnas(CampoIndex.c_CIF) = New CFileColumn(CampoIndex.c_CIF, 130, 14, , False)
            m_Columnas(CampoIndex.c_TELEFONOS) = New CFileColumn(CampoIndex.c_TELEFONOS, 144, 20, , False)
            m_Columnas(CampoIndex.c_CONTACTO) = New CFileColumn(CampoIndex.c_CONTACTO, 164, 20, , False)
            ' Only TARIFA (Int32), the three DESC columns and RIESGO (Decimal) get a numeric
            ' DbType. The other columns either pass DbType.String or leave the type argument out.
            m_Columnas(CampoIndex.c_IMPUESTOS) = New CFileColumn(CampoIndex.c_IMPUESTOS, 184, 1, , True, "1", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_IMPUESTOS_ESPECIALES) = New CFileColumn(CampoIndex.c_IMPUESTOS_ESPECIALES, 185, 1, , True, "D", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_TARIFA) = New CFileColumn(CampoIndex.c_TARIFA, 186, 2, DbType.Int32, True, "1", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_VALORACION_NOTA) = New CFileColumn(CampoIndex.c_VALORACION_NOTA, 188, 1, , True, "D", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_DESC1) = New CFileColumn(CampoIndex.c_DESC1, 189, 5, DbType.Decimal, True, "0.0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_DESC2) = New CFileColumn(CampoIndex.c_DESC2, 194, 5, DbType.Decimal, True, "0.0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_DESC3) = New CFileColumn(CampoIndex.c_DESC3, 199, 5, DbType.Decimal, True, "0.0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_GRUPO) = New CFileColumn(CampoIndex.c_GRUPO, 204, 10, , False, , CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_RIESGO) = New CFileColumn(CampoIndex.c_RIESGO, 214, 8, DbType.Decimal, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_TIPO_RIESGO) = New CFileColumn(CampoIndex.c_TIPO_RIESGO, 222, 1, , True, "0", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_COD_TIPO_NOTA) = New CFileColumn(CampoIndex.c_COD_TIPO_NOTA, 223, 1, , True, "1", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_C_TIPO_NOTA) = New CFileColumn(CampoIndex.c_C_TIPO_NOTA, 224, 1, , True, "0", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_COD_FORMA_PAGO) = New CFileColumn(CampoIndex.c_COD_FORMA_PAGO, 225, 1, , True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_C_FORMA_PAGO) = New CFileColumn(CampoIndex.c_C_FORMA_PAGO, 226, 1, , True, "D", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_EXCLUSIVIDAD) = New CFileColumn(CampoIndex.c_EXCLUSIVIDAD, 227, 1, , True, "0", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_MOD_DESC1) = New CFileColumn(CampoIndex.c_MOD_DESC1, 228, 1, , True, "D", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_MOD_DESC2) = New CFileColumn(CampoIndex.c_MOD_DESC2, 229, 1, , False, "D", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_MOD_DESC3) = New CFileColumn(CampoIndex.c_MOD_DESC3, 230, 1, , False, "D", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_ALTERNATIVO) = New CFileColumn(CampoIndex.c_ALTERNATIVO, 231, 1, , True, "D", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_SU_PROVEEDOR) = New CFileColumn(CampoIndex.c_SU_PROVEEDOR, 232, 10, , False)

            TamanoRegistro(m_TamanoReg)

            ReDim m_DBIndex(1)
            ' Slot 0 is the index BuscarPorCodigo searches. The search field built next takes the
            ' CODIGO column object itself, so it has to be created after m_Columnas is filled.
            m_DBIndex(0) = New CClusteredIndex(Me)

            ' Asignar los punteros de m_BusquedaCodigo
            m_BusquedaCodigo = New Database.Busqueda.CBusquedaCampo(m_Columnas(CampoIndex.c_CODIGO))
        End Sub

        ''' <summary>
        ''' Opens the file, then inserts ten clients with codes 1001 to 1010, stopping at the first
        ''' result that reports MsgBoxError. CerrarFichero sits in Finally, so the file is closed on
        ''' every exit, including the early returns and a failed AbrirFichero. An exception is
        ''' published into Ret under METHOD_NAME_C instead of being rethrown.
        ''' </summary>
        Public Function Inicializado() As Errors.IErrorDesc
            Dim Ret As New Errors.CErrorDesc
            Dim dr As CFileRow
            Const METHOD_NAME_C As String = "CClienteData::Inicializado()"
            Try
                Ret = AbrirFichero(True)
                If Ret.MsgBoxError Then Return Ret
                ' Count runs from 1001 through 1010 inclusive, which gives ten passes. On the
                ' first pass the code is "1001", the trade name "Cliente 1001" and the company
                ' name "Razon Social 1001".
                Dim Count As Integer = 1001
                While Count <= 1010
                    ' A new row is requested on every pass, so nothing set for one client carries
                    ' into the next. POBLACION, TELEFONOS, GRUPO and SU_PROVEEDOR are never
                    ' assigned and keep whatever CrearFileRow gives them.
                    Ret = CrearFileRow(dr)
                    If Ret.MsgBoxError Then Return Ret
                    dr.Value(CampoIndex.c_CODIGO) = Count.ToString
                    dr.Value(CampoIndex.c_NOMBRE_COMERCIAL) = "Cliente " & CStr(Count)
                    dr.Value(CampoIndex.c_RAZON_SOCIAL) = "Razon Social " & CStr(Count)
                    dr.Value(CampoIndex.c_DIRECCION) = "Direccion"
                    dr.Value(CampoIndex.c_CIF) = "1234567"
                    dr.Value(CampoIndex.c_CONTACTO) = "Contacto"
                    dr.Value(CampoIndex.c_IMPUESTOS) = "1"
                    dr.Value(CampoIndex.c_IMPUESTOS_ESPECIALES) = "D"
                    ' TARIFA and the four Decimal fields get numeric values (1 and 0D), matching
                    ' the Int32 and Decimal types declared for them in Inicializar.
                    dr.Value(CampoIndex.c_TARIFA) = 1
                    dr.Value(CampoIndex.c_VALORACION_NOTA) = "D"
                    dr.Value(CampoIndex.c_DESC1) = 0D
                    dr.Value(CampoIndex.c_DESC2) = 0D
                    dr.Value(CampoIndex.c_DESC3) = 0D
                    dr.Value(CampoIndex.c_RIESGO) = 0D
                    dr.Value(CampoIndex.c_TIPO_RIESGO) = "0"
                    dr.Value(CampoIndex.c_COD_TIPO_NOTA) = "1"
                    dr.Value(CampoIndex.c_C_TIPO_NOTA) = "0"
                    dr.Value(CampoIndex.c_COD_FORMA_PAGO) = "1"
                    dr.Value(CampoIndex.c_C_FORMA_PAGO) = "D"
                    dr.Value(CampoIndex.c_EXCLUSIVIDAD) = "0"
                    dr.Value(CampoIndex.c_MOD_DESC1) = "D"
                    dr.Value(CampoIndex.c_MOD_DESC2) = "D"
                    dr.Value(CampoIndex.c_MOD_DESC3) = "D"
                    dr.Value(CampoIndex.c_ALTERNATIVO) = "D"
                    ' Insertarlo ordenado, ..
                    Ret = AnadirCliente(dr)
                    If Ret.MsgBoxError Then
                        Return Ret
                    End If
                    Count += 1
                End While
            Catch ex As Exception
                Ret.Publish(ex, METHOD_NAME_C)
            Finally
                CerrarFichero()
            End Try
            Return Ret
        End Function


        ''' <summary>
        ''' Sets the shared search field to the row's own code and hands both to InsertarOrdenado,
        ''' so the insert position follows the CODIGO column. This method neither opens nor closes
        ''' the file; that is left to the caller, as Inicializado does before its loop.
        ''' </summary>
        Public Function AnadirCliente(ByRef dr As CFileRow) As Errors.IErrorDesc
            Dim Ret As New Errors.CErrorDesc
            m_BusquedaCodigo.Valor = dr.Value(CampoIndex.c_CODIGO)
            Ret = InsertarOrdenado(dr, m_BusquedaCodigo)
            ' Both branches return the same Ret, so callers receive InsertarOrdenado's result
            ' unchanged, whether or not it is an error.
            If Ret.IsError Then
                AnadirCliente = Ret
            Else
                AnadirCliente = Ret
            End If
        End Function

        ' Buscar por Codigo ...
        Public Function BuscarPorCodigo(ByVal Codigo As String, ByRef dr As CFileRow, Optional ByVal bAbrirFichero As Boolean = False) As Errors.IErrorDesc
            ' With bAbrirFichero True, the method opens the file itself and closes it after the
            ' search; if the open fails, it returns at once without calling CerrarFichero. With
            ' the default False, the file is left exactly as the caller has it.
            Dim Ret As New Errors.CErrorDesc

            If bAbrirFichero Then
                Ret = AbrirFichero(True)
                If Ret.IsError Then
                    BuscarPorCodigo = Ret : Exit Function
                End If
            End If
            m_BusquedaCodigo.Valor = Codigo
            ' BuscarPrimero receives the search field, now holding Codigo, and dr by reference.
            ' Its result is held in Ret so that the optional close can run before it is returned.
            Ret = m_DBIndex(0).BuscarPrimero(m_BusquedaCodigo, dr)

            If bAbrirFichero Then CerrarFichero()
            BuscarPorCodigo = Ret
        End Function
    End Class
End Namespace
