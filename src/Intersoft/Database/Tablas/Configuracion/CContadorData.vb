' Keeps a small fixed-width configuration table of document counters, one row per counter kind,
' each holding a two-character code, a translated description, a six-digit value and a
' three-character series. The enum ties each kind to its stored code and label, and GetCodContador
' maps note-type strings onto the enum. Constructing an instance lays out the columns and, if the
' file does not exist yet, seeds it through Inicializado with a zero-valued row for every kind.
' GetValor and SetValor each open their own instance and find the row by code through GetRegistro.
' GetValor works out and formats the next number, while only SetValor writes a value back.
Imports System.IO
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Busqueda
Imports PocketPC.Intersoft.Database.Tablas.Configuracion
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Preventa.Config

Namespace Intersoft.Database.Tablas.Configuracion

    ''' <summary>
    ''' Each instance owns one open-or-closed handle on the counter file, plus a single reusable
    ''' search object keyed on the code column.
    ''' </summary>
    Public Class CContadorData
        Inherits CFileTable

#Region " c_Contador_* "


        ''' <summary>
        ''' The enum values are only identifiers inside the program. The code actually stored in the
        ''' file comes from GetCodigo, so the numbers here need not match the stored codes
        ''' (LIQUIDACION is 12 here but "20" on disk).
        ''' </summary>
        Public Enum CodContador
            c_CONTADOR_FACTURAS = 1
            c_CONTADOR_ALBARAN = 2
            c_CONTADOR_INDIRECTOS = 3
            c_CONTADOR_ADICIONALES = 4
            c_CONTADOR_PREVENTA_FACTURAS = 5
            c_CONTADOR_PREVENTA_ALBARAN = 6
            c_CONTADOR_PREVENTA_INDIRECTOS = 7
            c_CONTADOR_PREVENTA_ADICIONALES = 8
            c_CONTADOR_PREVENTA_GENERAL = 9
            c_CONTADOR_COBROS = 10
            c_CONTADOR_GASTOS = 11
            c_CONTADOR_LIQUIDACION = 12
            c_CONTADOR_CARGA = 13
            c_CONTADOR_RECUENTO = 14
            c_CONTADOR_PEDIDO_ALMACEN = 15
        End Enum

        ''' <summary>
        ''' The note-type numbering is not the same as the enum numbering. Type "3" gives
        ''' ADICIONALES, stored as "04", and "4" gives INDIRECTOS, stored as "03"; types "7" and "8"
        ''' cross over the same way. Any other string matches no case, so the function returns the
        ''' enum's default 0, which is no defined member.
        ''' </summary>
        Public Shared Function GetCodContador(ByVal CodTipoNota As String) As CodContador
            Select Case CodTipoNota

                Case "1"
                    Return CodContador.c_CONTADOR_FACTURAS

                Case "2"
                    Return CodContador.c_CONTADOR_ALBARAN

                Case "3"
                    Return CodContador.c_CONTADOR_ADICIONALES

                Case "4"
                    Return CodContador.c_CONTADOR_INDIRECTOS

                Case "5"
                    Return CodContador.c_CONTADOR_PREVENTA_FACTURAS

                Case "6"
                    Return CodContador.c_CONTADOR_PREVENTA_ALBARAN

                Case "7"
                    Return CodContador.c_CONTADOR_PREVENTA_ADICIONALES

                Case "8"
                    Return CodContador.c_CONTADOR_PREVENTA_INDIRECTOS

                Case "9"
                    Return CodContador.c_CONTADOR_PREVENTA_GENERAL

                Case "10"
                    Return CodContador.c_CONTADOR_COBROS

                Case "11"
                    Return CodContador.c_CONTADOR_GASTOS

                Case "20"
                    Return CodContador.c_CONTADOR_LIQUIDACION

                Case "21"
                    Return CodContador.c_CONTADOR_CARGA

                Case "22"
                    Return CodContador.c_CONTADOR_RECUENTO
                Case "23"
                    Return CodContador.c_CONTADOR_PEDIDO_ALMACEN
            End Select
        End Function

        ''' <summary>
        ''' Gives the two-character key written to the code column and used for lookups. Zero
        ''' padding keeps text order in line with numeric order: "09" sorts before "10", whereas "9"
        ''' would sort after "10". An undefined enum value matches no case and yields Nothing.
        ''' </summary>
        Private Shared Function GetCodigo(ByVal Contador As CodContador) As String
            Select Case Contador

                Case CodContador.c_CONTADOR_FACTURAS
                    Return "01"

                Case CodContador.c_CONTADOR_ALBARAN
                    Return "02"

                Case CodContador.c_CONTADOR_INDIRECTOS
                    Return "03"

                Case CodContador.c_CONTADOR_ADICIONALES
                    Return "04"

                Case CodContador.c_CONTADOR_PREVENTA_FACTURAS
                    Return "05"

                Case CodContador.c_CONTADOR_PREVENTA_ALBARAN
                    Return "06"

                Case CodContador.c_CONTADOR_PREVENTA_INDIRECTOS
                    Return "07"

                Case CodContador.c_CONTADOR_PREVENTA_ADICIONALES
                    Return "08"

                Case CodContador.c_CONTADOR_PREVENTA_GENERAL
                    Return "09"

                Case CodContador.c_CONTADOR_COBROS
                    Return "10"

                Case CodContador.c_CONTADOR_GASTOS
                    Return "11"

                Case CodContador.c_CONTADOR_LIQUIDACION
                    Return "20"

                Case CodContador.c_CONTADOR_CARGA
                    Return "21"

                Case CodContador.c_CONTADOR_RECUENTO
                    Return "22"
                Case CodContador.c_CONTADOR_PEDIDO_ALMACEN
                    Return "23"
            End Select
        End Function

        ''' <summary>
        ''' The label is translated when it is called. A row therefore keeps the description in
        ''' whatever language was active when it was created, and the same text also names the
        ''' counter in error-context strings.
        ''' </summary>
        Private Shared Function GetDescripcion(ByVal Contador As CodContador) As String
            Select Case Contador

                Case CodContador.c_CONTADOR_FACTURAS
                    Return CIdiomaData.TRANS("Facturas")

                Case CodContador.c_CONTADOR_ALBARAN
                    Return CIdiomaData.TRANS("Albaranes")

                Case CodContador.c_CONTADOR_INDIRECTOS
                    Return CIdiomaData.TRANS("Indirectos")

                Case CodContador.c_CONTADOR_ADICIONALES
                    Return CIdiomaData.TRANS("Adicionales")

                Case CodContador.c_CONTADOR_PREVENTA_FACTURAS
                    Return CIdiomaData.TRANS("Pedidos Factura")

                Case CodContador.c_CONTADOR_PREVENTA_ALBARAN
                    Return CIdiomaData.TRANS("Pedidos Albaran")

                Case CodContador.c_CONTADOR_PREVENTA_INDIRECTOS
                    Return CIdiomaData.TRANS("Pedidos Indire.")

                Case CodContador.c_CONTADOR_PREVENTA_ADICIONALES
                    Return CIdiomaData.TRANS("Pedidos Adicio.")

                Case CodContador.c_CONTADOR_PREVENTA_GENERAL
                    Return CIdiomaData.TRANS("Pedidos General")

                Case CodContador.c_CONTADOR_COBROS
                    Return CIdiomaData.TRANS("Cobros")

                Case CodContador.c_CONTADOR_GASTOS
                    Return CIdiomaData.TRANS("Gastos")

                Case CodContador.c_CONTADOR_LIQUIDACION
                    Return CIdiomaData.TRANS("Liquidacion")

                Case CodContador.c_CONTADOR_CARGA
                    Return CIdiomaData.TRANS("Carga")

                Case CodContador.c_CONTADOR_RECUENTO
                    Return CIdiomaData.TRANS("Recuento")
                Case CodContador.c_CONTADOR_PEDIDO_ALMACEN
                    Return CIdiomaData.TRANS("Pedido Almacen")
            End Select
        End Function


#End Region
        ''' <summary>
        ''' Positions of the fields inside m_Columnas and inside each CFileRow, which is why
        ''' Inicializado can use the plain indexes 0 to 3.
        ''' </summary>
        Public Enum CampoIndex
            c_CODIGO = 0
            c_DESC = 1
            c_CONTADOR = 2
            c_SERIE = 3
        End Enum


        ''' <summary>
        ''' Shared by GetRegistro, Inicializado and, through ObjetoBusquedaDicotomica, SetValor.
        ''' Each user sets Valor to the wanted code just before searching or inserting, so a value
        ''' left over from an earlier call is never relied on.
        ''' </summary>
        Protected m_BusquedaCodigo As CBusquedaCampo

        ''' <summary>
        ''' These are shared, not per instance, so every instance of this class resolves to the same
        ''' file.
        ''' </summary>
        Protected Shared m_ExtensionFichero As String = "CFG"
        Protected Shared m_NombreFichero As String = "CTD"

        Public Shared ReadOnly Property Directorio() As String
            Get
                Return CTablasConfiguracion.Dir
            End Get
        End Property

        Public Shared ReadOnly Property NombreFichero() As String
            Get
                Return CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get
        End Property

        ''' <summary>
        ''' Exposes the instance's search object so that shared code such as SetValor can set the
        ''' key before an ordered insert.
        ''' </summary>
        Public ReadOnly Property ObjetoBusquedaDicotomica() As CBusquedaCampo
            Get
                Return m_BusquedaCodigo
            End Get
        End Property


        ''' <summary>
        ''' The columns must be defined before the search object is created, because the search
        ''' object is built from the code column.
        ''' </summary>
        Public Sub New()
            MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, False)
            Dim Err As New CErrorDesc

            ' The record is laid out back to back: code at 0 to 1, description at 2 to 21, counter
            ' at 22 to 27 (six digits, hence the 999999 limit in GetValor) and series at 28 to 30.
            ReDim Me.m_Columnas(4)
            Me.m_Columnas(CampoIndex.c_CODIGO) = New Database.CFileColumn(CampoIndex.c_CODIGO, 0, 2, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_DESC) = New Database.CFileColumn(CampoIndex.c_DESC, 2, 20, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_CONTADOR) = New Database.CFileColumn(CampoIndex.c_CONTADOR, 22, 6, DbType.Int32, True, "", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_SERIE) = New Database.CFileColumn(CampoIndex.c_SERIE, 28, 3, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)

            Me.TamanoRegistro(m_TamanoReg)

            ReDim Me.m_DBIndex(1)
            Me.m_DBIndex(0) = New Database.CClusteredIndex(Me)

            m_BusquedaCodigo = New CBusquedaCampo(Me.m_Columnas(CampoIndex.c_CODIGO))

            ' Seeding happens only when the file is missing, so an existing file keeps its
            ' counters. A constructor cannot return an IErrorDesc, so a seeding failure is turned
            ' into an exception carrying the error text.
            If Not System.IO.File.Exists(Ruta) Then
                Err = Me.Inicializado
                If Err.IsError Then Throw New Exception(Err.ToString)
            End If
        End Sub


        ''' <summary>
        ''' The file must already be open, and the failed assertion is returned as the error. On
        ''' success, dr holds the row whose code matches the counter. Callers treat a dr left as
        ''' Nothing as "row not present". Exceptions are published into the returned error rather
        ''' than thrown.
        ''' </summary>
        Public Function GetRegistro(ByVal Contador As CodContador, ByRef dr As CFileRow) As IErrorDesc
            Dim Err As New CErrorDesc
            Dim Met As String = "CContadorData::GetRegistro('" & GetDescripcion(Contador) & "')"

            If Err.NotAssert(Me.EstaAbierto, "Me.EstaAbierto = True", Met) Then Return Err

            Try
                ' The key must be set before the search, since m_BusquedaCodigo may still hold the
                ' code from an earlier call.
                m_BusquedaCodigo.Valor = GetCodigo(Contador)

                Err = Me.BusquedaDicotomica(m_BusquedaCodigo, dr)

            Catch Ex As Exception
                Err.Publish(Ex, Met)
            End Try
            Return Err
        End Function

        ''' <summary>
        ''' Reads the stored counter and hands back the next number, both raw in Valor and formatted
        ''' in ValorFormateado. It never calls Modificar, so the incremented value is not saved
        ''' here; persisting it is left to SetValor. Example: stored 41 with series "A" gives Valor
        ''' 42 and "00A/000042".
        ''' </summary>
        Public Shared Function GetValor(ByVal Contador As CodContador, ByRef ValorFormateado As String, ByRef Valor As Integer) As IErrorDesc
            Dim Err As New CErrorDesc
            Dim Met As String = "CContadorData::GetValor('" & GetDescripcion(Contador) & "')"
            Dim ContadorData As CContadorData

            Try
                ContadorData = New CContadorData
                ' OpenOrCreate, together with the constructor's seeding, means a missing file is
                ' created and filled before the lookup.
                Err = ContadorData.AbrirFichero(True, System.IO.FileMode.OpenOrCreate)
                If Err.IsError Then Return Err

                Dim dr As CFileRow

                'Comprueba si existe el contador, y lo pilla
                Err = ContadorData.GetRegistro(Contador, dr)
                If Err.IsError Then ContadorData.CerrarFichero() : Return Err

                ' When the row is missing, a new row object is created but not inserted. The
                ' caller still gets 1 as the first number, formatted with an empty series and so
                ' with the agent code as prefix.
                Dim HaRecojido_Contador As Boolean = Not dr Is Nothing
                If Not HaRecojido_Contador Then
                    'El contador no existe, lo crea
                    Err = ContadorData.CrearFileRow(dr)
                    If Err.IsError Then ContadorData.CerrarFichero() : Return Err
                    Valor = 1
                    ValorFormateado = FormatContador(Valor, "")
                Else
                    'El contador sí existe, le suma uno
                    Valor = dr(CampoIndex.c_CONTADOR)
                    ' The counter column is six characters wide. 999999 + 1 would need seven
                    ' digits, so the count wraps back to 1 instead.
                    If Valor = 999999 Then
                        Valor = 1
                    Else
                        Valor = Valor + 1
                    End If
                    ValorFormateado = FormatContador(Valor, dr(CampoIndex.c_SERIE))
                End If
                ContadorData.CerrarFichero()
            Catch Ex As Exception
                Err.Publish(Ex, Met)
            End Try
            Return Err
        End Function

        ''' <summary>
        ''' Stores Valor as the current count for an existing row. When the row is missing, it
        ''' inserts a fresh row with code, translated description, counter 0 and empty series, and
        ''' Valor is not written during that call.
        ''' </summary>
        Public Shared Function SetValor(ByVal Contador As CodContador, ByVal Valor As Integer) As IErrorDesc
            Dim Err As New CErrorDesc
            Dim Met As String = "CContadorData::SetValor('" & GetDescripcion(Contador) & "', " & Valor & ")"

            Dim ContadorData As CContadorData
            Try
                ContadorData = New CContadorData
                Err = ContadorData.AbrirFichero(True, System.IO.FileMode.OpenOrCreate)
                If Err.IsError Then Return Err

                Dim dr As CFileRow

                'Comprueba si existe el contador, y lo pilla
                Err = ContadorData.GetRegistro(Contador, dr)
                If Err.IsError Then ContadorData.CerrarFichero() : Return Err

                Dim HaRecojido_Contador As Boolean = Not dr Is Nothing
                If Not HaRecojido_Contador Then
                    'El contador no existe, lo crea
                    Err = ContadorData.CrearFileRow(dr)
                    If Err.IsError Then ContadorData.CerrarFichero() : Return Err
                    dr.Value(CampoIndex.c_CODIGO) = GetCodigo(Contador)
                    dr.Value(CampoIndex.c_DESC) = GetDescripcion(Contador)
                    ' The key is set on the shared search object just before the insert so that
                    ' InsertarOrdenado places the row by this code.
                    dr.Value(CampoIndex.c_CONTADOR) = 0
                    dr.Value(CampoIndex.c_SERIE) = ""
                    ContadorData.ObjetoBusquedaDicotomica.Valor = dr(CampoIndex.c_CODIGO)
                    Err = ContadorData.InsertarOrdenado(dr, ContadorData.ObjetoBusquedaDicotomica, False)
                    If Err.IsError Then ContadorData.CerrarFichero() : Return Err
                Else
                    ' Only the counter field changes; code, description and series keep their
                    ' stored values.
                    dr.Value(CampoIndex.c_CONTADOR) = Valor
                    Err = ContadorData.Modificar(dr)
                    If Err.IsError Then ContadorData.CerrarFichero() : Return Err
                End If
                ContadorData.CerrarFichero()
            Catch Ex As Exception
                Err.Publish(Ex, Met)
            End Try
            ' Runs on both the normal path and the Catch path. If the constructor threw,
            ' ContadorData is still Nothing, which is why it is checked first.
            If Not ContadorData Is Nothing Then ContadorData.CerrarFichero()
            Return Err
        End Function

        ''' <summary>
        ''' Builds "SSS/NNNNNN": the value is left-padded to six digits and the trimmed series to
        ''' three characters. A blank series falls back to the agent code. For example, Valor 7 with
        ''' series " " and agent code "5" gives "005/000007". PadLeft never shortens, so a longer
        ''' series or agent code keeps its full length.
        ''' </summary>
        Private Shared Function FormatContador(ByVal Valor As Long, ByVal Serie As String) As String
            Dim ValorFormateado As String = Valor.ToString
            ValorFormateado = ValorFormateado.PadLeft(6, "0"c)
            Serie = Serie.Trim
            Dim SerieFormateado As String
            ' Trimming first means a series made only of spaces counts as empty and takes the
            ' agent code.
            If Serie.Length = 0 Then
                SerieFormateado = CAgenteData.CodigoAgente.PadLeft(3, "0"c)
            Else
                SerieFormateado = Serie.PadLeft(3, "0"c)
            End If
            FormatContador = SerieFormateado & "/" & ValorFormateado
        End Function

        ''' <summary>
        ''' Opens the file and inserts one row for each of the 15 enum members, each with counter 0
        ''' so that the first GetValor returns 1, and an empty series. Every insert sets the search
        ''' key to the row's own code first. Any failure closes the file and returns the error.
        ''' </summary>
        Public Function Inicializado() As IErrorDesc
            Dim Err As New CErrorDesc
            Dim Met As String = GetType(CContadorData).Name & "::Inicializado()"
            Try
                Err = Me.AbrirFichero(True, Global.System.IO.FileMode.OpenOrCreate)
                If Err.IsError Then Return Err

                ' One row object is filled and inserted repeatedly; each block overwrites all four
                ' fields before its insert.
                Dim dr As CFileRow
                Err = CrearFileRow(dr)
                If Err.IsError Then Me.CerrarFichero() : Return Err
                dr.Value(0) = GetCodigo(CodContador.c_CONTADOR_FACTURAS)
                dr.Value(1) = GetDescripcion(CodContador.c_CONTADOR_FACTURAS)
                dr.Value(2) = 0
                dr.Value(3) = ""
                m_BusquedaCodigo.Valor = dr(0)
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
                If Err.IsError Then Me.CerrarFichero() : Return Err

                dr.Value(0) = GetCodigo(CodContador.c_CONTADOR_ALBARAN)
                dr.Value(1) = GetDescripcion(CodContador.c_CONTADOR_ALBARAN)
                dr.Value(2) = 0
                dr.Value(3) = ""
                m_BusquedaCodigo.Valor = dr(0)
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
                If Err.IsError Then Me.CerrarFichero() : Return Err

                dr.Value(0) = GetCodigo(CodContador.c_CONTADOR_INDIRECTOS)
                dr.Value(1) = GetDescripcion(CodContador.c_CONTADOR_INDIRECTOS)
                dr.Value(2) = 0
                dr.Value(3) = ""
                m_BusquedaCodigo.Valor = dr(0)
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
                If Err.IsError Then Me.CerrarFichero() : Return Err

                dr.Value(0) = GetCodigo(CodContador.c_CONTADOR_ADICIONALES)
                dr.Value(1) = GetDescripcion(CodContador.c_CONTADOR_ADICIONALES)
                dr.Value(2) = 0
                dr.Value(3) = ""
                m_BusquedaCodigo.Valor = dr(0)
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
                If Err.IsError Then Me.CerrarFichero() : Return Err

                dr.Value(0) = GetCodigo(CodContador.c_CONTADOR_PREVENTA_FACTURAS)
                dr.Value(1) = GetDescripcion(CodContador.c_CONTADOR_PREVENTA_FACTURAS)
                dr.Value(2) = 0
                dr.Value(3) = ""
                m_BusquedaCodigo.Valor = dr(0)
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
                If Err.IsError Then Me.CerrarFichero() : Return Err

                dr.Value(0) = GetCodigo(CodContador.c_CONTADOR_PREVENTA_ALBARAN)
                dr.Value(1) = GetDescripcion(CodContador.c_CONTADOR_PREVENTA_ALBARAN)
                dr.Value(2) = 0
                dr.Value(3) = ""
                m_BusquedaCodigo.Valor = dr(0)
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
                If Err.IsError Then Me.CerrarFichero() : Return Err

                dr.Value(0) = GetCodigo(CodContador.c_CONTADOR_PREVENTA_INDIRECTOS)
                dr.Value(1) = GetDescripcion(CodContador.c_CONTADOR_PREVENTA_INDIRECTOS)
                dr.Value(2) = 0
                dr.Value(3) = ""
                m_BusquedaCodigo.Valor = dr(0)
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
                If Err.IsError Then Me.CerrarFichero() : Return Err

                dr.Value(0) = GetCodigo(CodContador.c_CONTADOR_PREVENTA_ADICIONALES)
                dr.Value(1) = GetDescripcion(CodContador.c_CONTADOR_PREVENTA_ADICIONALES)
                dr.Value(2) = 0
                dr.Value(3) = ""
                m_BusquedaCodigo.Valor = dr(0)
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
                If Err.IsError Then Me.CerrarFichero() : Return Err

                dr.Value(0) = GetCodigo(CodContador.c_CONTADOR_PREVENTA_GENERAL)
                dr.Value(1) = GetDescripcion(CodContador.c_CONTADOR_PREVENTA_GENERAL)
                dr.Value(2) = 0
                dr.Value(3) = ""
                m_BusquedaCodigo.Valor = dr(0)
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
                If Err.IsError Then Me.CerrarFichero() : Return Err

                ' GASTOS ("11") is inserted before COBROS ("10"), so the calls do not run in
                ' ascending code order. Placement is handled by the ordered insert on the key set
                ' just before it.
                dr.Value(0) = GetCodigo(CodContador.c_CONTADOR_GASTOS)
                dr.Value(1) = GetDescripcion(CodContador.c_CONTADOR_GASTOS)
                dr.Value(2) = 0
                dr.Value(3) = ""
                m_BusquedaCodigo.Valor = dr(0)
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
                If Err.IsError Then Me.CerrarFichero() : Return Err

                dr.Value(0) = GetCodigo(CodContador.c_CONTADOR_COBROS)
                dr.Value(1) = GetDescripcion(CodContador.c_CONTADOR_COBROS)
                dr.Value(2) = 0
                dr.Value(3) = ""
                m_BusquedaCodigo.Valor = dr(0)
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
                If Err.IsError Then Me.CerrarFichero() : Return Err

                dr.Value(0) = GetCodigo(CodContador.c_CONTADOR_LIQUIDACION)
                dr.Value(1) = GetDescripcion(CodContador.c_CONTADOR_LIQUIDACION)
                dr.Value(2) = 0
                dr.Value(3) = ""
                m_BusquedaCodigo.Valor = dr(0)
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
                If Err.IsError Then Me.CerrarFichero() : Return Err

                dr.Value(0) = GetCodigo(CodContador.c_CONTADOR_CARGA)
                dr.Value(1) = GetDescripcion(CodContador.c_CONTADOR_CARGA)
                dr.Value(2) = 0
                dr.Value(3) = ""
                m_BusquedaCodigo.Valor = dr(0)
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
                If Err.IsError Then Me.CerrarFichero() : Return Err

                dr.Value(0) = GetCodigo(CodContador.c_CONTADOR_RECUENTO)
                dr.Value(1) = GetDescripcion(CodContador.c_CONTADOR_RECUENTO)
                dr.Value(2) = 0
                dr.Value(3) = ""
                m_BusquedaCodigo.Valor = dr(0)
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
                If Err.IsError Then Me.CerrarFichero() : Return Err

                dr.Value(0) = GetCodigo(CodContador.c_CONTADOR_PEDIDO_ALMACEN)
                dr.Value(1) = GetDescripcion(CodContador.c_CONTADOR_PEDIDO_ALMACEN)
                dr.Value(2) = 0
                dr.Value(3) = ""
                m_BusquedaCodigo.Valor = dr(0)
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
                If Err.IsError Then Me.CerrarFichero() : Return Err
                Me.CerrarFichero()
            Catch Ex As Exception
                Err.Publish(Ex, Met)
            Finally
                ' Finally also runs after the early Return statements and after a published
                ' exception, so the file is closed on every path out of the method.
                Me.CerrarFichero()
            End Try

            Return Err
        End Function

    End Class

End Namespace
