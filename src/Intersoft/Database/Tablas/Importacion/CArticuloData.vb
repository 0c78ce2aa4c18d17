' Describes a fixed-width article data file in the import directory. Inicializar lays out 24
' columns and builds the indexes that the lookup methods read. The columns hold a code, a family
' code, a name, ten tariff prices, a cost price and further single-character and quantity fields.
' A lookup first puts the wanted code into a reusable search object, then queries an index: the
' clustered index to find a code, or the ordered family index to list a family. Each lookup can
' open and close the file itself, or run against a file the caller already opened. Shared helpers
' map a tariff number to its price column and build an article's image path.
Option Explicit On 

Imports System.IO
Imports System.Data.OleDb


Imports PocketPC.Intersoft.Text
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Preventa.Config
Imports PocketPC.Intersoft.Database.Tablas.Configuracion
Imports PocketPC.Intersoft.Database.Busqueda

Namespace Intersoft.Database.Tablas.Importacion

  Public Class CArticuloData
    Inherits CFileTable

#Region " Enumeraciones "

    ''' <summary>
    ''' Field positions in m_Columnas and in each CFileRow.Value. Each member equals the index
    ''' passed to its CFileColumn in Inicializar, so reordering either side breaks every access by
    ''' name.
    ''' </summary>
    Public Enum CampoIndex
      c_CODIGO = 0
      c_COD_FAMILIA = 1
      c_NOMBRE = 2
      c_TARIFA_1 = 3
      c_TARIFA_2 = 4
      c_TARIFA_3 = 5
      c_TARIFA_4 = 6
      c_TARIFA_5 = 7
      c_TARIFA_6 = 8
      c_TARIFA_7 = 9
      c_TARIFA_8 = 10
      c_TARIFA_9 = 11
      c_TARIFA_10 = 12
      c_PRECIO_COSTE = 13
      c_COD_TIPO_IVA = 14
      c_LOTE_1 = 15
      c_LOTE_2 = 16
      c_MOD_PRECIO = 17
      c_MOD_DESC_1 = 18
      c_MOD_DESC_2 = 19
      c_MOD_DESC_3 = 20
      c_UNIDAD_VENTA = 21
      c_ENVASE = 22
      c_IMPRIMIR = 23
    End Enum

#End Region

#Region " Propiedades "

#Region " Estáticas "

    Public Shared ReadOnly Property Directorio() As String
      Get
        Return CTablasImportacion.Dir
      End Get
    End Property

    ''' <summary>
    ''' Built by CConfigDir from the base name ART; the constructors that take no path pass it
    ''' together with the DAT extension.
    ''' </summary>
    Public Shared ReadOnly Property NombreFichero() As String
      Get
        Return CConfigDir.NombreFichero(m_NombreFichero, False)
      End Get
    End Property

    ''' <summary>
    ''' Maps tariff numbers 1 to 10 onto consecutive price columns; for example, CodTarifa 3 gives
    ''' c_TARIFA_3, index 5. Any other number leaves the local at its default 0, which is c_CODIGO,
    ''' so the caller gets the code column rather than an error.
    ''' </summary>
    Public Shared Function CampoIndexTarifa(ByVal CodTarifa As Integer) As CampoIndex
      Dim CampoIndex As CampoIndex

      Select Case CodTarifa
        Case 1 : CampoIndex = CampoIndex.c_TARIFA_1
        Case 2 : CampoIndex = CampoIndex.c_TARIFA_2
        Case 3 : CampoIndex = CampoIndex.c_TARIFA_3
        Case 4 : CampoIndex = CampoIndex.c_TARIFA_4
        Case 5 : CampoIndex = CampoIndex.c_TARIFA_5
        Case 6 : CampoIndex = CampoIndex.c_TARIFA_6
        Case 7 : CampoIndex = CampoIndex.c_TARIFA_7
        Case 8 : CampoIndex = CampoIndex.c_TARIFA_8
        Case 9 : CampoIndex = CampoIndex.c_TARIFA_9
        Case 10 : CampoIndex = CampoIndex.c_TARIFA_10
      End Select

      Return CampoIndex
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Search object bound to the code column and reused by every code insert and lookup. Each
    ''' caller overwrites Valor just before searching, so calls on one instance must not interleave.
    ''' </summary>
    Protected m_BusquedaCodigo As CBusquedaCampo

    Protected Shared m_ExtensionFichero As String = "DAT"
    Protected Shared m_NombreFichero As String = "ART"

