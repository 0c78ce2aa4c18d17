' Describes the fixed-width record layout of a temporary file that holds the lines of one note,
' and converts line types between an enum, a one-character code and a display text. The
' constructor passes the shared directory and the configured file name plus the note id to
' CFileTable. It then fills the column array so that CampoIndex members index it directly, and
' builds a clustered index and a search over the note-id column. The shared helpers stand alone
' and need no instance. The codes "0" to "6" fit the one-character c_COD_TIPO_LINEA column, whose
' default "0" is the code for eNLT_VentaNormal.
Option Strict On
Option Explicit On 

Imports System.Data
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Preventa.Config
Imports PocketPC.Intersoft.Preventa
Imports PocketPC.Intersoft.Database.Busqueda

Namespace Intersoft.Database.Tablas.Temporales
    ''' <summary>
    ''' Each instance is bound to the file of a single note. The file name, extension and route list
    ''' are Shared, so they are the same for every instance.
    ''' </summary>
    Public Class CNotaLineaData
        Inherits CFileTable
        '*******************************************************************************************************
        'DESCRIPCION
        'Aniade o actualiza Datos de la taba NOTA_LINEAS
        '*******************************************************************************************************

#Region "IndexCampos"
        ''' <summary>
        ''' The members run from 0 to 63 in declaration order and match the m_Columnas slots filled
        ''' in the constructor, so m_Columnas(CampoIndex.c_IDNOTA) is m_Columnas(0). Inserting or
        ''' reordering a member shifts every later index, and the constructor must be changed to
        ''' match.
        ''' </summary>
        Public Enum CampoIndex
            c_IDNOTA = 0
            c_COD_ARTICULO
            c_NOMBRE_ARTICULO
            c_PRECIO
            c_DESC1
            c_DESC2
            c_DESC3
            c_UNIDADES1
            c_UNIDADES2
            c_UNIDADES3
            c_UNIDAD_VENTA
            c_IMPRIMIR
            ''' <summary>
            ''' Index 12 is one character wide with default "0", matching the codes
            ''' TipoLineaToString produces.
            ''' </summary>
            c_COD_TIPO_LINEA
            c_COD_TIPO_IVA
            c_IMPRESA
            c_OBSERVACIONES
            c_COD_ALTERNATIVO
            c_COD_ENVASE
            c_NOMBRE_ENVASE
            c_PRECIO_ENVASE
            c_COD_TIPO_IVA_ENVASE
            c_BRUTO_ENVASE
            c_ID_OFERTA
            c_COD_ART_OFERTA
            c_NOMBRE_ART_OFERTA
            c_REGALO1
            c_REGALO2
            ''' <summary>
            ''' The three tax blocks for the line, the container (ENVASE) and the gift (REGALO) each
            ''' repeat code, type, amount and name with widths 2, 1, 7 and 30. The line block sits
            ''' at indices 27 to 30, 31 to 34 and 35 to 38.
            ''' </summary>
            c_COD_IMP1
            c_TIPO_IMP1
            c_IMPORTE_IMP1
            c_NOMBRE_IMP1
            c_COD_IMP2
            c_TIPO_IMP2
            c_IMPORTE_IMP2
            c_NOMBRE_IMP2
            c_COD_IMP3
            c_TIPO_IMP3
            c_IMPORTE_IMP3
            c_NOMBRE_IMP3
            ''' <summary>
            ''' Index 39 sits between the line tax blocks and the container tax blocks, which start
            ''' at index 40 (offset 443).
            ''' </summary>
            c_BRUTO_LINEA
            c_ENVASE_COD_IMP1
            c_ENVASE_TIPO_IMP1
            c_ENVASE_IMPORTE_IMP1
            c_ENVASE_NOMBRE_IMP1
            c_ENVASE_COD_IMP2
            c_ENVASE_TIPO_IMP2
            c_ENVASE_IMPORTE_IMP2
            c_ENVASE_NOMBRE_IMP2
            c_ENVASE_COD_IMP3
            c_ENVASE_TIPO_IMP3
            c_ENVASE_IMPORTE_IMP3
            c_ENVASE_NOMBRE_IMP3
            ''' <summary>
            ''' The gift tax blocks occupy indices 52 to 63, the last columns of the record, ending
            ''' at offset 653 + 30 = 683.
            ''' </summary>
            c_REGALO_COD_IMP1
            c_REGALO_TIPO_IMP1
            c_REGALO_IMPORTE_IMP1
            c_REGALO_NOMBRE_IMP1
            c_REGALO_COD_IMP2
            c_REGALO_TIPO_IMP2
            c_REGALO_IMPORTE_IMP2
            c_REGALO_NOMBRE_IMP2
            c_REGALO_COD_IMP3
            c_REGALO_TIPO_IMP3
            c_REGALO_IMPORTE_IMP3
            c_REGALO_NOMBRE_IMP3
        End Enum
#End Region

#Region "Variables"

        ''' <summary>
        ''' Created in the constructor over the c_IDNOTA column, an Int32 at offset 0 with width 8.
        ''' </summary>
        Protected m_BusquedaCodigo As CBusquedaCampo

        ''' <summary>
        ''' These are Shared, so changing them affects every CNotaLineaData. m_NombreFichero is the
        ''' base name passed to CConfigDir by NombreFichero, and the constructor appends the note id
        ''' to the result.
        ''' </summary>
        Protected Shared m_ExtensionFichero As String = "TMP"
        Protected Shared m_NombreFichero As String = "NLT"
        ''' <summary>
        ''' Only the Rutas property reads this field, and no member of this class assigns it, so
        ''' within this class it stays Nothing.
        ''' </summary>
        Protected Shared m_colListaRutas As Collection = Nothing
#End Region

#Region "Nuevas clases"
        ''' <summary>
        ''' Values are implicit, 0 to 6 in this order. The text codes come from explicit Select
        ''' cases, so reordering members would not change the codes. It would change which member is
        ''' value 0, and that value is what StringToTipoLinea returns for unknown text.
        ''' </summary>
        Public Enum eNotaLineaTipo
            eNLT_VentaNormal
            eNLT_Devolucion
            eNLT_Defectuoso
            eNLT_Caducado
            eNLT_Abono
            eNLT_RegaloAutomatico
            eNLT_Envases
        End Enum
