' Maps a fixed-width consumption file, base name "CON", holding client code, article code, name,
' date, price, units and remarks. The search field is bound to COD_CLIENTE. BuscarPorCodigoCliente
' passes that field to BuscarTodos on the slot-0 clustered index and collects the result into a
' CFileRows. Inicializado writes two sample rows for client "10" through InsertarOrdenado, using
' that same client code as the search value. Lookups open and close the file only when asked to;
' Inicializado always closes it in Finally.
Namespace Intersoft.Database.Tablas.Importacion

    Public Class CConsumoData
        Inherits CFileTable

#Region " Definiciones "
        Public Enum CampoIndex
            c_COD_CLIENTE = 0
            c_COD_ARTICULO = 1
            c_NOMBRE = 2
            c_FECHA = 3
            c_PRECIO = 4
            c_UNIDADES = 5
            c_OBSERVACIONES = 6
        End Enum
#End Region
        ' Campos de busqueda predefinidos
        Protected m_BusquedaCodigo As Busqueda.CBusquedaCampo
#Region " Variables miembro"
        Protected Shared m_ExtensionFichero As String = "DAT"
        Protected Shared m_NombreFichero As String = "CON"
#End Region

#Region " Propiedades "
        Public Shared ReadOnly Property Directorio() As String
            Get
                Directorio = CTablasImportacion.Dir
            End Get
        End Property
        Public Shared ReadOnly Property NombreFichero() As String
            Get
                NombreFichero = PocketPC.Intersoft.Preventa.Config.CConfigDir.NombreFichero(m_NombreFichero, False)
            End Get
        End Property
#End Region


#Region " Constructores "
        Public Sub New(ByVal strDir As String, ByVal strFichero As String, ByVal strExtension As String)
            MyBase.New(strDir, strFichero, strExtension, False)
            Inicializar()
        End Sub
        Public Sub New()
            MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, False)
            Inicializar()
        End Sub
