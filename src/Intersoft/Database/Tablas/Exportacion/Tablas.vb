' Defines the fixed-width record layouts of the export files (new clients, collections,
' activities, load headers and load lines), plus a small helper for the configuration tables. Each
' export class derives from CFileTable. Its constructor gives the base the export directory, a
' file name resolved from a three-letter code through CConfigDir, the extension "DES" and the
' export encryption flag. It then fills m_Columnas with one CFileColumn per CampoIndex value, each
' column starting where the previous one ends, and finally calls TamanoRegistro. AgregarCobro and
' AgregarActividad each create a table, open its file for appending, fill a row, append it and
' dispose the table in Finally, reporting failures through an error descriptor instead of
' throwing.
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices.Marshal


#Region " TABLAS DE EXPORTACION "

Namespace Intersoft.Database.Tablas.Exportacion

#Region " TABLA FICHERO CLIENTES "

    ''' <summary>
    ''' Layout of the new-client export file. The columns are contiguous and the last one ends at
    ''' offset 242, so each record holds 242 characters of field data.
    ''' </summary>
    Public Class CClienteNewData
        Inherits CFileTable

#Region " Constantes "

        ''' <summary>
        ''' These are Shared and not ReadOnly, so assigning either one changes the file that every
        ''' later instance of this class opens. Each export class declares its own pair, because the
        ''' classes all derive from CFileTable and not from each other.
        ''' </summary>
        Protected Shared m_ExtensionFichero As String = "DES"
        Protected Shared m_NombreFichero As String = "NCL"

#End Region

#Region " Campos "

        ''' <summary>
        ''' Each value is both the index into m_Columnas and the column number handed to
        ''' CFileColumn, so inserting a member shifts every later column and the row values written
        ''' through this enum.
        ''' </summary>
        Enum CampoIndex
            c_CODIGO                 '0
            c_NOMBRE_COMERCIAL       '1
            c_RAZON_SOCIAL           '2
            c_DIRECCION              '3
            c_POBLACION              '4
            c_CIF                    '5
            c_TELEFONOS              '6
            c_CONTACTO               '7
            c_IMPUESTOS              '8
            c_IMPUESTOS_ESPECIALES   '9
            c_TARIFA                 '10
            c_VALORACION_NOTA        '11
            c_DESC1                  '12
            c_DESC2                  '13
            c_DESC3                  '14
            c_GRUPO                  '15
            c_RIESGO                 '16
            c_TIPO_RIESGO            '17
            c_COD_TIPO_NOTA          '18
            c_C_TIPO_NOTA            '19
            c_COD_FORMA_PAGO         '20
            c_C_FORMA_PAGO           '21
            c_EXCLUSIVIDAD           '22
            c_MOD_DESC1              '23
            c_MOD_DESC2              '24
            c_MOD_DESC3              '25
            c_ALTERNATIVO            '26
            c_SU_PROVEEDOR           '27
        End Enum

#End Region

#Region " Propiedades "

        ''' <summary>
        ''' This is Shared because the constructor passes it to MyBase.New, and VB does not allow
        ''' instance members in that call.
        ''' </summary>
        Public Shared ReadOnly Property Directorio() As String
            Get
                Return CTablasExportacion.Dir
            End Get
        End Property

        ''' <summary>
        ''' The False argument is passed unchanged to CConfigDir.NombreFichero, which turns the
        ''' "NCL" code into the actual file name.
        ''' </summary>
        Public Shared ReadOnly Property NombreFichero() As String
            Get
                Return PocketPC.Intersoft.Preventa.Config.CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get
        End Property

#End Region

#Region " Metodos Protected "

#End Region

