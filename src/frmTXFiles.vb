Option Strict On
Imports System.IO
Imports Xceed
Imports Xceed.Compression
Imports Xceed.Zip
Imports Xceed.FileSystem
Imports PocketPC.Intersoft.Controls
Imports PocketPC.Intersoft.Net.FTP
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Tools.PocketPC
Imports PocketPC.Intersoft.Preventa.Config
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Tablas.Configuracion
Imports PocketPC.Intersoft.Database.Tablas.Importacion
Imports PocketPC.Intersoft.Preventa.FTP
Imports PocketPC.Intersoft.Tools
Imports System.Threading

Public Class frmTXFiles
    Inherits PocketPC.frmBase
    ''' <summary>
    ''' Modes for an export that already exists on the server. eSiempre asks the user about each
    ''' such file, eReemplazar uploads it without asking, and eNoReemplazar skips it without asking.
    ''' TransmitirFichero reads this mode and may switch it from the user's second answer.
    ''' </summary>
    Public Enum ePreguntarReemplazoFicheros
        eSiempre
        eReemplazar
        eNoReemplazar
    End Enum
    ''' <summary>
    ''' Icon choice for AddLinea, mapped onto imgTX. eUnknown takes the icon from the transfer
    ''' direction: image 0 for import and 1 for export. eZipFile always uses image 2 and eUpdFile
    ''' image 3.
    ''' </summary>
    Public Enum eTipoIcono
        eUnknown
        eZipFile
        eUpdFile
    End Enum

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        InicializarDisposicionControles()
        'Add any initialization after the InitializeComponent() call
        'Los Invoke de Inicializar y de los hilos necesitan la ventana creada ya, como en el Pocket PC
        Me.CreateHandle()
        ' The form's caption and the Cancel button text go through Traducir, so they show in the
        ' user's language before Inicializar runs.
        Me.Traducir(Me.cmdCancelar, "Cancelar")

        Me.Traducir(Me, "Progreso de la Transferencia")
    End Sub

    ''' <summary>
    ''' True once the user presses the button while a transfer is running. ComandoFinalizado and
    ''' ProcesarError test it at their next callback and turn the flow towards disconnection.
    ''' </summary>
    Public ReadOnly Property Cancelar() As Boolean
        Get
            Return Me.m_bCancel
        End Get
    End Property
    ''' <summary>
    ''' Error left by ProcesarError, by retry exhaustion or by a failed start in MostrarForm.
    ''' Finalizar reads it: Nothing means the post-transfer processing runs, and non-Nothing means
    ''' the label reports an error.
    ''' </summary>
    Public ReadOnly Property ErrorObject() As CErrorDesc
        Get
            Return Me.m_objError
        End Get
    End Property
    ''' <summary>
    ''' Compression helper that exists only while the state is eComprimirFicheros. ComandoFinalizado
    ''' detaches its Terminado handler and drops it once compression ends.
    ''' </summary>
    Protected WithEvents m_objZip As CCompresionZip
    ''' <summary>
    ''' Declared WithEvents so that the ListadoFichero and BytesTransferidos handlers below bind to
    ''' whichever connection is assigned. FTPError and ComandoFinalizado are attached with
    ''' AddHandler in OnTransmitirFTP and detached in Finalizar.
    ''' </summary>
    Protected WithEvents m_objFTP As FTPConnection
    Protected m_bCancel As Boolean
    Protected m_objError As CErrorDesc
    Protected m_bComprimirFicheros As Boolean
    Protected m_evFinDescompresion As ManualResetEvent
    Protected m_bBackup As Boolean
    ''' <summary>
    ''' Direction given to Inicializar. Finalizar runs Comunicacion.ProcesarCarga only when it is
    ''' import or synchronization.
    ''' </summary>
    Protected m_dir As eTXDirection
    ''' <summary>
    ''' Server row that supplies the host, user, password, port, timeout, RAS connection name and
    ''' upload folder. The code reads some of these by enum field and others by fixed column index.
    ''' </summary>
    Protected m_drServidor As CFileRow
    Protected m_strPassword As String
    Protected m_strUser As String
    Private m_strCurrentDir As String
    ''' <summary>
    ''' Session log that receives a timestamped line at each milestone. It is uploaded as the last
    ''' file and deleted in Finalizar.
    ''' </summary>
    Private m_objFinalFile As CFicheroFinal

    ''' <summary>
    ''' Work list shared by several steps. Compression swaps its exports for one zip entry, the
    ''' server listing appends downloads to it, the transfer loop walks it by m_iCurrentFile, and
    ''' DescomprimirArchivos reads it afterwards.
    ''' </summary>
    Protected m_objFiles As CTXFiles
    ''' <summary>
    ''' Index into m_objFiles of the file being transferred. It advances only after a file completes
    ''' or is skipped, so a retry or a full reconnection resumes at the same file.
    ''' </summary>
    Protected m_iCurrentFile As Integer

    ''' <summary>
    ''' Agent files seen in the server listing, stored as export records. EstaEnLista checks this
    ''' list to decide whether an export would overwrite something already on the server.
    ''' </summary>
    Protected m_objRemoteFiles As CTXFiles
    Protected m_bImportarTodos As Boolean

    Protected m_objRasConn As CRasComm
    ''' <summary>
    ''' Each retry counter is compared with its limit of 3 before it is incremented. Counts 0, 1 and
    ''' 2 allow a retry, so every operation gets up to three retries after the first attempt.
    ''' </summary>
    Protected m_iNumRASConnReintentos As Integer
    Private Const c_iMaxNumRASConnReintentos As Integer = 3

    Protected m_iNumFTPConnReintentos As Integer
    Private Const c_iMaxNumFTPConnReintentos As Integer = 3
    Protected m_iNumTXFilesReintentos As Integer
    Private Const c_iMaxNumTXFilesReintentos As Integer = 3

    ''' <summary>
    ''' Last values from BytesTransferidos. They are held in fields because
    ''' MostrarProgresoFTPFichero runs later on the UI thread through Invoke and cannot take them as
    ''' arguments.
    ''' </summary>
    Protected m_iTotalBytesFTP As Integer
    Protected m_iNumBytesFTP As Integer

    ''' <summary>
    ''' Text and enabled state waiting to be applied to the button by the EventHandler overload of
    ''' ActualizarMenuCancel on the UI thread.
    ''' </summary>
    Protected m_strCancelText As String
    Protected m_bCancelEnabled As Boolean

    ''' <summary>
    ''' Set by ControlarReintentosPorError. While it is True, both the completion and the failure of
    ''' a disconnect lead back into the retry logic instead of Finalizar. Each step that completes
    ''' normally clears it.
    ''' </summary>
    Protected m_bReintentando As Boolean

    ''' <summary>
    ''' Steps of the transfer state machine. Every asynchronous call sets the state before it
    ''' starts, and ComandoFinalizado or ProcesarError uses that state to pick the next step when
    ''' the call completes or fails. The usual path runs compression (optional), RAS (optional), FTP
    ''' connect, folder, listing, each file, the final log, and then disconnect.
    ''' </summary>
    Protected Enum eEstadosComuniacion
        eIdle
        eComprimirFicheros
        eConectandoRAS
        eConectandoFTP
        eObtenerDirectorioActual
        eEstablecerDirectorio
        eObtenerListaFicheros
        eTransmitirFichero
        eTransmitirFicheroFinal
        eDesconectar

    End Enum
    Protected m_ePreguntarReemplazoFicheros As ePreguntarReemplazoFicheros
    ''' <summary>
    ''' Whether the current file is really sent. ComandoFinalizado uses it to log the file as
    ''' copied, with its record count, or as not copied.
    ''' </summary>
    Protected m_bCurrentFileUpload As Boolean

    Protected m_eCommState As eEstadosComuniacion = eEstadosComuniacion.eIdle
    ''' <summary>
    ''' Session log file kept in the temporary folder. Write appends one line to it,
    ''' TransmitirFicheroFinal uploads it under FicheroDestino, and BorrarFichero removes it.
    ''' </summary>
    Protected Class CFicheroFinal
        Private m_strNombreFicheroOrigen As String
        Private m_strNombreFicheroDestino As String
        Public ReadOnly Property FicheroOrigen() As String
            Get
                Return m_strNombreFicheroOrigen
            End Get
        End Property
        Public ReadOnly Property FicheroDestino() As String
            Get
                Return m_strNombreFicheroDestino
            End Get
        End Property
        ''' <summary>
        ''' The name is "FIN", then the company code, a dot and the sales extension, then whatever
        ''' AddCodigoToFileName adds for the agent. FicheroDestino keeps that bare name, and
        ''' FicheroOrigen prefixes the temporary folder. Any leftover file with this name is
        ''' deleted, so each session's log starts empty.
        ''' </summary>
        Public Sub New()
            Dim strNombreFichero As String
            strNombreFichero = "FIN" & CEmpresaData.CodigoEmpresa & "." & CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_VENTA)
            CAgenteData.AddCodigoToFileName(strNombreFichero)
            m_strNombreFicheroDestino = strNombreFichero
            m_strNombreFicheroOrigen = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_TEMP) & strNombreFichero
            If File.Exists(m_strNombreFicheroOrigen) = True Then File.Delete(m_strNombreFicheroOrigen)
        End Sub
        ''' <summary>
        ''' The file is opened for each call and the stream seeks to its end, so each call appends
        ''' one line. Writing uses ASCII encoding, so characters outside ASCII are stored as '?'.
        ''' Closing after every line leaves no handle open between writes, and FileShare.Read lets
        ''' readers in while the write is happening.
        ''' </summary>
        Public Sub Write(ByVal strTexto As String)
            Dim strmOut As FileStream
            Dim wOut As StreamWriter

            strmOut = New FileStream(m_strNombreFicheroOrigen, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.Read)
            wOut = New StreamWriter(strmOut, New System.Text.ASCIIEncoding)
            strmOut.Seek(0, SeekOrigin.End)

            wOut.WriteLine(strTexto)
            wOut.Flush()
            wOut.Close()
            wOut = Nothing
            strmOut.Close()
            strmOut = Nothing
        End Sub
        ''' <summary>
        ''' Errors are swallowed so that the cleanup in Finalizar cannot fail on a file that is
        ''' locked or already gone.
        ''' </summary>
        Public Sub BorrarFichero()
            Try
                If File.Exists(m_strNombreFicheroOrigen) = True Then File.Delete(m_strNombreFicheroOrigen)
            Catch ex As Exception

            End Try
        End Sub
    End Class
    ''' <summary>
    ''' Dials a RAS connection on a worker thread and reports the result through Conectado or
    ''' RASError. The events are raised on that worker thread, so the form's handlers marshal
    ''' themselves onto the UI thread.
    ''' </summary>
    Protected Class CRasComm
        Implements IDisposable
        Public Event Conectado(ByVal obj As Object)
        Public Event RASError(ByVal objError As IErrorDesc)
        Private WithEvents m_objTimerConexion As CTemporizador
        Private m_objRasConn As Global.PocketPC.Intersoft.RAS.CRASCom
        Private m_thrd As System.Threading.Thread
        Private m_strConnRas As String
        Public Sub New(ByVal strConnRas As String)
            m_strConnRas = strConnRas
            m_objRasConn = New Global.PocketPC.Intersoft.RAS.CRASCom()
            ' Connection timer. Its PasoTiempo handler below hangs up and reports a timeout as a
            ' RAS error.
            m_objTimerConexion = New CTemporizador(10000)
        End Sub
        ''' <summary>
        ''' Returns at once, before the dial finishes. The outcome arrives only through the events.
        ''' </summary>
        Public Sub Conectar()
            m_thrd = New Threading.Thread(New ThreadStart(AddressOf Connectar_Thread))
            m_thrd.Start()
        End Sub
        Private Sub Connectar_Thread()
            Dim objError As New CErrorDesc

            ' Each call raises exactly one event: RASError when Dial returns an error description,
            ' and Conectado otherwise.
            objError = CType(m_objRasConn.Dial(m_strConnRas), CErrorDesc)
            If objError.IsError = True Then
                RaiseEvent RASError(objError)
            Else
                RaiseEvent Conectado(Nothing)
            End If
        End Sub
        Public Sub Desconectar()
            m_objRasConn.HangUp()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            If m_objRasConn Is Nothing = False Then m_objRasConn.Dispose()
        End Sub
        ''' <summary>
        ''' Runs when the timer elapses. It hangs up first, so a dial still in progress is torn down
        ''' before the failure is reported.
        ''' </summary>
        Private Sub m_objTimerConexion_PasoTiempo() Handles m_objTimerConexion.PasoTiempo
            Dim objRasError As New CErrorDesc

            m_objRasConn.HangUp()
            Try
                ' Throwing and catching gives Publish a thrown exception to record. RASError then
                ' carries it to ProcesarError in the form.
                Throw New Exception("No se conecto por RAS en un tiempo maximo")

            Catch ex As Exception
                objRasError.Publish(ex, Nothing)
            End Try
            RaiseEvent RASError(objRasError)
        End Sub

    End Class
    ''' <summary>
    ''' On a worker thread, packs every export file of the shared list into one zip in the given
    ''' folder. It then replaces those export entries in the list with a single export entry for the
    ''' zip and raises Terminado. Progress and status go to the form's bars and list through Invoke.
    ''' </summary>
    Protected Class CCompresionZip
        Public Event Terminado(ByVal obj As Object)
        Protected m_strZipDir As String
        Protected m_strZipName As String
        Protected m_objFiles As CTXFiles
        Protected m_iCurrentFile As Integer
        Protected m_strStatus As String
        Protected m_objCurFile As CTXFile
        Protected m_iMaxNumFiles As Integer
        Protected m_iBytesCompressed As Integer
        Protected m_iTotalBytesCompressed As Integer
        Protected m_objTempZipFolder As AbstractFolder
        Protected m_objZipFile As AbstractFile
        Protected m_objZipArchive As ZipArchive
        Protected m_thrd As System.Threading.Thread
        Protected m_frmParent As frmTXFiles

        ''' <summary>
        ''' Any existing zip with the same name is deleted, so the archive starts with no entries.
        ''' It is set up as one unsplit file with Deflate compression at the highest level.
        ''' </summary>
        Public Sub New(ByVal frmParent As frmTXFiles, ByVal strDir As String, ByVal strZipName As String, ByVal objFiles As CTXFiles)
            Dim strFichero As String = strDir & strZipName


            m_frmParent = frmParent
            m_strZipDir = strDir
            m_strZipName = strZipName
            m_objFiles = objFiles
            If File.Exists(strFichero) = True Then
                File.Delete(strFichero)
            End If

            ' The zip library licence is assigned before any archive object is built. The worker
            ' thread assigns it again before it touches the archive.
            Licenser.LicenseKey = "YOUR-XCEED-ZIP-LICENSE-KEY"
            'Creamos la carpeta destino
            m_objTempZipFolder = New DiskFolder(strDir)

            'Creamos el fichero Zip
            m_objZipFile = m_objTempZipFolder.CreateFile(strZipName, True)

            'Creamos el archivo Zip
            m_objZipArchive = New Xceed.Zip.ZipArchive(m_objZipFile)

            m_objZipArchive.DefaultCompressionLevel = CompressionLevel.Highest
            m_objZipArchive.AllowSpanning = False
            m_objZipArchive.DefaultCompressionMethod = CompressionMethod.Deflated
        End Sub
        Public Sub ComprimirFicheros()
            m_thrd = New Threading.Thread(New ThreadStart(AddressOf ComprimirFicheros_thread))
            m_thrd.Start()
        End Sub
        ''' <summary>
        ''' Runs on the thread started by ComprimirFicheros. Every control update goes through
        ''' Invoke because this thread does not own the form's controls.
        ''' </summary>
        Protected Sub ComprimirFicheros_thread()
            Licenser.LicenseKey = "YOUR-XCEED-ZIP-LICENSE-KEY"
            ' The total is taken before any entry is removed, so the overall bar counts every list
            ' entry, imports included.
            m_iMaxNumFiles = m_objFiles.Count
            m_frmParent.prgTotal.Invoke(New System.EventHandler(AddressOf MostrarProgresoTotal))
            m_iCurrentFile = 0
            m_objZipArchive.BeginUpdate()
            ' The loop counts down because Quitar removes entries from this same list during the
            ' loop. With three entries, removing index 2 leaves indexes 0 and 1 where they were
            ' for the next passes.
            For i As Integer = m_objFiles.Count - 1 To 0 Step -1
                m_objCurFile = m_objFiles.Item(i)
                ' Imports are left in the list. Every export is removed, even one whose source
                ' file is missing, so a missing source simply drops out of the upload.
                If m_objCurFile.Direcion = eTXDirection.e_Exportacion Then

                    If File.Exists(m_objCurFile.OrigenPath) = True Then
                        m_iBytesCompressed = 0
                        ' The per-file bar uses a fixed scale: 0 of 5 before compressing and 5 of
                        ' 5 after. It reports no real byte counts.
                        m_iTotalBytesCompressed = 5
                        m_frmParent.prgBar.Invoke(New System.EventHandler(AddressOf MostrarProgresoFichero))

                        Dim objFichero As New DiskFile(m_objCurFile.OrigenPath)

                        m_strStatus = CIdiomaData.TRANS("Comprimiendo")
                        m_frmParent.lvwFiles.Invoke(New System.EventHandler(AddressOf MostrarEstadoFichero))
                        ' CopyTo with overwrite adds the disk file to the archive. The entry is
                        ' renamed to FileNameDestino, so the server sees destination names inside
                        ' the zip.
                        Dim zipEntry As ZippedFile = CType(objFichero.CopyTo(m_objZipArchive, True), ZippedFile)
                        zipEntry.Name = m_objCurFile.FileNameDestino

                        m_iBytesCompressed = 5
                        m_iTotalBytesCompressed = 5
                        m_frmParent.prgBar.Invoke(New System.EventHandler(AddressOf MostrarProgresoFichero))
                        m_strStatus = CIdiomaData.TRANS("Comprimido")
                        m_frmParent.lvwFiles.Invoke(New System.EventHandler(AddressOf MostrarEstadoFichero))
                    End If

                    m_objFiles.Quitar(m_objCurFile)
                End If
                m_iCurrentFile += 1
                m_frmParent.prgTotal.Invoke(New System.EventHandler(AddressOf MostrarProgresoTotal))
            Next
            ' EndUpdate commits all entries written since BeginUpdate. The zip entry is added to
            ' the list only after this, so the file it names is complete.
            m_objZipArchive.EndUpdate()

            'Aumentamos los ficheros a enviar a la central
            m_objCurFile = New CTXFile(m_strZipDir, m_strZipName, m_strZipName, eTXDirection.e_Exportacion)
            m_objFiles.Agregar(m_objCurFile)

            ' Raised on the worker thread. ComandoFinalizado in the form marshals itself to the UI
            ' thread and continues with the connection step.
            RaiseEvent Terminado(Nothing)
        End Sub

        ''' <summary>
        ''' This signature matches System.EventHandler so that it can be passed to Control.Invoke.
        ''' It copies the counters into prgTotal.
        ''' </summary>
        Protected Sub MostrarProgresoTotal(ByVal sender As Object, ByVal e As System.EventArgs)
            m_frmParent.prgTotal.Minimum = 0
            m_frmParent.prgTotal.Maximum = m_iMaxNumFiles
            m_frmParent.prgTotal.Value = m_iCurrentFile
        End Sub
        Protected Sub MostrarProgresoFichero(ByVal sender As Object, ByVal e As System.EventArgs)
            m_frmParent.prgBar.Minimum = 0
            m_frmParent.prgBar.Maximum = m_iTotalBytesCompressed
            m_frmParent.prgBar.Value = m_iBytesCompressed
        End Sub
        Protected Sub MostrarEstadoFichero(ByVal sender As Object, ByVal e As System.EventArgs)
            ' Updates the row for the current file, or adds one, with the latest status and the
            ' zip icon.
            m_frmParent.AddLinea(m_objCurFile, m_strStatus, eTipoIcono.eZipFile)
        End Sub
    End Class
    ''' <summary>
    ''' Opens a downloaded zip and extracts each entry that belongs to this company and agent and
    ''' was not downloaded separately. The destination folder depends on the entry's extension, and
    ''' most names lose three characters. It runs on a worker thread or synchronously, depending on
    ''' bUseThread.
    ''' </summary>
    Protected Class CDescompresionZIP
        Implements IDisposable
        Public Event Terminado(ByVal obj As Object)
        Protected m_strZipDir As String
        Protected m_strZipName As String
        Protected m_objFiles As CTXFiles
        Protected m_iCurrentFile As Integer
        Protected m_strStatus As String
        Protected m_objCurFile As CTXFile
        Protected m_iMaxNumFiles As Integer
        Protected m_iBytesCompressed As Integer
        Protected m_iTotalBytesCompressed As Integer
        Protected m_frmParent As frmTXFiles
        Protected m_bUseThread As Boolean

        Protected m_thrd As System.Threading.Thread
        Protected m_objZipArchive As ZipArchive
        Protected m_objDiskFile As AbstractFile
        Protected m_objZippedFiles() As AbstractFile
        Protected m_objZippedFile As AbstractFile
        Public Sub New(ByVal frmParent As frmTXFiles, ByVal strDir As String, ByVal strZipName As String, ByVal objFiles As CTXFiles, ByVal bUseThread As Boolean)
            Dim strFichero As String = strDir & strZipName

            m_frmParent = frmParent
            m_strZipDir = strDir
            m_strZipName = strZipName
            m_objFiles = objFiles
            m_bUseThread = bUseThread
            Licenser.LicenseKey = "YOUR-XCEED-ZIP-LICENSE-KEY"


            m_objDiskFile = New DiskFile(strFichero)
            m_objZipArchive = New ZipArchive(m_objDiskFile)
            ' Non-recursive snapshot of the archive's entries, taken once at construction. The
            ' extraction loop walks this array and not the live archive.
            m_objZippedFiles = m_objZipArchive.GetFiles(False, Nothing)
        End Sub
        ''' <summary>
        ''' With bUseThread False the whole extraction runs before this call returns.
        ''' DescomprimirArchivos relies on that, because it deletes the zip right after the call.
        ''' </summary>
        Public Sub DescomprimirFicheros()
            If m_bUseThread = True Then
                m_thrd = New Threading.Thread(New ThreadStart(AddressOf DescomprimirFicheros_thread))
                m_thrd.Start()
            Else
                DescomprimirFicheros_thread()
            End If
        End Sub
        Protected Sub DescomprimirFicheros_thread()
            Dim strExt As String
            Dim bFicAgente, bFicEmpresa As Boolean
            Dim strNombreFichero As String
            Dim strPathDest As String
            Dim iPuntoFoto As Integer
            Dim strExtension As String

            Licenser.LicenseKey = "YOUR-XCEED-ZIP-LICENSE-KEY"

            m_iCurrentFile = 0
            ' The maximum counts every entry, including the ones skipped later. The counter still
            ' advances for skipped entries, so the bar reaches its end.
            m_iMaxNumFiles = m_objZippedFiles.Length
            If m_bUseThread = True Then
                m_frmParent.prgTotal.Invoke(New System.EventHandler(AddressOf MostrarProgresoTotal))
            Else
                MostrarProgresoTotal(Nothing, Nothing)
            End If
            ' The Finally makes sure EndUpdate runs even when an entry throws. The exception still
            ' reaches the caller, and in that case Terminado is not raised.
            Try
                m_objZipArchive.BeginUpdate()
                ' The field itself is the loop variable, so DescomprimirFichero reads the current
                ' entry from m_objZippedFile without a parameter.
                For Each m_objZippedFile In m_objZippedFiles
                    strNombreFichero = m_objZippedFile.Name
                    strExt = Path.GetExtension(m_objZippedFile.Name).ToUpper

                    ' An entry is extracted only when it passes three filters in turn: it is a
                    ' company file, it is an agent file, and it was not already downloaded
                    ' directly.
                    CConfigDir.EsFicheroDeEmpresa(m_objZippedFile.Name, bFicEmpresa)
                    If bFicEmpresa = True Then
                        CAgenteData.EsFicheroDeAgente(m_objZippedFile.Name, bFicAgente)
                        If bFicAgente = True Then
                            If ExisteFicheroEnImportados(m_objZippedFile.Name) = False Then
                                strExt = Path.GetExtension(m_objZippedFile.Name)
                                strNombreFichero = m_objZippedFile.Name
                                ' Removes the three characters at positions 5 to 7. For example,
                                ' "ABCDE123FGH.DAT" becomes "ABCDEFGH.DAT". The name must be at
                                ' least 8 characters long.
                                strNombreFichero = strNombreFichero.Substring(0, 5) & strNombreFichero.Substring(8)
                                ' Drops the leading dot and uppercases, so ".dat" becomes "DAT",
                                ' which is then compared with each configured extension.
                                strExtension = strExt.Substring(1).ToUpper
                                If strExtension = CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_DATOS) Then
                                    strPathDest = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_DATOS)

                                ElseIf strExtension = CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_CONFIG) Then
                                    strPathDest = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_CONFIG)

                                ElseIf strExtension = CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_TEMP) Then
                                    strPathDest = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_TEMP)

                                ElseIf strExtension = CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_INFORME) Then
                                    ' Reports and templates both go to the report folder under
                                    ' their full, untrimmed entry name.
                                    strPathDest = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_INFORME)
                                    strNombreFichero = m_objZippedFile.Name

                                ElseIf strExtension = CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_PLANTILLA) Then
                                    strPathDest = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_INFORME)
                                    strNombreFichero = m_objZippedFile.Name

                                ElseIf strExtension = CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_VENTA) Then
                                    'No se coge el fichero de venta, ya que es el mismo que se mande, para evitar estas cosas.
                                    GoTo SIGUIENTE_FICHERO_ZIPPED

                                ElseIf strExtension = CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_ZIP) Then
                                    ' Nested zips are placed in the temporary folder under the
                                    ' trimmed name.
                                    strPathDest = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_TEMP)

                                ElseIf strExtension = "EXE" Then
                                    ' Executables keep their full name in the temporary folder,
                                    ' where ProcesarEjecutablesEnFicheroTemporal later picks them
                                    ' up.
                                    strPathDest = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_TEMP)
                                    strNombreFichero = m_objZippedFile.Name

                                Else
                                    ' When no extension matched, index files go to the temporary
                                    ' folder and photos go to the images folder. Any other file is
                                    ' skipped.
                                    If CConfigExtension.IsIndex(m_objZippedFile.Name) = True Then
                                        strPathDest = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_TEMP)
                                    ElseIf CConfigExtension.IsFoto(m_objZippedFile.Name) = True Then
                                        iPuntoFoto = m_objZippedFile.Name.LastIndexOf(".")
                                        ' Drops the three characters just before the last dot. For
                                        ' example, "IMG00123.JPG" has its dot at index 8, so it
                                        ' keeps "IMG00" and ".JPG" to give "IMG00.JPG".
                                        strNombreFichero = m_objZippedFile.Name.Substring(0, iPuntoFoto - 3) & m_objZippedFile.Name.Substring(iPuntoFoto)
                                        strPathDest = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_IMAGES)
                                    Else
                                        'Sin carpeta para su extension no se coge.
                                        GoTo SIGUIENTE_FICHERO_ZIPPED
                                    End If

                                End If
                                ' The label sits after this call. A skipped entry jumps past the
                                ' extraction but still reaches the progress update.
                                DescomprimirFichero(strPathDest, strNombreFichero)
