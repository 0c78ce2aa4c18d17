' Describes a fixed-width offer file and looks offers up by a composite key. Inicializar lays out
' each column's position and width, builds one clustered index, and builds a text search over the
' leading type column and the two code columns. Both lookups format their key values through those
' same columns, so the search text lines up with the stored characters, and then run it through
' the index. One overload gathers every match and keeps those whose date range covers a given
' date; the other steps through matches one at a time. Failures come back through the returned
' IErrorDesc instead of being thrown.
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Busqueda
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Preventa.Config

Namespace Intersoft.Database.Tablas.Importacion
    Public Class COfertaData
        Inherits CFileTable

#Region "Campos de la tabla"
        ''' <summary>
        ''' Each value is both the slot filled in m_Columnas and the column id passed to
        ''' CFileColumn, so the numbering must match the slots set up in Inicializar.
        ''' </summary>
        Public Enum CampoIndex
            c_TIPO = 0
            c_CODIGO_1 = 1
            c_CODIGO_2 = 2
            c_PRECIO = 3

            c_DESC_1 = 4
            c_DESC_2 = 5
            c_DESC_3 = 6
            c_REGALO_1 = 7
            c_REGALO_2 = 8

            c_COD_ARTICULO_REGALO = 9

            'Las condiciones de ventas
            c_FECHA_INICIO = 10
            c_FECHA_FIN = 11
            c_ACUMULADO = 12
            c_MINIMO = 13
            c_MAXIMO = 14
        End Enum
#End Region

#Region "Atributos"
        ''' <summary>
        ''' Both BuscarPorCodigo overloads share this search and overwrite its TextoABuscar on every
        ''' call, so it always holds the key of the most recent lookup.
        ''' </summary>
        Protected m_BusquedaCodigo As CBusquedaTexto

        ''' <summary>
        ''' The parameterless constructor combines these with Directorio and NombreFichero to locate
        ''' the table's file.
        ''' </summary>
        Protected Shared m_ExtensionFichero As String = "DAT"
        Protected Shared m_NombreFichero As String = "OFE"
#End Region

#Region "Propiedades"
        Public Overloads Shared ReadOnly Property Directorio() As String
            Get
                Return CTablasImportacion.Dir
            End Get
        End Property

        Public Overloads Shared ReadOnly Property NombreFichero() As String
            Get
                ' The base name goes through CConfigDir.NombreFichero, so the actual file name
                ' comes from configuration rather than from this constant alone.
                Return CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get
        End Property

#End Region

#Region "Constructor"
        ''' <summary>
        ''' Uses the same column layout as the default constructor but over an explicitly named
        ''' file.
        ''' </summary>
        Sub New(ByVal strDir As String, ByVal strFichero As String, ByVal strExtension As String)
            MyBase.New(strDir, strFichero, strExtension, False)
            Inicializar()
        End Sub

        Sub New()
            MyBase.New(Directorio(), NombreFichero(), m_ExtensionFichero, False)
            Inicializar()
        End Sub
        Private Sub Inicializar()

            ' The columns are contiguous: each position is the previous position plus its width,
            ' e.g. CODIGO_2 starts at 11 = 1 + 10 and MAXIMO ends at 119 + 7 = 126. Changing any
            ' width means shifting every later position.
            m_Columnas = New CFileColumn(15) {}
            'Columnas
            m_Columnas(CampoIndex.c_TIPO) = New CFileColumn(CampoIndex.c_TIPO, 0, 1, DbType.String, True, "1", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_CODIGO_1) = New CFileColumn(CampoIndex.c_CODIGO_1, 1, 10, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_CODIGO_2) = New CFileColumn(CampoIndex.c_CODIGO_2, 11, 18, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)

            m_Columnas(CampoIndex.c_PRECIO) = New CFileColumn(CampoIndex.c_PRECIO, 29, 7, DbType.Decimal, True, "", CFileColumn.eAlineacion.Derecha)

            m_Columnas(CampoIndex.c_DESC_1) = New CFileColumn(CampoIndex.c_DESC_1, 36, 7, DbType.Decimal, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_DESC_2) = New CFileColumn(CampoIndex.c_DESC_2, 43, 5, DbType.Decimal, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_DESC_3) = New CFileColumn(CampoIndex.c_DESC_3, 48, 5, DbType.Decimal, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_REGALO_1) = New CFileColumn(CampoIndex.c_REGALO_1, 53, 7, DbType.Decimal, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_REGALO_2) = New CFileColumn(CampoIndex.c_REGALO_2, 60, 7, DbType.Decimal, True, "", CFileColumn.eAlineacion.Derecha)

            m_Columnas(CampoIndex.c_COD_ARTICULO_REGALO) = New CFileColumn(CampoIndex.c_COD_ARTICULO_REGALO, 67, 18, DbType.String, False, "", CFileColumn.eAlineacion.Derecha)

            m_Columnas(CampoIndex.c_FECHA_INICIO) = New CFileColumn(CampoIndex.c_FECHA_INICIO, 85, 10, DbType.Date, True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_FECHA_FIN) = New CFileColumn(CampoIndex.c_FECHA_FIN, 95, 10, DbType.Date, True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_ACUMULADO) = New CFileColumn(CampoIndex.c_ACUMULADO, 105, 7, DbType.Decimal, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_MINIMO) = New CFileColumn(CampoIndex.c_MINIMO, 112, 7, DbType.Decimal, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_MAXIMO) = New CFileColumn(CampoIndex.c_MAXIMO, 119, 7, DbType.Decimal, True, "", CFileColumn.eAlineacion.Derecha)

            TamanoRegistro(m_TamanoReg)

            'Indices
            m_DBIndex = New IFileIndexBase(1) {}
            ' The search built below covers 1 + 10 + 18 = 29 characters starting at TIPO's
            ' position, which spans the TIPO, CODIGO_1 and CODIGO_2 columns together. Both lookups
            ' run it through this single clustered index at m_DBIndex(0).
            m_DBIndex(0) = New CClusteredIndex(Me)

            'Cargar busquedas
            m_BusquedaCodigo = New CBusquedaTexto(m_Columnas(CampoIndex.c_TIPO).Posicion, _
                                                  m_Columnas(CampoIndex.c_TIPO).Ancho + _
                                                  m_Columnas(CampoIndex.c_CODIGO_1).Ancho + _
                                                  m_Columnas(CampoIndex.c_CODIGO_2).Ancho)
        End Sub
