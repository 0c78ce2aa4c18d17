' Handles the special-price import file as fixed-width records keyed by a one-character type and
' two codes, and fetches the first record for a given combination. Inicializar lays out seven
' columns, the record size, a clustered index and a text key over the first three columns.
' BuscarPorCodigo fills that key and asks the index for its first match.
Option Strict Off
Option Explicit On

Imports PocketPC.Intersoft.Database.Busqueda
Imports PocketPC.Intersoft.Preventa.Config
Imports PocketPC.Intersoft.Errors

Namespace Intersoft.Database.Tablas.Importacion
    Public Class CPrecioEspecialData
        Inherits CFileTable
        'usado en la transferencia de datos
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
        Protected Shared m_NombreFichero As String = "PRE"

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
        ''' Widths are 1, 10, 18, 7, 7, 5 and 5 from offset 0, so a record is 53 characters. The
        ''' search key spans the first three columns: 1 + 10 + 18 = 29 characters.
        ''' </summary>
        Private Sub Inicializar()

            ReDim m_Columnas(7)
            m_Columnas(0) = New CFileColumn(0, 0, 1, DbType.String, True, "1", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(1) = New CFileColumn(1, 1, 10, DbType.String, True, , CFileColumn.eAlineacion.Derecha)
            m_Columnas(2) = New CFileColumn(2, 11, 18, DbType.String, True, , CFileColumn.eAlineacion.Derecha)
            m_Columnas(3) = New CFileColumn(3, 29, 7, DbType.Decimal, True, , CFileColumn.eAlineacion.Derecha)
            m_Columnas(4) = New CFileColumn(4, 36, 7, DbType.Decimal, True, , CFileColumn.eAlineacion.Derecha)
            m_Columnas(5) = New CFileColumn(5, 43, 5, DbType.Decimal, True, , CFileColumn.eAlineacion.Derecha)
            m_Columnas(6) = New CFileColumn(6, 48, 5, DbType.Decimal, True, , CFileColumn.eAlineacion.Derecha)

            TamanoRegistro(m_TamanoReg)
            ReDim m_DBIndex(1)
            m_DBIndex(0) = New CClusteredIndex(Me)

            'inicializar los objetos para la busqueda
            m_BusquedaCodigo = New CBusquedaTexto(0, m_Columnas(0).Ancho + m_Columnas(1).Ancho + m_Columnas(2).Ancho)

        End Sub

        'sirve para rellenar los ficheros con datos
        'reales para las pruebas
        Private Function Inicializado() As IErrorDesc

            ' The Try holds no statements, so the method writes nothing; it closes the file and
            ' returns the new CErrorDesc.
            Dim Err As New CErrorDesc

            Const cFuncionName As String = "CArticuloData::Inicializado()"

            Try

            Catch e As Exception
                Err.Publish(e, cFuncionName)
            Finally
                CerrarFichero()
            End Try

            Return Err

        End Function

        ''' <summary>
        ''' Members follow the column numbers set in Inicializar, from c_TIPO at 0 to c_DESC_3 at 6.
        ''' </summary>
        Public Enum CampoIndex
            c_TIPO
            c_CODIGO_1
            c_CODIGO_2
            c_PRECIO
            c_DESC_1
            c_DESC_2
            c_DESC_3
        End Enum

        Protected m_BusquedaCodigo As CBusquedaTexto

        ''' <summary>
        ''' Example: Tipo 1, Codigo1 "10" and Codigo2 "34" are formatted to widths 1, 10 and 18 and
        ''' joined into the 29-character key. The method does not open or close the file itself.
        ''' BuscarPrimero fills dr with the first match only, and its result is returned as it
        ''' comes.
        ''' </summary>
        Public Function BuscarPorCodigo(ByVal Tipo As Integer, ByVal Codigo1 As String, ByVal Codigo2 As String, ByRef dr As CFileRow) As IErrorDesc

            Dim Err As New CErrorDesc

            m_BusquedaCodigo.TextoABuscar = m_Columnas(0).FormatToString(Tipo) & m_Columnas(1).FormatToString(Codigo1) & _
                                            m_Columnas(2).FormatToString(Codigo2)

            Err = m_DBIndex(0).BuscarPrimero(m_BusquedaCodigo, dr)

            Return Err

        End Function

    End Class

End Namespace
