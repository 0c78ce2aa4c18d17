' Describes a fixed-width load file in the import directory, where each record holds an article
' code, a one-character type and three unit quantities. Inicializar defines the five columns and a
' single clustered index. BuscarPorCodigo finds a record by article code through that index,
' reusing one search object. Inicializado appends two sample rows that share one article code.
Option Explicit On 

Imports System.IO
Imports System.Data.OleDb


Imports PocketPC.Intersoft.Text
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Preventa.Config
Imports PocketPC.Intersoft.Database.Tablas.Configuracion
Imports PocketPC.Intersoft.Database.Busqueda

Namespace Intersoft.Database.Tablas.Importacion

  Public Class CCargaData
    Inherits CFileTable

#Region " Enumeraciones "

    ''' <summary>
    ''' Field positions in m_Columnas and CFileRow.Value; each value matches the index passed to its
    ''' CFileColumn.
    ''' </summary>
    Public Enum CampoIndex
      c_COD_ARTICULO = 0
      c_TIPO = 1
      c_UNIDADES_1 = 2
      c_UNIDADES_2 = 3
      c_UNIDADES_3 = 4
    End Enum

#End Region

#Region " Propiedades "

#Region " Estáticas "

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

#End Region

    ''' <summary>
    ''' Search object on the article-code column, overwritten by every insert and lookup before use.
    ''' </summary>
    Protected m_BusquedaCodigo As CBusquedaCampo

    Protected Shared m_ExtensionFichero As String = "DAT"
    Protected Shared m_NombreFichero As String = "CAR"

#Region " Constructores "

    Public Sub New(ByVal strDir As String, ByVal strFichero As String, ByVal strExtension As String)
      MyBase.New(strDir, strFichero, strExtension, False)
      Inicializar()
    End Sub

    Public Sub New()
      MyBase.New(CCargaData.Directorio, CCargaData.NombreFichero, CCargaData.m_ExtensionFichero, False)
      Inicializar()
    End Sub

#End Region

#Region "Métodos Generales"

    'Creamos las columnas de la tabla.
    Private Sub Inicializar()

      ReDim m_Columnas(5)

      ' The code is 18 characters at offset 0 and the type sits at 18, followed by three 7-wide
      ' quantities at 19, 26 and 33, so a record ends at 40. The code column has the same width
      ' and alignment as the article file's code column.
      m_Columnas(0) = New CFileColumn(0, 0, 18, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
      m_Columnas(1) = New CFileColumn(1, 18, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
      m_Columnas(2) = New CFileColumn(2, 19, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
      m_Columnas(3) = New CFileColumn(3, 26, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
      m_Columnas(4) = New CFileColumn(4, 33, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)

      Me.TamanoRegistro(m_TamanoReg)

      ' Only slot 0 is filled, with the clustered index that BuscarPorCodigo reads.
      ReDim m_DBIndex(1)
      m_DBIndex(0) = New CClusteredIndex(Me)

      m_BusquedaCodigo = New CBusquedaCampo(m_Columnas(CampoIndex.c_COD_ARTICULO))

    End Sub

    ''' <summary>
    ''' Appends two rows with code 100, types E then A, reusing one CFileRow after the first insert.
    ''' The file is opened before the Try, so a failed open returns without reaching the Finally
    ''' that closes it.
    ''' </summary>
    Public Function Inicializado() As IErrorDesc
      Dim dr As CFileRow
      Dim Err As New CErrorDesc
      Const c_ProcName As String = "CCargaData::Inicializado()"

      Err = Me.AbrirFichero(True, FileMode.Append)
      If Err.MsgBoxError Then Return Err

      Try
        Err = Me.CrearFileRow(dr)
        If Err.MsgBoxError Then Return Err

        dr.Value(CampoIndex.c_COD_ARTICULO) = "100"
        dr.Value(CampoIndex.c_TIPO) = "E"
        dr.Value(CampoIndex.c_UNIDADES_1) = 10D
        dr.Value(CampoIndex.c_UNIDADES_2) = 20D
        dr.Value(CampoIndex.c_UNIDADES_3) = 30D

        m_BusquedaCodigo.Valor = dr.Value(CampoIndex.c_COD_ARTICULO)
        Err = Me.InsertarOrdenado(dr, m_BusquedaCodigo, True)
        If Err.MsgBoxError Then Return Err

        dr.Value(CampoIndex.c_COD_ARTICULO) = "100"
        dr.Value(CampoIndex.c_TIPO) = "A"
        dr.Value(CampoIndex.c_UNIDADES_1) = 10D
        dr.Value(CampoIndex.c_UNIDADES_2) = 20D
        dr.Value(CampoIndex.c_UNIDADES_3) = 30D

        m_BusquedaCodigo.Valor = dr.Value(CampoIndex.c_COD_ARTICULO)
        Err = Me.InsertarOrdenado(dr, m_BusquedaCodigo, True)
        If Err.MsgBoxError Then Return Err

      Catch ex As Exception
        Err.Publish(ex, c_ProcName)
      Finally
        Me.CerrarFichero()
      End Try

      Return Err
    End Function

    'BÚSQUEDAS
    Public Function BuscarPorCodigo(ByVal CodArticulo As String, ByRef dr As CFileRow, Optional ByVal bAbrirFichero As Boolean = False) As IErrorDesc
      ' Opens and closes the file only when bAbrirFichero is True, and returns through dr the
      ' first match the clustered index gives for the code. When a code has several rows, as the
      ' sample data creates, only one comes back.
      Dim Err As New CErrorDesc

      If bAbrirFichero Then
        Err = Me.AbrirFichero(True, FileMode.Open)
        If Err.IsError Then Return Err
      End If

      m_BusquedaCodigo.Valor = CodArticulo
      Err = m_DBIndex(0).BuscarPrimero(m_BusquedaCodigo, dr)
      If bAbrirFichero Then CerrarFichero()
      Return Err
    End Function

#End Region

  End Class

End Namespace
