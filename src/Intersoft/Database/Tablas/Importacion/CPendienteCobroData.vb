' Handles the pending-collections import file as fixed-width records and returns every record of
' one client. Inicializar sets seven columns, the record size, a clustered index and a field
' search bound to column 0, the client code. BuscarPorCodigo and the public Inicializado both set
' that search's Valor before each use. BuscarPorCodigo uses it to fetch all matches, and
' Inicializado uses it to place sample rows by client.
Option Explicit On 

Imports System.IO
Imports PocketPC.Intersoft.Database.Busqueda
Imports PocketPC.Intersoft.Preventa.Config
Imports PocketPC.Intersoft.Errors

Namespace Intersoft.Database.Tablas.Importacion
    Public Class CPendienteCobroData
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

        ''' <summary>
        ''' Shared defaults for the parameterless constructor; NombreFichero hands the base name to
        ''' CConfigDir.NombreFichero.
        ''' </summary>
        Protected Shared m_ExtensionFichero As String = "DAT"
        Protected Shared m_NombreFichero As String = "PEN"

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
        ''' Widths are 10, 10, 10, 1, 10, 8 and 8 from offset 0, so a record is 57 characters.
        ''' Column 1 holds a DateTime in 10 characters, and the two trailing decimals take 8
        ''' characters each.
        ''' </summary>
        Private Sub Inicializar()

            ReDim m_Columnas(7)
            m_Columnas(0) = New CFileColumn(0, 0, 10, DbType.String, True, , CFileColumn.eAlineacion.Derecha)
            m_Columnas(1) = New CFileColumn(1, 10, 10, DbType.DateTime, True, , CFileColumn.eAlineacion.Izquierda)
            m_Columnas(2) = New CFileColumn(2, 20, 10, DbType.String, True, , CFileColumn.eAlineacion.Izquierda)
            m_Columnas(3) = New CFileColumn(3, 30, 1, DbType.String, True, , CFileColumn.eAlineacion.Izquierda)
            m_Columnas(4) = New CFileColumn(4, 31, 10, DbType.String, False, , CFileColumn.eAlineacion.Izquierda)
            m_Columnas(5) = New CFileColumn(5, 41, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(6) = New CFileColumn(6, 49, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)

            TamanoRegistro(m_TamanoReg)
            ReDim m_DBIndex(1)
            m_DBIndex(0) = New CClusteredIndex(Me)

            ' The key is the client code alone, a single field rather than a joined text key. Many
            ' records of one client therefore share a key, and a search returns all of them.
            m_BusquedaCodigo = New CBusquedaCampo(Me.m_Columnas(0))

        End Sub

        ''' <summary>
        ''' Members follow the column numbers set in Inicializar, from c_COD_CLIENTE at 0 to
        ''' c_PENDIENTE at 6.
        ''' </summary>
        Public Enum CampoIndex
            c_COD_CLIENTE
            c_FECHA
            c_NUM_NOTA
            c_COD_TIPO_NOTA
            c_REMESA
            c_IMPORTE
            c_PENDIENTE
        End Enum

        Protected m_BusquedaCodigo As CBusquedaCampo

        'sirve para rellenar los ficheros con datos
        'reales para las pruebas
        Public Function Inicializado() As IErrorDesc

            ' Three records are written for client "10" with note numbers "1234", "1235" and
            ' "1236", reusing one row object and setting Valor from column 0 before each insert.
            Dim Err As New CErrorDesc

            Dim dr As CFileRow

            Const cFuncionName As String = "CCargaData::Inicializado()"

            Try
                Err = CrearFileRow(dr)
                If Err.IsError Then
                    Return Err
                End If

                Err = AbrirFichero(True, FileMode.OpenOrCreate)
                If Err.IsError Then
                    Return Err
                End If

                dr.Value(0) = "10"
                dr.Value(1) = Date.Now
                dr.Value(2) = "1234"
                dr.Value(3) = "1"
                dr.Value(4) = ""
                dr.Value(5) = 234.28D
                dr.Value(6) = 123.14D

                m_BusquedaCodigo.Valor = dr.Value(0)
                'establece el IndexKey
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, True)
                ' Returning inside the Try still runs the Finally, so the file is closed on this
                ' path too.
                If Err.IsError Then
                    Return Err
                End If

                dr.Value(0) = "10"
                dr.Value(1) = Date.Now
                dr.Value(2) = "1235"
                dr.Value(3) = "1"
                dr.Value(4) = ""
                dr.Value(5) = 562.78D
                dr.Value(6) = 329.21D

                m_BusquedaCodigo.Valor = dr.Value(0)
                'establece el IndexKey
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, True)
                If Err.IsError Then
                    Return Err
                End If

                dr.Value(0) = "10"
                dr.Value(1) = Date.Now
                dr.Value(2) = "1236"
                dr.Value(3) = "1"
                dr.Value(4) = ""
                dr.Value(5) = 193.23D
                dr.Value(6) = 78.43D

                m_BusquedaCodigo.Valor = dr.Value(0)
                'establece el IndexKey
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, True)
                If Err.IsError Then
                    Return Err
                End If

            Catch e As Exception
                Err.Publish(e, cFuncionName)
            Finally
                CerrarFichero()
            End Try

            Return Err

        End Function


        ''' <summary>
        ''' Example: CodCliente "10" matches all three sample records. The file is opened and closed
        ''' only when bAbrirFichero is True; otherwise the method relies on the state the caller set
        ''' up. The result of BuscarTodos is returned unchanged.
        ''' </summary>
        Public Function BuscarPorCodigo(ByVal CodCliente As String, ByRef drs As CFileRows, Optional ByVal bAbrirFichero As Boolean = False) As IErrorDesc

            Dim Err As New CErrorDesc

            If bAbrirFichero Then
                Err = AbrirFichero(True, FileMode.OpenOrCreate)
                If Err.IsError Then
                    Return Err
                End If
            End If

            m_BusquedaCodigo.Valor = CodCliente

            Err = m_DBIndex(0).BuscarTodos(m_BusquedaCodigo, drs)

            If bAbrirFichero Then
                CerrarFichero()
            End If

            Return Err

        End Function

    End Class
End Namespace
