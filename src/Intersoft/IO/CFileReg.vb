Imports System.IO
Imports System.Text
Imports PocketPC.Intersoft.CEWinAPI
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Database.Tablas.Configuracion

Namespace Intersoft.IO
    Public Class CFileReg
        Implements IDisposable
#Region "Variables Privadas"
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Número máximo de registros que se pueden leer o grabar a la vez
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Private Const c_FILE_BLOCK As Integer = 150000
#End Region
#Region "Variables Protegidas"
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Fichero de datos
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Protected m_FileStream As FileStream
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Encoding con el que se leerá/escribirá el mapa SAVAI
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Protected m_encod As System.Text.Encoding
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Directorio donde se guardarán los datos
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Protected m_strDir As String
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Nombre del fichero de datos
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Protected m_strFileName As String
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Extensión del fichero
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Protected m_strExtension As String
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Tamaño real del registro sin ser encriptado y sin contemplar el salto de 
        ''' línea
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Protected m_TamanoReg As Integer
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' <P>Posición de la tabla de búsqueda recursiva</P>
        ''' <P>Si se pone a -1 es que no se ha actualizado la posición de la tabla de 
        ''' búsqueda recursiva por lo tanto cuando se actualice por primera vez la 
        ''' cabecera se habrá de incrementar en uno.</P>
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Protected m_PosFiscaRecuencial As Integer
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Indica si se ha de encriptar el fichero
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Protected m_bEncrypt As Boolean
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Password para el cifrado del mapa SAVAI
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Private Const c_PASSWORD As String = "PASSWORD_PLACEHOLDER"
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Número de líneas reservadas como cabecera del fichero
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Private Const c_LINEAS_CABECERA As Integer = 1
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Indica si cada registro va acompañado de un retorno de carro
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Protected m_bCrLf As Boolean
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Número de registros totales que contiene la tabla        
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Protected m_NumRegs As Integer
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Último acceso al fichero de datos        
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Protected m_FechaUltimaActualizacion As Date
#End Region
#Region "Propiedades Publicas"
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Fichero de datos
        ''' </summary>
        ''' <remarks>
        ''' <para>Es de sólo lectura</para>
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        Public ReadOnly Property FileStream() As FileStream
            Get
                Return m_FileStream
            End Get
        End Property
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Encoding con el que se leerá/escribirá el mapa SAVAI
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public ReadOnly Property Encoding() As System.Text.Encoding
            Get
                Return m_encod
            End Get
        End Property
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Indica si el fichero es CRLF
        ''' </summary>
        ''' <remarks>
        ''' Es de sólo lectura
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        Public ReadOnly Property CrLf() As Boolean
            Get
                Return m_bCrLf
            End Get
        End Property
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Tamaño real del registro
        ''' </summary>
        ''' <remarks>
        ''' Es de lectura/escritura
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        Public Property TamanoReg() As Integer
            Get
                If m_bEncrypt Then
                    If m_bCrLf Then
                        Return (m_TamanoReg * 3) + 2
                    Else
                        Return (m_TamanoReg * 3)
                    End If
                Else
                    If m_bCrLf Then
                        Return m_TamanoReg + 2
                    Else
                        Return m_TamanoReg
                    End If
                End If
            End Get
            Set(ByVal Value As Integer)
                m_TamanoReg = Value
            End Set
        End Property
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Número de registros actuales de la tabla
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public ReadOnly Property NumRegs() As Integer
            Get
                Return m_NumRegs
            End Get
        End Property
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Último acceso al fichero de datos
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public ReadOnly Property FechaUltimaActualizacion() As Date
            Get
                Return m_FechaUltimaActualizacion
            End Get
        End Property
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Devuelve la ruta completa de la tabla
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public ReadOnly Property Ruta() As String
            Get
                Return m_strDir & m_strFileName & "." & m_strExtension
            End Get
        End Property
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Devuelve el nombre de la tabla, sin el path
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public Overridable ReadOnly Property Nombre() As String
            Get
                Return m_strFileName & "." & m_strExtension
            End Get
        End Property
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Indica si la tabla está abierta o no
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public ReadOnly Property EstaAbierto() As Boolean
            Get
                Return Not (m_FileStream Is Nothing)
            End Get
        End Property
#End Region
#Region "Metodos Constructor/Destructor"
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Constructor con el nombre y extensión totales del fichero
        ''' </summary>
        ''' <param name="Dir">Ruta donde se guardarán los datos</param>
        ''' <param name="FileName">Nombre físico del fichero</param>
        ''' <param name="Ext">Extensión del fichero</param>
        ''' <param name="bEncrypt">Indica si ha de ser encriptado o no</param>
        ''' ----------------------------------------------------------------------------
        Public Sub New(ByVal Dir As String, ByVal FileName As String, ByVal Ext As String, ByVal bEncrypt As Boolean, Optional ByVal bCrLf As Boolean = True)
            m_strDir = Dir
            m_strFileName = FileName
            m_strExtension = Ext
            m_TamanoReg = 0
            m_PosFiscaRecuencial = -1
            m_bCrLf = bCrLf
            m_bEncrypt = bEncrypt
            If System.IO.File.Exists(Ruta) Then
                m_FechaUltimaActualizacion = System.IO.File.GetLastAccessTime(Ruta)
            Else
                m_FechaUltimaActualizacion = Date.MinValue
            End If
        End Sub
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Realiza las tareas de apertura del fichero de datos
        ''' </summary>
        ''' <returns>CErrorDesc. Vacío si no se ha producido ningún error, con error en
        ''' caso de que se haya producido alguno</returns>
        ''' <param name="ModoApertura">Tipo de apertura del fichero, por defecto es 
        ''' OpenOrCreate mediante gestión compartida</param>
        ''' ----------------------------------------------------------------------------
        Public Overridable Function AbrirFichero(Optional ByVal ModoApertura As FileMode = FileMode.OpenOrCreate) As IErrorDesc
            Dim objError As New CErrorDesc
            Const cstrErrSource As String = "CFile::AbrirFichero ()"

            If objError.NotAssert(Ruta.Length > 0, "Ruta.Length() > 0", cstrErrSource) Then Return objError

            Try
                If Me.EstaAbierto Then Return objError
                If m_encod Is Nothing Then m_encod = New Text.FileEncoding
                m_FileStream = New FileStream(Ruta, ModoApertura, FileAccess.ReadWrite, FileShare.Read)
                objError = ActualizarNumRegistros()
                If objError.IsError Then
                    CerrarFichero()
                    Return objError
                End If
            Catch ex As Exception
                m_FileStream = Nothing
                objError.Publish(ex, cstrErrSource)
            End Try

            Return objError
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Realiza las tareas de cierre del fichero de datos
        ''' </summary>
        ''' <returns>CErrorDesc. Vacío si no se ha producido ningún error, con error en
        ''' caso de que se haya producido alguno</returns>
        ''' ----------------------------------------------------------------------------
        Public Overridable Function CerrarFichero() As IErrorDesc
            Const cstrErrSource As String = "CFileTable::CerrarFichero()"
            Dim objError As New CErrorDesc

            Try
                If Not m_FileStream Is Nothing Then
                    m_FileStream.Flush()
                    m_FileStream.Close()
                    m_FileStream = Nothing
                End If
            Catch ex As Exception
                m_FileStream = Nothing
                objError.Publish(ex, cstrErrSource)
            End Try

            Return objError
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Borra el fichero físico
        ''' </summary>
        ''' <returns>CErrorDesc. Vacío si no se ha producido ningún error, con error en
        ''' caso de que se haya producido alguno</returns>
        ''' ----------------------------------------------------------------------------
        Public Overridable Function BorrarFichero() As IErrorDesc
            Const cstrErrSource As String = "CFileTable::CerrarFichero()"
            Dim objError As New CErrorDesc

            If objError.NotAssert(m_FileStream Is Nothing, "(m_fileStream is Nothing) = True", cstrErrSource) Then Return objError

            Try
                If System.IO.File.Exists(Ruta) Then System.IO.File.Delete(Ruta)
            Catch ex As Exception
                m_FileStream = Nothing
                objError.Publish(ex, cstrErrSource)
            End Try

            Return objError
        End Function
        Public Enum eFechaFile
            eFechaCreacion = &H1
            eFechaAcceso = &H2
            eFechaEscritura = &H4
        End Enum
        Public Function SetFecha(ByVal dtFecha As Date, ByVal eTipo As eFechaFile) As IErrorDesc
            Dim Handle As Integer
            Dim objError As New CErrorDesc,
                FechaCreacion As Date, FechaAcceso As Date, FechaEscritura As Date
            Const cstrErrSource As String = "CFileReg::SetFecha"

            Try
                FechaCreacion = System.IO.File.GetCreationTime(Ruta)
                FechaAcceso = System.IO.File.GetLastAccessTime(Ruta)
                FechaEscritura = System.IO.File.GetLastWriteTime(Ruta)

                Handle = FileIO.CreateFile(Ruta, &H40000000, 0, _
                                           0, 3, &H80, 0)
                Dim lFechaCreacion As Long, lFechaAcceso As Long, lFechaEscritura As Long

                If (eTipo And eFechaFile.eFechaCreacion) = eFechaFile.eFechaCreacion Then

                    lFechaCreacion = dtFecha.ToFileTime
                    FechaCreacion = dtFecha
                    lFechaAcceso = FechaAcceso.ToFileTime
                    lFechaEscritura = FechaEscritura.ToFileTime

                    Time.SetFileTime(Handle, lFechaCreacion, lFechaAcceso, lFechaEscritura)
                End If

                If (eTipo And eFechaFile.eFechaAcceso) = eFechaFile.eFechaAcceso Then

                    lFechaCreacion = FechaCreacion.ToFileTime
                    lFechaAcceso = dtFecha.ToFileTime
                    FechaAcceso = dtFecha
                    lFechaEscritura = FechaEscritura.ToFileTime

                    Time.SetFileTime(Handle, lFechaCreacion, lFechaAcceso, lFechaEscritura)
                End If

                If (eTipo And eFechaFile.eFechaEscritura) = eFechaFile.eFechaEscritura Then

                    lFechaCreacion = FechaCreacion.ToFileTime
                    lFechaAcceso = FechaAcceso.ToFileTime
                    lFechaEscritura = dtFecha.ToFileTime

                    Time.SetFileTime(Handle, lFechaCreacion, lFechaAcceso, lFechaEscritura)
                End If
            Catch ex As Exception
                objError.Publish(ex, cstrErrSource)
            Finally
                FileIO.CloseHandle(Handle)
            End Try

            Return objError
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Actualiza el miembro dentro de las clases derivadas
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Protected Function ActualizarNumRegistros() As IErrorDesc
            Dim objError As New CErrorDesc
            Const cstrErrSource As String = "CFileTable::ActualizarNumRegistros ()"

            If objError.NotAssert(Not (m_FileStream Is Nothing), "(m_fileStream is Nothing) = False", cstrErrSource) Then Return objError
            If objError.NotAssert(m_TamanoReg > 0, "m_TamanoReg > 0", cstrErrSource) Then Return objError

            Try
                m_NumRegs = CInt(m_FileStream.Length / TamanoReg)
                ' The first row of an encrypted file is its signature, not a record.
                If m_bEncrypt AndAlso m_NumRegs > 0 Then m_NumRegs -= 1
            Catch ex As Exception
                objError.Publish(ex, cstrErrSource)
            End Try

            Return objError
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Liberamos recursos
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Public Overridable Sub Dispose() Implements IDisposable.Dispose
            Me.CerrarFichero()
        End Sub
#End Region
#Region "Metodos Publicos Comunes"
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Agrega un nuevo registro al final de la tabla
        ''' </summary>
        ''' <returns>CErrorDesc. Vacío si no se ha producido ningún error, con error en
        ''' caso de que se haya producido alguno</returns>
        ''' <param name="Pos">Posición en la que se insertó el nuevo registro</param>
        ''' <param name="Texto">Cadena de texto a insertar</param>
        ''' ----------------------------------------------------------------------------
        Public Function AgregarAlFinal(ByVal Texto As String, ByRef Pos As Integer) As IErrorDesc
            Dim objError As New CErrorDesc
            Const cstrErrSource As String = "CFileReg::TamanoRegistro()"

            If objError.NotAssert(Not (m_FileStream Is Nothing), "(m_fileStream is Nothing) = False", cstrErrSource) Then Return objError
            If objError.NotAssert(m_TamanoReg > 0, "m_TamanoReg > 0", cstrErrSource) Then Return objError

            Try
                m_FileStream.Seek(0, SeekOrigin.End)
                Pos = m_FileStream.Seek(0, SeekOrigin.Current)
                Pos = CInt(Pos / TamanoReg)

                ' An empty encrypted file gets its signature row with the first record.
                If m_bEncrypt AndAlso Pos > 0 Then Pos -= 1
                objError = GrabarRegistro(Pos, Texto)
                If objError.IsError Then Return objError

                m_NumRegs += 1
            Catch ex As Exception
                objError.Publish(ex, cstrErrSource)
            End Try

            Return objError
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Inserta un nuevo registro en una posición concreta
        ''' </summary>
        ''' <returns>CErrorDesc. Vacío si no se ha producido ningún error, con error en
        ''' caso de que se haya producido alguno</returns>
        ''' <param name="Texto">Cadena que se va a insertar</param>
        ''' <param name="PosRegistro">Posición a partir de la cual se han de insertar</param>
        ''' ----------------------------------------------------------------------------
        ''' <remarks>
        ''' <P>Esta función es valida para archivos binarios o de texto secuencial</P>
        ''' <P>Si la posición es igual al número de registros actuales, equivale a 
        ''' Agregar al final</P>
        ''' </remarks>
        Public Function Insertar(ByVal Texto As String, ByVal PosRegistro As Integer) As IErrorDesc
            Dim objError As New CErrorDesc
            Const cstrErrSource As String = "CFileReg::Insertar()"
            Dim IniBuffer As Integer, Cantidad As Integer
            ' The signature row of an encrypted file comes before the records.
            Dim Firma As Integer = If(m_bEncrypt, 1, 0)

            If objError.NotAssert(Not (m_FileStream Is Nothing), "(m_fileStream is Nothing) = False", cstrErrSource) Then Return objError
            If objError.NotAssert(m_TamanoReg > 0, "m_TamanoReg > 0", cstrErrSource) Then Return objError

            Try
                Cantidad = CInt(c_FILE_BLOCK / TamanoReg)

                If m_NumRegs = PosRegistro Then
                    objError = AgregarAlFinal(Texto, PosRegistro)
                    Return objError
                End If

                If (m_NumRegs - Cantidad) < PosRegistro Then
                    Cantidad = m_NumRegs - PosRegistro
                    IniBuffer = PosRegistro
                Else
                    IniBuffer = m_NumRegs - Cantidad
                End If

                Dim buf(Cantidad * TamanoReg) As Byte
                While IniBuffer >= PosRegistro
                    m_FileStream.Seek((IniBuffer + Firma) * TamanoReg, SeekOrigin.Begin)
                    m_FileStream.Read(buf, 0, Cantidad * TamanoReg)
                    m_FileStream.Seek((IniBuffer + Firma + 1) * TamanoReg, SeekOrigin.Begin)
                    m_FileStream.Write(buf, 0, Cantidad * TamanoReg)

                    If IniBuffer = PosRegistro Then Exit While
                    If (IniBuffer - Cantidad) < PosRegistro Then Cantidad = IniBuffer - PosRegistro
                    IniBuffer -= Cantidad
                End While

                objError = GrabarRegistro(PosRegistro, Texto)
                If objError.IsError Then Return objError
                m_NumRegs += 1
            Catch ex As Exception
                objError.Publish(ex, cstrErrSource)
            End Try

            Return objError
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Inserta un nuevo registro de forma ordenada
        ''' </summary>
        ''' <returns>CErrorDesc. Vacío si no se ha producido ningún error, con error en
        ''' caso de que se haya producido alguno</returns>
        ''' <param name="objBusqueda">Objeto a través del cual se realizará la 
        ''' búsqueda</param>
        ''' <param name="Texto">Cadena que se va a insertar, se ha de pasar un sólo 
        ''' campo tal y como indica la propiedad Coincidencia, debe tener el tamaño 
        ''' máximo del registro incluido espacios</param>
        ''' <param name="PosRegistro">Parámetro a través del cual se devuelve la posición
        ''' en el que se inserto el registro</param>
        ''' <param name="PermitirDuplicados">Booleano que indica si se han de permitir 
        ''' registros con la misma clave</param>
        ''' <remarks>
        ''' <para>Si PermitirDuplicados es True, realiza una nueva búsqueda y se quedará
        ''' situado en la última posición donde se inserte el registro, 
        ''' independientemente de que el fichero que se esté manipulando sea binario o
        ''' de texto secuencial</para>
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        Public Function InsertarOrdenado(ByVal Texto As String, ByVal objBusqueda As Database.Busqueda.IBusqueda, ByRef PosRegistro As Integer, Optional ByVal PermitirDuplicados As Boolean = False) As IErrorDesc
            Dim bEncontrado As Boolean, Registro As String
            Dim objError As New CErrorDesc
            Dim cstrErrSource As String = "CFileReg::InsertarOrdenado(" & Texto & " )"

            If objError.NotAssert(Not (m_FileStream Is Nothing), "(m_fileStream is Nothing) = False", cstrErrSource) Then Return objError
            If objError.NotAssert(m_TamanoReg > 0, "m_TamanoReg > 0", cstrErrSource) Then Return objError

            Try
                If m_NumRegs = 0 Then
                    objError = AgregarAlFinal(Texto, PosRegistro)
                    If objError.IsError Then Return objError
                Else
                    objError = BusquedaDicotomica(objBusqueda, Registro, PosRegistro, bEncontrado)
                    If objError.IsError Then Return objError

                    If Not bEncontrado Then
                        If objBusqueda.Comparar(Registro) < 0 Then PosRegistro += 1
                        If PosRegistro >= m_NumRegs Then
                            objError = AgregarAlFinal(Texto, PosRegistro)
                            If objError.IsError Then Return objError
                        Else
                            objError = Insertar(Texto, PosRegistro)
                            If objError.IsError Then Return objError
                        End If
                    Else
                        If Not PermitirDuplicados Then
                            objError = Modificar(PosRegistro, Texto)
                            If objError.IsError Then Return objError
                        Else
                            Do
                                PosRegistro += 1
                                objError = LeerAleatorio(PosRegistro, Registro)
                                If objError.IsError Then Return objError
                                If Registro.Length = 0 Then Exit Do
                            Loop While objBusqueda.Comparar(Registro) = 0

                            objError = Insertar(Texto, PosRegistro)
                            If objError.IsError Then Return objError
                        End If
                    End If
                End If

            Catch ex As Exception
                objError.Publish(ex, cstrErrSource)
            End Try

            Return objError
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Borra un registro por su posición 
        ''' </summary>
        ''' <returns>CErrorDesc. Vacío si no se ha producido ningún error, con error en
        ''' caso de que se haya producido alguno</returns>
        ''' <param name="PosRegistro">Posición del registro que se desea borrar</param>
        ''' <remarks>
        ''' Esta función borra físicamente un registro de la tabla, y la resitúa 
        ''' para que sólo existan registros válidos. En archivos de texto es un método
        ''' muy burdo de manipulación puesto que, debido al tamaño del registro 
        ''' seleccionado, se pueden modificar muchísimos bytes sólo por borrar un registro
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        Public Function Borrar(ByVal PosRegistro As Integer) As IErrorDesc
            Dim i As Integer, cRegs As Integer, cantidad As Integer
            Dim objError As New CErrorDesc
            Dim cstrErrSource As String = "CFileTable::Borrar(" & CStr(PosRegistro) & ")"

            If objError.NotAssert(Not (m_FileStream Is Nothing), "(m_fileStream is Nothing) = False", cstrErrSource) Then Return objError
            If objError.NotAssert(m_TamanoReg > 0, "m_TamanoReg > 0", cstrErrSource) Then Return objError

            Try
                If m_NumRegs = 0 Or PosRegistro > (m_NumRegs - 1) Then Return objError

                If m_bEncrypt Then
                    PosRegistro += 1
                    cRegs = 1
                End If

                ' The last row of the file, counting the signature row of an encrypted one.
                cRegs += m_NumRegs - 1

                cantidad = CInt(c_FILE_BLOCK / TamanoReg)
                i = PosRegistro
                If (i + cantidad) > cRegs Then
                    cantidad = cRegs - i
                    If cantidad <= 0 Then cantidad = 1
                End If

                Dim bufer(cantidad * TamanoReg) As Byte
                Do While i < cRegs
                    m_FileStream.Seek((i + 1) * TamanoReg, SeekOrigin.Begin)
                    m_FileStream.Read(bufer, 0, cantidad * TamanoReg)
                    m_FileStream.Seek((i) * TamanoReg, SeekOrigin.Begin)
                    m_FileStream.Write(bufer, 0, cantidad * TamanoReg)

                    i += cantidad
                    If i = cRegs Then Exit Do
                    If (i + cantidad) > cRegs Then cantidad = cRegs - i
                Loop

                m_FileStream.Seek(0, SeekOrigin.Begin)
                m_FileStream.SetLength(cRegs * TamanoReg)
                m_FileStream.Flush()

                m_NumRegs -= 1
            Catch ex As Exception
                objError.Publish(ex, cstrErrSource)
            End Try

            Return objError
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Modificación de un registro de la tabla en una posición concreta
        ''' </summary>
        ''' <returns>CErrorDesc. Vacío si no se ha producido ningún error, con error en
        ''' caso de que se haya producido alguno</returns>
        ''' <param name="PosRegistro">Posición a modificar</param>
        ''' <param name="Texto">Texto a grabar</param>
        ''' <remarks>
        ''' Esta función es válida para archivos binarios o de texto secuencial
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        Public Function Modificar(ByVal PosRegistro As Integer, ByVal Texto As String) As IErrorDesc
            Dim objError As New CErrorDesc

            Dim cstrErrSource As String = "CFileTable::" & _
                                          "Modificar(" & CStr(PosRegistro) & "," & Texto & ")"

            If objError.NotAssert(Not (m_FileStream Is Nothing), "(m_fileStream is Nothing) = False", cstrErrSource) Then Return objError
            If objError.NotAssert(m_TamanoReg > 0, "m_TamanoReg > 0", cstrErrSource) Then Return objError

            Try
                objError = GrabarRegistro(PosRegistro, Texto)
                If objError.IsError Then Return objError
            Catch ex As Exception
                objError.Publish(ex, cstrErrSource)
            End Try

            Return objError
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Lee un registro determinado por el parámetro PosRegistro, devuelve el valor
        ''' leído en el parámetro texto
        ''' </summary>
        ''' <returns>CErrorDesc. Vacío si no se ha producido ningún error, con error en
        ''' caso de que se haya producido alguno</returns>
        ''' <param name="PosRegistro">Identificador que indica la posición del registro 
        ''' dentro de la tabla</param>
        ''' <param name="Texto">Valor leído</param>
        ''' <remarks>
        ''' Esta función es válida para archivos binarios o de texto secuencial
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        Public Function LeerAleatorio(ByVal PosRegistro As Integer, ByRef Texto As String) As IErrorDesc
            Dim objError As New CErrorDesc
            Dim cstrErrSource As String = "CFileTable::LeerAleatorio(" & _
                                          CStr(PosRegistro) & ")"

            If objError.NotAssert(Not (m_FileStream Is Nothing), "(m_fileStream is Nothing) = False", cstrErrSource) Then Return objError
            If objError.NotAssert(m_TamanoReg > 0, "m_TamanoReg > 0", cstrErrSource) Then Return objError

            If m_NumRegs <= 0 OrElse (m_NumRegs - 1) < PosRegistro OrElse PosRegistro < 0 Then
                Texto = ""
                Return objError
            End If

            Try
                objError = LeerRegistro(PosRegistro, Texto)
                If objError.IsError Then Return objError
            Catch ex As Exception
                objError.Publish(ex, cstrErrSource)
            End Try

            Return objError
        End Function
