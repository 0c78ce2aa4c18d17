' Defines two fixed-width lookup tables in the import directory, each with one clustered index and
' a search on its leading key column. The first maps a two-character code to a thirty-character
' name. The second holds six message lines for each ten-character client code, each line being a
' one-character type followed by sixty characters of text. Lookups set the search value and ask
' the index for the first match; BuscarMensaje then joins the lines whose type has its lowest bit
' set, and BuscarMensajeGenerico reuses it with a reserved code. Each class also has a private
' routine that opens the file, writes default rows and closes it again.
Imports System.Text
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Busqueda
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Preventa.Config

Namespace Intersoft.Database.Tablas.Importacion
    ''' <summary>
    ''' Code-to-name table with 32-character records: the right-aligned CODIGO in the first 2
    ''' characters and the left-aligned NOMBRE in the next 30.
    ''' </summary>
    Public Class CImpEspecialesNombresData
        Inherits CFileTable

#Region "Campos de la tabla"
        Public Enum CampoIndex
            c_CODIGO = 0
            c_NOMBRE = 1
        End Enum
#End Region

#Region "Atributos"
        ''' <summary>
        ''' Search on the CODIGO column; BuscarPorCodigo and Inicializado each set its Valor before
        ''' use, so it holds the key of the last operation.
        ''' </summary>
        Protected m_BusquedaCodigo As CBusquedaCampo

        ''' <summary>
        ''' The parameterless constructor combines these with Directorio and NombreFichero to find
        ''' the file.
        ''' </summary>
        Protected Shared m_ExtensionFichero As String = "DAT"
        Protected Shared m_NombreFichero As String = "IMN"
#End Region

#Region "Propiedades"
        Public Overloads Shared ReadOnly Property Directorio() As String
            Get
                Return CTablasImportacion.Dir
            End Get
        End Property

        Public Overloads Shared ReadOnly Property NombreFichero() As String
            Get
                ' The base name goes through CConfigDir.NombreFichero with False, so the
                ' configured name decides the actual file.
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
            MyBase.New(Directorio(), NombreFichero(), m_ExtensionFichero, False)
            Inicializar()
        End Sub
        Private Sub Inicializar()

            m_Columnas = New CFileColumn(2) {}
            'Columnas
            m_Columnas(CampoIndex.c_CODIGO) = New CFileColumn(CampoIndex.c_CODIGO, 0, 2, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_NOMBRE) = New CFileColumn(CampoIndex.c_NOMBRE, 2, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)

            TamanoRegistro(m_TamanoReg)

            'Indices
            m_DBIndex = New IFileIndexBase(1) {}
            ' BuscarPorCodigo searches through this index as m_DBIndex(0).
            m_DBIndex(0) = New CClusteredIndex(Me)

            'Cargar busquedas
            m_BusquedaCodigo = New CBusquedaCampo(m_Columnas(CampoIndex.c_CODIGO))
        End Sub
        ''' <summary>
        ''' Seeds the table with two rows, codes 1 and 2, opening with OpenOrCreate so this also
        ''' works when no file exists yet. One row object is filled and inserted twice, and before
        ''' each insert the search value is set to match that row's code. Every early Return still
        ''' passes through the Finally, so the file is closed on each path.
        ''' </summary>
        Private Function Inicializado() As IErrorDesc
            Dim lError As New CErrorDesc
            Dim strFunctionName As String = "CImpEspecialesData::Inicializado()"

            Try
                lError = AbrirFichero(True, System.IO.FileMode.OpenOrCreate)
                If lError.IsError Then
                    Return lError
                End If

                Dim drNew As CFileRow
                lError = CrearFileRow(drNew)
                If lError.IsError Then
                    Return lError
                End If

                drNew.Value(CampoIndex.c_CODIGO) = "1"
                drNew.Value(CampoIndex.c_NOMBRE) = "Impuesto Porcentual"

                'Insertar el registro
                m_BusquedaCodigo.Valor = "1"
                lError = InsertarOrdenado(drNew, m_BusquedaCodigo, True)
                If lError.IsError Then
                    Return lError
                End If

                drNew.Value(CampoIndex.c_CODIGO) = "2"
                drNew.Value(CampoIndex.c_NOMBRE) = "Impuesto Monetario"

                'Insertar el registro
                m_BusquedaCodigo.Valor = "2"
                lError = InsertarOrdenado(drNew, m_BusquedaCodigo, True)
                If lError.IsError Then
                    Return lError
                End If

            Catch ex As Exception
                lError.Publish(ex, strFunctionName)
            Finally
                CerrarFichero()
            End Try

            Return lError
        End Function
