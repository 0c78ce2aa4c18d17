' Describes the route file as a fixed-width table of three string columns (route code, day and
' client code) with one clustered index. BuscarExtremoDeRuta uses that index to return the first
' or last row carrying a given route code, and it works only on a file the caller has already
' opened. Inicializado fills the file with sample routes by appending rows in route order rather
' than by sorted insertion.
Imports System.IO
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Preventa.Config
Imports PocketPC.Intersoft.Database.Busqueda

Namespace Intersoft.Database.Tablas.Importacion
    Public Class CRutaData
        Inherits CFileTable

#Region " Declaraciones Constantes y Variables "

        ''' <summary>
        ''' These values line up with the raw slots 0 to 2 that Inicializar uses in m_Columnas, so
        ''' renumbering them would break that match.
        ''' </summary>
        Public Enum CampoIndex
            c_CODIGO = 0
            c_DIA = 1
            c_COD_CLIENTE = 2
        End Enum

#End Region

#Region " Propiedades "
        Protected Shared m_ExtensionFichero As String = "DAT"
        Protected Shared m_NombreFichero As String = "RUT"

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
            ReDim m_Columnas(3)
            ' The columns run back to back: route code at 0 for 3, day at 3 for 1, and client code
            ' at 4 for 10, giving 14 characters of field data.
            m_Columnas(0) = New CFileColumn(0, 0, 3, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(1) = New CFileColumn(1, 3, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(2) = New CFileColumn(2, 4, 10, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)

            TamanoRegistro(m_TamanoReg)

            ReDim m_DBIndex(1)
            m_DBIndex(0) = New CClusteredIndex(Me)
        End Sub

        Private Function Inicializado() As IErrorDesc
            Dim rw As CFileRow
            Dim ed As New CErrorDesc
            Dim strNombreSP As String = "CRutaData::Inicializado()"

            Try
                ed = AbrirFichero(True, FileMode.OpenOrCreate)
                If ed.MsgBoxError() Then Return ed

                ed = CrearFileRow(rw)
                If ed.MsgBoxError() Then Return ed

                ' Appends route "001" with client codes 0, 10 and so on up to 5000 (501 rows),
                ' then route "002" with 5000 to 10000 (another 501). Every "001" row precedes
                ' every "002" row, so plain appends keep the file grouped by route without
                ' InsertarOrdenado. Client 5000 appears under both routes.
                For x As Integer = 0 To 5000 Step 10
                    rw(CampoIndex.c_CODIGO) = "001"
                    rw(CampoIndex.c_DIA) = "1"
                    rw(CampoIndex.c_COD_CLIENTE) = x.ToString
                    ed = AgregarAlFinal(rw)
                    If ed.MsgBoxError() Then Return ed
                Next

                For x As Integer = 5000 To 10000 Step 10
                    rw(CampoIndex.c_CODIGO) = "002"
                    rw(CampoIndex.c_DIA) = "1"
                    rw(CampoIndex.c_COD_CLIENTE) = x.ToString
                    ed = AgregarAlFinal(rw)
                    If ed.MsgBoxError() Then Return ed
                Next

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
        ''' Returns in dr the first row of route CodRuta when bPrimero is True, otherwise the last.
        ''' The file must already be open, or the assertion returns its error before any search.
        ''' With the seeded data, route "002" with bPrimero False gives the row for client 10000.
        ''' </summary>
        Public Function BuscarExtremoDeRuta(ByVal CodRuta As String, _
                ByRef dr As CFileRow, Optional ByVal bPrimero As Boolean = True) As IErrorDesc
            Dim ed As New CErrorDesc
            ' Carries both arguments so that a published exception shows which route and which end
            ' were requested; the Boolean concatenates as True or False.
            Dim strNombreSP As String = "CRutaData::BuscarExtremoDeRuta('" & CodRuta & "', '" & bPrimero & "')"
            If ed.NotAssert(Me.EstaAbierto, "Me.EstaAbierto = True", strNombreSP) Then Return ed

            Try
                Dim col As CFileColumn
                col = m_Columnas(CampoIndex.c_CODIGO)
                Dim objBusqueda As New CBusquedaCampo(col)
                ' The raw code goes through the code column's StringToFormat before the search, so
                ' the value compared is in that column's own format rather than as the caller
                ' typed it.
                objBusqueda.Valor = col.StringToFormat(CodRuta, True)

                If bPrimero Then
                    ed = m_DBIndex(0).BuscarPrimero(objBusqueda, dr)
                Else
                    ed = m_DBIndex(0).BuscarUltimo(objBusqueda, dr)
                End If

            Catch ex As Exception
                ed.Publish(ex, strNombreSP)
            End Try

            Return ed
        End Function

#End Region

    End Class
End Namespace