#End Region

#Region "Buscar"
        ''' <summary>
        ''' Returns in drs every offer whose key matches Tipo, Codigo1 and Codigo2 and whose start
        ''' and end dates bracket Fecha. drs is replaced by a new collection, so rows from an
        ''' earlier call never mix into the result.
        ''' </summary>
        Public Function BuscarPorCodigo(ByVal Tipo As Integer, ByVal Codigo1 As String, ByVal Codigo2 As String, ByVal Fecha As Date, _
                                        ByRef drs As CFileRows) As IErrorDesc
            Dim lError As New CErrorDesc
            Dim dr As CFileRow
            Dim drRes As CFileRows

            Dim strFunctionName As String = "COfertaData::BuscarPorCodigo(" & _
                                            Tipo & ", " & Codigo1 & ", " & Codigo2 & ", " & _
                                            Fecha.ToString & ")"
            Try
                If Not drs Is Nothing Then
                    drs = Nothing
                End If

                drs = New CFileRows
                ' Each part is formatted by its own column so the joined text has the widths and
                ' alignment of the stored key, e.g. the one TIPO character followed by the
                ' right-aligned CODIGO_1 and CODIGO_2 texts.
                m_BusquedaCodigo.TextoABuscar = m_Columnas(CampoIndex.c_TIPO).FormatToString(Tipo) & _
                                                m_Columnas(CampoIndex.c_CODIGO_1).FormatToString(Codigo1) & _
                                                m_Columnas(CampoIndex.c_CODIGO_2).FormatToString(Codigo2)

                ' The index returns every row with this key; the date check happens afterwards, in
                ' memory.
                lError = m_DBIndex(0).BuscarTodos(m_BusquedaCodigo, drRes)

                For Each dr In drRes
                    ' Both bounds are inclusive, so an offer whose end date equals Fecha is still
                    ' kept.
                    If dr.Value(CampoIndex.c_FECHA_INICIO) <= Fecha And dr.Value(CampoIndex.c_FECHA_FIN) >= Fecha Then
                        drs.Agregar(dr)
                    End If
                Next

            Catch ex As Exception
                lError.Publish(ex, strFunctionName)
            End Try

            Return lError
        End Function

        ''' <summary>
        ''' Walks offers with this key one at a time: call with BuscarPrimero True for the first
        ''' match, then with False for each next one. The key is rebuilt on every call, so the same
        ''' three values must be passed on each step.
        ''' </summary>
        Public Function BuscarPorCodigo(ByVal Tipo As Integer, ByVal Codigo1 As String, ByVal Codigo2 As String, _
                                        ByRef dr As CFileRow, _
                                        ByVal BuscarPrimero As Boolean) As IErrorDesc
            Dim lError As New CErrorDesc

            Dim strFunctionName As String = "COfertaData::BuscarPorCodigo(" & _
                                            Tipo & ", " & Codigo1 & ", " & Codigo2 & ")"
            Try
                m_BusquedaCodigo.TextoABuscar = _
                    m_Columnas(CampoIndex.c_TIPO).FormatToString(Tipo) & _
                    m_Columnas(CampoIndex.c_CODIGO_1).FormatToString(Codigo1) & _
                    m_Columnas(CampoIndex.c_CODIGO_2).FormatToString(Codigo2)

                If BuscarPrimero Then
                    lError = m_DBIndex(0).BuscarPrimero(m_BusquedaCodigo, dr)
                Else
                    lError = m_DBIndex(0).BuscarSiguiente(m_BusquedaCodigo, dr)
                End If
            Catch ex As Exception
                lError.Publish(ex, strFunctionName)
            End Try

            Return lError
        End Function

#End Region

    End Class



End Namespace
