Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Database.Busqueda

Namespace Intersoft.Database
    ''' <summary>
    ''' Tabla de registros de ancho fijo: cada registro se lee y se graba como un CFileRow a
    ''' través de las columnas. El índice 0 es el clusterizado (los propios datos ordenados); los
    ''' demás son índices secundarios en ficheros aparte.
    ''' </summary>
    Public Class CFileTable
        Inherits PocketPC.Intersoft.IO.CFileReg

#Region "Variables Protegidas"
        ''' <summary>
        ''' The columns and indexes are filled in by a derived class, as CRangeIndex does in its
        ''' constructor. Column slots may be Nothing, and every loop here skips them. Index slot 0
        ''' is the clustered index, and slots from 1 up are secondary.
        ''' </summary>
        Protected m_Columnas() As CFileColumn
        Protected m_DBIndex() As IFileIndexBase
        ''' <summary>Indica si los índices secundarios se abrieron con la tabla</summary>
        Private m_bIndicesAbiertos As Boolean
#End Region

#Region "Constructor"
        ''' <summary>
        ''' m_Columnas, m_DBIndex and m_TamanoReg are not set here. They must be assigned before any
        ''' row is built, read or written.
        ''' </summary>
        Public Sub New(ByVal Dir As String, ByVal FileName As String, ByVal Ext As String, ByVal bEncrypt As Boolean)
            MyBase.New(Dir, FileName, Ext, bEncrypt)
        End Sub
#End Region

#Region "Propiedades"
        ''' <summary>
        ''' This is the default property, so table(i) returns column i.
        ''' </summary>
        Default Public ReadOnly Property Columna(ByVal Index As Integer) As CFileColumn
            Get
                Return m_Columnas(Index)
            End Get
        End Property

        Public ReadOnly Property NumRegistros() As Integer
            Get
                Return NumRegs
            End Get
        End Property

        Public ReadOnly Property Index(ByVal i As Integer) As IFileIndexBase
            Get
                Return m_DBIndex(i)
            End Get
        End Property
#End Region

#Region "Apertura / Cierre"
        ''' <summary>
        ''' The base data file is opened first, then each secondary index. If any index fails, the
        ''' error is returned at once: the data file stays open and m_bIndicesAbiertos stays False.
        ''' </summary>
        Public Overloads Function AbrirFichero(ByVal bAbrirIndices As Boolean, Optional ByVal ModoApertura As System.IO.FileMode = System.IO.FileMode.OpenOrCreate) As IErrorDesc
            Dim Err As New CErrorDesc
            Const strFuncion As String = "CFileTable::AbrirFichero"

            Try
                ' El fichero se abre en lectura/escritura, que no admite Append: los registros se
                ' añaden al final con AgregarAlFinal.
                If ModoApertura = System.IO.FileMode.Append Then ModoApertura = System.IO.FileMode.OpenOrCreate
                Err = MyBase.AbrirFichero(ModoApertura)
                If Err.IsError Then Return Err

                If bAbrirIndices AndAlso Not m_DBIndex Is Nothing Then
                    For Each objIndice As IFileIndexBase In IndicesSecundarios()
                        Err = objIndice.AbrirFichero()
                        If Err.IsError Then Return Err
                    Next
                    ' The flag is set only after every secondary index has opened. Modificar,
                    ' AgregarAlFinal and RegenerarIndices keep the indexes in step only while it
                    ' is True.
                    m_bIndicesAbiertos = True
                End If
            Catch ex As Exception
                Err.Publish(ex, strFuncion)
            End Try

            Return Err
        End Function

        Public Overrides Function CerrarFichero() As IErrorDesc
            Dim Err As New CErrorDesc

            ' The flag is cleared before the indexes are closed, so a second close does not touch
            ' them again. Errors from closing the indexes are ignored, and only the base close
            ' result is returned.
            If m_bIndicesAbiertos Then
                m_bIndicesAbiertos = False
                For Each objIndice As IFileIndexBase In IndicesSecundarios()
                    objIndice.CerrarFichero()
                Next
            End If
            Err = MyBase.CerrarFichero()

            Return Err
        End Function
#End Region

