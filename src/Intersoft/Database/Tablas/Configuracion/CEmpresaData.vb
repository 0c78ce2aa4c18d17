' Holds one company settings record in a fixed-width configuration file and exposes it through
' shared properties to the rest of the program. An instance defines the column layout, a clustered
' index and a code search object. If the file is missing, the constructor creates it through
' Inicializado with one default company. Callers find the record with BuscarPorCodigo and store
' the row in the shared Empresa property. From then on, CodigoEmpresa, Igic, UtilizaRuta,
' DatosPath, NumDecimales1/2 and FormatImporte read that shared row without opening the file
' again.
Option Strict On
Option Explicit On

Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Busqueda
Imports PocketPC.Intersoft.Database.Tablas.Configuracion
Imports PocketPC.Intersoft.Preventa.Config
Imports PocketPC.Intersoft.Tools

Namespace Intersoft.Database.Tablas.Configuracion
Public Class CEmpresaData
    Inherits CFileTable

    ''' <summary>
    ''' Positions of the record's fields. The constructor uses the same values to build m_Columnas,
    ''' so each member must match its column's slot.
    ''' </summary>
    Public Enum CampoIndex
        c_CODIGO = 0
        c_NOMBRE
        c_NUM_DECIMALES_1
        c_NUM_DECIMALES_2
        c_IGIC
        c_RUTA
        c_DATOS_PATH
        c_DATOS_PATH_CONFIG
        c_DATOS_PATH_DATOS
        c_DATOS_PATH_IMAGEN
        c_DATOS_PATH_TEMP
        c_DATOS_PATH_VENTA
        c_DATOS_PATH_FIRMA
    End Enum

#Region "Variables Privadas"
    ''' <summary>
    ''' Shared company row for the whole process. Only FormatImporte checks it for Nothing. The
    ''' other getters read it directly, so Empresa must be assigned before they are used.
    ''' </summary>
    Private Shared m_drEmpresa As CFileRow
#End Region

#Region "Propiedades y Metodos de clase compartida"


    Public Shared Property Empresa() As CFileRow
        Get
            Return m_drEmpresa
        End Get
        Set(ByVal Value As CFileRow)
            m_drEmpresa = Value
        End Set
    End Property

    Public Shared ReadOnly Property CodigoEmpresa() As String
        Get
            ' Fields are fixed-width, so the code comes back exactly as stored, for example "01"
            ' for the row that Inicializado writes.
            Return CType(m_drEmpresa.Value(CampoIndex.c_CODIGO), String)
        End Get
    End Property

    Public Shared ReadOnly Property Igic() As Boolean
        Get
            ' The field holds a one-character flag; the file is created with "N" here. CConversion
            ' turns that character into the Boolean.
            Return CConversion.FromCharToBool(CType(m_drEmpresa.Value(CampoIndex.c_IGIC), String))
        End Get
    End Property

    Public Shared ReadOnly Property UtilizaRuta() As Boolean
        Get
            Return CConversion.FromCharToBool(CType(m_drEmpresa.Value(CampoIndex.c_RUTA), String))
        End Get
    End Property

    ''' <summary>
    ''' Campo is meant to be one of the path fields (c_DATOS_PATH onward). Their values are padded
    ''' to 32 or 38 characters in the record, so Trim removes the padding.
    ''' </summary>
    Public Shared ReadOnly Property DatosPath(ByVal Campo As CampoIndex) As String
        Get
            Return CStr(m_drEmpresa.Value(Campo)).Trim
        End Get
    End Property
    ' Función para formatear un precio
    Public Shared Function FormatImporte(ByVal Importe As Decimal) As String
        ' The culture's decimal separator is read here, but Importe.ToString already applies the
        ' current culture when it formats the number.
        Dim sDecimal As Char = _
                CChar(System.Globalization.CultureInfo.CurrentUICulture. _
                            NumberFormat.CurrencyDecimalSeparator)
        Dim iCntDecimales As Integer

        Dim sFormat As String
        ' With no company row loaded, the format falls back to two decimals, so a price can be
        ' formatted before Empresa is set.
        If m_drEmpresa Is Nothing Then
            sFormat = "0.00"
        Else
            ' One "0" is added per decimal from the format 2 setting. For example, NumDecimales2 =
            ' 3 builds "0.000", and 12.5 then formats as "12.500".
            iCntDecimales = NumDecimales2
            sFormat = "0."
            For iCnt As Integer = 1 To iCntDecimales
                sFormat &= "0"
            Next
        End If

        Return Importe.ToString(sFormat)
    End Function

    '---------------------------------------------------------------------------
    ' Propiedad de Clase que devuelve el numero de decimales del formato 1
    '---------------------------------------------------------------------------
    Public Shared ReadOnly Property NumDecimales1() As Integer
        Get
            ' Val reads the leading number and ignores spaces, so a padded field such as "   1"
            ' gives 1, and text with no leading digits gives 0.
            Return CInt(Val(CStr(m_drEmpresa.Value(CampoIndex.c_NUM_DECIMALES_1))))
        End Get
    End Property
    '---------------------------------------------------------------------------
    ' Propiedad de Clase que devuelve el numero de decimales del formato 2
    '---------------------------------------------------------------------------
    Public Shared ReadOnly Property NumDecimales2() As Integer
        Get
            Return CInt(Val(CStr(m_drEmpresa.Value(CampoIndex.c_NUM_DECIMALES_2))))
        End Get
    End Property

    Public Shared ReadOnly Property Directorio() As String
        Get
            Return CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_APP)
        End Get
    End Property

    Public Shared ReadOnly Property NombreFichero() As String
        Get
            Return _
                m_NombreFichero
        End Get
    End Property
