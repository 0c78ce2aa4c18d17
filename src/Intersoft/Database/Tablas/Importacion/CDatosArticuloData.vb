' Describes a fixed-width, unencrypted import file with four 30-character text fields per customer
' and article code. Records are looked up through a clustered index on the first 28 characters,
' the two codes joined. BuscarPorCodigo steps through the matches one at a time. BuscarDatosExtra
' collects all matches and, when none are found, retries with parts of the key replaced by literal
' zeros.
Imports System
Imports System.Data

Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Tablas.Configuracion
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Preventa.Config
Imports PocketPC.Intersoft.Database.Busqueda

Namespace Intersoft.Database.Tablas.Importacion

    Public Class CDatosArticuloData
        Inherits CFileTable

#Region " Devuelve Columna "
        Public Enum CampoIndex
            c_CODIGO_CLIENTE
            c_CODIGO_ARTICULO
            c_TEXTO1
            c_TEXTO2
            c_TEXTO3
            c_TEXTO4

        End Enum
#End Region


#Region "********************** COMPONENTES COMUNES PARA TODA LA CLASE **********************"

#Region " Atributos y Propiedades "

        ' ****** Atributos Estadicos ****** 

        Protected Shared m_ExtensionFichero As String = "DAT"

        Protected Shared m_NombreFichero As String = "DAR"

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

        ' ****** Atributos de Instancia ****** 

        Protected m_BusquedaCodigo As CBusquedaTexto

#End Region

#Region " Inicializacion y Finalizacion "
        ''' <summary>
        ''' Lets a caller apply the same layout to another directory, file and extension. Both
        ''' constructors pass False as the encryption flag and then build an identical layout
        ''' through Inicializar.
        ''' </summary>
        Public Sub New(ByVal strDir As String, ByVal strFichero As String, ByVal strExtension As String)

            MyBase.New(strDir, strFichero, strExtension, False)

            Inicializar()

        End Sub

        Public Sub New()

            MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, False)

            Inicializar()
        End Sub

        ''' <summary>
        ''' Columns sit end to end: 10+18=28, then four 30-wide texts starting at 28, 58, 88 and 118
        ''' and ending at 148. The search key covers the first 28 characters, both codes.
        ''' </summary>
        Private Sub Inicializar()


            ReDim m_Columnas(6)

            m_Columnas(0) = New CFileColumn(0, 0, 10, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(1) = New CFileColumn(1, 10, 18, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(2) = New CFileColumn(2, 28, 30, DbType.String, False, "")
            m_Columnas(3) = New CFileColumn(3, 58, 30, DbType.String, False, "")
            m_Columnas(4) = New CFileColumn(4, 88, 30, DbType.String, False, "")
            m_Columnas(5) = New CFileColumn(5, 118, 30, DbType.String, False, "")

            TamanoRegistro(m_TamanoReg)

            ReDim m_DBIndex(1)

            m_DBIndex(0) = New CClusteredIndex(Me)

            m_BusquedaCodigo = New CBusquedaTexto(0, m_Columnas(0).Ancho + m_Columnas(1).Ancho)

        End Sub

#End Region

#End Region


#Region "********************** COMPONENTES PARA TRABAJAR CON EL FICHERO DE CONFIGURACION **********************"

        ''' <summary>
        ''' Pass BuscarPrimero True to start a search for the key, then False to move to the
        ''' following match. The key is rebuilt on every call because m_BusquedaCodigo is shared
        ''' with BuscarDatosExtra.
        ''' </summary>
        Public Function BuscarPorCodigo( _
                                            ByVal Cliente As String, _
                                            ByVal Articulo As String, _
                                            ByRef dr As CFileRow, _
                                                ByVal BuscarPrimero As Boolean _
                                       ) As IErrorDesc

            Dim objErrorDesc As CErrorDesc = New CErrorDesc
            Dim strFuncion As String = "COfertaData::BuscarPorCodigo(" + Cliente + ", " + Articulo + ")"

            Try

                m_BusquedaCodigo.TextoABuscar = m_Columnas(0).FormatToString(Cliente) + m_Columnas(1).FormatToString(Articulo)

                If BuscarPrimero Then
                    objErrorDesc = m_DBIndex(0).BuscarPrimero(m_BusquedaCodigo, dr)
                Else
                    objErrorDesc = m_DBIndex(0).BuscarSiguiente(m_BusquedaCodigo, dr)
                End If

            Catch ex As Exception

                objErrorDesc.Publish(ex, strFuncion)

            End Try

            Return objErrorDesc

        End Function

        ''' <summary>
        ''' Tries up to four keys in order and stops at the first one that returns rows: customer
        ''' plus article, ten '0' characters plus article, customer plus eighteen '0' characters,
        ''' then 28 '0' characters. The returned descriptor comes from the last search that ran.
        ''' </summary>
        Public Function BuscarDatosExtra( _
                                            ByVal Cliente As String, _
                                            ByVal Articulo As String, _
                                            ByRef drs As CFileRows _
                                   ) As IErrorDesc

            Dim objErrorDesc As CErrorDesc = New CErrorDesc
            Dim strFuncion As String = "COfertaData::BuscarPorCodigo(" + Cliente + ", " + Articulo + ")"

            Try

                ' The caller's collection is replaced rather than cleared, so the results never
                ' mix with rows passed in.
                If Not drs Is Nothing Then drs = Nothing

                drs = New CFileRows

                m_BusquedaCodigo.TextoABuscar = m_Columnas(0).FormatToString(Cliente) + m_Columnas(1).FormatToString(Articulo)
                objErrorDesc = m_DBIndex(0).BuscarTodos(m_BusquedaCodigo, drs)

                If drs.Count = 0 Then
                    ' The zeros are literal characters and are not passed through FormatToString.
                    ' For customer "123" and article "A7", an empty first search leads to ten
                    ' zeros followed by the formatted article.
                    m_BusquedaCodigo.TextoABuscar = New String("0"c, 10) + m_Columnas(1).FormatToString(Articulo)
                    objErrorDesc = m_DBIndex(0).BuscarTodos(m_BusquedaCodigo, drs)
                End If

                If drs.Count = 0 Then
                    m_BusquedaCodigo.TextoABuscar = m_Columnas(0).FormatToString(Cliente) + New String("0"c, 18)
                    objErrorDesc = m_DBIndex(0).BuscarTodos(m_BusquedaCodigo, drs)
                End If

                If drs.Count = 0 Then
                    m_BusquedaCodigo.TextoABuscar = New String("0"c, 28)
                    objErrorDesc = m_DBIndex(0).BuscarTodos(m_BusquedaCodigo, drs)
                End If

            Catch ex As Exception

                objErrorDesc.Publish(ex, strFuncion)

            End Try

            Return objErrorDesc

        End Function

#End Region


    End Class

End Namespace