#End Region

#Region "Buscar"
        ''' <summary>
        ''' Finds the first row whose CODIGO matches CodImpEspecial. With bAbrirFichero True the
        ''' method opens the file itself and closes it after the search; with the default False the
        ''' caller must already have it open. Nothing is caught here, so exceptions reach the
        ''' caller.
        ''' </summary>
        Public Function BuscarPorCodigo( _
                                 ByVal CodImpEspecial As String, _
                                 ByRef dr As CFileRow, _
                                 Optional ByVal bAbrirFichero As Boolean = False) _
                                        As IErrorDesc
            Dim lError As New CErrorDesc

            If bAbrirFichero Then
                lError = AbrirFichero(True, System.IO.FileMode.OpenOrCreate)
                If lError.IsError Then
                    Return lError
                End If
            End If

            m_BusquedaCodigo.Valor = CodImpEspecial
            lError = m_DBIndex(0).BuscarPrimero(m_BusquedaCodigo, dr)

            If bAbrirFichero Then
                CerrarFichero()
            End If

            Return lError
        End Function
#End Region

    End Class

    ''' <summary>
    ''' Per-client message table: a ten-character client code followed by six lines of one type
    ''' character and sixty text characters each, giving 10 + 6 × 61 = 376 characters per record.
    ''' </summary>
    Public Class CMensajeData
        Inherits CFileTable

#Region "Campos de la tabla"
        ''' <summary>
        ''' Client code under which the generic message is stored; BuscarMensajeGenerico and
        ''' Inicializado both refer to this constant, so they read and write the same key.
        ''' </summary>
        Private Const c_COD_CLIENTE_MSG_GENERICO As String = "0000000000"
        Public Enum CampoIndex
            c_COD_CLIENTE = 0
            c_TIPO_LINEA1 = 1
            c_TEXTO_LINEA1 = 2
            c_TIPO_LINEA2 = 3
            c_TEXTO_LINEA2 = 4
            c_TIPO_LINEA3 = 5
            c_TEXTO_LINEA3 = 6
            c_TIPO_LINEA4 = 7
            c_TEXTO_LINEA4 = 8
            c_TIPO_LINEA5 = 9
            c_TEXTO_LINEA5 = 10
            c_TIPO_LINEA6 = 11
            c_TEXTO_LINEA6 = 12
        End Enum
#End Region

#Region "Atributos"
        Protected m_BusquedaCodigo As CBusquedaCampo

        Protected Shared m_ExtensionFichero As String = "DAT"
        Protected Shared m_NombreFichero As String = "MEN"
#End Region

#Region "Propiedades"
        Public Overloads Shared ReadOnly Property Directorio() As String
            Get
                Return CTablasImportacion.Dir
            End Get
        End Property

        Public Overloads Shared ReadOnly Property NombreFichero() As String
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
            MyBase.New(Directorio(), NombreFichero(), m_ExtensionFichero, False)
            Inicializar()
        End Sub
        Private Sub Inicializar()

            m_Columnas = New CFileColumn(13) {}
            'Columnas
            m_Columnas(CampoIndex.c_COD_CLIENTE) = New CFileColumn(CampoIndex.c_COD_CLIENTE, 0, 10, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_TIPO_LINEA1) = New CFileColumn(CampoIndex.c_TIPO_LINEA1, 10, 1, DbType.String, True, "3", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_TEXTO_LINEA1) = New CFileColumn(CampoIndex.c_TEXTO_LINEA1, 11, 60, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_TIPO_LINEA2) = New CFileColumn(CampoIndex.c_TIPO_LINEA2, 71, 1, DbType.String, True, "3", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_TEXTO_LINEA2) = New CFileColumn(CampoIndex.c_TEXTO_LINEA2, 72, 60, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_TIPO_LINEA3) = New CFileColumn(CampoIndex.c_TIPO_LINEA3, 132, 1, DbType.String, True, "3", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_TEXTO_LINEA3) = New CFileColumn(CampoIndex.c_TEXTO_LINEA3, 133, 60, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_TIPO_LINEA4) = New CFileColumn(CampoIndex.c_TIPO_LINEA4, 193, 1, DbType.String, True, "3", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_TEXTO_LINEA4) = New CFileColumn(CampoIndex.c_TEXTO_LINEA4, 194, 60, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_TIPO_LINEA5) = New CFileColumn(CampoIndex.c_TIPO_LINEA5, 254, 1, DbType.String, True, "3", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_TEXTO_LINEA5) = New CFileColumn(CampoIndex.c_TEXTO_LINEA5, 255, 60, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_TIPO_LINEA6) = New CFileColumn(CampoIndex.c_TIPO_LINEA6, 315, 1, DbType.String, True, "3", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_TEXTO_LINEA6) = New CFileColumn(CampoIndex.c_TEXTO_LINEA6, 316, 60, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)


            TamanoRegistro(m_TamanoReg)

            'Indices
            m_DBIndex = New IFileIndexBase(1) {}
            m_DBIndex(0) = New CClusteredIndex(Me)

            'Cargar busquedas
            m_BusquedaCodigo = New CBusquedaCampo(m_Columnas(CampoIndex.c_COD_CLIENTE))
        End Sub