#End Region

#Region "Constantes privadas"
    Protected m_BusquedaCodigo As CBusquedaCampo
    Protected Shared m_ExtensionFichero As String = "CFG"
    Protected Shared m_NombreFichero As String = "EMP"
#End Region

#Region "Propiedades y Metodos de Objeto"
    Public ReadOnly Property ObjetoBusquedaDicotomica() As CBusquedaCampo
        Get
            Return m_BusquedaCodigo
        End Get
    End Property
#End Region

#Region "Constructors"
    Public Sub New()
        ' The base table gets the application directory, the name "EMP" and the extension "CFG".
        ' It probably locates the file from these, since Ruta is checked against the disk below.
        MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, False)
        Dim Err As New CErrorDesc

        'Inicializamos columnas del DataSet
        ReDim m_Columnas(13)
        ' Each column starts where the one before it ends: code 0–1, name 2–16, decimals 17–20 and
        ' 21–24, flags 25 and 26, main path 27–58, then six 38-wide paths from 59 to 286. Any
        ' width change must shift every later offset.
        m_Columnas(0) = _
                    New CFileColumn(CampoIndex.c_CODIGO, 0, 2, DbType.String, _
                            True, "001", CFileColumn.eAlineacion.Derecha)
        m_Columnas(1) = _
            New CFileColumn(CampoIndex.c_NOMBRE, 2, 15, DbType.String, _
                            False, "", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(2) = _
            New CFileColumn(CampoIndex.c_NUM_DECIMALES_1, 17, 4, DbType.Int32, _
                            False, "2", CFileColumn.eAlineacion.Derecha)
        m_Columnas(3) = _
            New CFileColumn(CampoIndex.c_NUM_DECIMALES_2, 21, 4, DbType.Int32, _
                            False, "2", CFileColumn.eAlineacion.Derecha)
        m_Columnas(4) = _
            New CFileColumn(CampoIndex.c_IGIC, 25, 1, DbType.String, _
                            False, "N", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(5) = _
            New CFileColumn(CampoIndex.c_RUTA, 26, 1, DbType.String, _
                            False, "S", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(6) = _
            New CFileColumn(CampoIndex.c_DATOS_PATH, 27, 32, DbType.String, _
                            True, "\My Documents\Movilges\", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(7) = _
            New CFileColumn(CampoIndex.c_DATOS_PATH_CONFIG, 59, 38, DbType.String, _
                            False, "", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(8) = _
            New CFileColumn(CampoIndex.c_DATOS_PATH_DATOS, 97, 38, DbType.String, _
                            False, "", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(9) = _
            New CFileColumn(CampoIndex.c_DATOS_PATH_IMAGEN, 135, 38, DbType.String, _
                            False, "", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(10) = _
            New CFileColumn(CampoIndex.c_DATOS_PATH_TEMP, 173, 38, DbType.String, _
                            False, "", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(11) = _
            New CFileColumn(CampoIndex.c_DATOS_PATH_VENTA, 211, 38, DbType.String, _
                            False, "", CFileColumn.eAlineacion.Izquierda)
        m_Columnas(12) = _
            New CFileColumn(CampoIndex.c_DATOS_PATH_FIRMA, 249, 38, DbType.String, _
                            False, "", CFileColumn.eAlineacion.Izquierda)

        ' Record size is computed from the columns just defined, so this call must follow the
        ' column setup.
        Call TamanoRegistro(m_TamanoReg)

        'Inicializamos Clausulas
        ReDim m_DBIndex(1)
        m_DBIndex(CFileIndexBase.eTipoIndice.Clusterizado) = _
           New CClusteredIndex(Me)

        ' The search object is bound to the code column. Inicializado and BuscarPorCodigo reuse it
        ' by setting its Valor before each call.
        m_BusquedaCodigo = _
            New CBusquedaCampo(m_Columnas(CampoIndex.c_CODIGO))
        ' Only a missing file triggers seeding. An existing file is left as it is, even if it has
        ' no rows. A seeding error becomes an exception, so the object is never built
        ' half-created.
        If Not System.IO.File.Exists(Me.Ruta) Then
            Err = CType(Inicializado(), CErrorDesc)
            If Err.IsError Then
                Throw New Exception(Err.ToString)
            End If
        End If
    End Sub
#End Region

#Region "Metodos publicos"
    '---------------------------------------------------------------------------
    ' Metodo que inicializa la tabla, creando el fichero.
    '---------------------------------------------------------------------------
    Public Function Inicializado() As IErrorDesc
        Dim dr As CFileRow
        Dim Err As New CErrorDesc
        Dim strNameSub As String = _
        GetType(CContadorData).Name _
        & "::Inicializado()"
        Try

            ' OpenOrCreate creates the file when it is absent. The Finally block closes it on
            ' every path out of the Try.
            Err = CType(AbrirFichero(True, System.IO.FileMode.OpenOrCreate), CErrorDesc)
            If Err.IsError Then Return Err
            Err = CType(CrearFileRow(dr), CErrorDesc)
            If Err.IsError Then
                Me.CerrarFichero()
                Return Err
            End If
            'Meter tralero de datos 
            dr.Value(CampoIndex.c_CODIGO) = "01"
            dr.Value(CampoIndex.c_NOMBRE) = "Empresa1"

            dr.Value(CampoIndex.c_NUM_DECIMALES_1) = 1
            dr.Value(CampoIndex.c_NUM_DECIMALES_2) = 2

            dr.Value(CampoIndex.c_IGIC) = "N"

            dr.Value(CampoIndex.c_RUTA) = "S"

            m_BusquedaCodigo.Valor = dr.Value(CampoIndex.c_CODIGO)
            ' Inserting by code keeps the file sorted, which the binary search in BuscarPorCodigo
            ' depends on.
            Err = CType(InsertarOrdenado(dr, m_BusquedaCodigo, False), CErrorDesc)
            If Err.IsError Then
                Me.CerrarFichero()
                Return Err
            End If
        Catch ex As Exception
            ' Exceptions are not thrown on; they are recorded in Err and returned, so callers must
            ' check IsError.
            Err.Publish(ex, strNameSub)
        Finally
            Me.CerrarFichero()
        End Try
        Return Err
    End Function
    '--------------------------------------------------------------------------
    ' Metodo que busca un registro sobre la tabla
    ' los parametros son:
    ' - Codigo de la Empresa
    ' - DataRow que recibe los datos en alta resolución
    ' - Indicador de apertura del fichero (Optional)
    '--------------------------------------------------------------------------
    Public Function BuscarPorCodigo(ByVal Codigo As String, _
                                    ByRef dr As CFileRow, _
                                    Optional ByVal bAbrirFichero As Boolean = False) As IErrorDesc
        Dim Err As New CErrorDesc
        Dim strNameSub As String = "CFormaPagoData::BuscarPorCodigo('" & Codigo & "')"
        Try
            ' When bAbrirFichero is False, the caller must already have the file open and is
            ' responsible for closing it. When True, the file is opened and closed around this
            ' single lookup.
            If bAbrirFichero Then
                Err = CType(AbrirFichero(True, System.IO.FileMode.OpenOrCreate), CErrorDesc)
                If Err.IsError Then Return Err
            End If
            m_BusquedaCodigo.Valor = Codigo
            ' The binary search fills dr through ByRef, and its error object reports the outcome.
            ' Searching only works because rows are stored in code order.
            Err = CType(BusquedaDicotomica(m_BusquedaCodigo, dr), CErrorDesc)

        Catch ex As Exception
            Err.Publish(ex, strNameSub)
        Finally
            If bAbrirFichero Then Me.CerrarFichero()
        End Try
        Return Err
    End Function
#End Region

End Class
End Namespace