#End Region

#Region "Constructor"

        ''' <summary>
        ''' IDNota only affects the file name, so each note gets its own file.
        ''' </summary>
        Public Sub New(ByVal IDNota As Long)

            ' Directorio and NombreFichero resolve to this class's Shadows shared properties. For
            ' IDNota 42 the file name is the configured name followed by "42", with extension
            ' "TMP".
            MyBase.New(Directorio, NombreFichero & IDNota, m_ExtensionFichero, False)

            ' Each CFileColumn receives its index, start offset, width, data type, a Boolean flag,
            ' a default text and an alignment. Each start equals the previous start plus its
            ' width; for example, column 2 starts at 26 = 8 + 18 and column 3 at 56 = 26 + 30.
            ReDim m_Columnas(64)

            m_Columnas(0) = New CFileColumn(0, 0, 8, DbType.Int32, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(1) = New CFileColumn(1, 8, 18, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(2) = New CFileColumn(2, 26, 30, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(3) = New CFileColumn(3, 56, 8, DbType.Decimal, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(4) = New CFileColumn(4, 64, 7, DbType.Decimal, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(5) = New CFileColumn(5, 71, 5, DbType.Decimal, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(6) = New CFileColumn(6, 76, 5, DbType.Decimal, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(7) = New CFileColumn(7, 81, 7, DbType.Decimal, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(8) = New CFileColumn(8, 88, 7, DbType.Decimal, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(9) = New CFileColumn(9, 95, 7, DbType.Decimal, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(10) = New CFileColumn(10, 102, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(11) = New CFileColumn(11, 103, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            ' Column 12 defaults to "0", the code of eNLT_VentaNormal.
            m_Columnas(12) = New CFileColumn(12, 104, 1, DbType.String, True, "0", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(13) = New CFileColumn(13, 105, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            ' Column 14 (c_IMPRESA) defaults to "N".
            m_Columnas(14) = New CFileColumn(14, 106, 1, DbType.String, True, "N", CFileColumn.eAlineacion.Izquierda)
            ' Column 15 is the 60-character free-text field; it spans offsets 107 to 166.
            m_Columnas(15) = New CFileColumn(15, 107, 60, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(16) = New CFileColumn(16, 167, 18, DbType.String, False, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(17) = New CFileColumn(17, 185, 18, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(18) = New CFileColumn(18, 203, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(19) = New CFileColumn(19, 233, 7, DbType.Decimal, False, "0.0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(20) = New CFileColumn(20, 240, 1, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(21) = New CFileColumn(21, 241, 8, DbType.Decimal, True, "0.0", CFileColumn.eAlineacion.Derecha)
            ' Column 22 is the only Int32 besides column 0. It is four characters wide, so at most
            ' four digits fit without a sign.
            m_Columnas(22) = New CFileColumn(22, 249, 4, DbType.Int32, False, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(23) = New CFileColumn(23, 253, 18, DbType.String, False, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(24) = New CFileColumn(24, 271, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(25) = New CFileColumn(25, 301, 7, DbType.Decimal, False, "0.0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(26) = New CFileColumn(26, 308, 7, DbType.Decimal, False, "0.0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(27) = New CFileColumn(27, 315, 2, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(28) = New CFileColumn(28, 317, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(29) = New CFileColumn(29, 318, 7, DbType.Decimal, False, "0.0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(30) = New CFileColumn(30, 325, 30, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(31) = New CFileColumn(31, 355, 2, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(32) = New CFileColumn(32, 357, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(33) = New CFileColumn(33, 358, 7, DbType.Decimal, False, "0.0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(34) = New CFileColumn(34, 365, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(35) = New CFileColumn(35, 395, 2, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(36) = New CFileColumn(36, 397, 1, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(37) = New CFileColumn(37, 398, 7, DbType.Decimal, False, "0.0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(38) = New CFileColumn(38, 405, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(39) = New CFileColumn(39, 435, 8, DbType.Decimal, False, "0.0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(40) = New CFileColumn(40, 443, 2, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(41) = New CFileColumn(41, 445, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(42) = New CFileColumn(42, 446, 7, DbType.Decimal, False, "0.0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(43) = New CFileColumn(43, 453, 30, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(44) = New CFileColumn(44, 483, 2, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(45) = New CFileColumn(45, 485, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(46) = New CFileColumn(46, 486, 7, DbType.Decimal, False, "0.0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(47) = New CFileColumn(47, 493, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(48) = New CFileColumn(48, 523, 2, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(49) = New CFileColumn(49, 525, 1, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(50) = New CFileColumn(50, 526, 7, DbType.Decimal, False, "0.0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(51) = New CFileColumn(51, 533, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(52) = New CFileColumn(52, 563, 2, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(53) = New CFileColumn(53, 565, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(54) = New CFileColumn(54, 566, 7, DbType.Decimal, False, "0.0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(55) = New CFileColumn(55, 573, 30, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(56) = New CFileColumn(56, 603, 2, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(57) = New CFileColumn(57, 605, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(58) = New CFileColumn(58, 606, 7, DbType.Decimal, False, "0.0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(59) = New CFileColumn(59, 613, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(60) = New CFileColumn(60, 643, 2, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(61) = New CFileColumn(61, 645, 1, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(62) = New CFileColumn(62, 646, 7, DbType.Decimal, False, "0.0", CFileColumn.eAlineacion.Derecha)
            ' The final column ends at offset 683, so the contiguous layout spans 683 characters.
            m_Columnas(63) = New CFileColumn(63, 653, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
        
          
            ' Called only after every column is defined, so it sees the complete layout.
            TamanoRegistro(m_TamanoReg)

            ReDim m_DBIndex(1)
            ' The index receives Me, so it is built after the columns exist.
            m_DBIndex(0) = New CClusteredIndex(Me)

            ' The search is tied to the column object itself, so it must be created after
            ' m_Columnas(0) is assigned.
            m_BusquedaCodigo = New CBusquedaCampo(m_Columnas(CampoIndex.c_IDNOTA))

        End Sub

#End Region

#Region "Metodos públicos"

        ''' <summary>
        ''' Returns True for eNLT_Devolucion, eNLT_Defectuoso, eNLT_Caducado and eNLT_Abono. It
        ''' returns False for eNLT_VentaNormal, eNLT_RegaloAutomatico and eNLT_Envases, and for any
        ''' value outside the enum through the initial False.
        ''' </summary>
        Public Shared Function EsDevolucion(ByVal tipo As eNotaLineaTipo) As Boolean
            EsDevolucion = False
            Select Case tipo
                Case eNotaLineaTipo.eNLT_VentaNormal
                    EsDevolucion = False
                Case eNotaLineaTipo.eNLT_Devolucion
                    EsDevolucion = True
                Case eNotaLineaTipo.eNLT_Defectuoso
                    EsDevolucion = True
                Case eNotaLineaTipo.eNLT_Caducado
                    EsDevolucion = True
                Case eNotaLineaTipo.eNLT_Abono
                    EsDevolucion = True
                Case eNotaLineaTipo.eNLT_RegaloAutomatico
                    EsDevolucion = False
                Case eNotaLineaTipo.eNLT_Envases
                    EsDevolucion = False
            End Select
        End Function

