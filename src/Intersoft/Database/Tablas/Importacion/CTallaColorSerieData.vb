' Represents one of three series tables that share one layout: a right-aligned code, a
' description, an integer value and a reserved column. Each is stored in a file whose base name
' ends in the series number. Construction fixes the series, builds the columns and a clustered
' index, and creates a search object on the code column. BuscarPorCodigo, ObjetoBusqueda and
' Inicializado all work on that one search object. Inicializado seeds series 1 with colours
' carrying their ARGB values and series 2 with size letters, writing each row by sorted insertion.
Imports System.IO
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Preventa.Config
Imports PocketPC.Intersoft.Database.Busqueda

Namespace Intersoft.Database.Tablas.Importacion
    Public Class CTallaColorSerieData
        Inherits CFileTable

#Region " Declaraciones Constantes y Variables "

        ''' <summary>
        ''' These values are concatenated into the file name, so eSerie2 produces the base name
        ''' "SE2".
        ''' </summary>
        Public Enum eSerie
            eSerie1 = 1
            eSerie2 = 2
            eSerie3 = 3
        End Enum
        ''' <summary>
        ''' Set only in the constructor, and read by NombreFichero and Inicializado. It is still 0
        ''' while the base constructor runs.
        ''' </summary>
        Protected m_eSerie As CTallaColorSerieData.eSerie
        Protected m_BusquedaCodigo As CBusquedaCampo

        ''' <summary>
        ''' These members count from 0 and double as the column slots in m_Columnas.
        ''' </summary>
        Public Enum CampoIndex
            c_CODIGO
            c_DESCRIPCION
            c_VALOR
            c_RESERVADO
        End Enum

#End Region

#Region " Propiedades "

        Protected Shared m_ExtensionFichero As String = "DAT"
        Protected Shared m_NombreFichero As String = "SE"

        Public Shared ReadOnly Property Directorio() As String
            Get
                Return CTablasImportacion.Dir
            End Get
        End Property

        ''' <summary>
        ''' This is an instance property, unlike in the other tables, because the name depends on
        ''' the series. It rebuilds the name from m_eSerie on every read.
        ''' </summary>
        Public ReadOnly Property NombreFichero() As String
            Get
                Return CConfigDir.NombreFichero(m_NombreFichero & m_eSerie, False)
            End Get
        End Property

        ''' <summary>
        ''' Exposes the code search object that BuscarPorCodigo and Inicializado set.
        ''' BuscarPorCodigo overwrites its Valor on every call.
        ''' </summary>
        Public ReadOnly Property ObjetoBusqueda() As CBusquedaCampo
            Get
                Return m_BusquedaCodigo
            End Get
        End Property

#End Region

#Region "Constructor"

        Sub New(ByVal eS As CTallaColorSerieData.eSerie)
            ' The name is built from eS directly because m_eSerie is assigned only after
            ' MyBase.New returns. Reading NombreFichero at this point would use series 0.
            MyBase.New(Directorio, CConfigDir.NombreFichero(m_NombreFichero & eS, False), m_ExtensionFichero, False)
            m_eSerie = eS
            Inicializar()
        End Sub
#End Region

#Region " Metodos "

        Private Sub Inicializar()

            'Creamos las columnas de la tabla
            ReDim m_Columnas(4)
            ' - Codigo
            m_Columnas(CampoIndex.c_CODIGO) = New CFileColumn(CampoIndex.c_CODIGO, _
                                        0, 18, DbType.String, True, "1", CFileColumn.eAlineacion.Derecha)
            ' - Descripcion
            m_Columnas(CampoIndex.c_DESCRIPCION) = New CFileColumn(CampoIndex.c_DESCRIPCION, _
                                        18, 15, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            ' Opaque colours from Color.ToArgb fall between -16777216 and -1, at most nine
            ' characters, so they fit this Int32 column's width of 10.
            m_Columnas(CampoIndex.c_VALOR) = New CFileColumn(CampoIndex.c_VALOR, _
                                        33, 10, DbType.Int32, False, "-1", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_RESERVADO) = New CFileColumn(CampoIndex.c_RESERVADO, _
                                        43, 10, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            ' Called after all four columns are set. They run back to back (0+18=18, 18+15=33,
            ' 33+10=43) and end at 43+10=53.
            Me.TamanoRegistro(m_TamanoReg)
            ReDim m_DBIndex(1)
            ' This is the index BuscarPorCodigo searches; the search object built next is tied to
            ' the code column.
            m_DBIndex(0) = New CClusteredIndex(Me)
            'Declarar los índices, con el campo sobre el que va a buscar.
            m_BusquedaCodigo = New CBusquedaCampo(Me.m_Columnas(CampoIndex.c_CODIGO))
        End Sub

        Private Function Inicializado() As IErrorDesc
            Dim rw As CFileRow
            Dim ed As New CErrorDesc
            Dim strNombreSP As String = "CArticuloData::Inicializado()"

            Try
                ' The row is created before the file opens. A failure at either step returns
                ' through the Finally, which closes the file.
                ed = CrearFileRow(rw)
                If ed.IsError Then Return ed

                'Abrir el fichero
                ed = AbrirFichero(True, FileMode.OpenOrCreate)
                If ed.IsError Then Return ed
                ' Only series 1 and 2 receive rows. For eSerie3 no case matches, so the file is
                ' simply opened and closed.
                Select Case m_eSerie
                    Case eSerie.eSerie1
                        rw(CampoIndex.c_CODIGO) = "0001"
                        rw(CampoIndex.c_DESCRIPCION) = "Rojo"
                        ' Stores the colour's ARGB integer. For red that is -65536, because an
                        ' alpha of 255 sets the sign bit.
                        rw(CampoIndex.c_VALOR) = Color.Red.ToArgb
                        ' The key is read back from the row just filled, so the sorted insert uses
                        ' exactly the code written to it.
                        m_BusquedaCodigo.Valor = rw(CampoIndex.c_CODIGO)
                        ed = InsertarOrdenado(rw, m_BusquedaCodigo, False)
                        rw(CampoIndex.c_CODIGO) = "0002"
                        rw(CampoIndex.c_DESCRIPCION) = "Verde"
                        rw(CampoIndex.c_VALOR) = Color.Green.ToArgb
                        m_BusquedaCodigo.Valor = rw(CampoIndex.c_CODIGO)
                        ed = InsertarOrdenado(rw, m_BusquedaCodigo, False)
                        rw(CampoIndex.c_CODIGO) = "0003"
                        rw(CampoIndex.c_DESCRIPCION) = "Azul"
                        rw(CampoIndex.c_VALOR) = Color.Blue.ToArgb
                        m_BusquedaCodigo.Valor = rw(CampoIndex.c_CODIGO)
                        ed = InsertarOrdenado(rw, m_BusquedaCodigo, False)
                        rw(CampoIndex.c_CODIGO) = "0004"
                        rw(CampoIndex.c_DESCRIPCION) = "Amarillo"
                        rw(CampoIndex.c_VALOR) = Color.Yellow.ToArgb
                        m_BusquedaCodigo.Valor = rw(CampoIndex.c_CODIGO)
                        ed = InsertarOrdenado(rw, m_BusquedaCodigo, False)
                        rw(CampoIndex.c_CODIGO) = "0005"
                        rw(CampoIndex.c_DESCRIPCION) = "Naranja"
                        rw(CampoIndex.c_VALOR) = Color.Orange.ToArgb
                        m_BusquedaCodigo.Valor = rw(CampoIndex.c_CODIGO)
                        ed = InsertarOrdenado(rw, m_BusquedaCodigo, False)
                    Case eSerie.eSerie2
                        rw(CampoIndex.c_CODIGO) = "0001"
                        rw(CampoIndex.c_DESCRIPCION) = "P"
                        m_BusquedaCodigo.Valor = rw(CampoIndex.c_CODIGO)
                        ed = InsertarOrdenado(rw, m_BusquedaCodigo, False)
                        rw(CampoIndex.c_CODIGO) = "0002"
                        rw(CampoIndex.c_DESCRIPCION) = "M"
                        m_BusquedaCodigo.Valor = rw(CampoIndex.c_CODIGO)
                        ed = InsertarOrdenado(rw, m_BusquedaCodigo, False)
                        rw(CampoIndex.c_CODIGO) = "0003"
                        rw(CampoIndex.c_DESCRIPCION) = "G"
                        m_BusquedaCodigo.Valor = rw(CampoIndex.c_CODIGO)
                        ed = InsertarOrdenado(rw, m_BusquedaCodigo, False)
                        rw(CampoIndex.c_CODIGO) = "0004"
                        rw(CampoIndex.c_DESCRIPCION) = "X"
                        m_BusquedaCodigo.Valor = rw(CampoIndex.c_CODIGO)
                        ed = InsertarOrdenado(rw, m_BusquedaCodigo, False)
                        rw(CampoIndex.c_CODIGO) = "0005"
                        rw(CampoIndex.c_DESCRIPCION) = "XL"
                        m_BusquedaCodigo.Valor = rw(CampoIndex.c_CODIGO)
                        ed = InsertarOrdenado(rw, m_BusquedaCodigo, False)
                        rw(CampoIndex.c_CODIGO) = "0006"
                        rw(CampoIndex.c_DESCRIPCION) = "XXL"
                        m_BusquedaCodigo.Valor = rw(CampoIndex.c_CODIGO)
                        ed = InsertarOrdenado(rw, m_BusquedaCodigo, False)
                End Select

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
        ''' Finds one code in this series by setting the shared search object and returning the
        ''' first index match in dr. With bAbrirFichero, the file is opened and closed around the
        ''' search; otherwise it must already be open. A failed open returns before dr is touched.
        ''' Anyone holding ObjetoBusqueda sees its Valor change to Codigo.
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
