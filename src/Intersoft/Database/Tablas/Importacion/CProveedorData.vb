' Maps a fixed-width supplier file in the import directory onto a CFileTable. It lays out five
' string columns end to end, works out a record size from them, and builds a clustered index used
' for lookups by code. Both constructors build this layout through Inicializar before the object
' is used. BuscarPorCodigo and Inicializado share the single m_BusquedaCodigo search object and
' set its Valor before each index search or sorted insert, so it holds whatever code the last call
' set. Inicializado writes two sample suppliers by sorted insertion and closes the file on every
' exit.
Imports System.IO
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Preventa.Config
Imports PocketPC.Intersoft.Database.Busqueda

Namespace Intersoft.Database.Tablas.Importacion
    Public Class CProveedorData
        Inherits CFileTable


#Region " Declaraciones Constantes y Variables "

        ''' <summary>
        ''' These values also serve as slots in m_Columnas, so each entry must match the array
        ''' position its column is stored in.
        ''' </summary>
        Public Enum CampoIndex
            c_CODIGO = 0
            c_RAZON_SOCIAL = 1
            c_DIRECCION = 2
            c_POBLACION = 3
            c_CIF = 4
        End Enum

        ''' <summary>
        ''' Search object tied to the code column. It is created once in Inicializar and reused by
        ''' both the lookup and the seeding inserts, and each use overwrites its Valor.
        ''' </summary>
        Protected m_BusquedaCodigo As CBusquedaCampo

#End Region

#Region " Propiedades "

        Protected Shared m_ExtensionFichero As String = "DAT"
        ''' <summary>
        ''' Base name handed to CConfigDir.NombreFichero by the shared NombreFichero property.
        ''' Together with m_ExtensionFichero it names the file that the parameterless constructor
        ''' works on.
        ''' </summary>
        Protected Shared m_NombreFichero As String = "PRO"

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

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Points the same column layout at another directory, name or extension; Inicializar still
        ''' builds the layout either way.
        ''' </summary>
        Sub New(ByVal strDir As String, ByVal strFichero As String, ByVal strExtension As String)
            MyBase.New(strDir, strFichero, strExtension, False)
            Inicializar()
        End Sub

        Sub New()
            MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, False)
            Inicializar()
        End Sub
#End Region

#Region " Metodos "

        Private Sub Inicializar()

            'Creamos las columnas de la tabla
            ReDim m_Columnas(5)
            ' The second and third arguments read as start and width, because each column starts
            ' where the previous one ends: 0+7=7, 7+30=37, 37+30=67, 67+30=97. The tax id column
            ' then ends at 97+14=111.
            m_Columnas(CampoIndex.c_CODIGO) = New CFileColumn(CampoIndex.c_CODIGO, 0, 7, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_RAZON_SOCIAL) = New CFileColumn(CampoIndex.c_RAZON_SOCIAL, 7, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_DIRECCION) = New CFileColumn(CampoIndex.c_DIRECCION, 37, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_POBLACION) = New CFileColumn(CampoIndex.c_POBLACION, 67, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_CIF) = New CFileColumn(CampoIndex.c_CIF, 97, 14, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)

            ' Called only after the columns are filled in; moving it above them would hand
            ' TamanoRegistro an incomplete m_Columnas.
            TamanoRegistro(m_TamanoReg)

            ReDim m_DBIndex(1)
            ' BuscarPorCodigo reaches this index as m_DBIndex(0).
            m_DBIndex(0) = New CClusteredIndex(Me)

            'Declarar los índices, con el campo sobre el que va a buscar.
            m_BusquedaCodigo = New CBusquedaCampo(m_Columnas(CampoIndex.c_CODIGO))
        End Sub

        Private Function Inicializado() As IErrorDesc
            Dim rw As CFileRow
            Dim ed As New CErrorDesc
            Dim strNombreSP As String = "CProveedorData::Inicializado()"

            Try
                ' OpenOrCreate lets seeding start from a missing file. Any early Return below
                ' still runs the Finally, which closes the file.
                ed = AbrirFichero(True, FileMode.OpenOrCreate)
                If ed.MsgBoxError() Then Return ed

                ed = CrearFileRow(rw)
                If ed.MsgBoxError() Then Return ed

                rw(CampoIndex.c_CODIGO) = "1"
                rw(CampoIndex.c_RAZON_SOCIAL) = "Proveedor1"
                rw(CampoIndex.c_DIRECCION) = "Direccion1"
                rw(CampoIndex.c_POBLACION) = "Poblacion1"
                rw(CampoIndex.c_CIF) = "1234567A"
                ' InsertarOrdenado takes its position from the search object, so Valor must match
                ' the code just written into the row.
                m_BusquedaCodigo.Valor = "1"
                ed = InsertarOrdenado(rw, m_BusquedaCodigo, False)
                If ed.MsgBoxError() Then Return ed

                ed = CrearFileRow(rw)
                If ed.MsgBoxError() Then Return ed

                rw(CampoIndex.c_CODIGO) = "2"
                rw(CampoIndex.c_RAZON_SOCIAL) = "Proveedor2"
                rw(CampoIndex.c_DIRECCION) = "Direccion2"
                rw(CampoIndex.c_POBLACION) = "Poblacion2"
                rw(CampoIndex.c_CIF) = "7654321B"
                m_BusquedaCodigo.Valor = "2"
                ed = InsertarOrdenado(rw, m_BusquedaCodigo, False)
                If ed.MsgBoxError() Then Return ed

            Catch ex As Exception
                ed.Publish(ex, strNombreSP)
            Finally
                CerrarFichero()
            End Try

            Inicializado = ed
        End Function


#End Region

#Region " Servicios "

        ''' <summary>
        ''' Looks up one supplier by setting the shared search object to Codigo and returning the
        ''' first index match in dr. With bAbrirFichero True, the file is opened for this call only
        ''' and closed afterwards; with False, the caller must already have it open. A failed open
        ''' returns before the search and leaves dr untouched.
        ''' </summary>
        Public Function BuscarPorCodigo(ByVal Codigo As String, ByRef dr As CFileRow, _
                Optional ByVal bAbrirFichero As Boolean = False) As IErrorDesc
            Dim ed As New CErrorDesc

            If bAbrirFichero Then
                ed = AbrirFichero(True, FileMode.OpenOrCreate)
                If ed.IsError Then Return ed
            End If

            m_BusquedaCodigo.Valor = Codigo
            ed = m_DBIndex(0).BuscarPrimero(m_BusquedaCodigo, dr)

            If bAbrirFichero Then CerrarFichero()

            Return ed
        End Function


#End Region

    End Class
End Namespace