#End Region

#Region "Propiedades Exportadas"
        ''' <summary>
        ''' Maps each member to a one-character code equal to its enum value, for example eNLT_Abono
        ''' (4) gives "4". A value outside the enum returns an empty string.
        ''' </summary>
        Public Shared Function TipoLineaToString(ByVal tipo As eNotaLineaTipo) As String
            Dim strResult As String
            strResult = ""
            Select Case tipo
                Case eNotaLineaTipo.eNLT_VentaNormal
                    strResult = "0"
                Case eNotaLineaTipo.eNLT_Devolucion
                    strResult = "1"
                Case eNotaLineaTipo.eNLT_Defectuoso
                    strResult = "2"
                Case eNotaLineaTipo.eNLT_Caducado
                    strResult = "3"
                Case eNotaLineaTipo.eNLT_Abono
                    strResult = "4"
                Case eNotaLineaTipo.eNLT_RegaloAutomatico
                    strResult = "5"
                Case eNotaLineaTipo.eNLT_Envases
                    strResult = "6"
            End Select
            TipoLineaToString = strResult
        End Function

        ''' <summary>
        ''' Gives a fixed Spanish display text per member; a value outside the enum returns an empty
        ''' string.
        ''' </summary>
        Public Shared Function TipoLineaToDescripcion(ByVal tipo As eNotaLineaTipo) As String
            Dim strResult As String
            strResult = ""
            Select Case tipo
                Case eNotaLineaTipo.eNLT_VentaNormal
                    strResult = "Venta Normal"
                Case eNotaLineaTipo.eNLT_Devolucion
                    strResult = "Devolucion"
                Case eNotaLineaTipo.eNLT_Defectuoso
                    strResult = "Defectuoso"
                Case eNotaLineaTipo.eNLT_Caducado
                    strResult = "Caducado"
                Case eNotaLineaTipo.eNLT_Abono
                    strResult = "Abono"
                Case eNotaLineaTipo.eNLT_RegaloAutomatico
                    strResult = "Regalo Automatico"
                Case eNotaLineaTipo.eNLT_Envases
                    strResult = "Envase"
            End Select
            TipoLineaToDescripcion = strResult
        End Function

        ''' <summary>
        ''' Reverses TipoLineaToString, for example "3" gives eNLT_Caducado. Any other text, such as
        ''' "7", a space or Nothing, matches no case; the function then ends without Return and
        ''' yields the enum's default value 0, which is eNLT_VentaNormal.
        ''' </summary>
        Public Shared Function StringToTipoLinea(ByVal texto As String) As eNotaLineaTipo
            Select Case texto
                Case "0"
                    Return eNotaLineaTipo.eNLT_VentaNormal
                Case "1"
                    Return eNotaLineaTipo.eNLT_Devolucion
                Case "2"
                    Return eNotaLineaTipo.eNLT_Defectuoso
                Case "3"
                    Return eNotaLineaTipo.eNLT_Caducado
                Case "4"
                    Return eNotaLineaTipo.eNLT_Abono
                Case "5"
                    Return eNotaLineaTipo.eNLT_RegaloAutomatico
                Case "6"
                    Return eNotaLineaTipo.eNLT_Envases
            End Select
        End Function

        ''' <summary>
        ''' Shadows the base member so the constructor and callers get the directory held by
        ''' CTablasTemporales.Dir.
        ''' </summary>
        Public Shared Shadows ReadOnly Property Directorio() As String
            Get
                Directorio = CTablasTemporales.Dir
            End Get
        End Property
        Public Shared Shadows ReadOnly Property NombreFichero() As String
            Get
                ' The False argument and the shared base name "NLT" are passed unchanged on every
                ' read, so the name is produced anew by CConfigDir each time the property is read.
                NombreFichero = CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get
        End Property
        ''' <summary>
        ''' Exposes the shared collection itself, not a copy, so changes a caller makes to it are
        ''' seen by every user of this class.
        ''' </summary>
        Public Shared Shadows ReadOnly Property Rutas() As Collection
            Get
                Rutas = m_colListaRutas
            End Get
        End Property
#End Region

    End Class
End Namespace
