' Maintains a sorted secondary index file over a data table: each index row pairs a trimmed key,
' taken from one column of the data table, with that row's position in the data file. Rows are
' kept ordered by inserting each one at its sorted place, and lookups go through a clustered index
' built over this same file. The lookup methods then turn index rows into data rows by reading the
' stored positions from the data table. The constructor rebuilds the whole index when its file is
' missing or older than the data file. Regenerar re-adds every data row and stamps the file so
' that check passes afterwards.
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.IO
Imports PocketPC.Intersoft.Database.Busqueda

Namespace Intersoft.Database
Public Class COrderedIndex
    Inherits CFileTable
    Implements IFileIndexBase
    ''' <summary>
    ''' Slot numbers shared by m_Columnas and by every index row: the key sits in slot 0 and the
    ''' data-file position in slot 1.
    ''' </summary>
    Public Enum CampoIndex
        c_CAMPO_BUSQUEDA = 0
        c_POSICION = 1
    End Enum
    Protected m_DirFichero As String
    Protected m_ExtensionFichero As String
    Protected m_NombreFichero As String
    ''' <summary>
    ''' A single search object whose Valor is overwritten by Anadir, Borrar and BuscarPorCodigo, so
    ''' its value only reflects the most recent of those calls.
    ''' </summary>
    Protected m_BusquedaCodigo As CBusquedaCampo
    ''' <summary>
    ''' The data-table column whose value becomes the key; its Index is used to read that value from
    ''' data rows.
    ''' </summary>
    Protected m_objCampoIndexado As CFileColumn
    ''' <summary>
    ''' The indexed data table; methods that read from it note whether it was already open and close
    ''' it afterwards only if they opened it.
    ''' </summary>
    Protected m_objFileDatos As CFileTable

    Public ReadOnly Property Directorio() As String
        Get
            Return m_DirFichero
        End Get
    End Property
    Public ReadOnly Property ExtensionFichero() As String
        Get
            Return m_ExtensionFichero
        End Get
    End Property
    Public ReadOnly Property NombreFichero() As String
        Get
            Return m_NombreFichero
        End Get
    End Property
    ''' <summary>
    ''' Returns the same object that Anadir and Borrar reuse, so its Valor is whatever key was set
    ''' last.
    ''' </summary>
    Public ReadOnly Property ObjetoBusquedaDicotomica() As CBusquedaCampo
        Get
            Return m_BusquedaCodigo
        End Get
    End Property
    Public Sub New(ByVal objFileDatos As CFileTable, ByVal objCampoIndexado As CFileColumn, ByVal Directorio As String, ByVal NombreFichero As String, ByVal ExtensionFichero As String)
        MyBase.New(Directorio, NombreFichero, ExtensionFichero, False)
        Dim Err As New CErrorDesc
        m_DirFichero = Directorio
        m_NombreFichero = NombreFichero
        m_ExtensionFichero = ExtensionFichero
        m_objFileDatos = objFileDatos
        m_objCampoIndexado = objCampoIndexado

        ' ReDim with upper bound 2 gives slots 0 to 2; only the two CampoIndex slots are filled
        ' below.
        ReDim m_Columnas(2)
        ' Key column: a left-aligned string 60 characters wide at offset 0.
        m_Columnas(CampoIndex.c_CAMPO_BUSQUEDA) = New CFileColumn(CampoIndex.c_CAMPO_BUSQUEDA, 0, 60, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
        ' Position column: a right-aligned Int32 6 characters wide, starting at offset 60, right
        ' after the key.
        m_Columnas(CampoIndex.c_POSICION) = New CFileColumn(CampoIndex.c_POSICION, 60, 6, DbType.Int32, True, "", CFileColumn.eAlineacion.Derecha)

        ' Runs only after both columns exist, so anything it derives from m_Columnas sees the full
        ' layout.
        TamanoRegistro(m_TamanoReg)
        ReDim m_DBIndex(1)
        ' The clustered index wraps this index file itself, and the Buscar* methods and Borrar
        ' search through it.
        m_DBIndex(0) = New CClusteredIndex(Me)
        ' The search object is tied to the key column, so binary searches compare against slot 0.
        m_BusquedaCodigo = New CBusquedaCampo(m_Columnas(CampoIndex.c_CAMPO_BUSQUEDA))

        ' The index is rebuilt if its file is missing, or if the data file was written after it,
        ' for example data at 10:05 against an index stamped 10:01.
        If Not System.IO.File.Exists(Ruta) Then
            Err = Regenerar(True)
            If Err.IsError Then
                ' A failed rebuild surfaces as an exception, because a constructor cannot return
                ' the error object.
                Throw New Exception(Err.ToString)
            End If
        ElseIf System.IO.File.GetLastWriteTime(objFileDatos.Ruta) > System.IO.File.GetLastWriteTime(Ruta) Then
            Err = Regenerar(True)
            If Err.IsError Then
                Throw New Exception(Err.ToString)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Realiza una búsqueda en el índice para los datos introducidos, si los hay.
    ''' </summary>
    ''' <param name="Codigo">Clave primaria</param>
    ''' <param name="dr">Registro asociado a esa Clave</param>
    ''' <returns>Estado de error</returns>
    Private Function BuscarPorCodigo(ByVal Codigo As String, ByRef dr As CFileRow) As IErrorDesc
        Dim Err As New CErrorDesc
        ' The key is embedded in the function label so that published errors show which lookup
        ' failed.
        Dim strFuncion As String = "COrderedIndex::BuscarPorCodigo('" & Codigo & "')"

        Try
            ' The key is trimmed because Anadir stores keys trimmed, and an untrimmed value would
            ' not compare equal.
            m_BusquedaCodigo.Valor = Codigo.Trim
            Err = BusquedaDicotomica(m_BusquedaCodigo, dr)
        Catch ex As Exception
            Err.Publish(ex, strFuncion)
        End Try

        Return Err
    End Function
    Public Overloads Function AbrirFichero(Optional ByVal ModoApertura As System.IO.FileMode = System.IO.FileMode.OpenOrCreate) As IErrorDesc Implements IFileIndexBase.AbrirFichero
        Dim Err As New CErrorDesc

        ' The mode is converted to the Boolean first argument, and the base overload always
        ' receives OpenOrCreate as the mode.
        Err = AbrirFichero(ModoApertura <> 0, System.IO.FileMode.OpenOrCreate)

        Return Err
    End Function
    Public Shadows Function CerrarFichero() As IErrorDesc Implements IFileIndexBase.CerrarFichero
        Dim Err As New CErrorDesc

        Err = MyBase.CerrarFichero()

        Return Err
    End Function
    Public Function Anadir(ByVal dr As CFileRow) As IErrorDesc Implements IFileIndexBase.Anadir
        Dim drIndex As CFileRow
        Dim Err As New CErrorDesc
        Dim strCampoBusqueda As String
        Try

            ' A blank row shaped by this index's two columns, to be filled with the key and the
            ' position.
            Err = CrearFileRow(drIndex)
            If Err.IsError Then
                Return Err
            End If
            ' For example, a value of "  A12 " in the indexed column is stored as "A12".
            strCampoBusqueda = CStr(dr.Value(Me.m_objCampoIndexado.Index)).Trim
            drIndex(CampoIndex.c_CAMPO_BUSQUEDA) = strCampoBusqueda
            drIndex(CampoIndex.c_POSICION) = dr.Posicion
            Me.m_BusquedaCodigo.Valor = strCampoBusqueda
            ' Inserts the row at its sorted position, using the search object just set to the same
            ' key.
            Err = InsertarOrdenado(drIndex, Me.m_BusquedaCodigo, True)
            If Err.IsError Then
                Return Err
            End If
        Catch ex As Exception
            Err.Publish(ex)
        End Try

        Return Err

    End Function
    Public Function Modificar(ByVal drAntiguo As CFileRow, ByVal drNuevo As CFileRow) As IErrorDesc Implements IFileIndexBase.Modificar
        Dim Err As New CErrorDesc

        Try
            ' Modificar runs as a delete followed by an add; if the delete fails, the new key is
            ' never added.
            Err = Borrar(drAntiguo)
            If Err.IsError Then
                Return Err
            End If

            Err = Anadir(drNuevo)
            If Err.IsError Then
                Return Err
            End If
        Catch ex As Exception
            Err.Publish(ex)
        End Try

        Return Err
    End Function
    Public Function Borrar(ByVal dr As CFileRow) As IErrorDesc Implements IFileIndexBase.Borrar
        Dim drAux As CFileRow
        Dim drs As CFileRows
        Dim Err As New CErrorDesc
        Dim strCampoBusqueda As String

        Try
            strCampoBusqueda = CStr(dr.Value(Me.m_objCampoIndexado.Index)).Trim
            Me.m_BusquedaCodigo.Valor = strCampoBusqueda

            ' Several data rows can share a key, so every index row with that key is fetched
            ' first.
            Err = Me.m_DBIndex(0).BuscarTodos(m_BusquedaCodigo, drs)
            If Err.IsError Then
                Return Err
            End If

            For Each drAux In drs
                ' Among rows sharing the key, only the one pointing at this data row's position is
                ' the one to remove; with positions 4 and 9 under key "A12", deleting row 9 leaves
                ' 4.
                If drAux.Value(CampoIndex.c_POSICION) = dr.Posicion Then
                    ' The cast makes the call go to the inherited row deletion rather than this
                    ' class's Borrar; at most one index row is removed per call.
                    Err = CType(Me, CFileTable).Borrar(drAux)
                    Return Err
                End If
            Next

        Catch ex As Exception
            Err.Publish(ex)
        End Try

        Return Err


    End Function
    Public Function BorrarFichero() As IErrorDesc Implements IFileIndexBase.BorrarFichero
        Dim Err As New CErrorDesc

        Try
            ' Deletes the index file by path and does not close it first; Regenerar closes it
            ' before calling this.
            System.IO.File.Delete(Ruta)
        Catch ex As Exception
            Err.Publish(ex)
        End Try

        Return Err

    End Function
    ''' <summary>
    ''' NO IMPLEMENTADO
    ''' </summary>
    Public Function BuscarAnteriorClave(ByRef strClave As String) As IErrorDesc Implements IFileIndexBase.BuscarAnteriorClave
        Dim Err As New CErrorDesc

        Return Err

    End Function
    ''' <summary>
    ''' NO IMPLEMENTADO
    ''' </summary>
    Public Function BuscarPrimeraClave(ByRef strClave As String) As IErrorDesc Implements IFileIndexBase.BuscarPrimeraClave
        Dim Err As New CErrorDesc

        Return Err

    End Function
    ''' <summary>
    ''' NO IMPLEMENTADO
    ''' </summary>
    Public Function BuscarSiguienteClave(ByRef strClave As String) As IErrorDesc Implements IFileIndexBase.BuscarSiguienteClave
        Dim Err As New CErrorDesc

        Return Err

    End Function
    ''' <summary>
    ''' NO IMPLEMENTADO
    ''' </summary>
    Public Function BuscarUltimaClave(ByRef strClave As String) As IErrorDesc Implements IFileIndexBase.BuscarUltimaClave
        Dim Err As New CErrorDesc

        Return Err

    End Function
    Private Function LeerRegistroDatos(ByRef drReg As CFileRow, ByVal Posicion As Integer) As IErrorDesc
        Dim FicheroConAnterioridadAbierto As Boolean
        Dim Err As New CErrorDesc
        Dim strFuncion As String = "COrderedIndex::LeerRegistroDatos"


        Try
            ' Records whether the data file was already open, so the Finally block closes it only
            ' if this call opened it.
            FicheroConAnterioridadAbierto = m_objFileDatos.EstaAbierto
            If Not FicheroConAnterioridadAbierto Then
                Err = m_objFileDatos.AbrirFichero(False, System.IO.FileMode.OpenOrCreate)
                If Err.IsError Then
                    Return Err
                End If
            End If
            ' Position is the row number held in the index row's slot 1.
            Err = m_objFileDatos.LeerAleatorio(Posicion, drReg)
        Catch ex As Exception
            Err.Publish(ex, strFuncion)
        Finally
            If Not FicheroConAnterioridadAbierto Then m_objFileDatos.CerrarFichero()
        End Try

        Return Err
    End Function
    Public Function BuscarPrimero(ByVal objBusqueda As IBusqueda, ByRef reg As CFileRow) As IErrorDesc Implements IFileIndexBase.BuscarPrimero
        Dim Err As New CErrorDesc
        Dim dr As CFileRow

        Try
            ' The clustered index yields an index row, whose slot 1 holds the data-file position
            ' that LeerRegistroDatos reads into reg.
            Err = Me.m_DBIndex(0).BuscarPrimero(objBusqueda, dr)
            If Err.IsError Then
                Return Err
            End If

            If Not Me.m_objFileDatos.EstaAbierto Then
                Err = LeerRegistroDatos(reg, CInt(dr.Value(CampoIndex.c_POSICION)))
            End If
        Catch ex As Exception
            Err.Publish(ex)
        End Try

        Return Err
    End Function
    Public Function BuscarSiguiente(ByVal objBusqueda As IBusqueda, ByRef reg As CFileRow) As IErrorDesc Implements IFileIndexBase.BuscarSiguiente
        Dim Err As New CErrorDesc
        Dim dr As CFileRow

        Try
            Err = Me.m_DBIndex(0).BuscarSiguiente(objBusqueda, dr)
            If Err.IsError Then
                Return Err
            End If

            If Not Me.m_objFileDatos.EstaAbierto Then
                Err = LeerRegistroDatos(reg, CInt(dr.Value(CampoIndex.c_POSICION)))
            End If


        Catch ex As Exception
            Err.Publish(ex)
        End Try

        Return Err
    End Function
    Public Function BuscarAnterior(ByVal objBusqueda As IBusqueda, ByRef reg As CFileRow) As IErrorDesc Implements IFileIndexBase.BuscarAnterior
        Dim Err As New CErrorDesc
        Dim dr As CFileRow

        Try
            Err = Me.m_DBIndex(0).BuscarAnterior(objBusqueda, dr)
            If Err.IsError Then
                Return Err
            End If

            If Not Me.m_objFileDatos.EstaAbierto Then
                Err = LeerRegistroDatos(reg, CInt(dr.Value(CampoIndex.c_POSICION)))
            End If
        Catch ex As Exception
            Err.Publish(ex)
        End Try

        Return Err
    End Function
    Public Function BuscarUltimo(ByVal objBusqueda As IBusqueda, ByRef reg As CFileRow) As IErrorDesc Implements IFileIndexBase.BuscarUltimo
        Dim Err As New CErrorDesc
        Dim dr As CFileRow

        Try
            Err = Me.m_DBIndex(0).BuscarUltimo(objBusqueda, dr)
            If Err.IsError Then
                Return Err
            End If

            If Not Me.m_objFileDatos.EstaAbierto Then
                Err = LeerRegistroDatos(reg, CInt(dr.Value(CampoIndex.c_POSICION)))
            End If
        Catch ex As Exception
            Err.Publish(ex)
        End Try

        Return Err
    End Function
    Public Function BuscarTodos(ByVal objBusqueda As IBusqueda, ByRef regs As CFileRows) As IErrorDesc Implements IFileIndexBase.BuscarTodos
        Dim drs As CFileRows
        Dim dr As CFileRow
        Dim drReg As CFileRow
        ' Until it is checked below, the data file is not this call's to close.
        Dim FicheroConAnterioridadAbierto As Boolean = True

        Dim Err As New CErrorDesc
        Try
            ' Any collection passed in is replaced with a fresh one, so the results never include
            ' rows from a previous call.
            If Not regs Is Nothing Then
                regs = Nothing
            End If
            regs = New CFileRows
            drs = New CFileRows
            Err = Me.m_DBIndex(0).BuscarTodos(objBusqueda, drs)
            If Err.IsError Then
                Return Err
            End If
            ' Opening the data file once here means each LeerRegistroDatos call in the loop finds
            ' it open and leaves it open, instead of opening and closing it for every row.
            FicheroConAnterioridadAbierto = Me.m_objFileDatos.EstaAbierto
            If Not FicheroConAnterioridadAbierto Then
                Err = Me.m_objFileDatos.AbrirFichero(False, System.IO.FileMode.OpenOrCreate)
                If Err.IsError Then
                    Return Err
                End If
            End If

            ' Data rows are added in the order the index returns them; on the first error the
            ' method returns with regs holding only the rows read so far.
            For Each dr In drs
                Err = LeerRegistroDatos(drReg, CInt(dr.Value(CampoIndex.c_POSICION)))
                If Err.IsError Then
                    Return Err
                End If
                Err = regs.Agregar(drReg)
                If Err.IsError Then
                    Return Err
                End If
            Next
        Catch ex As Exception
            Err.Publish(ex)
        Finally
            If Not FicheroConAnterioridadAbierto Then
                Me.m_objFileDatos.CerrarFichero()
            End If
        End Try

        Return Err
    End Function

    Public Sub Dispose() Implements IFileIndexBase.Dispose

        ' Dispose only closes the index file and leaves the data table as it is.
        Me.CerrarFichero()

    End Sub
    Public Function Regenerar(ByVal bForce As Boolean) As IErrorDesc Implements IFileIndexBase.Regenerar
        Dim drReg As CFileRow
        Dim pos As Integer
        Dim fe As Date
        Dim FicheroConAnterioridadAbierto As Boolean
        Dim Err As New CErrorDesc
        Dim strFuncion As String = "COrderedIndex:Regenerar"

        Try

            ' Paired with funcFinRegeneracionIndice in the Finally block, so the end notification
            ' runs even when the rebuild fails.
            funcInicioRegeneracionIndice(Me)

            ' The index file is closed, deleted and reopened so the rebuild starts from an empty
            ' file.
            MyBase.CerrarFichero()
            Me.BorrarFichero()
            Err = Me.AbrirFichero(True, System.IO.FileMode.OpenOrCreate)
            If Err.IsError Then
                Return Err
            End If
            FicheroConAnterioridadAbierto = m_objFileDatos.EstaAbierto
            If Not FicheroConAnterioridadAbierto Then
                Err = m_objFileDatos.AbrirFichero(False, System.IO.FileMode.OpenOrCreate)
                If Err.IsError Then
                    Return Err
                End If
            End If

            ' Data rows are read by consecutive position from 0 until the first position that
            ' yields Nothing; three rows give positions 0, 1 and 2, and reading position 3 ends
            ' the loop.
            pos = 0
            Do
                Err = m_objFileDatos.LeerAleatorio(pos, drReg)
                If Err.IsError Then
                    Return Err
                End If

                If (Not drReg Is Nothing) Then
                    ' Each row goes through Anadir, so the rebuilt file is sorted exactly as
                    ' incremental inserts would sort it.
                    Err = Me.Anadir(drReg)
                    If Err.IsError Then
                        Return Err
                    End If
                End If
                pos += 1
            Loop While (Not drReg Is Nothing)

            ' The index file is closed before its write time is set, so that a later write on
            ' close cannot change the stamp.
            CType(Me, CFileTable).CerrarFichero()

            fe = System.IO.File.GetLastWriteTime(Me.m_objFileDatos.Ruta)
            ' Añadimos un minuto para que nunca sea menor
            fe = fe.AddMinutes(1)
            Err = SetFecha(fe, CFileReg.eFechaFile.eFechaEscritura)

        Catch ex As Exception
            Err.Publish(ex, strFuncion)

        Finally
            ' The data file is closed only if this call opened it; the index file is closed again
            ' even if the rebuild stopped partway.
            If Not FicheroConAnterioridadAbierto Then m_objFileDatos.CerrarFichero()
            CType(Me, CFileTable).CerrarFichero()

            funcFinRegeneracionIndice(Me)
        End Try


        Return Err
    End Function

    Public Function ActualizaIndexExterno() As Boolean Implements IFileIndexBase.ActualizaIndexExterno
        ' Always reports True and does no work.
        Return True
    End Function
End Class
End Namespace
