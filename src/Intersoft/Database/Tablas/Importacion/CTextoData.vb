' Maps a fixed-width table of text lines keyed by a code, where one code can own several lines.
' Building the object defines the two columns and a clustered index. When no file exists at the
' table's path, it seeds one immediately and throws if seeding fails. BuscarPorCodigo returns
' every line for a code through the index, so callers get a CFileRows collection rather than a
' single row. The seed writes two lines under code "1" and two under code "2" by sorted insertion.
Imports System.IO
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Preventa.Config
Imports PocketPC.Intersoft.Database.Busqueda

Namespace Intersoft.Database.Tablas.Importacion
    Public Class CTextoData
        Inherits CFileTable

#Region " Declaraciones Constantes y Variables "

        ''' <summary>
        ''' These values also serve as the slots in m_Columnas, and column 0 is the code the search
        ''' object is built on.
        ''' </summary>
        Public Enum CampoIndex
            c_CODIGO = 0
            c_TEXTO = 1
        End Enum
        Protected m_BusquedaCodigo As CBusquedaCampo
#End Region

#Region " Propiedades "
        Protected Shared m_ExtensionFichero As String = "DAT"
        Protected Shared m_NombreFichero As String = "TEX"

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
            Dim ed As New CErrorDesc

            'Creamos las columnas de la tabla
            ReDim m_Columnas(2)
            ' The code column sits at 0 for 10 and is right-aligned; the text column sits at 10
            ' for 60. A line therefore holds up to 60 characters, and the layout totals 70.
            m_Columnas(CampoIndex.c_CODIGO) = New CFileColumn(CampoIndex.c_CODIGO, 0, 10, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_TEXTO) = New CFileColumn(CampoIndex.c_TEXTO, 10, 60, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)

            TamanoRegistro(m_TamanoReg)

            ReDim m_DBIndex(1)
            m_DBIndex(0) = New CClusteredIndex(Me)

            'Declarar los índices, con el campo sobre el que va a buscar.
            m_BusquedaCodigo = New CBusquedaCampo(m_Columnas(0))

            ' Seeding runs from the constructor only when the file is absent, so an existing file
            ' is not re-seeded here. A seeding error is raised as an Exception, which makes
            ' construction itself fail.
            If Not System.IO.File.Exists(Me.Ruta) Then
                ed = Inicializado()
                If ed.IsError Then Throw New Exception(ed.ToString)
            End If
        End Sub

        Private Function Inicializado() As IErrorDesc
            Dim rw As CFileRow
            Dim ed As New CErrorDesc
            Dim strNombreSP As String = "CTextoData::Inicializado()"

            Try
                ed = AbrirFichero(True, FileMode.OpenOrCreate)
                ' An early Return from here on still runs the Finally, which closes the file
                ' opened above.
                If ed.IsError Then Return ed

                ed = CrearFileRow(rw)
                If ed.IsError Then Return ed

                rw(CampoIndex.c_CODIGO) = "1"
                rw(CampoIndex.c_TEXTO) = "Una observacion de linea"
                m_BusquedaCodigo.Valor = "1"
                ' Each code gets two rows here, and these inserts pass True where the
                ' one-row-per-code seeds in the other tables pass False.
                ed = InsertarOrdenado(rw, m_BusquedaCodigo, True)
                If ed.IsError Then Return ed

                rw(CampoIndex.c_CODIGO) = "1"
                rw(CampoIndex.c_TEXTO) = "Otra observacion de linea"
                m_BusquedaCodigo.Valor = "1"
                ed = InsertarOrdenado(rw, m_BusquedaCodigo, True)
                If ed.IsError Then Return ed

                rw(CampoIndex.c_CODIGO) = "2"
                rw(CampoIndex.c_TEXTO) = "Una observacion de cabecera"
                m_BusquedaCodigo.Valor = "2"
                ed = InsertarOrdenado(rw, m_BusquedaCodigo, True)
                If ed.IsError Then Return ed

                rw(CampoIndex.c_CODIGO) = "2"
                rw(CampoIndex.c_TEXTO) = "Otra observacion de cabecera"
                m_BusquedaCodigo.Valor = "2"
                ed = InsertarOrdenado(rw, m_BusquedaCodigo, True)
                If ed.IsError Then Return ed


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
        ''' Returns every line stored under Codigo in drs through BuscarTodos; with the seeded data,
        ''' code "2" yields two rows. With bAbrirFichero, the file is opened and closed around the
        ''' search; otherwise it must already be open. A failed open returns before drs is touched.
        ''' </summary>
        Public Function BuscarPorCodigo(ByVal Codigo As String, ByRef drs As CFileRows, _
                Optional ByVal bAbrirFichero As Boolean = False) As IErrorDesc
            Dim ed As New CErrorDesc

            If bAbrirFichero Then
                ed = AbrirFichero(True, FileMode.OpenOrCreate)
                If ed.IsError Then Return ed
            End If

            m_BusquedaCodigo.Valor = Codigo
            ed = m_DBIndex(0).BuscarTodos(m_BusquedaCodigo, drs)

            If bAbrirFichero Then CerrarFichero()

            Return ed
        End Function

#End Region

    End Class
End Namespace
