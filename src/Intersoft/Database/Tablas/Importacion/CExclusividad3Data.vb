Option Explicit On

Imports System.Data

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
    ''' Fichero: @DIR\EXC0x.DAT - @DIR\EX3.DAT
    ''' Formatos: 
    '''     Exclivida Articulos- codigo/codigo1
    '''     col 1  articulo 18 Derecha 3 o 9 si no cod 1
    '''     col 2  codigo 1 7 
    '''     col 3  codigo 2 18 
    ''' </remarks>
    Public Class CExclusividad3Data
        Inherits CFileTable

        ''' <summary>
        ''' Members name the key parts, not the file columns: c_CODIGO_1 is column 0 (the 18-wide
        ''' article) and c_CODIGO_2 is column 1 (the 7-wide code).
        ''' </summary>
        Public Enum CampoIndex
            c_CODIGO_1
            c_CODIGO_2
            c_ALTERNATIVO

        End Enum

        Protected Shared m_ExtensionFichero As [String] = "DAT"

        Protected Shared m_NombreFichero As String = "EX3"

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

        Protected m_BusquedaCodigo As CBusquedaTexto

        ''' <summary>
        ''' Lets the caller open another file with the same layout, such as the EXC0x variant
        ''' described above.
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
        ''' Each record is 43 characters: article at 0-17, code 1 at 18-24 and code 2 at 25-42, all
        ''' right-aligned.
        ''' </summary>
        Private Sub Inicializar()

            ' Redimensionamiento de array de columnas
            ReDim m_Columnas(3)

            '    En el fichero existen dos versiones:
            '    EXC0x:al final no existirá final = 3
            '    El decimal al inicio irá seguido de solo ceros de los cuales 3 o 9 serán significativos 
            '    = 9 cambia el numero de articulo con el 3*.
            '    EX3 final = 3
            '    El decimal al inicio no tendrá ceros. 

            'col 1  articulo 18 Derecha 3 o 9 si no cod 1(-1 o 0 importado 1 importada 2 creado en PDA  9 ya importado y falta retorno )
            m_Columnas(0) = New CFileColumn(0, 0, 18, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)

            'col 2  codigo 1 7 
            m_Columnas(1) = New CFileColumn(1, 18, 7, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)

            'col 3  codigo2 18 
            m_Columnas(2) = New CFileColumn(2, 25, 18, DbType.String, False, "", CFileColumn.eAlineacion.Derecha)

            'Inicialización del tamaño del registro
            TamanoRegistro(m_TamanoReg)

            ' Creación Indice
            '   Índice de artículo, código y nombre
            ReDim m_DBIndex(1)

            '   Creamos el indice primario(por codigo) para la lectura secuencial
            m_DBIndex(CFileIndexBase.eTipoIndice.Clusterizado) = New CClusteredIndex(Me)

            ' The key spans the first 25 characters (18 + 7), so article and code 1 are compared
            ' together and column 2 is left out. It reads the column widths, so it must come after
            ' the columns are defined.
            m_BusquedaCodigo = New CBusquedaTexto(m_Columnas(CampoIndex.c_CODIGO_1).Posicion, m_Columnas(CampoIndex.c_CODIGO_1).Ancho + m_Columnas(CampoIndex.c_CODIGO_2).Ancho)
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
        ''' This lookup does not open the file, so the caller must already have it open. Codigo1 is
        ''' formatted by the 18-wide column and Codigo2 by the 7-wide one, so the joined text lines
        ''' up with the first 25 characters of the record. BuscarPrimero returns only the first
        ''' match.
        ''' </summary>
        Public Function BuscarPorCodigo(ByVal Codigo1 As String, ByVal Codigo2 As String, ByRef dr As CFileRow) As IErrorDesc
            Dim objError As New CErrorDesc

            '   asignamos a la busqueda el campo concreto 
            m_BusquedaCodigo.TextoABuscar = m_Columnas(CampoIndex.c_CODIGO_1).FormatToString(Codigo1) & m_Columnas(CampoIndex.c_CODIGO_2).FormatToString(Codigo2)

            '   realizamos la búsqueda
            objError = m_DBIndex(CFileIndexBase.eTipoIndice.Clusterizado).BuscarPrimero(m_BusquedaCodigo, dr)

            Return objError
        End Function

    End Class


End Namespace