#End Region

#Region "Buscar"
        ''' <summary>
        ''' Returns the raw row for a client code without building any text; nothing here opens the
        ''' file.
        ''' </summary>
        Public Function BuscarPorCodigo(ByVal Codigo As String, ByRef dr As CFileRow) As IErrorDesc
            Dim lError As New CErrorDesc

            m_BusquedaCodigo.Valor = Codigo
            lError = m_DBIndex(0).BuscarPrimero(m_BusquedaCodigo, dr)

            Return lError
        End Function

        ''' <summary>
        ''' Builds the client's message from the first row matching CodCliente. A line is included
        ''' only when its type character, taken as a number, has the lowest bit set: types "1" and
        ''' "3" add the trimmed text plus a line break, while "0" and "2" skip the line. With no row
        ''' Mensaje is empty; otherwise it ends with a break after the last included line, or is
        ''' empty if no line qualified.
        ''' </summary>
        Public Function BuscarMensaje(ByVal CodCliente As String, ByRef Mensaje As String) As IErrorDesc
            Dim lError As New CErrorDesc
            Dim dr As CFileRow
            Dim strFunctionName As String = "CMensajeData::BuscarMensaje"
            ' 300 is only the starting capacity; six full lines with breaks need up to 6 × 62 =
            ' 372 characters, and the builder grows to fit.
            Dim sb As New System.Text.StringBuilder(300)

            Try
                m_BusquedaCodigo.Valor = CodCliente
                lError = m_DBIndex(0).BuscarPrimero(m_BusquedaCodigo, dr)

                ' Whether dr came back, not lError, decides between building the text and
                ' returning an empty message.
                If Not dr Is Nothing Then
                    If (dr.Value(CampoIndex.c_TIPO_LINEA1) And 1) = 1 Then
                        ' Trimming keeps the padding of the 60-character column out of the
                        ' message.
                        sb.Append(CStr(dr.Value(CampoIndex.c_TEXTO_LINEA1)).Trim & vbCrLf)
                    End If
                    If (dr.Value(CampoIndex.c_TIPO_LINEA2) And 1) = 1 Then
                        sb.Append(CStr(dr.Value(CampoIndex.c_TEXTO_LINEA2)).Trim & vbCrLf)
                    End If
                    If (dr.Value(CampoIndex.c_TIPO_LINEA3) And 1) = 1 Then
                        sb.Append(CStr(dr.Value(CampoIndex.c_TEXTO_LINEA3)).Trim & vbCrLf)
                    End If
                    If (dr.Value(CampoIndex.c_TIPO_LINEA4) And 1) = 1 Then
                        sb.Append(CStr(dr.Value(CampoIndex.c_TEXTO_LINEA4)).Trim & vbCrLf)
                    End If
                    If (dr.Value(CampoIndex.c_TIPO_LINEA5) And 1) = 1 Then
                        sb.Append(CStr(dr.Value(CampoIndex.c_TEXTO_LINEA5)).Trim & vbCrLf)
                    End If
                    If (dr.Value(CampoIndex.c_TIPO_LINEA6) And 1) = 1 Then
                        sb.Append(CStr(dr.Value(CampoIndex.c_TEXTO_LINEA6)).Trim & vbCrLf)
                    End If
                    Mensaje = sb.ToString
                Else
                    Mensaje = ""
                End If

            Catch ex As Exception
                lError.Publish(ex, strFunctionName)
            End Try

            Return lError
        End Function

        ''' <summary>
        ''' Same as BuscarMensaje using the generic client code, so Mensaje is empty when that row
        ''' is absent.
        ''' </summary>
        Public Function BuscarMensajeGenerico(ByRef Mensaje As String) As IErrorDesc
            Dim lError As New CErrorDesc

            lError = BuscarMensaje(c_COD_CLIENTE_MSG_GENERICO, Mensaje)

            Return lError
        End Function

#End Region

#Region "Inicializado"

        Private Function Inicializado() As IErrorDesc
            Dim lError As New CErrorDesc
            Dim strFunctionName As String = "CMensajeData::Inicializado()"

            Try
                lError = AbrirFichero(True, System.IO.FileMode.OpenOrCreate)
                If lError.MsgBoxError Then
                    Return lError
                End If

                Dim drNew As CFileRow
                lError = CrearFileRow(drNew)
                If lError.MsgBoxError Then
                    Return lError
                End If

                'Mensaje generico 
                drNew.Value(CampoIndex.c_COD_CLIENTE) = c_COD_CLIENTE_MSG_GENERICO
                drNew.Value(CampoIndex.c_TIPO_LINEA1) = "1"
                drNew.Value(CampoIndex.c_TEXTO_LINEA1) = "Pregunte a nuestro vendedor por las promociones"
                drNew.Value(CampoIndex.c_TIPO_LINEA2) = "0"
                drNew.Value(CampoIndex.c_TEXTO_LINEA2) = ""
                drNew.Value(CampoIndex.c_TIPO_LINEA3) = "0"
                drNew.Value(CampoIndex.c_TEXTO_LINEA3) = ""
                drNew.Value(CampoIndex.c_TIPO_LINEA4) = "0"
                drNew.Value(CampoIndex.c_TEXTO_LINEA4) = ""
                drNew.Value(CampoIndex.c_TIPO_LINEA5) = "0"
                drNew.Value(CampoIndex.c_TEXTO_LINEA5) = ""
                drNew.Value(CampoIndex.c_TIPO_LINEA6) = "0"
                drNew.Value(CampoIndex.c_TEXTO_LINEA6) = ""

                ' The search value is copied from the row's own client code, so the insert key
                ' always matches the row being written.
                m_BusquedaCodigo.Valor = drNew.Value(CampoIndex.c_COD_CLIENTE)
                lError = InsertarOrdenado(drNew, m_BusquedaCodigo, False)
                If lError.MsgBoxError Then
                    Return lError
                End If


                drNew.Value(CampoIndex.c_COD_CLIENTE) = c_COD_CLIENTE_MSG_GENERICO
                drNew.Value(CampoIndex.c_COD_CLIENTE) = "10"
                drNew.Value(CampoIndex.c_TIPO_LINEA1) = "1"
                drNew.Value(CampoIndex.c_TEXTO_LINEA1) = "Recordar Descuentos Especiales"
                drNew.Value(CampoIndex.c_TIPO_LINEA2) = "0"
                drNew.Value(CampoIndex.c_TEXTO_LINEA2) = ""
                drNew.Value(CampoIndex.c_TIPO_LINEA3) = "0"
                drNew.Value(CampoIndex.c_TEXTO_LINEA3) = ""
                drNew.Value(CampoIndex.c_TIPO_LINEA4) = "0"
                drNew.Value(CampoIndex.c_TEXTO_LINEA4) = ""
                drNew.Value(CampoIndex.c_TIPO_LINEA5) = "0"
                drNew.Value(CampoIndex.c_TEXTO_LINEA5) = ""
                drNew.Value(CampoIndex.c_TIPO_LINEA6) = "0"
                drNew.Value(CampoIndex.c_TEXTO_LINEA6) = ""

                m_BusquedaCodigo.Valor = drNew.Value(CampoIndex.c_COD_CLIENTE)
                lError = InsertarOrdenado(drNew, m_BusquedaCodigo, False)
                If lError.MsgBoxError Then
                    Return lError
                End If

            Catch ex As Exception
                lError.Publish(ex, strFunctionName)
            Finally
                CerrarFichero()
            End Try

            Return lError
        End Function
#End Region

    End Class
End Namespace
