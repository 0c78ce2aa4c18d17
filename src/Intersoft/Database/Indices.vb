Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Database.Busqueda

Namespace Intersoft.Database
    ''' <summary>
    ''' Índice de una tabla de ancho fijo
    ''' </summary>
    Public Interface IFileIndexBase
        ''' <summary>
        ''' Every member reports through IErrorDesc. The search methods hand back rows through ByRef
        ''' and leave Nothing when there is no match, which is not treated as an error.
        ''' </summary>
        Function AbrirFichero(Optional ByVal ModoApertura As System.IO.FileMode = System.IO.FileMode.OpenOrCreate) As IErrorDesc
        Function CerrarFichero() As IErrorDesc
        Function Anadir(ByVal dr As CFileRow) As IErrorDesc
        Function Modificar(ByVal drAntiguo As CFileRow, ByVal drNuevo As CFileRow) As IErrorDesc
        Function Borrar(ByVal dr As CFileRow) As IErrorDesc
        Function BorrarFichero() As IErrorDesc
        Function BuscarAnteriorClave(ByRef strClave As String) As IErrorDesc
        Function BuscarPrimeraClave(ByRef strClave As String) As IErrorDesc
        Function BuscarSiguienteClave(ByRef strClave As String) As IErrorDesc
        Function BuscarUltimaClave(ByRef strClave As String) As IErrorDesc
        Function BuscarPrimero(ByVal objBusqueda As IBusqueda, ByRef reg As CFileRow) As IErrorDesc
        Function BuscarSiguiente(ByVal objBusqueda As IBusqueda, ByRef reg As CFileRow) As IErrorDesc
        Function BuscarAnterior(ByVal objBusqueda As IBusqueda, ByRef reg As CFileRow) As IErrorDesc
        Function BuscarUltimo(ByVal objBusqueda As IBusqueda, ByRef reg As CFileRow) As IErrorDesc
        Function BuscarTodos(ByVal objBusqueda As IBusqueda, ByRef regs As CFileRows) As IErrorDesc
        Sub Dispose()
        Function Regenerar(ByVal bForce As Boolean) As IErrorDesc
        Function ActualizaIndexExterno() As Boolean
    End Interface

    ''' <summary>
    ''' This base holds only the index type enumeration.
    ''' </summary>
    Public MustInherit Class CFileIndexBase
        Public Enum eTipoIndice
            Clusterizado = 0
        End Enum
    End Class

    ''' <summary>
    ''' Índice clusterizado: los registros de la propia tabla, ordenados por la clave. Las
    ''' búsquedas son dicotómicas sobre la tabla abierta; no hay fichero propio que mantener.
    ''' </summary>
    Public Class CClusteredIndex
        Inherits CFileIndexBase
        Implements IFileIndexBase

        ''' <summary>
        ''' The clustered index searches this table's own records in its stored order, so the table
        ''' must be sorted by the search criterion.
        ''' </summary>
        Private m_objTabla As CFileTable
        ''' <summary>Posición del último registro encontrado, -1 si ninguno</summary>
        Private m_PosActual As Integer = -1

        Public Sub New(ByVal objTabla As CFileTable)
            m_objTabla = objTabla
        End Sub

        ''' <summary>Posición de un registro con la clave, -1 si no hay ninguno</summary>
        Private Function Buscar(ByVal objBusqueda As IBusqueda, ByRef Pos As Integer) As IErrorDesc
            Dim Err As New CErrorDesc
            Dim Texto As String = "", bEncontrado As Boolean

            ' The base binary search may land on any record among several equal ones.
            ' BuscarPrimero and BuscarUltimo then walk outward from there.
            Err = m_objTabla.BusquedaDicotomica(objBusqueda, Texto, Pos, bEncontrado)
            If Err.IsError OrElse Not bEncontrado Then Pos = -1
            Return Err
        End Function

        ''' <summary>Indica si el registro de esa posición existe y tiene la clave</summary>
        Private Function Coincide(ByVal objBusqueda As IBusqueda, ByVal Pos As Integer) As Boolean
            Dim Texto As String = ""

            If Pos < 0 Then Return False
            ' A read error, or an empty text past the end of the table, counts as no match. This
            ' is what stops the outward walks at either end of the table.
            If CType(m_objTabla.LeerAleatorio(Pos, Texto), CErrorDesc).IsError Then Return False
            Return Texto.Length > 0 AndAlso objBusqueda.Comparar(Texto) = 0
        End Function

        Private Function Leer(ByVal Pos As Integer, ByRef reg As CFileRow) As IErrorDesc
            ' The cursor is updated even to -1. After a failed search, BuscarSiguiente and
            ' BuscarAnterior therefore return nothing.
            m_PosActual = Pos
            reg = Nothing
            If Pos < 0 Then Return New CErrorDesc
            Return m_objTabla.LeerAleatorio(Pos, reg)
        End Function

        Public Function BuscarPrimero(ByVal objBusqueda As IBusqueda, ByRef reg As CFileRow) As IErrorDesc Implements IFileIndexBase.BuscarPrimero
            Dim Err As New CErrorDesc
            Dim Pos As Integer

            Try
                reg = Nothing
                Err = Buscar(objBusqueda, Pos)
                If Err.IsError Then Return Err
                ' The walk goes back over equal neighbours. For example, with keys A,B,B,B,C at
                ' positions 0 to 4, landing at 2 steps to 1 and stops because 0 holds A. The cost
                ' is linear in the number of duplicates.
                Do While Pos > 0 AndAlso Coincide(objBusqueda, Pos - 1)
                    Pos -= 1
                Loop
                Err = Leer(Pos, reg)
            Catch ex As Exception
                Err.Publish(ex, "CClusteredIndex::BuscarPrimero")
            End Try

            Return Err
        End Function

        Public Function BuscarUltimo(ByVal objBusqueda As IBusqueda, ByRef reg As CFileRow) As IErrorDesc Implements IFileIndexBase.BuscarUltimo
            Dim Err As New CErrorDesc
            Dim Pos As Integer

            Try
                reg = Nothing
                Err = Buscar(objBusqueda, Pos)
                If Err.IsError Then Return Err
                ' Pos >= 0 keeps a not-found -1 from probing position 0. The walk ends where the
                ' next record differs or does not exist.
                Do While Pos >= 0 AndAlso Coincide(objBusqueda, Pos + 1)
                    Pos += 1
                Loop
                Err = Leer(Pos, reg)
            Catch ex As Exception
                Err.Publish(ex, "CClusteredIndex::BuscarUltimo")
            End Try

            Return Err
        End Function

        Public Function BuscarSiguiente(ByVal objBusqueda As IBusqueda, ByRef reg As CFileRow) As IErrorDesc Implements IFileIndexBase.BuscarSiguiente
            Dim Err As New CErrorDesc

            Try
                reg = Nothing
                ' This moves only to the record right next to the cursor, and only while it still
                ' matches. It relies on the cursor left by the previous call, which is shared by
                ' all searches on this instance.
                If m_PosActual >= 0 AndAlso Coincide(objBusqueda, m_PosActual + 1) Then
                    Err = Leer(m_PosActual + 1, reg)
                End If
            Catch ex As Exception
                Err.Publish(ex, "CClusteredIndex::BuscarSiguiente")
            End Try

            Return Err
        End Function

        Public Function BuscarAnterior(ByVal objBusqueda As IBusqueda, ByRef reg As CFileRow) As IErrorDesc Implements IFileIndexBase.BuscarAnterior
            Dim Err As New CErrorDesc

            Try
                reg = Nothing
                ' The check is > 0 because no record exists before position 0.
                If m_PosActual > 0 AndAlso Coincide(objBusqueda, m_PosActual - 1) Then
                    Err = Leer(m_PosActual - 1, reg)
                End If
            Catch ex As Exception
                Err.Publish(ex, "CClusteredIndex::BuscarAnterior")
            End Try

            Return Err
        End Function

        Public Function BuscarTodos(ByVal objBusqueda As IBusqueda, ByRef regs As CFileRows) As IErrorDesc Implements IFileIndexBase.BuscarTodos
            Dim Err As New CErrorDesc
            Dim reg As CFileRow = Nothing

            Try
                regs = New CFileRows
                ' Rows are gathered in order from first to last. The final BuscarSiguiente finds
                ' no match and does not move the cursor, so the cursor ends on the last matching
                ' row.
                Err = BuscarPrimero(objBusqueda, reg)
                Do While Not Err.IsError AndAlso Not reg Is Nothing
                    regs.Agregar(reg)
                    Err = BuscarSiguiente(objBusqueda, reg)
                Loop
            Catch ex As Exception
                Err.Publish(ex, "CClusteredIndex::BuscarTodos")
            End Try

            Return Err
        End Function

#Region "Sin fichero propio"
        ''' <summary>
        ''' The data of this index is the table itself, so there is nothing to open, maintain or
        ''' rebuild. Each of these members succeeds and does nothing, and CFileTable never calls
        ''' them for slot 0.
        ''' </summary>
        Public Function AbrirFichero(Optional ByVal ModoApertura As System.IO.FileMode = System.IO.FileMode.OpenOrCreate) As IErrorDesc Implements IFileIndexBase.AbrirFichero
            Return New CErrorDesc
        End Function
        Public Function CerrarFichero() As IErrorDesc Implements IFileIndexBase.CerrarFichero
            Return New CErrorDesc
        End Function
        Public Function Anadir(ByVal dr As CFileRow) As IErrorDesc Implements IFileIndexBase.Anadir
            Return New CErrorDesc
        End Function
        Public Function Modificar(ByVal drAntiguo As CFileRow, ByVal drNuevo As CFileRow) As IErrorDesc Implements IFileIndexBase.Modificar
            Return New CErrorDesc
        End Function
        Public Function Borrar(ByVal dr As CFileRow) As IErrorDesc Implements IFileIndexBase.Borrar
            Return New CErrorDesc
        End Function
        Public Function BorrarFichero() As IErrorDesc Implements IFileIndexBase.BorrarFichero
            Return New CErrorDesc
        End Function
        Public Function BuscarAnteriorClave(ByRef strClave As String) As IErrorDesc Implements IFileIndexBase.BuscarAnteriorClave
            Return New CErrorDesc
        End Function
        Public Function BuscarPrimeraClave(ByRef strClave As String) As IErrorDesc Implements IFileIndexBase.BuscarPrimeraClave
            Return New CErrorDesc
        End Function
        Public Function BuscarSiguienteClave(ByRef strClave As String) As IErrorDesc Implements IFileIndexBase.BuscarSiguienteClave
            Return New CErrorDesc
        End Function
        Public Function BuscarUltimaClave(ByRef strClave As String) As IErrorDesc Implements IFileIndexBase.BuscarUltimaClave
            Return New CErrorDesc
        End Function
        Public Sub Dispose() Implements IFileIndexBase.Dispose
        End Sub
        Public Function Regenerar(ByVal bForce As Boolean) As IErrorDesc Implements IFileIndexBase.Regenerar
            Return New CErrorDesc
        End Function
        Public Function ActualizaIndexExterno() As Boolean Implements IFileIndexBase.ActualizaIndexExterno
            Return False
        End Function
