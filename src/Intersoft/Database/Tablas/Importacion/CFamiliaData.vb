' Maps the fixed-width family file onto a CFileTable. Each record holds a 7-character
' right-aligned code followed by a 30-character left-aligned name. Both constructors pass a
' directory and file name to the base table and then run Inicializar, which builds the column
' layout, the single clustered index and the code search object. BuscarPorCodigo reuses that one
' search object for every lookup, so each call overwrites its value.
Option Explicit On

Imports System.Data
Imports System.IO

Imports PocketPC.Intersoft
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Busqueda
Imports PocketPC.Intersoft.Preventa.Config


Namespace Intersoft.Database.Tablas.Importacion

    ''' <summary>
    ''' Decripción de Campos:
    ''' </summary>
    ''' <remarks>
    ''' Fichero: @DIR\FAMxx.DAT
    ''' Formato: 
    ''' </remarks>
    Public Class CFamiliaData
        Inherits CFileTable

        ''' <summary>
        ''' The values double as indices into m_Columnas, so their order must match the column
        ''' layout built in Inicializar.
        ''' </summary>
        Public Enum CampoIndex
            c_CODIGO
            c_NOMBRE
        End Enum

        Protected Shared m_ExtensionFichero As [String] = "DAT"
        Protected Shared m_NombreFichero As String = "FAM"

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
        Protected m_BusquedaCodigo As CBusquedaCampo

        Public Sub New(ByVal strDir As String, ByVal strFichero As String, ByVal strExtension As String)
            MyBase.New(strDir, strFichero, strExtension, False)

            Inicializar()
        End Sub

        Public Sub New()
            MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, False)

            Inicializar()
        End Sub

        Private Sub Inicializar()

            ' Redimensionamiento de array de columnas
            ReDim m_Columnas(CampoIndex.c_NOMBRE + 1)
            ' The code fills positions 0 to 6 and the name starts right after it at 7, so the two
            ' columns are contiguous and together cover 37 characters.
            m_Columnas(CampoIndex.c_CODIGO) = New CFileColumn(CampoIndex.c_CODIGO, 0, 7, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_NOMBRE) = New CFileColumn(CampoIndex.c_NOMBRE, 7, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)

            'Inicialización del tamaño del registro
            TamanoRegistro(m_TamanoReg)

            ' Creación Indice
            '   Índice de artículo, código y nombre
            ReDim m_DBIndex(1)

            '   Creamos el indice primario(por codigo) para la lectura secuencial
            m_DBIndex(CFileIndexBase.eTipoIndice.Clusterizado) = New CClusteredIndex(Me)

            ' The search object is tied to the code column, so lookups match on that field alone.
            m_BusquedaCodigo = New CBusquedaCampo(m_Columnas(CampoIndex.c_CODIGO))
        End Sub

        Private Function Inicializado() As IErrorDesc
            Dim objError As New CErrorDesc

            Const strFunction As [String] = "CArticuloData::Inicializado()"

            Try
                '   Apertura del fichero y comprobación que 
                '   no estén ocupados los ficheros.
            Catch ex As Exception
                objError.Publish(ex, strFunction)
                GoTo FinError
            Finally
                CerrarFichero()
            End Try

FinError:

            Return objError
        End Function

        ''' <summary>
        ''' When bAbrirFichero is False, the caller must already have the file open. When it is
        ''' True, the file is opened before the search and closed after it, whatever the search
        ''' returns. An opening failure is returned at once, without searching. Only the first match
        ''' is returned in dr.
        ''' </summary>
        Public Function BuscarPorCodigo(ByVal CodFamilia As String, ByRef dr As CFileRow, Optional ByVal bAbrirFichero As Boolean = False) As IErrorDesc
            Dim objError As New CErrorDesc

            '   Abrimos el fichero
            If bAbrirFichero Then
                objError = AbrirFichero(True, FileMode.OpenOrCreate)
                If objError.IsError() Then
                    Return objError
                End If
            End If

            '   asignamos a la busqueda el campo concreto
            m_BusquedaCodigo.Valor = CodFamilia

            '   realizamos la búsqueda
            objError = m_DBIndex(CFileIndexBase.eTipoIndice.Clusterizado).BuscarPrimero(m_BusquedaCodigo, dr)

            '   Cerramos el fichero
            If bAbrirFichero Then
                CerrarFichero()
            End If

            Return objError
        End Function

    End Class

End Namespace
