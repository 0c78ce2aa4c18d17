' Keeps the list of visit incident types, a two-character code and a short description, in a
' fixed-width configuration file. The constructor defines the two columns, a clustered index and a
' code search object, and creates the file through Inicializado when it is absent. Inicializado
' seeds five types with descriptions in the active language, and BuscarPorCodigo finds one by code
' with a binary search.
Option Strict On
Option Explicit On

Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Busqueda
Imports PocketPC.Intersoft.Database.Tablas.Configuracion
Imports PocketPC.Intersoft.Preventa.Config
Imports PocketPC.Intersoft.Tools


Namespace Intersoft.Database.Tablas.Configuracion
Public Class CTipoIncidenciasData
    Inherits CFileTable
    ''' <summary>
    ''' Field positions; they must match the order of the columns built in the constructor.
    ''' </summary>
    Public Enum CampoIndex
        c_CODIGO = 0
        c_DESCRIPCION
    End Enum

#Region "Constantes privadas"
    Protected m_BusquedaCodigo As CBusquedaCampo
    Protected Shared m_ExtensionFichero As String = "CFG"
    Protected Shared m_NombreFichero As String = "INC"
#End Region

#Region "Propiedades y Metodos de Clase Estatica"
    ''' <summary>
    ''' The directory comes from CTablasConfiguracion and the file name from CConfigDir, unlike the
    ''' company table, which uses the application directory.
    ''' </summary>
    Public Shared ReadOnly Property Directorio() As String
        Get
            Return CTablasConfiguracion.Dir
        End Get
    End Property
    Public Shared ReadOnly Property NombreFichero() As String
        Get
            Return CConfigDir.NombreFichero(m_NombreFichero, False)
        End Get
    End Property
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
        MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, False)
        Dim Err As New CErrorDesc
        'Inicializamos columnas del DataSet
        ReDim m_Columnas(2)
        ' The code takes characters 0–1 and the description 2–16, for a 17-character record.
        m_Columnas(0) = _
            New CFileColumn(CampoIndex.c_CODIGO, 0, 2, DbType.String, _
                            True, "", CFileColumn.eAlineacion.Derecha)
        m_Columnas(1) = _
            New CFileColumn(CampoIndex.c_DESCRIPCION, 2, 15, DbType.String, _
                            False, "", CFileColumn.eAlineacion.Izquierda)

        Call TamanoRegistro(m_TamanoReg)

        'Inicializamos Clausulas
        ReDim m_DBIndex(1)
        m_DBIndex(CFileIndexBase.eTipoIndice.Clusterizado) = _
           New CClusteredIndex(Me)

        ' The shared search object is repointed to each new code before every insert and lookup.
        m_BusquedaCodigo = _
            New CBusquedaCampo(m_Columnas(CampoIndex.c_CODIGO))

        ' Seeding happens once, when the file does not exist. A seeding error makes the
        ' constructor throw.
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
            Err = CType(AbrirFichero(True, System.IO.FileMode.OpenOrCreate), CErrorDesc)
            If Err.IsError Then Return Err
            Err = CType(CrearFileRow(dr), CErrorDesc)
            If Err.IsError Then
                Me.CerrarFichero()
                Return Err
            End If
            'Meter tralero de datos 
            dr.Value(CampoIndex.c_CODIGO) = "01"
            ' Descriptions pass through CIdiomaData.TRANS, so the stored text depends on the
            ' language active when the file is first created. It does not change later if the
            ' language changes.
            dr.Value(CampoIndex.c_DESCRIPCION) = CIdiomaData.TRANS("Cerrado")
            m_BusquedaCodigo.Valor = dr.Value(CampoIndex.c_CODIGO)

            ' Codes are inserted in ascending order "01" to "05", so each ordered insert keeps the
            ' file sorted for BuscarPorCodigo.
            Err = CType(InsertarOrdenado(dr, m_BusquedaCodigo, False), CErrorDesc)
            If Err.IsError Then
                Me.CerrarFichero()
                Return Err
            End If

            dr.Value(CampoIndex.c_CODIGO) = "02"
            dr.Value(CampoIndex.c_DESCRIPCION) = CIdiomaData.TRANS("No Compra")
            m_BusquedaCodigo.Valor = dr.Value(CampoIndex.c_CODIGO)

            Err = CType(InsertarOrdenado(dr, m_BusquedaCodigo, False), CErrorDesc)
            If Err.IsError Then
                Me.CerrarFichero()
                Return Err
            End If

            dr.Value(CampoIndex.c_CODIGO) = "03"
            dr.Value(CampoIndex.c_DESCRIPCION) = CIdiomaData.TRANS("Ausente")
            m_BusquedaCodigo.Valor = dr.Value(CampoIndex.c_CODIGO)

            Err = CType(InsertarOrdenado(dr, m_BusquedaCodigo, False), CErrorDesc)
            If Err.IsError Then
                Me.CerrarFichero()
                Return Err
            End If

            dr.Value(CampoIndex.c_CODIGO) = "04"
            dr.Value(CampoIndex.c_DESCRIPCION) = CIdiomaData.TRANS("Lleno")
            m_BusquedaCodigo.Valor = dr.Value(CampoIndex.c_CODIGO)

            Err = CType(InsertarOrdenado(dr, m_BusquedaCodigo, False), CErrorDesc)
            If Err.IsError Then
                Me.CerrarFichero()
                Return Err
            End If

            dr.Value(CampoIndex.c_CODIGO) = "05"
            dr.Value(CampoIndex.c_DESCRIPCION) = CIdiomaData.TRANS("Ocupado")
            m_BusquedaCodigo.Valor = dr.Value(CampoIndex.c_CODIGO)

            Err = CType(InsertarOrdenado(dr, m_BusquedaCodigo, False), CErrorDesc)
            If Err.IsError Then
                Me.CerrarFichero()
                Return Err
            End If

        Catch ex As Exception
            ' An exception during seeding is published into Err and returned. The constructor then
            ' turns it into a thrown exception.
            Err.Publish(ex, strNameSub)
        Finally
            Me.CerrarFichero()
        End Try
        Return Err
    End Function
    '--------------------------------------------------------------------------
    ' Metodo que busca un registro sobre la tabla
    ' los parametros son:
    ' - Codigo de la Incidencia
    ' - DataRow que recibe los datos en alta resolución
    ' - Indicador de apertura del fichero (Optional)
    '--------------------------------------------------------------------------
    Public Function BuscarPorCodigo(ByVal Codigo As String, _
                ByRef dr As CFileRow, _
                Optional ByVal bAbrirFichero As Boolean = False) As IErrorDesc
        Dim Err As New CErrorDesc
        Dim strNameSub As String = "CFormaPagoData::BuscarPorCodigo('" & Codigo & "')"
        Try
            ' If bAbrirFichero is False, the file must already be open. If True, it is opened and
            ' closed around this lookup only.
            If bAbrirFichero Then
                Err = CType(AbrirFichero(True, System.IO.FileMode.OpenOrCreate), CErrorDesc)
                If Err.IsError Then Return Err
            End If
            m_BusquedaCodigo.Valor = Codigo
            ' The found row comes back in dr; Err tells whether the search succeeded.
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