SIGUIENTE_FICHERO_ZIPPED:
                            End If
                        End If
                    End If
                    m_iCurrentFile += 1
                    If m_bUseThread = True Then
                        m_frmParent.prgTotal.Invoke(New System.EventHandler(AddressOf MostrarProgresoTotal))
                    Else
                        MostrarProgresoTotal(Nothing, Nothing)
                    End If

                Next
            Finally
                m_objZipArchive.EndUpdate()
            End Try
            RaiseEvent Terminado(Nothing)
        End Sub

        ''' <summary>
        ''' Extracts the current entry into strDirDest under strFileDest and updates the bars and
        ''' list row around it. Any exception is caught and returned in the CErrorDesc rather than
        ''' thrown, so the loop goes on to the next entry.
        ''' </summary>
        Protected Function DescomprimirFichero(ByVal strDirDest As String, ByVal strFileDest As String) As CErrorDesc
            Dim objError As New CErrorDesc
            Dim objFolderDest As AbstractFolder

            Try

                m_iBytesCompressed = 0
                m_iTotalBytesCompressed = 5
                If m_bUseThread = True Then
                    m_frmParent.prgBar.Invoke(New System.EventHandler(AddressOf MostrarProgresoFichero))
                Else
                    MostrarProgresoFichero(Nothing, Nothing)
                End If

                objFolderDest = New DiskFolder(strDirDest)

                m_strStatus = CIdiomaData.TRANS("Descomprimiendo")
                ' Built before the size check because both branches use it: one shows it in the
                ' list, the other uses its DestinoPath.
                Dim objTX As New CTXFile(strDirDest, m_objZippedFile.Name, strFileDest, eTXDirection.e_Importacion)
                ' An empty entry is never extracted. Instead it deletes any existing file at the
                ' destination, so an empty file in the zip clears the local copy.
                If m_objZippedFile.Size > 0 Then
                    m_objCurFile = objTX
                    If m_bUseThread = True Then
                        m_frmParent.lvwFiles.Invoke(New System.EventHandler(AddressOf MostrarEstadoFichero))
                    Else
                        MostrarEstadoFichero(Nothing, Nothing)
                    End If

                    ' Renaming the entry first makes MoveTo write it under the destination name.
                    ' MoveTo with overwrite True replaces an existing file of that name.
                    m_objZippedFile.Name = strFileDest
                    m_objDiskFile = CType(m_objZippedFile.MoveTo(objFolderDest, True), AbstractFile)

                Else
                    If File.Exists(objTX.DestinoPath) = True Then File.Delete(objTX.DestinoPath)

                End If

                m_iBytesCompressed = 5
                m_iTotalBytesCompressed = 5
                If m_bUseThread = True Then
                    m_frmParent.prgBar.Invoke(New System.EventHandler(AddressOf MostrarProgresoFichero))
                Else
                    MostrarProgresoFichero(Nothing, Nothing)
                End If
                m_strStatus = CIdiomaData.TRANS("Descomprimido")
                If m_bUseThread = True Then
                    m_frmParent.lvwFiles.Invoke(New System.EventHandler(AddressOf MostrarEstadoFichero))
                Else
                    MostrarEstadoFichero(Nothing, Nothing)
                End If

            Catch ex As Exception
                objError.Publish(ex, Nothing)
            Finally
                If objFolderDest Is Nothing = False Then
                    objFolderDest = Nothing
                End If
            End Try

            Return objError
        End Function

        ''' <summary>
        ''' Returns True when an import entry in the shared list has the same origin name, compared
        ''' without regard to case; for example "abc.DAT" matches "ABC.dat". This stops a zipped
        ''' copy from overwriting a file that was downloaded on its own.
        ''' </summary>
        Protected Function ExisteFicheroEnImportados(ByVal strNombreFichero As String) As Boolean
            For Each objFicImportado As CTXFile In m_objFiles
                If objFicImportado.Direcion = eTXDirection.e_Importacion Then
                    If objFicImportado.FileNameOrigen.ToUpper = strNombreFichero.ToUpper Then
                        Return True
                    End If
                End If
            Next
            Return False

        End Function


        Protected Sub MostrarProgresoTotal(ByVal sender As Object, ByVal e As System.EventArgs)
            m_frmParent.prgTotal.Minimum = 0
            m_frmParent.prgTotal.Maximum = m_iMaxNumFiles
            m_frmParent.prgTotal.Value = m_iCurrentFile
        End Sub
        Protected Sub MostrarProgresoFichero(ByVal sender As Object, ByVal e As System.EventArgs)
            m_frmParent.prgBar.Minimum = 0
            m_frmParent.prgBar.Maximum = m_iTotalBytesCompressed
            m_frmParent.prgBar.Value = m_iBytesCompressed
        End Sub
        Protected Sub MostrarEstadoFichero(ByVal sender As Object, ByVal e As System.EventArgs)
            m_frmParent.AddLinea(m_objCurFile, m_strStatus, eTipoIcono.eZipFile)
        End Sub

        ''' <summary>
        ''' Only drops the references to the archive and the disk file, so the zip can then be
        ''' deleted by the caller.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If m_objDiskFile Is Nothing = False Then
                m_objDiskFile = Nothing
            End If
            If m_objZipArchive Is Nothing = False Then
                m_objZipArchive = Nothing
            End If

        End Sub
    End Class
    ''' <summary>
    ''' Extracts every entry of a zip under its own name into the c_DIR_VARIOS folder, with no
    ''' company, agent or extension filter. Threading, progress and empty-entry handling match
    ''' CDescompresionZIP.
    ''' </summary>
    Protected Class CDescompresionZIPHtml
        Implements IDisposable

        Public Event Terminado(ByVal obj As Object)
        Protected m_strZipDir As String
        Protected m_strZipName As String
        Protected m_iCurrentFile As Integer
        Protected m_strStatus As String
        Protected m_objCurFile As CTXFile
        Protected m_iMaxNumFiles As Integer
        Protected m_iBytesCompressed As Integer
        Protected m_iTotalBytesCompressed As Integer
        Protected m_frmParent As frmTXFiles
        Protected m_bUseThread As Boolean

        Protected m_thrd As System.Threading.Thread
        Protected m_objZipArchive As ZipArchive
        Protected m_objDiskFile As AbstractFile
        Protected m_objZippedFiles() As AbstractFile
        Protected m_objZippedFile As AbstractFile
        Public Sub New(ByVal frmParent As frmTXFiles, ByVal strDir As String, ByVal strZipName As String, ByVal bUseThread As Boolean)
            Dim strFichero As String = strDir & strZipName

            m_frmParent = frmParent
            m_strZipDir = strDir
            m_strZipName = strZipName
            m_bUseThread = bUseThread
            Licenser.LicenseKey = "YOUR-XCEED-ZIP-LICENSE-KEY"


            m_objDiskFile = New DiskFile(strFichero)
            m_objZipArchive = New ZipArchive(m_objDiskFile)
            m_objZippedFiles = m_objZipArchive.GetFiles(False, Nothing)
        End Sub
        Public Sub DescomprimirFicheros()
            If m_bUseThread = True Then
                m_thrd = New Threading.Thread(New ThreadStart(AddressOf DescomprimirFicheros_thread))
                m_thrd.Start()
            Else
                DescomprimirFicheros_thread()
            End If
        End Sub
        ''' <summary>
        ''' It has the same shape as the filtered version: the entry count sets the bar, each entry
        ''' advances it, and EndUpdate runs in Finally.
        ''' </summary>
        Protected Sub DescomprimirFicheros_thread()
            Dim strPathDest, strFileDest As String

            Licenser.LicenseKey = "YOUR-XCEED-ZIP-LICENSE-KEY"

            m_iCurrentFile = 0
            m_iMaxNumFiles = m_objZippedFiles.Length
            If m_bUseThread = True Then
                m_frmParent.prgTotal.Invoke(New System.EventHandler(AddressOf MostrarProgresoTotal))
            Else
                MostrarProgresoTotal(Nothing, Nothing)
            End If
            Try
                m_objZipArchive.BeginUpdate()
                For Each m_objZippedFile In m_objZippedFiles
                    strFileDest = m_objZippedFile.Name

                    strPathDest = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_VARIOS)
                    DescomprimirFichero(strPathDest, strFileDest)

                    m_iCurrentFile += 1
                    If m_bUseThread = True Then
                        m_frmParent.prgTotal.Invoke(New System.EventHandler(AddressOf MostrarProgresoTotal))
                    Else
                        MostrarProgresoTotal(Nothing, Nothing)
                    End If

                Next
            Finally
                m_objZipArchive.EndUpdate()
            End Try
            RaiseEvent Terminado(Nothing)
        End Sub

        ''' <summary>
        ''' Same steps as in CDescompresionZIP. An empty entry deletes any existing destination
        ''' file, any other entry is renamed and moved out with overwrite, and errors are returned,
        ''' not thrown.
        ''' </summary>
        Protected Function DescomprimirFichero(ByVal strDirDest As String, ByVal strFileDest As String) As CErrorDesc
            Dim objError As New CErrorDesc
            Dim objFolderDest As AbstractFolder

            Try

                m_iBytesCompressed = 0
                m_iTotalBytesCompressed = 5

                If m_bUseThread = True Then
                    m_frmParent.prgBar.Invoke(New System.EventHandler(AddressOf MostrarProgresoFichero))
                Else
                    MostrarProgresoFichero(Nothing, Nothing)
                End If

                objFolderDest = New DiskFolder(strDirDest)

                m_strStatus = CIdiomaData.TRANS("Descomprimiendo")
                Dim objTX As New CTXFile(strDirDest, m_objZippedFile.Name, strFileDest, eTXDirection.e_Importacion)
                If m_objZippedFile.Size > 0 Then
                    m_objCurFile = objTX
                    If m_bUseThread = True Then
                        m_frmParent.lvwFiles.Invoke(New System.EventHandler(AddressOf MostrarEstadoFichero))
                    Else
                        MostrarEstadoFichero(Nothing, Nothing)
                    End If

                    m_objZippedFile.Name = strFileDest
                    m_objDiskFile = CType(m_objZippedFile.MoveTo(objFolderDest, True), AbstractFile)
                Else
                    If File.Exists(objTX.DestinoPath) = True Then File.Delete(objTX.DestinoPath)
                End If

                m_iBytesCompressed = 5
                m_iTotalBytesCompressed = 5

                If m_bUseThread = True Then
                    m_frmParent.prgBar.Invoke(New System.EventHandler(AddressOf MostrarProgresoFichero))
                Else
                    MostrarProgresoFichero(Nothing, Nothing)
                End If
                m_strStatus = CIdiomaData.TRANS("Descomprimido")
                If m_bUseThread = True Then
                    m_frmParent.lvwFiles.Invoke(New System.EventHandler(AddressOf MostrarEstadoFichero))
                Else
                    MostrarEstadoFichero(Nothing, Nothing)
                End If

            Catch ex As Exception
                objError.Publish(ex, Nothing)
            Finally
                If objFolderDest Is Nothing = False Then
                    objFolderDest = Nothing
                End If
            End Try

            Return objError
        End Function

        Protected Sub MostrarProgresoTotal(ByVal sender As Object, ByVal e As System.EventArgs)
            m_frmParent.prgTotal.Minimum = 0
            m_frmParent.prgTotal.Maximum = m_iMaxNumFiles
            m_frmParent.prgTotal.Value = m_iCurrentFile
        End Sub
        Protected Sub MostrarProgresoFichero(ByVal sender As Object, ByVal e As System.EventArgs)
            m_frmParent.prgBar.Minimum = 0
            m_frmParent.prgBar.Maximum = m_iTotalBytesCompressed
            m_frmParent.prgBar.Value = m_iBytesCompressed
        End Sub
        Protected Sub MostrarEstadoFichero(ByVal sender As Object, ByVal e As System.EventArgs)
            m_frmParent.AddLinea(m_objCurFile, m_strStatus, eTipoIcono.eZipFile)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If m_objDiskFile Is Nothing = False Then
                m_objDiskFile = Nothing
            End If
            If m_objZipArchive Is Nothing = False Then
                m_objZipArchive = Nothing
            End If

        End Sub
    End Class

    ''' <summary>
    ''' Must be called before MostrarForm, because OnTransmitirFTP reads the server row and file
    ''' list stored here. It resets the list view columns and rows, the retry counters, the replace
    ''' mode (back to asking each time), the file index and the stored error. It always returns
    ''' True.
    ''' </summary>
    Public Function Inicializar(ByVal drServidor As CFileRow, ByVal objFiles As CTXFiles, ByVal dir As eTXDirection, ByVal bImportarTodos As Boolean, ByVal bBackup As Boolean, ByVal bComprimirFicheros As Boolean) As Boolean
        m_dir = dir
        m_drServidor = drServidor
        m_objFiles = objFiles
        m_bImportarTodos = bImportarTodos
        m_bComprimirFicheros = bComprimirFicheros

        'Traducimos el Barra de Menu
        ActualizarMenuCancel(Traducir("Cancelar"), False)

        'Mostrar la opcion x defecto
        m_ePreguntarReemplazoFicheros = ePreguntarReemplazoFicheros.eSiempre
        m_iNumFTPConnReintentos = 0
        m_iNumTXFilesReintentos = 0
        Me.lvwFiles.Columns.Clear()
        Me.lvwFiles.Items.Clear()
        Me.lvwFiles.Columns.Add(Traducir("Fichero"), 100, HorizontalAlignment.Left)
        Me.lvwFiles.Columns.Add(Traducir("Status"), 100, HorizontalAlignment.Left)
        Me.lvwFiles.SmallImageList = imgTX
        lvwFiles.View = View.Details


        Me.lblInfo.Text = CIdiomaData.TRANS("Conectandose...")
        m_bBackup = bBackup
        m_objError = Nothing

        m_iCurrentFile = 0

        Return True

    End Function

    ''' <summary>
    ''' When the state is idle, which is only the case before a start or after Finalizar, the button
    ''' closes the form. Otherwise it only raises the flag, and the next FTP, RAS or zip callback
    ''' acts on it.
    ''' </summary>
    Private Sub cmdCancelar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancelar.Click
        If m_eCommState = eEstadosComuniacion.eIdle Then
            Me.DialogResult = CerrarForm(System.Windows.Forms.DialogResult.OK)
        Else
            m_bCancel = True
        End If
    End Sub
    ''' <summary>
    ''' Finds the row whose ItemData equals the given file and updates its status and icon. If there
    ''' is none, it inserts a new row at the top, so the newest activity shows first. Failures are
    ''' returned in the error object rather than thrown.
    ''' </summary>
    Public Function AddLinea(ByVal objTXFile As CTXFile, ByVal Status As String, Optional ByVal eTipo As eTipoIcono = eTipoIcono.eUnknown) As IErrorDesc
        Dim objError As New CErrorDesc
        Dim strLocalSource As String = "frmTXFiles::AddLinea"

        Try
            Dim objItem As CListViewItem
            Dim objTXFileTemp As CTXFile
            For Each objItem In Me.lvwFiles.Items
                If objItem Is Nothing = False Then
                    objTXFileTemp = CType(objItem.ItemData, CTXFile)
                    If objTXFileTemp.Equals(objTXFile) = True Then
                        objItem.SubItems(1).Text = Status
                        Select Case eTipo
                            Case eTipoIcono.eUnknown
                                If objTXFile.Direcion = eTXDirection.e_Importacion Then
                                    objItem.ImageIndex = 0
                                End If
                                If objTXFile.Direcion = eTXDirection.e_Exportacion Then
                                    objItem.ImageIndex = 1
                                End If

                            Case eTipoIcono.eUpdFile
                                objItem.ImageIndex = 3

                            Case eTipoIcono.eZipFile
                                objItem.ImageIndex = 2
                        End Select
                        Return objError
                    End If
                End If
            Next

            ' The row text comes from the file object's indexer applied to FileNameOrigen. The
            ' file object itself is kept as ItemData, which is what the Equals search above
            ' compares against.
            Dim objItem1 As New CListViewItem(objTXFile(objTXFile.FileNameOrigen), objTXFile)
            Select Case eTipo
                Case eTipoIcono.eUnknown
                    If objTXFile.Direcion = eTXDirection.e_Importacion Then
                        objItem1.ImageIndex = 0
                    End If
                    If objTXFile.Direcion = eTXDirection.e_Exportacion Then
                        objItem1.ImageIndex = 1
                    End If
                Case eTipoIcono.eUpdFile
                    objItem1.ImageIndex = 3

                Case eTipoIcono.eZipFile
                    objItem1.ImageIndex = 2
            End Select

            objItem1.SubItems.Add(Status)
            Me.lvwFiles.Items.Insert(0, objItem1)

        Catch ex As Exception
            objError.Publish(ex, strLocalSource)
        End Try

        Return objError
    End Function

    ''' <summary>
    ''' Variant for rows that are not transfer files, such as the final log line and updated
    ''' programs. Rows are matched by their visible text, and a new row gets a placeholder CTXFile
    ''' of unknown direction as its ItemData.
    ''' </summary>
    Public Function AddLinea(ByVal Descripcion As String, ByVal Status As String, ByVal dir As eTXDirection, Optional ByVal eTipo As eTipoIcono = eTipoIcono.eUnknown) As IErrorDesc
        Dim objError As New CErrorDesc
        Dim strLocalSource As String = "frmTXFiles::AddLinea"

        Try
            Dim objTXFileTemp As New CTXFile("", Descripcion, Descripcion, eTXDirection.e_Unknouwn)
            Dim objItem As CListViewItem

            For Each objItem In Me.lvwFiles.Items
                If objItem.Text = Descripcion Then
                    objItem.SubItems(1).Text = Status
                    Select Case eTipo
                        Case eTipoIcono.eUnknown
                            If dir = eTXDirection.e_Importacion Then
                                objItem.ImageIndex = 0
                            End If
                            If dir = eTXDirection.e_Exportacion Then
                                objItem.ImageIndex = 1
                            End If

                        Case eTipoIcono.eUpdFile
                            objItem.ImageIndex = 3

                        Case eTipoIcono.eZipFile
                            objItem.ImageIndex = 2
                    End Select
                    Return objError
                End If
            Next

            Dim objItem1 As New CListViewItem(Descripcion, objTXFileTemp)
            Select Case eTipo
                Case eTipoIcono.eUnknown
                    If dir = eTXDirection.e_Importacion Then
                        objItem1.ImageIndex = 0
                    End If
                    If dir = eTXDirection.e_Exportacion Then
                        objItem1.ImageIndex = 1
                    End If
                Case eTipoIcono.eUpdFile
                    objItem1.ImageIndex = 3

                Case eTipoIcono.eZipFile
                    objItem1.ImageIndex = 2
            End Select
            objItem1.SubItems.Add(Status)
            Me.lvwFiles.Items.Insert(0, objItem1)

        Catch ex As Exception
            objError.Publish(ex, strLocalSource)
        End Try

        Return objError
    End Function

    ''' <summary>
    ''' Starts the transfer before the form is shown. If the start fails, the error is stored for
    ''' ErrorObject and the form is never shown. Otherwise the base class shows the form while the
    ''' asynchronous callbacks drive the rest.
    ''' </summary>
    Public Overloads Overrides Function MostrarForm(ByVal frmParent As System.Windows.Forms.Form, Optional ByVal bWaitLoop As Boolean = True) As System.Windows.Forms.DialogResult
        Dim objError As New CErrorDesc
        objError = CType(OnTransmitirFTP(), CErrorDesc)
        If objError.IsError = True Then
            Me.m_objError = objError
            Return System.Windows.Forms.DialogResult.Cancel
        Else
            Return MyBase.MostrarForm(frmParent, bWaitLoop)
        End If
    End Function
    ''' <summary>
    ''' Reads the connection settings, creates the FTP connection, logs the start and launches the
    ''' first asynchronous step. If there are exports and compression is requested, it only starts
    ''' compression and returns. ComandoFinalizado then repeats the RAS or FTP start logic below, so
    ''' a change to how the connection starts must be made in both places.
    ''' </summary>
    Private Function OnTransmitirFTP() As IErrorDesc
        Dim objError As New CErrorDesc
        Dim strLocalSource As String = "frmTXFiles::OnTransmitirFTP"
        Dim strServidor As String, strMsg As String
        Dim iPuerto, iTimeOut As Integer

        Try
            CWaitCursor.ShowWaitCursor(True)
            m_objFinalFile = New CFicheroFinal
            strServidor = CType(m_drServidor.Value(CServidorFTPData.eFields.ServidorFTP), String).Trim
            ' User, password, port and timeout come from fixed column positions of the server row,
            ' not from named fields.
            m_strUser = CType(m_drServidor.Value(4), String).Trim
            m_strPassword = CType(m_drServidor.Value(5), String).Trim
            Dim strConexionRAS As String = CType(m_drServidor.Value(CServidorFTPData.eFields.ConexionRAS), String).Trim
            iPuerto = CInt(m_drServidor.Value(3))
            iTimeOut = CInt(m_drServidor.Value(7))
            m_objFTP = New FTPConnection(strServidor, True, iTimeOut, iPuerto)
            ' Errors and completions of every FTP command arrive at these two handlers.
            ' ComandoFinalizado and ProcesarError advance or abort the state machine from there.
            AddHandler m_objFTP.FTPError, AddressOf ProcesarError
            AddHandler m_objFTP.ComandoFinalizado, AddressOf ComandoFinalizado

            ' Log lines use the format dd-MM-yyyy HH:mm:ss followed by " - " and the event name.
            strMsg = System.DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & " - Conectando"
            m_objFinalFile.Write(strMsg)

            m_bReintentando = False
            m_iNumRASConnReintentos = 0
            m_iNumFTPConnReintentos = 0
            m_iNumTXFilesReintentos = 0

            ActualizarMenuCancel(Traducir("Cancelar"), False)

            ' VB's And evaluates both sides, so NumFicherosExportacion is queried even when
            ' compression is off.
            If m_bComprimirFicheros And m_objFiles.NumFicherosExportacion > 0 Then
                Me.lblInfo.Text = CIdiomaData.TRANS("Comprimiendo Ficheros de Exportación")
                Dim strDirTemp, strZipName As String
                strDirTemp = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_TEMP)
                strZipName = "VEN" & CEmpresaData.CodigoEmpresa & ".zip"
                CAgenteData.AddCodigoToFileName(strZipName)
                m_objZip = New CCompresionZip(Me, strDirTemp, strZipName, m_objFiles)
                AddHandler m_objZip.Terminado, AddressOf ComandoFinalizado
                ' The state is set before the work starts, because Terminado is delivered to
                ' ComandoFinalizado, which branches on this state.
                m_eCommState = eEstadosComuniacion.eComprimirFicheros
                m_objZip.ComprimirFicheros()
                Return objError

            End If


            ' An empty RAS name means a direct FTP connection. Otherwise the dial must succeed
            ' first, and its Conectado event leads on to the FTP connect.
            If strConexionRAS.Length > 0 Then
                Me.lblInfo.Text = CIdiomaData.TRANS("Llamando")
                m_objRasConn = New CRasComm(strConexionRAS)
                AddHandler m_objRasConn.Conectado, AddressOf ComandoFinalizado
                AddHandler m_objRasConn.RASError, AddressOf ProcesarError
                m_eCommState = eEstadosComuniacion.eConectandoRAS
                m_objRasConn.Conectar()
            Else
                Me.lblInfo.Text = CIdiomaData.TRANS("Conectando")
                m_eCommState = eEstadosComuniacion.eConectandoFTP
                m_objFTP.ConnectWithEvent(m_strUser, m_strPassword)

            End If

        Catch ex As Exception
            objError.Publish(ex, strLocalSource)
        Finally
            CWaitCursor.ShowWaitCursor(False)
        End Try

        Return objError
    End Function
    ''' <summary>
    ''' Central completion handler for every asynchronous step of compression, RAS and FTP. It
    ''' marshals itself onto the UI thread, checks for a cancel first, and otherwise starts the step
    ''' that follows the current state. Any exception is passed to ProcesarError, so it is handled
    ''' like a failed command.
    ''' </summary>
    Private Sub ComandoFinalizado(ByVal objData As Object)
        Dim objError As New CErrorDesc
        'Los avisos llegan desde los hilos de FTP, RAS y zip: se atienden en el hilo de la pantalla
        If Me.InvokeRequired Then Me.Invoke(New Action(Of Object)(AddressOf ComandoFinalizado), New Object() {objData}) : Return

        Try
            ' With a cancel pending, the next completion only leads to disconnecting. When the
            ' disconnect itself completes, the state goes back to idle and Finalizar runs.
            If m_bCancel = True Then
                m_bReintentando = False
                Me.ActualizarMenuCancel(Traducir("Cancelar"), False)
                Select Case m_eCommState
                    Case eEstadosComuniacion.eDesconectar
                        m_eCommState = eEstadosComuniacion.eIdle
                        Finalizar()

                    Case Else
                        m_eCommState = eEstadosComuniacion.eDesconectar
                        m_objFTP.DisconnectWithEvent()

                End Select
            Else
                Select Case m_eCommState
                    ' Compression has finished, so its rows and progress are cleared before the
                    ' connection starts. The RAS or FTP choice here mirrors OnTransmitirFTP.
                    Case eEstadosComuniacion.eComprimirFicheros
                        RemoveHandler m_objZip.Terminado, AddressOf ComandoFinalizado
                        m_objZip = Nothing
                        Me.lvwFiles.Items.Clear()
                        prgBar.Value = 0
                        prgTotal.Value = 0
                        Dim strConexionRAS As String = CType(m_drServidor.Value(CServidorFTPData.eFields.ConexionRAS), String).Trim
                        If strConexionRAS.Length > 0 Then
                            Me.lblInfo.Text = CIdiomaData.TRANS("Llamando")
                            m_objRasConn = New CRasComm(strConexionRAS)
                            AddHandler m_objRasConn.Conectado, AddressOf ComandoFinalizado
                            AddHandler m_objRasConn.RASError, AddressOf ProcesarError
                            m_eCommState = eEstadosComuniacion.eConectandoRAS
                            m_objRasConn.Conectar()
                        Else
                            Me.lblInfo.Text = CIdiomaData.TRANS("Conectando")
                            m_eCommState = eEstadosComuniacion.eConectandoFTP
                            m_objFTP.ConnectWithEvent(m_strUser, m_strPassword)
                        End If

                    ' Once RAS is up, the FTP connection uses the same credentials as a direct
                    ' connection.
                    Case eEstadosComuniacion.eConectandoRAS
                        m_bReintentando = False

                        Dim strMsg As String
                        strMsg = System.DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & " - RAS Conectado"
                        m_objFinalFile.Write(strMsg)

                        Me.lblInfo.Text = CIdiomaData.TRANS("Conectando")
                        m_eCommState = eEstadosComuniacion.eConectandoFTP
                        m_objFTP.ConnectWithEvent(m_strUser, m_strPassword)

                    Case eEstadosComuniacion.eConectandoFTP
                        Dim strMsg As String

                        m_bReintentando = False

                        strMsg = System.DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss") & " - FTP Conectado"
                        m_objFinalFile.Write(strMsg)

                        Me.lblInfo.Text = CIdiomaData.TRANS("Conectado")
                        ' The button is enabled only now, so a cancel can be requested once the
                        ' FTP session exists and a disconnect is possible.
                        Me.ActualizarMenuCancel(Traducir("Cancelar"), True)

                        ' A non-empty value in this column names a server folder to change into,
                        ' and the file listing then uses that folder. If it is empty, the server's
                        ' current folder is asked for and used.
                        Dim strDirCarga As String = CType(m_drServidor.Value(13), String).Trim
                        If strDirCarga.Length > 0 Then
                            m_eCommState = eEstadosComuniacion.eEstablecerDirectorio
                            m_strCurrentDir = strDirCarga
                            m_objFTP.SetCurrentDirWithEvent(m_strCurrentDir)
                        Else
                            m_eCommState = eEstadosComuniacion.eObtenerDirectorioActual
                            m_objFTP.GetCurrentDirWithEvent()
                        End If

                    Case eEstadosComuniacion.eEstablecerDirectorio
                        m_bReintentando = False

                        ' The remote list is rebuilt before each listing. m_objFTP_ListadoFichero
                        ' fills it, and it must exist before that handler is called.
                        m_objRemoteFiles = New CTXFiles
                        Me.lblInfo.Text = CIdiomaData.TRANS("Consultando ficheros en el servidor")
                        m_eCommState = eEstadosComuniacion.eObtenerListaFicheros
                        m_objFTP.GetDirFilesWithEvent(m_strCurrentDir)

                    Case eEstadosComuniacion.eObtenerDirectorioActual
                        m_bReintentando = False

                        m_strCurrentDir = CType(objData, String)
                        m_objRemoteFiles = New CTXFiles
                        Me.lblInfo.Text = CIdiomaData.TRANS("Consultando ficheros en el servidor")
                        m_eCommState = eEstadosComuniacion.eObtenerListaFicheros
                        m_objFTP.GetDirFilesWithEvent(m_strCurrentDir)

                    Case eEstadosComuniacion.eObtenerListaFicheros
                        m_bReintentando = False

                        ' If nothing is listed or queued, the session disconnects at once. The
                        ' final log is then not uploaded.
                        If m_objFiles.Count = 0 Then
                            m_eCommState = eEstadosComuniacion.eDesconectar
                            m_objFTP.DisconnectWithEvent()
                        Else
                            prgTotal.Minimum = 0
                            ' One step is added to the overall bar for the final log uploaded
                            ' after the last file.
                            prgTotal.Maximum = m_objFiles.Count + 1
                            prgTotal.Value = 0
                            m_iNumTXFilesReintentos = 0
                            m_eCommState = eEstadosComuniacion.eTransmitirFichero
                            TransmitirFichero()
                        End If

                    Case eEstadosComuniacion.eTransmitirFichero
                        Dim objFichero As CTXFile, strMsg As String

                        m_bReintentando = False

                        ' A completion in this state means the file at m_iCurrentFile was
                        ' uploaded, downloaded or deliberately skipped.
                        objFichero = m_objFiles.Item(m_iCurrentFile)
                        prgTotal.Value += 1

                        'Si es a copiado entonces OK
                        If m_bCurrentFileUpload = True Then
                            ' The count in brackets is NumRegistros(True) of the transferred file.
                            ' A skipped file is marked as not copied in both the list and the log.
                            AddLinea(objFichero, CIdiomaData.TRANS("Copiado") & " (" & objFichero.NumRegistros(True) & ")")
                            strMsg = ""
                        Else
                            AddLinea(objFichero, CIdiomaData.TRANS("No Copiado"))
                            strMsg = " (" & CIdiomaData.TRANS("No Copiado") & ")"
                        End If

                        If objFichero.Direcion = eTXDirection.e_Exportacion Then
                            strMsg = String.Format("{0} - Exp: {1} {2}", System.DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"), objFichero.FileNameDestino, strMsg)
                        Else
                            strMsg = String.Format("{0} - Imp: {1} {2}", System.DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"), objFichero.FileNameDestino, strMsg)
                        End If
                        m_objFinalFile.Write(strMsg)

                        m_iCurrentFile += 1
                        m_iNumTXFilesReintentos = 0

                        ' After the last index the final log is sent. Otherwise the next file
                        ' starts, and its retry count has just been reset.
                        If m_iCurrentFile = m_objFiles.Count Then
                            m_eCommState = eEstadosComuniacion.eTransmitirFicheroFinal
                            TransmitirFicheroFinal()
                        Else
                            TransmitirFichero()
                        End If

                    Case eEstadosComuniacion.eTransmitirFicheroFinal
                        m_bReintentando = False

                        ' Errors in the final upload are cleared in ProcesarError, so the session
                        ' still disconnects normally after it.
                        AddLinea(CIdiomaData.TRANS("Fin"), CIdiomaData.TRANS("Copiado"), eTXDirection.e_Exportacion, eTipoIcono.eUnknown)
                        m_eCommState = eEstadosComuniacion.eDesconectar
                        m_objFTP.DisconnectWithEvent()

                    Case eEstadosComuniacion.eDesconectar
                        ' A disconnect that follows a retry decision reconnects through
                        ' ControlarReintentosPorError. Otherwise the session is over and Finalizar
                        ' does the post-processing.
                        If m_bReintentando = False Then
                            m_eCommState = eEstadosComuniacion.eIdle
                            Finalizar()
                        Else
                            ControlarReintentosPorError()
                        End If

                    Case Else

                End Select
            End If

        Catch ex As Exception
            objError.Publish(ex, Nothing)
            ProcesarError(objError)
        End Try
    End Sub
    ''' <summary>
    ''' Starts the transfer of the file at m_iCurrentFile. An export is uploaded unless the replace
    ''' rules skip it, and an import is always downloaded to DestinoPath. In both cases the result
    ''' comes back through ComandoFinalizado or ProcesarError.
    ''' </summary>
    Public Sub TransmitirFichero()
        Dim objFichero As CTXFile, strMsg As String
        objFichero = m_objFiles.Item(m_iCurrentFile)

        If objFichero.Direcion = eTXDirection.e_Exportacion Then
            lblInfo.Text = CIdiomaData.TRANS("Exportando :") & objFichero(objFichero.FileNameOrigen)
            prgBar.Value = 0
            If m_iNumTXFilesReintentos = 0 Then
                strMsg = CIdiomaData.TRANS("Copiando")
            Else
                strMsg = String.Format("{0} ({1}:{2})", CIdiomaData.TRANS("Copiando"), CIdiomaData.TRANS("Reintentos"), m_iNumTXFilesReintentos)
            End If
            ' On a retry the status line shows the retry count next to the copying text.
            AddLinea(objFichero, strMsg)

            m_bCurrentFileUpload = True
            ' The replace rules apply only when the server already has a file with the same name
            ' in m_objRemoteFiles. In every other case the file is uploaded.
            If m_objRemoteFiles.EstaEnLista(objFichero) = True Then
                Select Case m_ePreguntarReemplazoFicheros
                    Case ePreguntarReemplazoFicheros.eSiempre
                        ' The question is asked only on the first attempt. A retry keeps the True
                        ' set above and uploads without asking again.
                        If m_iNumTXFilesReintentos = 0 Then
                            Dim ret As MsgBoxResult
                            Dim strTexto As String = CIdiomaData.TRANS("El fichero: ") & objFichero(objFichero.FileNameOrigen) & vbCrLf & _
                               CIdiomaData.TRANS("Ya esta en destino.") & vbCrLf & CIdiomaData.TRANS("¿Desea remplazarlo?")
                            ret = MsgBox(strTexto, MsgBoxStyle.YesNo)
                            If ret = MsgBoxResult.Yes Then
                                m_bCurrentFileUpload = True
                                ' The second question decides the mode for the files that follow.
                                ' Yes makes it replace all, or skip all after a No to the first
                                ' question; No keeps asking for each file.
                                If MsgBox(CIdiomaData.TRANS("¿Desea reemplazar los siguientes ficheros ya existentes?"), MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                                    m_ePreguntarReemplazoFicheros = ePreguntarReemplazoFicheros.eSiempre
                                Else
                                    m_ePreguntarReemplazoFicheros = ePreguntarReemplazoFicheros.eReemplazar
                                End If

                            Else
                                m_bCurrentFileUpload = False
                                If MsgBox(CIdiomaData.TRANS("¿Desea dejar como estan los siguientes ficheros ya existentes?"), MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                                    m_ePreguntarReemplazoFicheros = ePreguntarReemplazoFicheros.eSiempre
                                Else
                                    m_ePreguntarReemplazoFicheros = ePreguntarReemplazoFicheros.eNoReemplazar
                                End If
                            End If
                        End If
                    Case ePreguntarReemplazoFicheros.eNoReemplazar
                        m_bCurrentFileUpload = False

                    Case ePreguntarReemplazoFicheros.eReemplazar
                        m_bCurrentFileUpload = True

                End Select

            End If
            If m_bCurrentFileUpload = True Then
                m_objFTP.UploadFileWithEvent(objFichero.OrigenPath, objFichero.FileNameDestino)
            Else
                ' A skipped file still has to move the state machine on. Calling the completion
                ' handler directly logs it as not copied and starts the next file.
                ComandoFinalizado(Nothing)
            End If


        End If

        If objFichero.Direcion = eTXDirection.e_Importacion Then
            m_bCurrentFileUpload = True
            If m_iNumTXFilesReintentos = 0 Then
                strMsg = CIdiomaData.TRANS("Copiando")
            Else
                strMsg = String.Format("{0} ({1}:{2})", CIdiomaData.TRANS("Copiando"), CIdiomaData.TRANS("Reintentos"), m_iNumTXFilesReintentos)
            End If
            AddLinea(objFichero, strMsg)
            lblInfo.Text = CIdiomaData.TRANS("Importando:") & objFichero(objFichero.FileNameOrigen)
            m_objFTP.DownloadFileWithEvent(objFichero.FileNameOrigen, objFichero.DestinoPath)
        End If

    End Sub
    ''' <summary>
    ''' Uploads the session log as the last file and bumps the overall bar. If the log file does not
    ''' exist, nothing is started.
    ''' </summary>
    Public Sub TransmitirFicheroFinal()
        If File.Exists(m_objFinalFile.FicheroOrigen) = True Then
            lblInfo.Text = CIdiomaData.TRANS("Exportando : Fichero Final")
            prgBar.Value = 0
            AddLinea(CIdiomaData.TRANS("Fin"), CIdiomaData.TRANS("Copiando"), eTXDirection.e_Exportacion, eTipoIcono.eUnknown)
            m_objFTP.UploadFileWithEvent(m_objFinalFile.FicheroOrigen, m_objFinalFile.FicheroDestino)
            prgTotal.Value += 1
        End If
    End Sub
    ''' <summary>
    ''' Decides between a retry and giving up, based on the state in which the error happened. It
    ''' always sets m_bReintentando, so that a later disconnect completion or failure comes back
    ''' here. It does nothing unless m_objError is set.
    ''' </summary>
    Public Sub ControlarReintentosPorError()
        Dim objFichero As CTXFile

        m_bReintentando = True
        If m_objError Is Nothing = False Then
            Select Case m_eCommState
                ' A failed file is retried up to three times. After that the session disconnects
                ' with the error still stored, and the disconnect then comes back here in the
                ' eDesconectar state to reconnect FTP. The listing is then redone, and the
                ' transfer resumes at the same m_iCurrentFile.
                Case eEstadosComuniacion.eTransmitirFichero
                    'Adicionamos el error en la lista de ficheros
                    objFichero = m_objFiles.Item(m_iCurrentFile)
                    AddLinea(objFichero, String.Format(CIdiomaData.TRANS("Error: {0}"), m_objError.InnerException.Message), eTipoIcono.eUnknown)
                    If m_iNumTXFilesReintentos < c_iMaxNumTXFilesReintentos Then
                        m_iNumTXFilesReintentos += 1
                        m_objError = Nothing
                        TransmitirFichero()
                    Else
                        m_iNumTXFilesReintentos = 0
                        m_eCommState = eEstadosComuniacion.eDesconectar
                        m_objFTP.DisconnectWithEvent()
                    End If


                ' The old RAS object's handlers are detached before it is replaced, so a late
                ' event from the abandoned dial cannot reach the form. After the third retry the
                ' session finishes with the error still set.
                Case eEstadosComuniacion.eConectandoRAS
                    If m_iNumRASConnReintentos < c_iMaxNumRASConnReintentos Then
                        RemoveHandler m_objRasConn.Conectado, AddressOf ComandoFinalizado
                        RemoveHandler m_objRasConn.RASError, AddressOf ProcesarError
                        m_objRasConn.Desconectar()
                        m_objRasConn = Nothing

                        Dim strConexionRAS As String = CType(m_drServidor.Value(CServidorFTPData.eFields.ConexionRAS), String).Trim
                        m_objRasConn = New CRasComm(strConexionRAS)
                        AddHandler m_objRasConn.Conectado, AddressOf ComandoFinalizado
                        AddHandler m_objRasConn.RASError, AddressOf ProcesarError

                        m_iNumRASConnReintentos += 1
                        lblInfo.Text = String.Format("{0} ({1}:{2})", CIdiomaData.TRANS("Llamando"), CIdiomaData.TRANS("Reintento"), m_iNumRASConnReintentos)
                        m_objError = Nothing
                        m_eCommState = eEstadosComuniacion.eConectandoRAS
                        m_objRasConn.Conectar()
                    Else
                        Finalizar()
                    End If

                ' Reconnects FTP from the beginning, up to three times for the whole session,
                ' because this counter is reset only in OnTransmitirFTP. The error is cleared so a
                ' later success counts as clean. Once the retries are used up, Finalizar reports
                ' failure.
                Case eEstadosComuniacion.eDesconectar
                    If m_iNumFTPConnReintentos < c_iMaxNumFTPConnReintentos Then
                        m_iNumFTPConnReintentos += 1
                        lblInfo.Text = String.Format("{0} ({1}:{2})", CIdiomaData.TRANS("Conectando"), CIdiomaData.TRANS("Reintento"), m_iNumFTPConnReintentos)
                        m_eCommState = eEstadosComuniacion.eConectandoFTP
                        m_objError = Nothing
                        m_objFTP.ConnectWithEvent(m_strUser, m_strPassword)
                    Else
                        Finalizar()
                    End If

                Case Else


            End Select
        End If
    End Sub
    ''' <summary>
    ''' Closes the FTP connection and any RAS link. After a clean run that was not cancelled, it
    ''' extracts downloaded zips, installs downloaded executables, builds a CArticuloData and, for
    ''' import or synchronization, runs ProcesarCarga. It then turns the button into Close, removes
    ''' this company's zips from the temporary folder and deletes the session log.
    ''' </summary>
    Public Sub Finalizar()
        Dim objError As New CErrorDesc
        Dim arrFileInfoOpen() As IO.FileInfo
        Dim di As System.IO.DirectoryInfo, fi As System.IO.FileInfo
        Dim bFicEmpresa As Boolean
        Try
            Me.ActualizarMenuCancel(Traducir("Cancelar"), False)
            ' Handlers are detached before Dispose so that no event from the closing connection
            ' re-enters the state machine.
            RemoveHandler m_objFTP.ComandoFinalizado, AddressOf ComandoFinalizado
            RemoveHandler m_objFTP.FTPError, AddressOf ProcesarError
            m_objFTP.Dispose()
            m_objFTP = Nothing

            Dim strConexionRAS As String = CType(m_drServidor.Value(CServidorFTPData.eFields.ConexionRAS), String).Trim
            If strConexionRAS.Length > 0 Then
                RemoveHandler m_objRasConn.Conectado, AddressOf ComandoFinalizado
                RemoveHandler m_objRasConn.RASError, AddressOf ProcesarError
                m_objRasConn.Desconectar()

            End If

            m_eCommState = eEstadosComuniacion.eIdle
            ' Post-processing runs only when no cancel happened and no error remains. Each step
            ' shows its own error in a message box and does not stop the steps after it.
            If m_bCancel = False And m_objError Is Nothing = True Then
                Me.lblInfo.Text = CIdiomaData.TRANS("Descomprimiendo Archivos")
                objError = CType(DescomprimirArchivos(), CErrorDesc)
                objError.MsgBoxError()

                Me.lblInfo.Text = CIdiomaData.TRANS("Procesando actualizaciones")
                CWaitCursor.ShowWaitCursor(True)
                objError = CType(ProcesarEjecutablesEnFicheroTemporal(), CErrorDesc)
                objError.MsgBoxError()
                CWaitCursor.ShowWaitCursor(False)

                prgTotal.Value = 0
                prgBar.Value = 0

                Me.lblInfo.Text = CIdiomaData.TRANS("Procesando indices")
                CWaitCursor.ShowWaitCursor(True)
                Dim objArticuloData As New CArticuloData
                CWaitCursor.ShowWaitCursor(False)

                Me.lblInfo.Text = CIdiomaData.TRANS("Procesando carga")
                If m_dir = eTXDirection.e_Importacion Or m_dir = eTXDirection.e_Sincronizacion Then
                    objError = Comunicacion.ProcesarCarga(Nothing)
                    objError.MsgBoxError()
                End If
                ' With the state now idle, the next press of the button closes the form.
                Me.ActualizarMenuCancel(Traducir("Cerrar"), True)

                Me.lblInfo.Text = CIdiomaData.TRANS("------ Finalizado ------")
            Else
                Me.ActualizarMenuCancel(Traducir("Cerrar"), True)
                If m_objError Is Nothing = True Then
                    Me.lblInfo.Text = CIdiomaData.TRANS("Transferencia cancelada")
                Else
                    Me.lblInfo.Text = CIdiomaData.TRANS("Transferencia con error")
                End If
            End If

            ' Cleanup runs whatever the outcome. It removes only zips that EsFicheroDeEmpresa
            ' accepts, and any failure here is swallowed.
            Try
                di = New System.IO.DirectoryInfo(CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_TEMP))
                arrFileInfoOpen = di.GetFiles("*." & CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_ZIP))
                For Each fi In arrFileInfoOpen
                    Call CConfigDir.EsFicheroDeEmpresa(fi.Name, bFicEmpresa)
                    If bFicEmpresa = True Then
                        fi.Delete()
                    End If
                Next

                m_objFinalFile.BorrarFichero()

            Catch ex As Exception

            End Try
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Handler for FTP, RAS and internal errors. It marshals onto the UI thread, stores the error,
    ''' and either aborts towards disconnection or hands off to the retry logic, depending on the
    ''' current state.
    ''' </summary>
    Public Sub ProcesarError(ByVal objMessage As IErrorDesc)
        If Me.InvokeRequired Then Me.Invoke(New Action(Of IErrorDesc)(AddressOf ProcesarError), New Object() {objMessage}) : Return
        m_objError = New CErrorDesc
        ' A new CErrorDesc is built from the incoming error's InnerException.
        ' ControlarReintentosPorError later reads that exception's message.
        m_objError.Publish(objMessage.InnerException, Nothing)

        If m_bCancel = True Then
            Me.ActualizarMenuCancel(Traducir("Cancelar"), True)

            ' During a cancel, an error on the disconnect itself is dropped and the session
            ' finishes as cancelled. An error in any other step leads to disconnecting.
            Select Case m_eCommState
                Case eEstadosComuniacion.eDesconectar
                    m_objError = Nothing
                    m_eCommState = eEstadosComuniacion.eIdle
                    Finalizar()
                Case Else
                    m_eCommState = eEstadosComuniacion.eDesconectar
                    m_objFTP.DisconnectWithEvent()

            End Select

        Else
            Select Case m_eCommState
                Case eEstadosComuniacion.eConectandoRAS
                    ControlarReintentosPorError()

                ' A failed FTP connect finishes the session at once, without the RAS or file
                ' retries.
                Case eEstadosComuniacion.eConectandoFTP
                    Finalizar()

                ' Errors while choosing the folder or listing files end the session. The stored
                ' error makes Finalizar report failure.
                Case eEstadosComuniacion.eObtenerDirectorioActual
                    m_eCommState = eEstadosComuniacion.eDesconectar
                    m_objFTP.DisconnectWithEvent()

                Case eEstadosComuniacion.eEstablecerDirectorio
                    m_eCommState = eEstadosComuniacion.eDesconectar
                    m_objFTP.DisconnectWithEvent()

                Case eEstadosComuniacion.eObtenerListaFicheros
                    m_eCommState = eEstadosComuniacion.eDesconectar
                    m_objFTP.DisconnectWithEvent()

                Case eEstadosComuniacion.eTransmitirFichero
                    ControlarReintentosPorError()

                ' The error is cleared, so a failed upload of the final log does not mark the
                ' whole transfer as failed.
                Case eEstadosComuniacion.eTransmitirFicheroFinal
                    m_objError = Nothing
                    m_eCommState = eEstadosComuniacion.eDesconectar
                    m_objFTP.DisconnectWithEvent()

                Case eEstadosComuniacion.eDesconectar
                    If m_bReintentando = False Then
                        Finalizar()
                    Else
                        ControlarReintentosPorError()
                    End If


                Case Else

            End Select

        End If


    End Sub


    ''' <summary>
    ''' Called once for each entry in the server listing. Each file that belongs to this company and
    ''' agent is recorded in m_objRemoteFiles. When m_bImportarTodos is set, it is also queued for
    ''' download in m_objFiles, with its local folder chosen by extension. Folders are ignored.
    ''' </summary>
    Private Sub m_objFTP_ListadoFichero(ByVal objFile As FTPFile) Handles m_objFTP.ListadoFichero
        Dim strPath, strFichAgente, strExtension As String
        Dim objTXFile As CTXFile
        Dim bFicEmpresa, bFicAgente As Boolean
        Dim iPuntoFoto As Integer
        Dim strFicNuevoDest As String

        If objFile.IsDirectory = True Then
        Else
            strFichAgente = objFile.FileTitle
            CConfigDir.EsFicheroDeEmpresa(strFichAgente, bFicEmpresa)
            If bFicEmpresa = True Then
                CAgenteData.EsFicheroDeAgente(strFichAgente, bFicAgente)

                If bFicAgente = True Then
                    If m_bImportarTodos = True Then
                        '-- MODIFICACION ARTICULOS DIVISIÓN.
                        'Extraemos el nº de división, ya que se puede estar importando 2 veces el mismo
                        'artículo con precio de las dos divisiones diferente.
                        strFicNuevoDest = objFile.FileTitle
                        ' Removes the three characters at positions 5 to 7 for the local name, so
                        ' "ABCDE123FGH.DAT" is saved as "ABCDEFGH.DAT". Reports, templates and
                        ' executables keep their original name.
                        strFicNuevoDest = strFicNuevoDest.Substring(0, 5) + strFicNuevoDest.Substring(8)

                        strExtension = objFile.Extension.ToUpper

                        'Traer todos los ficheros
                        If strExtension = CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_DATOS) Then
                            strPath = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_DATOS)
                            objTXFile = New CTXFile(strPath, objFile.FileTitle, strFicNuevoDest, eTXDirection.e_Importacion)
                            m_objFiles.Agregar(objTXFile)

                        ElseIf strExtension = CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_CONFIG) Then
                            strPath = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_CONFIG)
                            objTXFile = New CTXFile(strPath, objFile.FileTitle, strFicNuevoDest, eTXDirection.e_Importacion)
                            m_objFiles.Agregar(objTXFile)

                        ElseIf strExtension = CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_TEMP) Then
                            strPath = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_TEMP)
                            objTXFile = New CTXFile(strPath, objFile.FileTitle, strFicNuevoDest, eTXDirection.e_Importacion)
                            m_objFiles.Agregar(objTXFile)

                        ElseIf strExtension = CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_INFORME) Then
                            strPath = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_INFORME)
                            strFicNuevoDest = objFile.FileTitle
                            objTXFile = New CTXFile(strPath, objFile.FileTitle, strFicNuevoDest, eTXDirection.e_Importacion)
                            m_objFiles.Agregar(objTXFile)

                        ElseIf strExtension = CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_PLANTILLA) Then
                            strPath = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_INFORME)
                            strFicNuevoDest = objFile.FileTitle
                            objTXFile = New CTXFile(strPath, objFile.FileTitle, strFicNuevoDest, eTXDirection.e_Importacion)
                            m_objFiles.Agregar(objTXFile)

                        ElseIf strExtension = CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_VENTA) Then
                            ' Ficheros de venta los que se exportan.

                        ElseIf strExtension = CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_ZIP) Then
                            ' Only zips whose names start with "DAT" or "HTM", in any case, are
                            ' downloaded. DescomprimirArchivos later sends "HTM" zips to the
                            ' all-in-one extractor and the rest to the filtered one.
                            If objFile.FileTitle.Substring(0, 3).ToUpper = "DAT" Or objFile.FileTitle.Substring(0, 3).ToUpper = "HTM" Then
                                strPath = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_TEMP)
                                objTXFile = New CTXFile(strPath, objFile.FileTitle, strFicNuevoDest, eTXDirection.e_Importacion)
                                m_objFiles.Agregar(objTXFile)

                            End If

                        Else
                            If CConfigExtension.IsIndex(objFile.FileTitle) = True Then
                                strPath = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_TEMP)
                                objTXFile = New CTXFile(strPath, objFile.FileTitle, strFicNuevoDest, eTXDirection.e_Importacion)
                                m_objFiles.Agregar(objTXFile)

                            End If
                            ' The three checks are separate Ifs, not an ElseIf chain. For photos,
                            ' the three characters before the last dot are removed, as in the
                            ' extraction code.
                            If CConfigExtension.IsFoto(objFile.FileTitle) = True Then
                                iPuntoFoto = objFile.FileTitle.LastIndexOf(".")
                                strFicNuevoDest = objFile.FileTitle.Substring(0, iPuntoFoto - 3) & objFile.FileTitle.Substring(iPuntoFoto)
                                strPath = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_IMAGES)
                                objTXFile = New CTXFile(strPath, objFile.FileTitle, strFicNuevoDest, eTXDirection.e_Importacion)
                                m_objFiles.Agregar(objTXFile)

                            End If
                            If CConfigExtension.IsEjecutable(objFile.FileTitle) = True Then
                                strPath = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_TEMP)
                                strFicNuevoDest = objFile.FileTitle
                                objTXFile = New CTXFile(strPath, objFile.FileTitle, strFicNuevoDest, eTXDirection.e_Importacion)
                                m_objFiles.Agregar(objTXFile)
                            End If

                        End If
                    End If
                    ' Every agent file on the server is recorded whether or not it is downloaded.
                    ' The record's origin is the trimmed name in the sales folder and its
                    ' destination is the server name, which lets EstaEnLista match local exports
                    ' against it.
                    strFicNuevoDest = objFile.FileTitle
                    strFicNuevoDest = strFicNuevoDest.Substring(0, 5) & strFicNuevoDest.Substring(8)
                    strPath = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_VENTA)
                    objTXFile = New CTXFile(strPath, strFicNuevoDest, objFile.FileTitle, eTXDirection.e_Exportacion)
                    m_objRemoteFiles.Agregar(objTXFile)

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates with a zero total are ignored, so the bar never gets a maximum of 0. The values are
    ''' passed through fields and Invoke because this event may come from the FTP thread.
    ''' </summary>
    Private Sub m_objFTP_BytesTransferidos(ByVal NumBytes As Integer, ByVal TotalBytes As Integer) Handles m_objFTP.BytesTransferidos
        If TotalBytes > 0 Then
            m_iTotalBytesFTP = TotalBytes
            m_iNumBytesFTP = NumBytes
            Me.prgBar.Invoke(New System.EventHandler(AddressOf MostrarProgresoFTPFichero))
        End If
    End Sub


    ''' <summary>
    ''' Errors are swallowed, so a byte count above the maximum cannot break the transfer.
    ''' </summary>
    Protected Sub MostrarProgresoFTPFichero(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            prgBar.Minimum = 0
            prgBar.Maximum = m_iTotalBytesFTP
            prgBar.Value = m_iNumBytesFTP

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Can be called from any thread. The values are stored in fields, and the EventHandler
    ''' overload below applies them on the UI thread through Invoke. This needs the window handle
    ''' that the constructor creates.
    ''' </summary>
    Protected Sub ActualizarMenuCancel(ByVal strTexto As String, ByVal bEnabled As Boolean)
        m_strCancelText = strTexto
        m_bCancelEnabled = bEnabled
        Me.cmdCancelar.Invoke(New System.EventHandler(AddressOf ActualizarMenuCancel))
    End Sub
    Protected Sub ActualizarMenuCancel(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Me.cmdCancelar.Text = m_strCancelText
            Me.cmdCancelar.Enabled = m_bCancelEnabled
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Called from Finalizar on the UI thread. Each imported zip is extracted synchronously, with
    ''' "HTM" zips going entirely into the c_DIR_VARIOS folder and all others through the
    ''' per-extension routing. The downloaded zip is then deleted. The first exception stops the
    ''' loop and is returned, and the Finally disposes whichever extractor was in use.
    ''' </summary>
    Private Function DescomprimirArchivos() As IErrorDesc
        Dim objError As New CErrorDesc
        Dim objDescomprimirZIP As CDescompresionZIP = Nothing
        Dim objDescomprimirZIPHtml As CDescompresionZIPHtml = Nothing
        Dim objFicheroExp As CTXFile

        Try
            CWaitCursor.ShowWaitCursor(True)
            For Each objFicheroExp In m_objFiles
                If objFicheroExp.Direcion = eTXDirection.e_Importacion Then
                    If CConfigExtension.IsZIP(objFicheroExp.FileNameDestino) = True Then
                        'Validar el fichero
                        If objFicheroExp.FileNameDestino.Substring(0, 3).ToUpper = "HTM" Then
                            ' Threading is turned off, so extraction finishes before the next line
                            ' deletes the zip, and progress updates are made directly on the UI
                            ' thread.
                            objDescomprimirZIPHtml = New CDescompresionZIPHtml(Me, objFicheroExp.Dir, objFicheroExp.FileNameDestino, False)
                            objDescomprimirZIPHtml.DescomprimirFicheros()
                            objDescomprimirZIPHtml.Dispose()
                            objDescomprimirZIPHtml = Nothing
                            File.Delete(objFicheroExp.DestinoPath)
                        Else
                            objDescomprimirZIP = New CDescompresionZIP(Me, objFicheroExp.Dir, objFicheroExp.FileNameDestino, m_objFiles, False)
                            objDescomprimirZIP.DescomprimirFicheros()
                            objDescomprimirZIP.Dispose()
                            objDescomprimirZIP = Nothing
                            File.Delete(objFicheroExp.DestinoPath)
                        End If
                    End If
                End If
            Next


        Catch ex As Exception
            objError.Publish(ex, Nothing)

        Finally
            If Not objDescomprimirZIP Is Nothing Then
                objDescomprimirZIP.Dispose()
                objDescomprimirZIP = Nothing
            End If
            If Not objDescomprimirZIPHtml Is Nothing Then
                objDescomprimirZIPHtml.Dispose()
                objDescomprimirZIPHtml = Nothing
            End If
        End Try

        Return objError
    End Function

    ''' <summary>
    ''' Signals m_evFinDescompresion, so a thread waiting on that event can continue.
    ''' </summary>
    Protected Sub CDescompresion_Finalizado(ByVal obj As Object)
        m_evFinDescompresion.Set()
    End Sub


    ''' <summary>
    ''' Installs the executables found in the temporary folder into the application folder. A file
    ''' with a new name is moved in. Where a file of that name already exists, the current one is
    ''' first renamed to a backup, and any earlier backup is removed. An executable with the running
    ''' program's own name is not moved, and every executable is deleted from the temporary folder
    ''' afterwards.
    ''' </summary>
    Protected Function ProcesarEjecutablesEnFicheroTemporal() As IErrorDesc
        Dim objError As New CErrorDesc
        Try

            Dim objFIEXE As IO.FileInfo
            Dim strFicheroEXE, strDirTemp, strDirProgramas, strFicAnt, strNombrePrograma As String
            Dim strFicheros() As String
            Dim i As Integer

            ' The running assembly's file name identifies the program itself. That name is
            ' compared with each candidate in the temporary folder.
            objFIEXE = New IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase)
            strNombrePrograma = objFIEXE.Name

            strDirTemp = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_TEMP)
            strDirProgramas = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_APP)
            strFicheros = Directory.GetFiles(strDirTemp)
            For Each strFicheroEXE In strFicheros
                objFIEXE = New FileInfo(strFicheroEXE)

                If objFIEXE.Extension.Substring(1).ToUpper = "EXE" Then
                    If strNombrePrograma = objFIEXE.Name Then
                        'Es el propio programa. Se deja para el final.

                    Else
                        'Es otro programa
                        If IO.File.Exists(strDirProgramas + objFIEXE.Name) = False Then
                            IO.File.Move(strDirTemp + objFIEXE.Name, strDirProgramas + objFIEXE.Name)
                            AddLinea(objFIEXE.Name, CIdiomaData.TRANS("Actualizado"), eTXDirection.e_Unknouwn, eTipoIcono.eUpdFile)
                            ' DoEvents lets the list view repaint the new row while the loop is
                            ' still running on the UI thread.
                            Call Application.DoEvents()

                        Else
                            i = objFIEXE.Name.IndexOf("."c)
                            ' The backup name is the part before the first dot followed by
                            ' "old.exe". For example, "Ventas.exe" becomes "Ventasold.exe" in the
                            ' application folder.
                            strFicAnt = strDirProgramas + objFIEXE.Name.Substring(0, i) + "old.exe"

                            If IO.File.Exists(strFicAnt) = True Then IO.File.Delete(strFicAnt)

                            IO.File.Move(strDirProgramas + objFIEXE.Name, strFicAnt)
                            IO.File.Move(strDirTemp + objFIEXE.Name, strDirProgramas + objFIEXE.Name)
                            AddLinea(objFIEXE.Name, CIdiomaData.TRANS("Actualizado"), eTXDirection.e_Unknouwn, eTipoIcono.eUpdFile)
                            Call Application.DoEvents()

                        End If

                    End If
                    If IO.File.Exists(strFicheroEXE) = True Then IO.File.Delete(strFicheroEXE)
                End If

            Next

        Catch ex As Exception
            objError.Publish(ex, Nothing)
        End Try

        Return objError
    End Function


    Public Function EsNuevoProgramaVersionMasNueva(ByVal strPathNuevo As String, ByVal strPathAntiguo As String) As Boolean
        Dim ensNuevo, ensAntiguo As System.Reflection.Assembly
        Dim iNuevaVersion, iAntiuaVersion As Integer
        Try
            ensNuevo = System.Reflection.Assembly.LoadFrom(strPathNuevo)
            ensAntiguo = System.Reflection.Assembly.LoadFrom(strPathAntiguo)

            iNuevaVersion = ensNuevo.GetName.Version.Build
            iAntiuaVersion = ensAntiguo.GetName.Version.Build

            Return (iNuevaVersion > iAntiuaVersion)

        Finally
            If ensNuevo Is Nothing = False Then
                ensNuevo = Nothing
            End If
            If ensAntiguo Is Nothing = False Then
                ensAntiguo = Nothing
            End If
        End Try
    End Function

    Private Sub lvwFiles_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwFiles.Click

    End Sub
End Class