#End Region
        Private Sub Inicializar()
            ' Start plus width chains through the record: 0+10=10, 10+18=28, 28+30=58, 58+10=68,
            ' 68+7=75, 75+7=82, and OBSERVACIONES then runs 60 wide to end at 142. FECHA is the
            ' only Date column; PRECIO and UNIDADES are the only Decimal ones.
            ReDim m_Columnas(7)
            m_Columnas(CampoIndex.c_COD_CLIENTE) = New CFileColumn(CampoIndex.c_COD_CLIENTE, 0, 10, DbType.String, True, "", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_COD_ARTICULO) = New CFileColumn(CampoIndex.c_COD_ARTICULO, 10, 18, , False, , CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_NOMBRE) = New CFileColumn(CampoIndex.c_NOMBRE, 28, 30, , True, , CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_FECHA) = New CFileColumn(CampoIndex.c_FECHA, 58, 10, DbType.Date, True, , CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_PRECIO) = New CFileColumn(CampoIndex.c_PRECIO, 68, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_UNIDADES) = New CFileColumn(CampoIndex.c_UNIDADES, 75, 7, DbType.Decimal, True, "0", CFileColumn.eAlineacion.Derecha)
            m_Columnas(CampoIndex.c_OBSERVACIONES) = New CFileColumn(CampoIndex.c_OBSERVACIONES, 82, 60, , False, , CFileColumn.eAlineacion.Izquierda)
            TamanoRegistro(m_TamanoReg)

            ReDim m_DBIndex(1)
            ' Slot 0 is the index BuscarPorCodigoCliente searches. The search field assigned next
            ' takes the COD_CLIENTE column object, so it must be created after the columns exist.
            m_DBIndex(0) = New CClusteredIndex(Me)

            ' Asignar los punteros de m_BusquedaCodigo
            m_BusquedaCodigo = New Database.Busqueda.CBusquedaCampo(m_Columnas(CampoIndex.c_COD_CLIENTE))
        End Sub


        '-------------------------------------------------------------------------------  
        ' Inicializado   
        '-------------------------------------------------------------------------------  
        Private Function Inicializado() As Errors.IErrorDesc
            ' Creates the row before opening the file. Every failure leaves through Exit Function
            ' inside Try, which still runs Finally, so CerrarFichero is called even when
            ' AbrirFichero itself failed. Exceptions are published into Ret rather than
            ' propagated.
            Dim Ret As New Errors.CErrorDesc
            Dim dr As CFileRow
            Const METHOD_NAME_C As String = "CConsumoData::Inicializado()"
            Try
                Ret = CrearFileRow(dr)
                If Ret.IsError Then
                    Inicializado = Ret : Exit Function
                End If
                Ret = AbrirFichero(True)
                If Ret.IsError Then
                    Inicializado = Ret : Exit Function
                End If
                ' Rellenar un
                dr.Value(CampoIndex.c_COD_CLIENTE) = "10"
                dr.Value(CampoIndex.c_COD_ARTICULO) = "100"
                dr.Value(CampoIndex.c_NOMBRE) = "Articulo de pruebas"
                ' FECHA takes DateTime.Now, so each sample row carries the moment it was written,
                ' not a fixed date.
                dr.Value(CampoIndex.c_FECHA) = DateTime.Now
                dr.Value(CampoIndex.c_PRECIO) = 23.7D
                dr.Value(CampoIndex.c_UNIDADES) = 3.45D
                dr.Value(CampoIndex.c_OBSERVACIONES) = ""
                ' The search value is the same "10" just written into COD_CLIENTE, so
                ' InsertarOrdenado is given the row's own client key.
                m_BusquedaCodigo.Valor = "10"
                Ret = InsertarOrdenado(dr, m_BusquedaCodigo)
                If Ret.IsError Then
                    Inicializado = Ret : Exit Function
                End If

                ' The same row object is reused for the second record. All seven fields are
                ' rewritten, so no value from the first record remains, and both records share
                ' client code "10".
                dr.Value(CampoIndex.c_COD_CLIENTE) = "10"
                dr.Value(CampoIndex.c_COD_ARTICULO) = "102"
                dr.Value(CampoIndex.c_NOMBRE) = "Otro Articulo"
                dr.Value(CampoIndex.c_FECHA) = DateTime.Now
                dr.Value(CampoIndex.c_PRECIO) = 12.78D
                dr.Value(CampoIndex.c_UNIDADES) = 2D
                dr.Value(CampoIndex.c_OBSERVACIONES) = ""
                m_BusquedaCodigo.Valor = "10"

                Ret = InsertarOrdenado(dr, m_BusquedaCodigo)
                If Ret.IsError Then
                    Inicializado = Ret : Exit Function
                End If

            Catch ex As Exception
                Ret.Publish(ex, METHOD_NAME_C)
            Finally
                CerrarFichero()
            End Try
            Inicializado = Ret
        End Function


        ''' <summary>
        ''' With bAbrirFichero True, it opens the file and afterwards closes it itself; if the open
        ''' fails, it returns at once without searching or closing. BuscarTodos receives a CFileRows
        ''' collection by reference, where the lookups in the other tables take a single CFileRow.
        ''' </summary>
        Public Function BuscarPorCodigoCliente(ByVal CodCliente As String, ByRef drs As CFileRows, Optional ByVal bAbrirFichero As Boolean = False) As Errors.IErrorDesc
            Dim Ret As New Errors.CErrorDesc

            If bAbrirFichero Then
                Ret = AbrirFichero(True)
                If Ret.IsError Then
                    BuscarPorCodigoCliente = Ret : Exit Function
                End If
            End If
            m_BusquedaCodigo.Valor = CodCliente
            Ret = m_DBIndex(0).BuscarTodos(m_BusquedaCodigo, drs)

            If bAbrirFichero Then CerrarFichero()
            BuscarPorCodigoCliente = Ret
        End Function
    End Class
End Namespace