#End Region
    End Class

    ''' <summary>
    ''' Índice ordenado sobre los primeros iLongitud caracteres (desde iInicio) del código
    ''' (columna 0) de la tabla de datos: cada entrada guarda ese trozo y la posición del
    ''' registro. Se mantiene como COrderedIndex.
    ''' </summary>
    Public Class CRangeIndex
        Inherits CFileTable
        Implements IFileIndexBase

        ''' <summary>
        ''' This is the data table being indexed. Keys are cut from its column 0 starting at
        ''' m_Inicio, taking m_Longitud characters.
        ''' </summary>
        Private m_objFileDatos As CFileTable
        Private m_Inicio As Integer
        Private m_Longitud As Integer
        ''' <summary>
        ''' A single search object is reused by Anadir and Borrar, and each call overwrites its
        ''' Valor. ObjetoBusquedaDicotomica exposes this same instance.
        ''' </summary>
        Private m_BusquedaCodigo As CBusquedaCampo

        Public ReadOnly Property ObjetoBusquedaDicotomica() As CBusquedaCampo
            Get
                Return m_BusquedaCodigo
            End Get
        End Property

        ''' <summary>
        ''' Index records have a fixed layout: column 0 is the key, text at 0 with width 60, and
        ''' column 1 is the data record position, in the six characters from 60. The record is 66
        ''' characters long.
        ''' </summary>
        Public Sub New(ByVal objFileDatos As CFileTable, ByVal iInicio As Integer, ByVal iLongitud As Integer, ByVal Directorio As String, ByVal NombreFichero As String, ByVal Extension As String)
            MyBase.New(Directorio, NombreFichero, Extension, False)
            Dim Err As New CErrorDesc
            m_objFileDatos = objFileDatos
            m_Inicio = iInicio
            m_Longitud = iLongitud

            ' The array has three slots, and slot 2 stays Nothing, which every column loop skips.
            ReDim m_Columnas(2)
            m_Columnas(0) = New CFileColumn(0, 0, 60, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(1) = New CFileColumn(1, 60, 6, DbType.Int32, True, "", CFileColumn.eAlineacion.Derecha)
            ' This must run before any row is converted, because RowToString and StringToRow both
            ' depend on m_TamanoReg.
            TamanoRegistro(m_TamanoReg)
            ' Only the clustered slot is filled. With no secondary indexes, the insert and delete
            ' rebuilds in CFileTable have nothing to do here.
            ReDim m_DBIndex(1)
            m_DBIndex(0) = New CClusteredIndex(Me)
            m_BusquedaCodigo = New CBusquedaCampo(m_Columnas(0))

            ' The index is rebuilt when its file is missing or is older than the data file.
            ' Regenerar stamps it with the data date plus one minute, so the next construction
            ' finds it current. A failure throws, since a constructor cannot return IErrorDesc.
            If Not System.IO.File.Exists(Ruta) OrElse System.IO.File.GetLastWriteTime(objFileDatos.Ruta) > System.IO.File.GetLastWriteTime(Ruta) Then
                Err = Regenerar(True)
                If Err.IsError Then Throw New Exception(Err.ToString)
            End If
        End Sub

        ''' <summary>Clave de un registro de datos: el trozo del código sin relleno</summary>
        Private Function Clave(ByVal dr As CFileRow) As String
            ' For example, with m_Inicio 2 and m_Longitud 3, the code " ABCDEF " trims to
            ' "ABCDEF", becomes "CDEF", and is cut to "CDE". A code no longer than m_Inicio gives
            ' "".
            Dim strCodigo As String = CStr(dr(0)).Trim
            If strCodigo.Length <= m_Inicio Then Return ""
            strCodigo = strCodigo.Substring(m_Inicio)
            If strCodigo.Length > m_Longitud Then strCodigo = strCodigo.Substring(0, m_Longitud)
            Return strCodigo
        End Function

        ''' <summary>Lee el registro de datos de una entrada del índice</summary>
        Private Function LeerDatos(ByVal drIndice As CFileRow, ByRef reg As CFileRow) As IErrorDesc
            Dim Err As New CErrorDesc
            ' The data table is opened only if it was closed, and is closed in Finally only in
            ' that case. The caller's open state is left as it was found.
            Dim bAbierto As Boolean = m_objFileDatos.EstaAbierto

            reg = Nothing
            If drIndice Is Nothing Then Return Err
            Try
                If Not bAbierto Then
                    Err = m_objFileDatos.AbrirFichero(False, System.IO.FileMode.OpenOrCreate)
                    If Err.IsError Then Return Err
                End If
                ' Column 1 of the index entry holds the data record's position.
                Err = m_objFileDatos.LeerAleatorio(CInt(drIndice(1)), reg)
            Catch ex As Exception
                Err.Publish(ex, "CRangeIndex::LeerDatos")
            Finally
                If Not bAbierto Then m_objFileDatos.CerrarFichero()
            End Try

            Return Err
        End Function

        Public Overloads Function AbrirFichero(Optional ByVal ModoApertura As System.IO.FileMode = System.IO.FileMode.OpenOrCreate) As IErrorDesc Implements IFileIndexBase.AbrirFichero
            ' The ModoApertura argument is ignored. The file is always opened without indexes,
            ' which keeps RegenerarIndices inactive for this table.
            Return AbrirFichero(False, System.IO.FileMode.OpenOrCreate)
        End Function

        Public Shadows Function CerrarFichero() As IErrorDesc Implements IFileIndexBase.CerrarFichero
            Return MyBase.CerrarFichero()
        End Function

        Public Function Anadir(ByVal dr As CFileRow) As IErrorDesc Implements IFileIndexBase.Anadir
            Dim Err As New CErrorDesc
            Dim drIndice As CFileRow = Nothing

            Try
                Err = CrearFileRow(drIndice)
                If Err.IsError Then Return Err
                ' The new entry pairs the data row's key piece with the row's position.
                drIndice(0) = Clave(dr)
                drIndice(1) = dr.Posicion
                ' The search key is set to the new key, so InsertarOrdenado finds its sorted
                ' place. Duplicates are allowed because several data records can share one key
                ' piece.
                m_BusquedaCodigo.Valor = drIndice(0)
                Err = InsertarOrdenado(drIndice, m_BusquedaCodigo, True)
            Catch ex As Exception
                Err.Publish(ex, "CRangeIndex::Anadir")
            End Try

            Return Err
        End Function

        Public Overloads Function Modificar(ByVal drAntiguo As CFileRow, ByVal drNuevo As CFileRow) As IErrorDesc Implements IFileIndexBase.Modificar
            ' A change is handled as a delete followed by an add. If no entry for the old row is
            ' found, Borrar returns no error and the new entry is still added.
            Dim Err As IErrorDesc = Borrar(drAntiguo)
            If CType(Err, CErrorDesc).IsError Then Return Err
            Return Anadir(drNuevo)
        End Function

        Public Overloads Function Borrar(ByVal dr As CFileRow) As IErrorDesc Implements IFileIndexBase.Borrar
            Dim Err As New CErrorDesc
            Dim drs As CFileRows = Nothing

            Try
                m_BusquedaCodigo.Valor = Clave(dr)
                ' Every entry with the old key is gathered through the clustered index. Only the
                ' one pointing at this data position is removed, since entries of different
                ' records can share the same key text.
                Err = m_DBIndex(0).BuscarTodos(m_BusquedaCodigo, drs)
                If Err.IsError Then Return Err
                For Each drIndice As CFileRow In drs
                    ' MyBase.Borrar removes the index record at the entry's own position, and the
                    ' later entries move up.
                    If CInt(drIndice(1)) = dr.Posicion Then Return MyBase.Borrar(drIndice)
                Next
            Catch ex As Exception
                Err.Publish(ex, "CRangeIndex::Borrar")
            End Try

            Return Err
        End Function

        Public Shadows Function BorrarFichero() As IErrorDesc Implements IFileIndexBase.BorrarFichero
            Return MyBase.BorrarFichero()
        End Function

        Public Function BuscarPrimero(ByVal objBusqueda As IBusqueda, ByRef reg As CFileRow) As IErrorDesc Implements IFileIndexBase.BuscarPrimero
            Dim drIndice As CFileRow = Nothing
            ' The criterion is compared against index records, so it must follow the index layout
            ' with the key in the first 60 characters, for example ObjetoBusquedaDicotomica.
            Dim Err As CErrorDesc = m_DBIndex(0).BuscarPrimero(objBusqueda, drIndice)
            If Err.IsError Then Return Err
            ' A Nothing entry, meaning no match, gives a Nothing data row and no error.
            Return LeerDatos(drIndice, reg)
        End Function

        Public Function BuscarSiguiente(ByVal objBusqueda As IBusqueda, ByRef reg As CFileRow) As IErrorDesc Implements IFileIndexBase.BuscarSiguiente
            Dim drIndice As CFileRow = Nothing
            ' This moves on from the clustered index's cursor, so a BuscarPrimero or a previous
            ' BuscarSiguiente with the same criterion must come first.
            Dim Err As CErrorDesc = m_DBIndex(0).BuscarSiguiente(objBusqueda, drIndice)
            If Err.IsError Then Return Err
            Return LeerDatos(drIndice, reg)
        End Function

        Public Function BuscarAnterior(ByVal objBusqueda As IBusqueda, ByRef reg As CFileRow) As IErrorDesc Implements IFileIndexBase.BuscarAnterior
            Dim drIndice As CFileRow = Nothing
            Dim Err As CErrorDesc = m_DBIndex(0).BuscarAnterior(objBusqueda, drIndice)
            If Err.IsError Then Return Err
            Return LeerDatos(drIndice, reg)
        End Function

        Public Function BuscarUltimo(ByVal objBusqueda As IBusqueda, ByRef reg As CFileRow) As IErrorDesc Implements IFileIndexBase.BuscarUltimo
            Dim drIndice As CFileRow = Nothing
            Dim Err As CErrorDesc = m_DBIndex(0).BuscarUltimo(objBusqueda, drIndice)
            If Err.IsError Then Return Err
            Return LeerDatos(drIndice, reg)
        End Function

        Public Function BuscarTodos(ByVal objBusqueda As IBusqueda, ByRef regs As CFileRows) As IErrorDesc Implements IFileIndexBase.BuscarTodos
            Dim drs As CFileRows = Nothing, reg As CFileRow = Nothing
            Dim Err As CErrorDesc = m_DBIndex(0).BuscarTodos(objBusqueda, drs)

            ' The collection is created before the error check, so the caller always gets a
            ' collection, even an empty one.
            regs = New CFileRows
            If Err.IsError Then Return Err
            For Each drIndice As CFileRow In drs
                Err = LeerDatos(drIndice, reg)
                If Err.IsError Then Return Err
                regs.Agregar(reg)
            Next

            Return Err
        End Function

        ''' <summary>Número de entradas del índice con esa clave</summary>
        Public Function NumeroRegistros(ByVal objBusqueda As IBusqueda) As Integer
            Dim drs As CFileRows = Nothing

            ' Errors are ignored here. Only index entries are counted, and no data record is read.
            m_DBIndex(0).BuscarTodos(objBusqueda, drs)
            If drs Is Nothing Then Return 0
            Return drs.Count
        End Function

        ''' <summary>
        ''' These key-walking members return success without assigning strClave.
        ''' </summary>
        Public Function BuscarAnteriorClave(ByRef strClave As String) As IErrorDesc Implements IFileIndexBase.BuscarAnteriorClave
            Return New CErrorDesc
        End Function
        Public Function BuscarPrimeraClave(ByRef strClave As String) As IErrorDesc Implements IFileIndexBase.BuscarPrimeraClave
            Return New CErrorDesc
        End Function
        Public Function BuscarSiguienteClave(ByRef strClave As String) As IErrorDesc Implements IFileIndexBase.BuscarSiguienteClave
            Return New CErrorDesc
        End Function
        Public Function BuscarUltimaClave(ByRef strClave As String) As IErrorDesc Implements IFileIndexBase.BuscarUltimaClave
            Return New CErrorDesc
        End Function

        Public Shadows Sub Dispose() Implements IFileIndexBase.Dispose
            ' Disposing only closes the index file.
            Me.CerrarFichero()
        End Sub

        ''' <summary>
        ''' Rehace el índice leyendo todos los registros de datos, y le pone la fecha de los
        ''' datos más un minuto para que no se regenere en cada apertura.
        ''' </summary>
        Public Function Regenerar(ByVal bForce As Boolean) As IErrorDesc Implements IFileIndexBase.Regenerar
            Dim Err As New CErrorDesc
            Dim drReg As CFileRow = Nothing
            Dim bAbierto As Boolean = m_objFileDatos.EstaAbierto

            Try
                funcInicioRegeneracionIndice(Me)
                ' The old index file is closed and deleted, so the rebuild starts from an empty
                ' file.
                MyBase.CerrarFichero()
                MyBase.BorrarFichero()
                ' Opening without indexes leaves m_bIndicesAbiertos False. Anadir's
                ' InsertarOrdenado then does not start another rebuild.
                Err = AbrirFichero(False, System.IO.FileMode.OpenOrCreate)
                If Err.IsError Then Return Err
                If Not bAbierto Then
                    Err = m_objFileDatos.AbrirFichero(False, System.IO.FileMode.OpenOrCreate)
                    If Err.IsError Then Return Err
                End If

                ' Data records are read from position 0 until a read returns no row. Each row is
                ' inserted in sorted order, so the work grows with the table size.
                Dim pos As Integer = 0
                Do
                    Err = m_objFileDatos.LeerAleatorio(pos, drReg)
                    If Err.IsError Then Return Err
                    If Not drReg Is Nothing Then
                        Err = Anadir(drReg)
                        If Err.IsError Then Return Err
                    End If
                    pos += 1
                Loop While Not drReg Is Nothing

                MyBase.CerrarFichero()
                ' The index is stamped with the data file's write time plus one minute, so the
                ' constructor's date check sees it as current. For example, data written at 10:00
                ' gives an index stamped 10:01.
                Err = SetFecha(System.IO.File.GetLastWriteTime(m_objFileDatos.Ruta).AddMinutes(1), eFechaFile.eFechaEscritura)
            Catch ex As Exception
                Err.Publish(ex, "CRangeIndex::Regenerar")
            Finally
                ' The data table is closed only if it was closed at the start. The index is closed
                ' again here to cover the early returns above.
                If Not bAbierto Then m_objFileDatos.CerrarFichero()
                MyBase.CerrarFichero()
                funcFinRegeneracionIndice(Me)
            End Try

            Return Err
        End Function

        Public Function ActualizaIndexExterno() As Boolean Implements IFileIndexBase.ActualizaIndexExterno
            ' CClusteredIndex returns False here, while this index returns True.
            Return True
        End Function
    End Class
End Namespace