#Region " Constructores "

    ''' <summary>
    ''' With bMantenerIndice False no index slots are created, while BuscarPorCodigo and
    ''' BuscarPorFamilias read slots 0 and 1.
    ''' </summary>
    Public Sub New(ByVal strDir As String, ByVal strFichero As String, ByVal strExtension As String, ByVal bMantenerIndice As Boolean, ByVal bCrearIndiceModelos As Boolean, ByVal iAnchoModelo As Integer)
      MyBase.New(strDir, strFichero, strExtension, False)
      Inicializar(bMantenerIndice, bCrearIndiceModelos, iAnchoModelo)
    End Sub

    Public Sub New(ByVal bCrearIndiceModelos As Boolean, ByVal iAnchoModelo As Integer)
      MyBase.New(CArticuloData.Directorio, CArticuloData.NombreFichero, CArticuloData.m_ExtensionFichero, False)
      Inicializar(True, bCrearIndiceModelos, iAnchoModelo)
    End Sub

    Public Sub New()
      MyBase.New(CArticuloData.Directorio, CArticuloData.NombreFichero, CArticuloData.m_ExtensionFichero, False)
      Inicializar(True, False, 0)
    End Sub

#End Region

#Region "Métodos Generales"

    'Creamos las columnas de la tabla.
    Private Sub Inicializar(ByVal bMantenerIndice As Boolean, ByVal bCrearIndiceModelos As Boolean, ByVal iAnchoModelo As Integer)
      Dim strDirIndices As String

      ReDim m_Columnas(24)

      ' Offsets chain from the widths: each column starts where the previous one ends (0+18=18,
      ' 18+7=25, 25+30=55, then 7-wide prices up to 132). A record therefore ends at 168+1=169
      ' characters, and changing one width means shifting every later offset.
      m_Columnas(0) = New CFileColumn(0, 0, 18, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
      m_Columnas(1) = New CFileColumn(1, 18, 7, DbType.String, False, "", CFileColumn.eAlineacion.Derecha)
      m_Columnas(2) = New CFileColumn(2, 25, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
      m_Columnas(3) = New CFileColumn(3, 55, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
      m_Columnas(4) = New CFileColumn(4, 62, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
      m_Columnas(5) = New CFileColumn(5, 69, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
      m_Columnas(6) = New CFileColumn(6, 76, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
      m_Columnas(7) = New CFileColumn(7, 83, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
      m_Columnas(8) = New CFileColumn(8, 90, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
      m_Columnas(9) = New CFileColumn(9, 97, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
      m_Columnas(10) = New CFileColumn(10, 104, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
      m_Columnas(11) = New CFileColumn(11, 111, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
      m_Columnas(12) = New CFileColumn(12, 118, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
      m_Columnas(13) = New CFileColumn(13, 125, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
      m_Columnas(14) = New CFileColumn(14, 132, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
      m_Columnas(15) = New CFileColumn(15, 133, 6, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
      m_Columnas(16) = New CFileColumn(16, 139, 6, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
      m_Columnas(17) = New CFileColumn(17, 145, 1, DbType.String, True, "D", CFileColumn.eAlineacion.Izquierda)
      m_Columnas(18) = New CFileColumn(18, 146, 1, DbType.String, True, "D", CFileColumn.eAlineacion.Izquierda)
      m_Columnas(19) = New CFileColumn(19, 147, 1, DbType.String, True, "D", CFileColumn.eAlineacion.Izquierda)
      m_Columnas(20) = New CFileColumn(20, 148, 1, DbType.String, True, "D", CFileColumn.eAlineacion.Izquierda)
      m_Columnas(21) = New CFileColumn(21, 149, 1, DbType.String, True, "3", CFileColumn.eAlineacion.Izquierda)
      m_Columnas(22) = New CFileColumn(22, 150, 18, DbType.String, False, "", CFileColumn.eAlineacion.Derecha)
      m_Columnas(23) = New CFileColumn(23, 168, 1, DbType.String, True, "D", CFileColumn.eAlineacion.Izquierda)

      ' Index files go to the temporary directory and are named after the table file, with
      ' suffixes I00 and I01.
      strDirIndices = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_TEMP)
      Me.TamanoRegistro(m_TamanoReg)

      If bMantenerIndice Then 'Esta variable se utiliza para cuando se leen datos de una tabla de sólo lectura (ej.DAT en DATA).
        If bCrearIndiceModelos Then
          ReDim m_DBIndex(4)
        Else
          ReDim m_DBIndex(3)
        End If
        ' Slot 0 is the clustered index used by BuscarPorCodigo, and slot 1 orders the family-code
        ' column for BuscarPorFamilias. Slot 2 is filled only with bCrearIndiceModelos, as a range
        ' index sized by iAnchoModelo.
        m_DBIndex(0) = New CClusteredIndex(Me)
        m_DBIndex(1) = New COrderedIndex(Me, Me.m_Columnas(1), strDirIndices, CConfigDir.NombreFichero(m_NombreFichero, False), "I00")
        If bCrearIndiceModelos Then
          m_DBIndex(2) = New CRangeIndex(Me, 0, iAnchoModelo, strDirIndices, CConfigDir.NombreFichero(m_NombreFichero, False), "I01")
        End If
      End If

      ' Created whether or not indexes exist, so inserts always have a key object.
      m_BusquedaCodigo = New CBusquedaCampo(m_Columnas(CampoIndex.c_CODIGO))
    End Sub

    ''' <summary>
    ''' Appends ten sample articles coded "1" to "10". Rnd with a positive argument gives a value in
    ''' [0,1), so each price falls between 0 and 100 and is rounded to two decimals through Format
    ''' before CDec. Rows are inserted in code order with m_BusquedaCodigo as the key, and the
    ''' Finally closes the file even after an early Return from the loop.
    ''' </summary>
    Private Function Inicializado() As IErrorDesc
      Dim dr As CFileRow
      Dim Err As New CErrorDesc
      Const c_ProcName As String = "CArticuloData::Inicializado()"

      Try
        Err = Me.AbrirFichero(True, FileMode.Append)
        If Err.MsgBoxError Then Return Err

        For i As Integer = 1 To 10
          Err = Me.CrearFileRow(dr)
          If Err.MsgBoxError Then Return Err

          dr.Value(CampoIndex.c_CODIGO) = i.ToString
          dr.Value(CampoIndex.c_COD_FAMILIA) = ""
          dr.Value(CampoIndex.c_NOMBRE) = "Articulo" & i
          dr.Value(CampoIndex.c_TARIFA_1) = CDec(Format(Rnd(100) * 100, "0.00"))
          dr.Value(CampoIndex.c_TARIFA_2) = CDec(Format(Rnd(100) * 100, "0.00"))
          dr.Value(CampoIndex.c_TARIFA_3) = CDec(Format(Rnd(100) * 100, "0.00"))
          dr.Value(CampoIndex.c_TARIFA_4) = CDec(Format(Rnd(100) * 100, "0.00"))
          dr.Value(CampoIndex.c_TARIFA_5) = CDec(Format(Rnd(100) * 100, "0.00"))
          dr.Value(CampoIndex.c_TARIFA_6) = CDec(Format(Rnd(100) * 100, "0.00"))
          dr.Value(CampoIndex.c_TARIFA_7) = CDec(Format(Rnd(100) * 100, "0.00"))
          dr.Value(CampoIndex.c_TARIFA_8) = CDec(Format(Rnd(100) * 100, "0.00"))
          dr.Value(CampoIndex.c_TARIFA_9) = CDec(Format(Rnd(100) * 100, "0.00"))
          dr.Value(CampoIndex.c_TARIFA_10) = CDec(Format(Rnd(100) * 100, "0.00"))
          dr.Value(CampoIndex.c_PRECIO_COSTE) = CDec(Format(Rnd(100) * 100, "0.00"))
          dr.Value(CampoIndex.c_COD_TIPO_IVA) = "1"
          dr.Value(CampoIndex.c_LOTE_1) = 0D
          dr.Value(CampoIndex.c_LOTE_2) = 0D
          dr.Value(CampoIndex.c_MOD_PRECIO) = "D"
          dr.Value(CampoIndex.c_MOD_DESC_1) = "D"
          dr.Value(CampoIndex.c_MOD_DESC_2) = "D"
          dr.Value(CampoIndex.c_MOD_DESC_3) = "D"
          dr.Value(CampoIndex.c_UNIDAD_VENTA) = "3"
          dr.Value(CampoIndex.c_ENVASE) = ""
          dr.Value(CampoIndex.c_IMPRIMIR) = "D"

          m_BusquedaCodigo.Valor = dr.Value(CampoIndex.c_CODIGO)
          Err = Me.InsertarOrdenado(dr, m_BusquedaCodigo, False)
          If Err.MsgBoxError Then Return Err
        Next i

      Catch ex As Exception
        Err.Publish(ex, c_ProcName)
      Finally
        Me.CerrarFichero()
      End Try

      Return Err
    End Function


    'BÚSQUEDAS
    Public Function BuscarPorCodigo(ByVal Codigo As String, ByRef dr As CFileRow, Optional ByVal bAbrirFichero As Boolean = False) As IErrorDesc
      ' When bAbrirFichero is False the caller must already have the file open. Otherwise the file
      ' is opened with FileMode.Open and closed again after the search, whatever its result. The
      ' code is written into the shared search object, and the clustered index in slot 0 is asked
      ' for a first match, which is returned through dr.
      Dim Err As New CErrorDesc

      If bAbrirFichero Then
        Err = Me.AbrirFichero(True, FileMode.Open)
        If Err.IsError Then Return Err
      End If

      m_BusquedaCodigo.Valor = Codigo
      Err = m_DBIndex(0).BuscarPrimero(m_BusquedaCodigo, dr)
      If bAbrirFichero Then CerrarFichero()
      Return Err
    End Function

    ''' <summary>
    ''' Returns a family's articles through drs. The ordered index in slot 1 carries its own search
    ''' object, so the code is written there rather than into m_BusquedaCodigo before BuscarTodos
    ''' runs. The file is opened and closed here only when bAbrirFichero is True.
    ''' </summary>
    Public Function BuscarPorFamilias(ByVal Codigo As String, ByRef drs As CFileRows, Optional ByVal bAbrirFichero As Boolean = False) As IErrorDesc
      Dim Err As New CErrorDesc
      Dim idxOrdFam As COrderedIndex

      If bAbrirFichero Then
        Err = Me.AbrirFichero(True, FileMode.Open)
        If Err.IsError Then Return Err
      End If

      idxOrdFam = CType(m_DBIndex(1), COrderedIndex)
      idxOrdFam.ObjetoBusquedaDicotomica.Valor = Codigo
      Err = idxOrdFam.BuscarTodos(idxOrdFam.ObjetoBusquedaDicotomica, drs)
      If bAbrirFichero Then CerrarFichero()
      Return Err
    End Function
#End Region

    ''' <summary>
    ''' Concatenates the images directory, the company code, the trimmed article code and .jpg, with
    ''' no separator inserted between them; an article code of "  42" contributes "42".
    ''' </summary>
    Public Shared Function GetRutaImagen(ByVal drArticulo As CFileRow) As String
      Dim CodArt As String
      Dim Dir As String
      Dim RutaImgen As String

      CodArt = CType(drArticulo.Value(CampoIndex.c_CODIGO), String).Trim
      Dir = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_IMAGES)
      RutaImgen = Dir & CEmpresaData.CodigoEmpresa & CodArt & ".jpg"

      Return RutaImgen
    End Function

  End Class

End Namespace