#Region " Metodos Public "

        ' NOTA: no se tiene en cuenta lo del campo opcional de Clientes a - d

        Public Sub New()

            ' Every setting here is read when the instance is built, so a change to the shared
            ' name or the encryption flag affects only tables created afterwards.
            MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, PocketPC.Intersoft.Crypto.Licencia.CGlobalData.EncriptarExportacion)

            ' ReDim takes an upper bound, so 28 gives slots 0 to 28. Slots 0 to 27 are filled
            ' below, one for each CampoIndex member.
            ReDim Me.m_Columnas(28)

            'campo   pos    long  tipo          oblig   predet        alineac
            Me.m_Columnas(CampoIndex.c_CODIGO) = _
                        New CFileColumn(CampoIndex.c_CODIGO, 0, 10, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            ' The trade name starts at offset 10, right after the 10-character code (0 to 9). From
            ' here on, each position is the previous position plus the previous length.
            Me.m_Columnas(CampoIndex.c_NOMBRE_COMERCIAL) = _
                        New CFileColumn(CampoIndex.c_NOMBRE_COMERCIAL, 10, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_RAZON_SOCIAL) = _
                        New CFileColumn(CampoIndex.c_RAZON_SOCIAL, 40, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_DIRECCION) = _
                        New CFileColumn(CampoIndex.c_DIRECCION, 70, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_POBLACION) = _
                        New CFileColumn(CampoIndex.c_POBLACION, 100, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_CIF) = _
                        New CFileColumn(CampoIndex.c_CIF, 130, 14, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_TELEFONOS) = _
                        New CFileColumn(CampoIndex.c_TELEFONOS, 144, 20, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_CONTACTO) = _
                        New CFileColumn(CampoIndex.c_CONTACTO, 164, 20, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            ' These single-character columns are mandatory but carry defaults ("1", "D"), so a row
            ' that leaves them empty still gets a defined value when the base class uses the
            ' defaults.
            Me.m_Columnas(CampoIndex.c_IMPUESTOS) = _
                        New CFileColumn(CampoIndex.c_IMPUESTOS, 184, 1, DbType.String, True, "1", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_IMPUESTOS_ESPECIALES) = _
                        New CFileColumn(CampoIndex.c_IMPUESTOS_ESPECIALES, 185, 1, DbType.String, True, "D", CFileColumn.eAlineacion.Izquierda)
            ' The tariff is an Int32 squeezed into 2 characters, so it fits values up to 99, or -9
            ' with a sign, once written as text.
            Me.m_Columnas(CampoIndex.c_TARIFA) = _
                        New CFileColumn(CampoIndex.c_TARIFA, 186, 2, DbType.Int32, True, "1", CFileColumn.eAlineacion.Derecha)
            Me.m_Columnas(CampoIndex.c_VALORACION_NOTA) = _
                        New CFileColumn(CampoIndex.c_VALORACION_NOTA, 188, 1, DbType.String, True, "D", CFileColumn.eAlineacion.Izquierda)
            ' Each discount is a 5-character decimal from offset 189 (189 to 193, 194 to 198, 199
            ' to 203). Its default "0.0" uses a dot as the decimal separator.
            Me.m_Columnas(CampoIndex.c_DESC1) = _
                        New CFileColumn(CampoIndex.c_DESC1, 189, 5, DbType.Decimal, True, "0.0", CFileColumn.eAlineacion.Derecha)
            Me.m_Columnas(CampoIndex.c_DESC2) = _
                        New CFileColumn(CampoIndex.c_DESC2, 194, 5, DbType.Decimal, True, "0.0", CFileColumn.eAlineacion.Derecha)
            Me.m_Columnas(CampoIndex.c_DESC3) = _
                        New CFileColumn(CampoIndex.c_DESC3, 199, 5, DbType.Decimal, True, "0.0", CFileColumn.eAlineacion.Derecha)
            Me.m_Columnas(CampoIndex.c_GRUPO) = _
                        New CFileColumn(CampoIndex.c_GRUPO, 204, 10, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            ' The risk is mandatory but its default is empty, so unlike the neighbouring flags it
            ' gets no fallback value from the layout.
            Me.m_Columnas(CampoIndex.c_RIESGO) = _
                        New CFileColumn(CampoIndex.c_RIESGO, 214, 8, DbType.Decimal, True, "", CFileColumn.eAlineacion.Derecha)
            Me.m_Columnas(CampoIndex.c_TIPO_RIESGO) = _
                        New CFileColumn(CampoIndex.c_TIPO_RIESGO, 222, 1, DbType.String, True, "0", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_COD_TIPO_NOTA) = _
                        New CFileColumn(CampoIndex.c_COD_TIPO_NOTA, 223, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_C_TIPO_NOTA) = _
                        New CFileColumn(CampoIndex.c_C_TIPO_NOTA, 224, 1, DbType.String, True, "D", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_COD_FORMA_PAGO) = _
                        New CFileColumn(CampoIndex.c_COD_FORMA_PAGO, 225, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_C_FORMA_PAGO) = _
                        New CFileColumn(CampoIndex.c_C_FORMA_PAGO, 226, 1, DbType.String, True, "D", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_EXCLUSIVIDAD) = _
                        New CFileColumn(CampoIndex.c_EXCLUSIVIDAD, 227, 1, DbType.String, True, "0", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_MOD_DESC1) = _
                        New CFileColumn(CampoIndex.c_MOD_DESC1, 228, 1, DbType.String, True, "D", CFileColumn.eAlineacion.Izquierda)
            ' MOD_DESC2 and MOD_DESC3 are not mandatory, unlike MOD_DESC1, yet they still declare
            ' "D" as their default.
            Me.m_Columnas(CampoIndex.c_MOD_DESC2) = _
                        New CFileColumn(CampoIndex.c_MOD_DESC2, 229, 1, DbType.String, False, "D", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_MOD_DESC3) = _
                        New CFileColumn(CampoIndex.c_MOD_DESC3, 230, 1, DbType.String, False, "D", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_ALTERNATIVO) = _
                        New CFileColumn(CampoIndex.c_ALTERNATIVO, 231, 1, DbType.String, True, "D", CFileColumn.eAlineacion.Izquierda)
            ' The supplier field spans offsets 232 to 241. Its end, 232 + 10 = 242, is the total
            ' width of the column data.
            Me.m_Columnas(CampoIndex.c_SU_PROVEEDOR) = _
                        New CFileColumn(CampoIndex.c_SU_PROVEEDOR, 232, 10, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)

            ' This comes only after every column has been assigned, so any new column must be
            ' added above this call.
            Me.TamanoRegistro(m_TamanoReg)

        End Sub

#End Region

    End Class

#End Region

#Region " TABLA FICHERO DE COBROS "

    ''' <summary>
    ''' Layout of the collections export file ("COB"). Its ten contiguous columns end at offset 76 +
    ''' 1 = 77.
    ''' </summary>
    Public Class CCobroData
        Inherits CFileTable

#Region " Constantes "

        ''' <summary>
        ''' This pair is Shared and writable, like the one in the client layout, and belongs to this
        ''' class alone.
        ''' </summary>
        Protected Shared m_ExtensionFichero As String = "DES"
        Protected Shared m_NombreFichero As String = "COB"

#End Region

#Region " Campos "

        ''' <summary>
        ''' Member order fixes the slot in m_Columnas, and AgregarCobro relies on these names to
        ''' fill the row.
        ''' </summary>
        Enum CampoIndex
            c_COD_CLIENTE     '0
            c_NUM_NOTA        '1
            c_COD_TIPO_NOTA   '2
            c_REMESA          '3
            c_FECHA_NOTA      '4
            c_NUM_RECIBO      '5
            c_IMPORTE         '6
            c_FECHA           '7
            c_COD_FORMA_PAGO  '8
            c_IMPRESA         '9
        End Enum

#End Region

#Region " Propiedades "

        ''' <summary>
        ''' Both the directory and the file name are Shared so that the constructor can pass them to
        ''' MyBase.New.
        ''' </summary>
        Public Shared ReadOnly Property Directorio() As String
            Get
                Return CTablasExportacion.Dir
            End Get
        End Property

        Public Shared ReadOnly Property NombreFichero() As String
            Get
                Return PocketPC.Intersoft.Preventa.Config.CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get
        End Property

#End Region

#Region " Metodos Public "

        Public Sub New()

            ' The base class receives the "COB" file name, the "DES" extension and the export
            ' encryption flag, just as in the other export layouts.
            MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, PocketPC.Intersoft.Crypto.Licencia.CGlobalData.EncriptarExportacion)

            ' The upper bound is c_IMPRESA + 1 = 10, giving eleven slots: slots 0 to 9 hold
            ' columns and the last one is left unassigned.
            ReDim Me.m_Columnas(CampoIndex.c_IMPRESA + 1)

            'campo   pos    long  tipo          oblig   predet        alineac
            Me.m_Columnas(CampoIndex.c_COD_CLIENTE) = _
                        New CFileColumn(CampoIndex.c_COD_CLIENTE, 0, 10, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            Me.m_Columnas(CampoIndex.c_NUM_NOTA) = _
                        New CFileColumn(CampoIndex.c_NUM_NOTA, 10, 10, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_COD_TIPO_NOTA) = _
                        New CFileColumn(CampoIndex.c_COD_TIPO_NOTA, 20, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_REMESA) = _
                        New CFileColumn(CampoIndex.c_REMESA, 21, 10, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            ' The note date is a DbType.Date stored in 10 characters at offsets 31 to 40. The full
            ' timestamp column further on gets 16 characters.
            Me.m_Columnas(CampoIndex.c_FECHA_NOTA) = _
                        New CFileColumn(CampoIndex.c_FECHA_NOTA, 31, 10, DbType.Date, True, "", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_NUM_RECIBO) = _
                        New CFileColumn(CampoIndex.c_NUM_RECIBO, 41, 10, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            ' The amount is a decimal right-aligned in 8 characters at offsets 51 to 58, with
            ' default "0". The separator and sign count toward those 8.
            Me.m_Columnas(CampoIndex.c_IMPORTE) = _
                        New CFileColumn(CampoIndex.c_IMPORTE, 51, 8, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            ' This DateTime takes offsets 59 to 74. AgregarCobro fills it with the moment the
            ' collection is recorded, not with the note date.
            Me.m_Columnas(CampoIndex.c_FECHA) = _
                        New CFileColumn(CampoIndex.c_FECHA, 59, 16, DbType.DateTime, True, "", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_COD_FORMA_PAGO) = _
                        New CFileColumn(CampoIndex.c_COD_FORMA_PAGO, 75, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            ' The printed flag ends the record at offset 77. AgregarCobro always writes "N" here
            ' for a new collection.
            Me.m_Columnas(CampoIndex.c_IMPRESA) = _
                        New CFileColumn(CampoIndex.c_IMPRESA, 76, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)

            ' This runs only after all ten columns are in place.
            Me.TamanoRegistro(m_TamanoReg)

        End Sub

#End Region

#Region " Metodos Private "

#Region " METODOS MIOS "

        ''' <summary>
        ''' Appends one collection record to the COB file and returns the error descriptor from the
        ''' last step it reached. Because dr is ByRef, the caller gets back the filled row even when
        ''' a later step fails, as long as CrearFileRow succeeded.
        ''' </summary>
        Public Shared Function AgregarCobro(ByVal CodCliente As String, _
                                            ByVal NumNota As String, _
                                            ByVal CodTipoNota As String, _
                                            ByVal FechaNota As Date, _
                                            ByVal NumRecibo As String, _
                                            ByVal Importe As Decimal, _
                                            ByVal CodFPago As String, _
                                            ByRef dr As CFileRow, _
                                            Optional ByVal Remesa As String = "" _
                                            ) As PocketPC.Intersoft.Errors.CErrorDesc

            ' This starts as an empty descriptor. Each call below replaces it with that call's
            ' result, so a successful run returns AgregarAlFinal's descriptor.
            Dim _err As New PocketPC.Intersoft.Errors.CErrorDesc
            Dim tbl As CCobroData

            ' The text records every argument so that a published exception shows the exact call.
            ' FechaNota is joined through VB's implicit Date-to-String conversion, so its format
            ' depends on the current culture.
            Dim strFuncion As String = _
                GetType(CCobroData).Name & "::AgregarCobro('" & _
                                    CodCliente & "', '" & _
                                    NumNota & "', '" & _
                                    CodTipoNota & "', '" & _
                                    FechaNota & "', '" & _
                                    NumRecibo & "', '" & _
                                    Importe.ToString & "', '" & _
                                    CodFPago & "', '" & _
                                    Remesa & "')"

            ' tbl is declared without a value, so if the constructor below throws, Finally sees
            ' Nothing and skips Dispose.
            Try

                ' Every call builds a fresh table object, which is opened, written and disposed
                ' before returning, so no handle stays open between calls.
                tbl = New CCobroData

                ' abrimos el fichero
                _err = tbl.AbrirFichero(True, System.IO.FileMode.Append)

                ' An early Return still runs Finally, so the table is disposed on every exit path.
                If _err.IsError Then Return _err

                ' creamos el registro
                _err = tbl.CrearFileRow(dr)

                If _err.IsError Then Return _err

                ' The values are given as .NET types (String, Date, Decimal). Fitting them to each
                ' column's width and alignment is left to CFileRow and CFileTable.
                dr.Value(CCobroData.CampoIndex.c_COD_CLIENTE) = CodCliente
                dr.Value(CCobroData.CampoIndex.c_NUM_NOTA) = NumNota
                dr.Value(CCobroData.CampoIndex.c_COD_TIPO_NOTA) = CodTipoNota
                ' When the caller omits Remesa it stays "", which suits this column since it is
                ' the only optional one in the layout.
                dr.Value(CCobroData.CampoIndex.c_REMESA) = Remesa
                dr.Value(CCobroData.CampoIndex.c_FECHA_NOTA) = FechaNota
                dr.Value(CCobroData.CampoIndex.c_NUM_RECIBO) = NumRecibo
                dr.Value(CCobroData.CampoIndex.c_IMPORTE) = Importe
                ' The record timestamp comes from the device clock at the moment of writing, while
                ' FechaNota keeps the caller's note date.
                dr.Value(CCobroData.CampoIndex.c_FECHA) = Date.Now
                dr.Value(CCobroData.CampoIndex.c_COD_FORMA_PAGO) = CodFPago
                ' A new collection always starts as not printed.
                dr.Value(CCobroData.CampoIndex.c_IMPRESA) = "N"

                ' The file was opened in Append mode, so the row goes after any existing records.
                _err = tbl.AgregarAlFinal(dr)

                If _err.IsError Then Return _err

            Catch ex As Exception

                ' The exception is caught rather than rethrown. After this, the caller only sees
                ' failure through the returned descriptor.
                _err.Publish(ex, strFuncion)

            Finally

                ' This runs after success, after an early error return and after a caught
                ' exception alike.
                If Not tbl Is Nothing Then
                    tbl.Dispose()
                    tbl = Nothing
                End If

            End Try

            ' Reached after normal completion or after a published exception. The early returns
            ' above leave with their own descriptor.
            Return _err

        End Function
#End Region

#End Region

    End Class

#End Region

#Region " TABLA FICHERO DE ACTIVIDADES "

    ''' <summary>
    ''' Layout of the activity log file ("ACT"). It records notes, collections, expenses and
    ''' incidents in 111-character records, since the last column ends at 51 + 60 = 111.
    ''' </summary>
    Public Class CActividadData
        Inherits CFileTable

#Region " Constantes "

        Protected Shared m_ExtensionFichero As String = "DES"
        Protected Shared m_NombreFichero As String = "ACT"

#End Region

#Region " Tipos "

        ''' <summary>
        ''' These are written to the file as two-letter codes through FromTipoActividadToString, not
        ''' as numbers.
        ''' </summary>
        Enum eTipoActividad As Integer
            c_Nota
            c_Cobro
            c_Gasto
            c_Incidencia
        End Enum

        ''' <summary>
        ''' c_Unkown is value 0 and has no letter code. The other three map to "A", "M" and "V".
        ''' </summary>
        Enum eStatus As Integer
            c_Unkown
            c_AnuladoDespuesImprimir
            c_Modificado
            c_VentaNormal
        End Enum
        
#End Region

#Region " Campos "

        ''' <summary>
        ''' Member order gives the slot in m_Columnas, and AgregarActividad fills the row by these
        ''' names.
        ''' </summary>
        Enum CampoIndex
            c_TIPO                     ' 0
            c_FECHA                    ' 1
            c_COD_CLIENTE              ' 2
            c_NUM_DOCUMENTO            ' 3
            c_COD_TIPO_DOCUMENTO       ' 4
            c_IMPORTE                  ' 5
            c_COD_FORMA_PAGO1          ' 6
            c_COD_FORMA_PAGO2          ' 7
            c_STATUS                   ' 8
            c_OBSERVACIONES            ' 9
        End Enum

#End Region

#Region " Métodos Públicos -> CONVERSION"

        ''' <summary>
        ''' Gives the two-letter code stored in the 2-character c_TIPO column. Any value outside the
        ''' four members matches no Case, so the function returns Nothing.
        ''' </summary>
        Public Shared Function FromTipoActividadToString(ByVal tipo As eTipoActividad) As String

            Select Case tipo

                Case eTipoActividad.c_Cobro

                    Return "CO"

                Case eTipoActividad.c_Gasto

                    Return "GA"

                Case eTipoActividad.c_Incidencia

                    Return "IN"

                Case eTipoActividad.c_Nota

                    Return "NO"

            End Select

        End Function

        ''' <summary>
        ''' Reverse of FromTipoActividadToString. An unknown code matches no Case, and the function
        ''' then returns the enum default 0, which is c_Nota, so such input is indistinguishable
        ''' from "NO".
        ''' </summary>
        Public Shared Function FromStringToTipoActividad(ByVal tipo As String) As eTipoActividad

            ' ToUpper makes "co" and "CO" equivalent. A Nothing argument throws
            ' NullReferenceException here.
            Select Case tipo.ToUpper

                Case "CO"

                    Return eTipoActividad.c_Cobro

                Case "GA"

                    Return eTipoActividad.c_Gasto

                Case "IN"

                    Return eTipoActividad.c_Incidencia

                Case "NO"

                    Return eTipoActividad.c_Nota

            End Select

        End Function

        ''' <summary>
        ''' c_Unkown has no Case, so it comes back as Nothing rather than a letter.
        ''' </summary>
        Public Shared Function FromStatusToString(ByVal tipo As eStatus) As String

            Select Case tipo

                Case eStatus.c_AnuladoDespuesImprimir

                    Return "A"

                Case eStatus.c_Modificado

                    Return "M"

                Case eStatus.c_VentaNormal

                    Return "V"

            End Select

        End Function

        ''' <summary>
        ''' Unlike FromStringToTipoActividad, this comparison is case-sensitive: "a" is not
        ''' recognised. Unmatched input returns the default 0, which is c_Unkown.
        ''' </summary>
        Public Shared Function FromStringToStatus(ByVal tipo As String) As eStatus

            ' A Nothing argument compares equal to "" in VB, matches no Case and yields c_Unkown.
            Select Case tipo

                Case "A"

                    Return eStatus.c_AnuladoDespuesImprimir

                Case "M"

                    Return eStatus.c_Modificado

                Case "V"

                    Return eStatus.c_VentaNormal

            End Select

        End Function

#End Region

#Region " Métodos Públicos "

        Public Shared ReadOnly Property Directorio() As String
            Get
                Return CTablasExportacion.Dir
            End Get
        End Property

        Public Shared ReadOnly Property NombreFichero() As String
            Get
                Return PocketPC.Intersoft.Preventa.Config.CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get
        End Property

        Public Sub New()

            ' The file name is built from the "ACT" code, and the base class receives the shared
            ' "DES" extension and export encryption flag.
            MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, PocketPC.Intersoft.Crypto.Licencia.CGlobalData.EncriptarExportacion)

            ' The upper bound c_OBSERVACIONES + 1 = 10 gives eleven slots, of which 0 to 9 are
            ' filled below.
            ReDim Me.m_Columnas(CampoIndex.c_OBSERVACIONES + 1)

            'campo   pos    long  tipo          oblig   predet        alineac
            Me.m_Columnas(CampoIndex.c_TIPO) = _
                        New CFileColumn(CampoIndex.c_TIPO, 0, 2, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            ' The timestamp takes 16 characters at offsets 2 to 17, after the 2-character type
            ' code at 0 to 1.
            Me.m_Columnas(CampoIndex.c_FECHA) = _
                        New CFileColumn(CampoIndex.c_FECHA, 2, 16, DbType.DateTime, True, "", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_COD_CLIENTE) = _
                        New CFileColumn(CampoIndex.c_COD_CLIENTE, 18, 10, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            Me.m_Columnas(CampoIndex.c_NUM_DOCUMENTO) = _
                        New CFileColumn(CampoIndex.c_NUM_DOCUMENTO, 28, 10, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_COD_TIPO_DOCUMENTO) = _
                        New CFileColumn(CampoIndex.c_COD_TIPO_DOCUMENTO, 38, 2, DbType.String, False, "", CFileColumn.eAlineacion.Derecha)
            ' The amount is optional here, unlike in the collections layout, and defaults to "0"
            ' in 8 right-aligned characters.
            Me.m_Columnas(CampoIndex.c_IMPORTE) = _
                        New CFileColumn(CampoIndex.c_IMPORTE, 40, 8, DbType.Decimal, False, "0", CFileColumn.eAlineacion.Derecha)
            Me.m_Columnas(CampoIndex.c_COD_FORMA_PAGO1) = _
                        New CFileColumn(CampoIndex.c_COD_FORMA_PAGO1, 48, 1, DbType.String, False, "", CFileColumn.eAlineacion.Derecha)
            Me.m_Columnas(CampoIndex.c_COD_FORMA_PAGO2) = _
                        New CFileColumn(CampoIndex.c_COD_FORMA_PAGO2, 49, 1, DbType.String, False, "", CFileColumn.eAlineacion.Derecha)
            ' STATUS is mandatory with no default, and it receives the output of
            ' FromStatusToString.
            Me.m_Columnas(CampoIndex.c_STATUS) = _
                        New CFileColumn(CampoIndex.c_STATUS, 50, 1, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            ' Observations take offsets 51 to 110, and longer text has to fit 60 characters.
            Me.m_Columnas(CampoIndex.c_OBSERVACIONES) = _
                        New CFileColumn(CampoIndex.c_OBSERVACIONES, 51, 60, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)

            Me.TamanoRegistro(m_TamanoReg)

        End Sub

        ''' <summary>
        ''' Appends one activity record for the client whose row is passed in. The row is built in
        ''' memory before the file is opened, so a bad client row fails before the file is touched.
        ''' </summary>
        Public Shared Function AgregarActividad(ByVal Tipo As eTipoActividad, _
                                                ByVal drCliente As CFileRow, _
                                                ByVal NumDoc As String, _
                                                ByVal CodTipoDoc As String, _
                                                ByVal Importe As Decimal, _
                                                ByVal CodFormaPago1 As String, _
                                                ByVal CodFormaPago2 As String, _
                                                ByVal Status As eStatus, _
                                                Optional ByVal Observaciones As String = "" _
                                                ) As PocketPC.Intersoft.Errors.IErrorDesc

            Dim _err As New PocketPC.Intersoft.Errors.CErrorDesc
            Dim tbl As CActividadData
            ' dr is local, so unlike AgregarCobro the caller never sees the written row.
            Dim dr As CFileRow
            Dim strCodCliente As String
            Dim strFuncion As String

            ' This name does not include the arguments, so a published exception does not show
            ' which activity failed.
            strFuncion = "CActividadData::AgregarActividad()"

            Try

                tbl = New CActividadData

                ' The row is created from this table's layout before AbrirFichero, which is the
                ' reverse of the order in AgregarCobro.
                _err = tbl.CrearFileRow(dr)

                If _err.IsError Then Return _err

                ' drCliente must be a row in the new-client layout, since the code is read through
                ' CClienteNewData's index. Trim removes the spaces around it before it goes into
                ' this file's 10-character client column. If drCliente is Nothing, the exception
                ' lands in the Catch below.
                strCodCliente = CType(drCliente.Value(CClienteNewData.CampoIndex.c_CODIGO), String).Trim

                ' The row stores the two-letter code, for example c_Cobro becomes "CO", rather
                ' than the enum number.
                dr.Value(CActividadData.CampoIndex.c_TIPO) = CActividadData.FromTipoActividadToString(Tipo)
                dr.Value(CActividadData.CampoIndex.c_FECHA) = Date.Now
                dr.Value(CActividadData.CampoIndex.c_COD_CLIENTE) = strCodCliente
                dr.Value(CActividadData.CampoIndex.c_NUM_DOCUMENTO) = NumDoc
                dr.Value(CActividadData.CampoIndex.c_COD_TIPO_DOCUMENTO) = CodTipoDoc
                dr.Value(CActividadData.CampoIndex.c_IMPORTE) = Importe
                dr.Value(CActividadData.CampoIndex.c_COD_FORMA_PAGO1) = CodFormaPago1
                dr.Value(CActividadData.CampoIndex.c_COD_FORMA_PAGO2) = CodFormaPago2
                ' With Status = c_Unkown, FromStatusToString returns Nothing, and this mandatory
                ' column receives no letter.
                dr.Value(CActividadData.CampoIndex.c_STATUS) = FromStatusToString(Status)
                dr.Value(CActividadData.CampoIndex.c_OBSERVACIONES) = Observaciones

                ' Append mode makes each activity go after those already logged.
                _err = tbl.AbrirFichero(True, System.IO.FileMode.Append)

                If _err.IsError Then Return _err

                ' The timestamp set above is when the row was built, which comes just before this
                ' write.
                _err = tbl.AgregarAlFinal(dr)

                If _err.IsError Then Return _err

            Catch ex As Exception

                ' As in AgregarCobro, exceptions become a published error in the returned
                ' descriptor instead of propagating.
                _err.Publish(ex, strFuncion)

            Finally

                ' Dispose runs whether the function returns early, completes or catches an
                ' exception.
                If Not tbl Is Nothing Then
                    tbl.Dispose()
                    tbl = Nothing
                End If

            End Try

            ' On success this is AgregarAlFinal's descriptor, and after an exception it is the one
            ' Publish was called on.
            Return _err

        End Function

#End Region

    End Class

#End Region

#Region " TABLA FICHERO CABECERA DE CARGAS "

    ''' <summary>
    ''' Layout of the load header file ("CAC"). Its five contiguous columns end at offset 30 + 60 =
    ''' 90.
    ''' </summary>
    Public Class CCargaCabeceraData
        Inherits CFileTable

#Region " Constantes "

        Protected Shared m_ExtensionFichero As String = "DES"
        ''' <summary>
        ''' This is Shared and writable, so changing it redirects every CCargaCabeceraData created
        ''' afterwards.
        ''' </summary>
        Protected Shared m_NombreFichero As String = "CAC"

#End Region

#Region " Campos "

        Enum CampoIndex
            c_NUM_CARGA            '0
            c_COD_TIPO_CARGA       '1
            c_COD_AGENTE           '2
            c_FECHA                '3
            c_OBSERVACIONES        '4
        End Enum

#End Region

#Region " Propiedades "

        Public Shared ReadOnly Property Directorio() As String
            Get
                Return CTablasExportacion.Dir
            End Get
        End Property

        Public Shared ReadOnly Property NombreFichero() As String
            Get
                Return PocketPC.Intersoft.Preventa.Config.CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get
        End Property

#End Region

#Region " Metodos Public "

        Public Sub New()

            ' The base class receives the export directory, the "CAC" file name, the "DES"
            ' extension and the export encryption flag.
            MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, PocketPC.Intersoft.Crypto.Licencia.CGlobalData.EncriptarExportacion)

            ' The upper bound c_OBSERVACIONES + 1 = 5 gives six slots, of which 0 to 4 are filled
            ' below.
            ReDim Me.m_Columnas(CampoIndex.c_OBSERVACIONES + 1)

            'campo   pos    long  tipo          oblig   predet        alineac
            Me.m_Columnas(CampoIndex.c_NUM_CARGA) = _
                        New CFileColumn(CampoIndex.c_NUM_CARGA, 0, 10, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            Me.m_Columnas(CampoIndex.c_COD_TIPO_CARGA) = _
                        New CFileColumn(CampoIndex.c_COD_TIPO_CARGA, 10, 1, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            Me.m_Columnas(CampoIndex.c_COD_AGENTE) = _
                        New CFileColumn(CampoIndex.c_COD_AGENTE, 11, 3, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            Me.m_Columnas(CampoIndex.c_FECHA) = _
                        New CFileColumn(CampoIndex.c_FECHA, 14, 16, DbType.DateTime, True, "", CFileColumn.eAlineacion.Izquierda)
            ' Here observations are mandatory with an empty default, unlike the optional
            ' observations column in the activity layout.
            Me.m_Columnas(CampoIndex.c_OBSERVACIONES) = _
                        New CFileColumn(CampoIndex.c_OBSERVACIONES, 30, 60, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)

            ' This is called once the five columns are assigned, as in the other layouts.
            Me.TamanoRegistro(m_TamanoReg)

        End Sub

#End Region

    End Class

#End Region

#Region " TABLA FICHERO LINEA DE CARGAS "

    ''' <summary>
    ''' Layout of the load line file ("CAL"). It repeats the header's load number and type code in
    ''' its first 11 characters, and its last column ends at 50 + 60 = 110.
    ''' </summary>
    Public Class CCargaLineaData
        Inherits CFileTable

#Region " Constantes "

        Protected Shared m_ExtensionFichero As String = "DES"
        ''' <summary>
        ''' This is Shared and writable, like the other export file codes.
        ''' </summary>
        Protected Shared m_NombreFichero As String = "CAL"

#End Region

#Region " Campos "

        Enum CampoIndex
            c_NUM_CARGA           '0
            c_COD_TIPO_CARGA      '1
            c_COD_ARTICULO        '2
            c_UNIDADES_1          '3
            c_UNIDADES_2          '4
            c_UNIDADES_3          '5
            c_OBSERVACIONES       '6
        End Enum

#End Region

#Region " Propiedades "

        Public Shared ReadOnly Property Directorio() As String
            Get
                Return CTablasExportacion.Dir
            End Get
        End Property

        Public Shared ReadOnly Property NombreFichero() As String
            Get
                Return PocketPC.Intersoft.Preventa.Config.CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get
        End Property

#End Region

#Region " Metodos Public "

        Public Sub New()

            MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, PocketPC.Intersoft.Crypto.Licencia.CGlobalData.EncriptarExportacion)

            ' The upper bound c_OBSERVACIONES + 1 = 7 gives eight slots, of which 0 to 6 are
            ' filled below.
            ReDim Me.m_Columnas(CampoIndex.c_OBSERVACIONES + 1)

            'campo   pos    long  tipo          oblig   predet        alineac
            Me.m_Columnas(CampoIndex.c_NUM_CARGA) = _
                        New CFileColumn(CampoIndex.c_NUM_CARGA, 0, 10, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)
            ' In the lines file the load type is optional and left-aligned, while in the header it
            ' is mandatory and right-aligned.
            Me.m_Columnas(CampoIndex.c_COD_TIPO_CARGA) = _
                        New CFileColumn(CampoIndex.c_COD_TIPO_CARGA, 10, 1, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            ' The article code is 18 characters at offsets 11 to 28, right-aligned.
            Me.m_Columnas(CampoIndex.c_COD_ARTICULO) = _
                        New CFileColumn(CampoIndex.c_COD_ARTICULO, 11, 18, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            ' The three unit quantities are contiguous 7-character decimals at 29 to 35, 36 to 42
            ' and 43 to 49, each defaulting to "0".
            Me.m_Columnas(CampoIndex.c_UNIDADES_1) = _
                        New CFileColumn(CampoIndex.c_UNIDADES_1, 29, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            Me.m_Columnas(CampoIndex.c_UNIDADES_2) = _
                        New CFileColumn(CampoIndex.c_UNIDADES_2, 36, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            Me.m_Columnas(CampoIndex.c_UNIDADES_3) = _
                        New CFileColumn(CampoIndex.c_UNIDADES_3, 43, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            ' The mandatory 60-character observations field closes the record at offset 110.
            Me.m_Columnas(CampoIndex.c_OBSERVACIONES) = _
                        New CFileColumn(CampoIndex.c_OBSERVACIONES, 50, 60, DbType.String, True, "", CFileColumn.eAlineacion.Izquierda)

            Me.TamanoRegistro(m_TamanoReg)

        End Sub

#End Region

    End Class

#End Region

End Namespace

#End Region

Namespace Intersoft.Database.Tablas.Configuracion
    ''' <summary>
    ''' Groups helpers for the configuration tables, which live in the directory given by Dir.
    ''' </summary>
    Public Class CTablasConfiguracion

#Region " Initialize "

        Public Sub New()
        End Sub

#End Region

#Region " Properties Shared "

        ''' <summary>
        ''' This resolves the configuration directory through CConfigDir on every read, rather than
        ''' storing it.
        ''' </summary>
        Public Shared ReadOnly Property Dir() As String
            Get
                Return PocketPC.Intersoft.Preventa.Config.CConfigDir.GetDirectorio(PocketPC.Intersoft.Preventa.Config.CConfigDir.eCodDir.c_DIR_CONFIG)
            End Get
        End Property

#End Region


#Region " Shared Methods "

        ''' <summary>
        ''' Its only work is constructing a CEmpresaData, so whatever that constructor does is the
        ''' initialisation. The instance is not kept.
        ''' </summary>
        Public Shared Function Inicializar() As PocketPC.Intersoft.Errors.IErrorDesc

            Dim err As New PocketPC.Intersoft.Errors.CErrorDesc

            Try
                ' An exception thrown by this constructor is caught below and reported through the
                ' returned descriptor, not thrown to the caller.
                Dim tbEmp As New PocketPC.Intersoft.Database.Tablas.Configuracion.CEmpresaData

            Catch ex As Exception
                ' Unlike the export functions, this Publish call passes no function name, so the
                ' report carries only the exception.
                err.Publish(ex)
            End Try

            ' When the constructor succeeds, this is the fresh descriptor created at the start.
            Return err
        End Function

#End Region

    End Class

End Namespace