#End Region
#Region "Metodos Funciones Busqueda"
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Búsqueda secuencial, por el parámetro texto recibe la cadena buscada
        ''' </summary>
        ''' <returns>CErrorDesc. Vacío si no se ha producido ningún error, con error en
        ''' caso de que se haya producido alguno</returns>
        ''' <param name="objBusqueda">Objeto a través del cuál se realizará la búsqueda</param>
        ''' <param name="TextoEncontrado">Texto encontrado, vacío si no se encontro</param>
        ''' <param name="PosRegistro">Posición del primer registro válido, -1 si no 
        ''' se encontró el registro</param>
        ''' <param name="Encontrado">Indica si la cadena fue encontrada</param>
        ''' <param name="BusquedaAscendente">Si es True la búsqueda es secuencial
        ''' ascendente a partir de la posición indicada por PosRegistro. Si es False la
        ''' búsqueda es descendente y se hace hacia atrás</param>
        ''' <remarks>
        ''' <para>Si no existe ningún registro que se ajuste a las condiciones de búsqueda
        ''' la variable posición toma el valor -1</para>
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        Public Function BusquedaSecuencial(ByVal objBusqueda As Database.Busqueda.IBusqueda, ByRef TextoEncontrado As String, Optional ByRef PosRegistro As Integer = 0, Optional ByRef Encontrado As Boolean = False, Optional ByVal BusquedaAscendente As Boolean = True) As IErrorDesc
            Dim Buffer As String
            Dim objError As New CErrorDesc
            Dim cstrErrSource As String = "CFileReg::BusquedaSequencial(objBusqueda, " & _
                                           CStr(PosRegistro) & ", " & _
                                           CStr(BusquedaAscendente) & _
                                           ")"
            Dim i As Integer, Ini As Integer

            If objError.NotAssert(Not (m_FileStream Is Nothing), "(m_fileStream is Nothing) = False", cstrErrSource) Then Return objError
            If objError.NotAssert(m_TamanoReg > 0, "m_TamanoReg > 0", cstrErrSource) Then Return objError

            Try
                If m_NumRegs = 0 Then
                    TextoEncontrado = ""
                    Encontrado = False
                    PosRegistro = -1
                    Return objError
                End If

                If m_NumRegs < 0 Then
                    Ini = 0
                ElseIf PosRegistro > m_NumRegs Or Not BusquedaAscendente And PosRegistro = 0 Then
                    Ini = m_NumRegs
                Else
                    Ini = PosRegistro
                End If

                If BusquedaAscendente Then
                    For i = Ini To m_NumRegs - 1
                        objError = LeerRegistro(i, Buffer)
                        If objError.IsError Then Return objError

                        If objBusqueda.Comparar(Buffer) = 0 Then
                            PosRegistro = i
                            TextoEncontrado = Buffer
                            Encontrado = True
                            Return objError
                        End If
                    Next
                Else
                    For i = Math.Min(Ini, m_NumRegs - 1) To 0 Step -1
                        objError = LeerRegistro(i, Buffer)
                        If objError.IsError Then Return objError
                        If objBusqueda.Comparar(Buffer) = 0 Then
                            PosRegistro = i
                            TextoEncontrado = Buffer
                            Encontrado = True
                            Return objError
                        End If
                    Next
                End If

                TextoEncontrado = ""
                PosRegistro = -1
                Encontrado = False
            Catch ex As Exception
                objError.Publish(ex, cstrErrSource)
            End Try

            Return objError
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Búsqueda dicotómica, por el parámetro texto recibe la cadena buscada
        ''' </summary>
        ''' --------------------------------------------------------------------------
        ''' <returns>CErrorDesc. Vacío si no se ha producido ningún error, con error en
        ''' caso de que se haya producido alguno</returns>
        ''' <param name="objBusqueda">Objeto a través del cuál se realizará la 
        ''' búsqueda</param>
        ''' <param name="Texto">Texto encontrado o último registro comparado</param>
        ''' <param name="PosRegistro">Posición del registro encontrado, -1 si la tabla
        ''' está vacía</param>
        ''' <param name="Encontrado">Indica si la cadena fue encontrada</param>
        ''' <remarks>
        ''' <para>Si el registro no se ha encontrado, la posición indicaría donde se 
        ''' debería insertar el registro buscado</para>
        ''' <para>El reg buscado se ha de pasar debidamente formateado</para>
        ''' </remarks>
        Public Function BusquedaDicotomica(ByVal objBusqueda As Database.Busqueda.IBusqueda, ByRef Texto As String, ByRef PosRegistro As Integer, ByRef Encontrado As Boolean) As IErrorDesc
            Dim posActual As Integer
            Dim objError As New CErrorDesc
            Dim cstrErrSource As String = "CFileReg::BusquedaDicotomica(objBusqueda, " & _
                                           CStr(PosRegistro) & ", " & _
                                           Texto & ")"
            Dim lPos As Integer, hPos As Integer, cReg As String

            If objError.NotAssert(Not (m_FileStream Is Nothing), "(m_fileStream is Nothing) = False", cstrErrSource) Then Return objError
            If objError.NotAssert(m_TamanoReg > 0, "m_TamanoReg > 0", cstrErrSource) Then Return objError

            Try
                If m_NumRegs = 0 Then
                    PosRegistro = -1
                    Texto = ""
                    Encontrado = False
                    Return objError
                End If

                lPos = 0
                hPos = m_NumRegs - 1

                Do While lPos <= hPos
                    posActual = CInt((lPos + hPos) / 2)
                    If posActual > hPos Then posActual = hPos
                    objError = Me.LeerRegistro(posActual, cReg)
                    If objError.IsError Then Return objError
                    If objBusqueda.Comparar(cReg) = 0 Then
                        PosRegistro = posActual
                        Texto = cReg
                        Encontrado = True
                        Return objError
                    ElseIf objBusqueda.Comparar(cReg) < 0 Then
                        lPos = (posActual + 1)
                    Else
                        hPos = (posActual - 1)
                    End If
                Loop

                PosRegistro = posActual
                Texto = cReg
                Encontrado = False
            Catch ex As Exception
                objError.Publish(ex, cstrErrSource)
            End Try

            Return objError
        End Function
#End Region
#Region "Metodos Privados Comunes"
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Lectura física de un registro
        ''' </summary>
        ''' <returns>CErrorDesc. Vacío si no se ha producido ningún error, con error en
        ''' caso de que se haya producido alguno</returns>
        ''' <param name="Posicion">Posición del registro a leer</param>
        ''' <param name="Texto">Valor que se ha leído</param>
        ''' <remarks>
        ''' <para>Esta función es válida para archivos binarios o de texto secuencial
        ''' </para>
        ''' <para>La lectura de registros es de solo un registro, cuando se vayan a leer
        ''' varios se ha de utilizar obligatoriamente un buffer de memoria</para>
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        Private Function LeerRegistro(ByVal Posicion As Integer, ByRef Texto As String) As IErrorDesc
            Dim objError As New CErrorDesc
            Const cstrErrSource As String = "CFile::LeerRegistro"
            Dim cTextoDesc As String, buf() As Byte

            Try
                Dim objDesc As Crypto.ICrypto, tamReg As Integer

                If m_bEncrypt Then Posicion += 1
                tamReg = TamanoReg

                m_FileStream.Seek(((Posicion) * tamReg), SeekOrigin.Begin)
                ReDim buf(tamReg)
                m_FileStream.Read(buf, 0, tamReg)

                Texto = m_encod.GetString(buf, 0, tamReg)

                If Texto.Length = 0 Then
                    Texto = ""
                    Return objError
                End If

                If m_bEncrypt Then
                    Texto = Texto.Substring(0, tamReg - 2).TrimEnd(New Char() {})

                    objDesc = New Crypto.CRC4(c_PASSWORD)
                    objDesc.Decrypt(Texto, cTextoDesc)
                    objDesc = Nothing

                    Texto = cTextoDesc
                End If
            Catch ex As Exception
                objError.Publish(ex, cstrErrSource)
            End Try

            Return objError
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Graba físicamente el registro
        ''' </summary>
        ''' <returns>CErrorDesc. Vacío si no se ha producido ningún error, con error en
        ''' caso de que se haya producido alguno</returns>
        ''' <param name="Posicion">Posición del registro a grabar</param>
        ''' <param name="Texto">Valor que se va a grabar</param>
        ''' <remarks>
        ''' Esta función es válida para archivos binarios o de texto secuencial
        ''' </remarks>
        ''' ----------------------------------------------------------------------------
        Private Function GrabarRegistro(ByVal Posicion As Integer, ByVal Texto As String) As IErrorDesc
            Dim objError As New CErrorDesc
            Const cstrErrSource As String = "CFile::GrabarRegistro"
            Dim cTextoEnc As String, buf() As Byte

            Try
                Dim objEnc As Crypto.ICrypto, tamReg As Integer

                If m_bEncrypt Then
                    objError = SaveSignature()
                    If objError.IsError Then Return objError

                    Posicion += 1
                End If
                tamReg = TamanoReg

                m_FileStream.Seek(((Posicion) * tamReg), SeekOrigin.Begin)

                If m_bEncrypt Then
                    objEnc = New Crypto.CRC4(c_PASSWORD)
                    objEnc.Encrypt(Texto, cTextoEnc)
                    objEnc = Nothing

                    Texto = cTextoEnc.PadRight(tamReg - 2, " ")
                End If


                If m_bCrLf Then Texto += vbCrLf
                buf = m_encod.GetBytes(Texto)
                m_FileStream.Write(buf, 0, tamReg)
                m_FileStream.Flush()
            Catch ex As Exception
                objError.Publish(ex, cstrErrSource)
            End Try

            Return objError
        End Function
        ''' ----------------------------------------------------------------------------
        ''' <summary>
        ''' Graba la firma de la base de datos
        ''' </summary>
        ''' ----------------------------------------------------------------------------
        Private Function SaveSignature() As IErrorDesc
            Dim objError As New CErrorDesc
            Const cstrErrSource As String = "CFileReg::SaveSignature"
            Dim registro As String, cTextoEnc As String, buf() As Byte
            Dim posReg As Integer

            Try
                Dim objEnc As Crypto.ICrypto, tamReg As Integer

                If Not m_bEncrypt Then Return objError

                registro = Database.Tablas.Configuracion.CAgenteData.CodigoAgente
                registro = registro.PadRight(3, " ")

                Dim sNumeroSerie As String
                sNumeroSerie = Crypto.Licencia.CGlobalData.NumeroSerie
                If sNumeroSerie.Length >= 10 Then
                    sNumeroSerie = sNumeroSerie.Substring(sNumeroSerie.Length - 10, 10)
                Else
                    sNumeroSerie = sNumeroSerie.PadRight(10, " ")
                End If

                registro &= sNumeroSerie & Database.CFileColumn.FechaToString(Date.Now, 19)

                posReg = 0
                tamReg = TamanoReg

                m_FileStream.Seek(((posReg) * tamReg), SeekOrigin.Begin)

                If m_bEncrypt Then
                    objEnc = New Crypto.CRC4(c_PASSWORD)
                    objEnc.Encrypt(registro, cTextoEnc)
                    objEnc = Nothing

                    registro = cTextoEnc.PadRight(tamReg - 2, " ")
                End If


                If m_bCrLf Then registro &= vbCrLf
                buf = m_encod.GetBytes(registro)
                m_FileStream.Write(buf, 0, tamReg)
                m_FileStream.Flush()
            Catch ex As Exception
                objError.Publish(ex, cstrErrSource)
            End Try

            Return objError
        End Function
#End Region
    End Class
End Namespace