#Region "Registros"
        ''' <summary>
        ''' The record length is the furthest column end. For example, columns at 0 with width 60
        ''' and at 60 with width 6 give 66. The returned error is always empty.
        ''' </summary>
        Public Function TamanoRegistro(ByRef Tamano As Integer) As IErrorDesc
            Dim Err As New CErrorDesc

            Tamano = 0
            For Each col As CFileColumn In m_Columnas
                If Not col Is Nothing AndAlso col.Posicion + col.Ancho > Tamano Then Tamano = col.Posicion + col.Ancho
            Next

            Return Err
        End Function

        Public Function CrearFileRow(ByRef dr As CFileRow) As IErrorDesc
            Dim Err As New CErrorDesc

            Try
                dr = New CFileRow(m_Columnas.Length)
                For i As Integer = 0 To m_Columnas.Length - 1
                    ' Each column starts with its default value, converted by that column from
                    ' text.
                    If Not m_Columnas(i) Is Nothing Then dr(i) = m_Columnas(i).StringToFormat(m_Columnas(i).ValorPorDefecto, False)
                Next
            Catch ex As Exception
                Err.Publish(ex, "CFileTable::CrearFileRow")
            End Try

            Return Err
        End Function

        ''' <summary>Texto del registro: cada valor con el formato y el ancho de su columna</summary>
        Private Function RowToString(ByVal dr As CFileRow) As String
            ' The buffer starts as m_TamanoReg spaces, so any gap between columns stays blank. It
            ' must be at least as long as every column's end, which TamanoRegistro guarantees.
            Dim sb As New System.Text.StringBuilder(New String(" "c, m_TamanoReg))

            For i As Integer = 0 To m_Columnas.Length - 1
                Dim col As CFileColumn = m_Columnas(i)
                If col Is Nothing Then Continue For
                ' Each value is padded or cut to exactly the column width, so Remove and Insert
                ' keep the record length. For example, in width 5, "ABC" becomes "ABC  " and
                ' "ABCDEFG" becomes "ABCDE".
                Dim strValor As String = col.FormatToString(dr(i)).PadRight(col.Ancho).Substring(0, col.Ancho)
                sb.Remove(col.Posicion, col.Ancho).Insert(col.Posicion, strValor)
            Next

            Return sb.ToString
        End Function

        Private Function StringToRow(ByVal Texto As String, ByVal Posicion As Integer) As CFileRow
            Dim dr As New CFileRow(m_Columnas.Length)

            ' Short records are padded so that every column's Substring stays in range.
            Texto = Texto.PadRight(m_TamanoReg)
            For i As Integer = 0 To m_Columnas.Length - 1
                Dim col As CFileColumn = m_Columnas(i)
                If col Is Nothing Then Continue For
                Dim strValor As String = Texto.Substring(col.Posicion, col.Ancho)
                ' String columns keep their padding; all other types are trimmed before
                ' conversion.
                If col.Tipo <> DbType.String Then strValor = strValor.Trim
                dr(i) = col.StringToFormat(strValor, False)
            Next
            ' The stored position is what Modificar and Borrar later use to find where to write.
            dr.SetPosicion(Posicion)

            Return dr
        End Function

        Public Overloads Function LeerAleatorio(ByVal PosRegistro As Integer, ByRef dr As CFileRow) As IErrorDesc
            Dim Err As New CErrorDesc
            Dim Texto As String = ""

            dr = Nothing
            Try
                Err = MyBase.LeerAleatorio(PosRegistro, Texto)
                ' An empty text means there is no record at that position. dr then stays Nothing
                ' with no error, and CRangeIndex.Regenerar stops its read loop on this.
                If Err.IsError OrElse Texto.Length = 0 Then Return Err
                dr = StringToRow(Texto, PosRegistro)
            Catch ex As Exception
                Err.Publish(ex, "CFileTable::LeerAleatorio(" & PosRegistro & ")")
            End Try

            Return Err
        End Function

        Public Overloads Function BusquedaDicotomica(ByVal objBusqueda As IBusqueda, ByRef dr As CFileRow) As IErrorDesc
            Dim Err As New CErrorDesc
            Dim Texto As String = "", Pos As Integer, bEncontrado As Boolean

            dr = Nothing
            Try
                Err = MyBase.BusquedaDicotomica(objBusqueda, Texto, Pos, bEncontrado)
                ' When no record matches, this is not an error: dr just stays Nothing.
                If Not Err.IsError AndAlso bEncontrado Then dr = StringToRow(Texto, Pos)
            Catch ex As Exception
                Err.Publish(ex, "CFileTable::BusquedaDicotomica")
            End Try

            Return Err
        End Function

        Public Overloads Function Modificar(ByVal dr As CFileRow) As IErrorDesc
            Dim Err As New CErrorDesc
            Dim drAntiguo As CFileRow = Nothing

            Try
                ' The old row is read only when the indexes are open, because the secondary
                ' indexes need its old key to remove its old entry.
                If m_bIndicesAbiertos Then
                    Err = LeerAleatorio(dr.Posicion, drAntiguo)
                    If Err.IsError Then Return Err
                End If
                ' The row is overwritten in place at its own position. No other record moves, so
                ' the indexes are updated entry by entry instead of being rebuilt.
                Err = MyBase.Modificar(dr.Posicion, RowToString(dr))
                If Err.IsError Then Return Err
                If m_bIndicesAbiertos AndAlso Not drAntiguo Is Nothing Then
                    For Each objIndice As IFileIndexBase In IndicesSecundarios()
                        Err = objIndice.Modificar(drAntiguo, dr)
                        If Err.IsError Then Return Err
                    Next
                End If
            Catch ex As Exception
                Err.Publish(ex, "CFileTable::Modificar")
            End Try

            Return Err
        End Function

        Public Overloads Function AgregarAlFinal(ByVal dr As CFileRow) As IErrorDesc
            Dim Err As New CErrorDesc
            Dim Pos As Integer

            Try
                Err = MyBase.AgregarAlFinal(RowToString(dr), Pos)
                If Err.IsError Then Return Err
                ' The position is set on dr before the indexes are told, so that Anadir records
                ' the new position.
                dr.SetPosicion(Pos)
                If m_bIndicesAbiertos Then
                    For Each objIndice As IFileIndexBase In IndicesSecundarios()
                        Err = objIndice.Anadir(dr)
                        If Err.IsError Then Return Err
                    Next
                End If
            Catch ex As Exception
                Err.Publish(ex, "CFileTable::AgregarAlFinal")
            End Try

            Return Err
        End Function

        Public Overloads Function InsertarOrdenado(ByVal dr As CFileRow, ByVal objBusqueda As IBusqueda, Optional ByVal PermitirDuplicados As Boolean = False) As IErrorDesc
            Dim Err As New CErrorDesc
            Dim Pos As Integer

            Try
                ' A sorted insert shifts the records that follow, which would leave the positions
                ' stored in secondary indexes out of date. That is why the indexes are rebuilt
                ' here instead of given one entry.
                Err = MyBase.InsertarOrdenado(RowToString(dr), objBusqueda, Pos, PermitirDuplicados)
                If Err.IsError Then Return Err
                dr.SetPosicion(Pos)
                Err = RegenerarIndices()
            Catch ex As Exception
                Err.Publish(ex, "CFileTable::InsertarOrdenado")
            End Try

            Return Err
        End Function

        Public Overloads Function Borrar(ByVal dr As CFileRow) As IErrorDesc
            Dim Err As New CErrorDesc

            Try
                ' A delete shifts every later record up by one, so the indexes are rebuilt for the
                ' same reason as in InsertarOrdenado.
                Err = MyBase.Borrar(dr.Posicion)
                If Err.IsError Then Return Err
                Err = RegenerarIndices()
            Catch ex As Exception
                Err.Publish(ex, "CFileTable::Borrar")
            End Try

            Return Err
        End Function

        ''' <summary>
        ''' Una inserción o un borrado desplaza los registros siguientes: los índices secundarios
        ''' abiertos se regeneran y se vuelven a abrir.
        ''' </summary>
        Private Function RegenerarIndices() As IErrorDesc
            Dim Err As New CErrorDesc

            ' This does nothing when the table was opened without its indexes.
            If Not m_bIndicesAbiertos Then Return Err
            For Each objIndice As IFileIndexBase In IndicesSecundarios()
                ' CRangeIndex.Regenerar closes its own file when it finishes, so each index is
                ' opened again straight after.
                Err = objIndice.Regenerar(True)
                If Err.IsError Then Return Err
                Err = objIndice.AbrirFichero()
                If Err.IsError Then Return Err
            Next

            Return Err
        End Function

        ''' <summary>Los índices secundarios de la tabla: los huecos 1 en adelante que existen</summary>
        Private Function IndicesSecundarios() As System.Collections.Generic.List(Of IFileIndexBase)
            Dim Lista As New System.Collections.Generic.List(Of IFileIndexBase)

            If m_DBIndex Is Nothing Then Return Lista
            ' The loop starts at 1 to leave out the clustered index in slot 0.
            For i As Integer = 1 To m_DBIndex.Length - 1
                If Not m_DBIndex(i) Is Nothing Then Lista.Add(m_DBIndex(i))
            Next

            Return Lista
        End Function
#End Region

#Region "Regeneración de índices"
        Protected Sub funcInicioRegeneracionIndice(ByVal obj As Object)
            ' CRangeIndex.Regenerar calls these two methods around a rebuild to show and then
            ' clear the wait cursor.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        End Sub

        Protected Sub funcFinRegeneracionIndice(ByVal obj As Object)
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End Sub
#End Region
    End Class
End Namespace
