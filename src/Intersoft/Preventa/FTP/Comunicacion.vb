' Runs the handheld's file exchange with an FTP server and folds received load data into the local
' stock file. TransferirArchivos takes a server row, usually one picked with
' SeleccionarServidorFTP. It reads a mode letter from that row, builds a CTXFiles list through one
' of the two shared list builders and may let the user trim that list. It then gives the list to
' the transfer form and, after a non-backup export or sync, shows the closing form. ProcesarCarga
' merges every load record into the stock file, then deletes the load file. Every method returns
' its failures as an error description, and caught exceptions are published into that object
' instead of being rethrown.
Option Explicit On

Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Tablas
Imports PocketPC.Intersoft.Database.Tablas.Configuracion
Imports PocketPC.Intersoft.Database.Tablas.Temporales
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Tools.PocketPC
Imports PocketPC.Intersoft.Preventa.Config

Namespace Intersoft.Preventa.FTP
''' <summary>
''' Only TransferirArchivos needs an instance, because it keeps the transfer form in m_frmTXFiles
''' while it runs. The list builders, ProcesarCarga and the server picker are Shared and keep no
''' state between calls.
''' </summary>
Public Class Comunicacion

    Protected WithEvents m_objFTP As Intersoft.Net.FTP.FTPConnection

    ''' <summary>
    ''' Holds a form only during a TransferirArchivos call. That call creates the form and always
    ''' disposes and clears it in its Finally block.
    ''' </summary>
    Protected m_frmTXFiles As frmTXFiles

    Protected m_objRemoteFileList As Collection

    ''' <summary>
    ''' bOk is assigned only on the early returns that end without a transfer: a cancelled selection
    ''' or an empty list. On the transfer path it keeps the value the caller passed in. The return
    ''' value carries any published exception, so callers must test IsError and not rely on a thrown
    ''' exception.
    ''' </summary>
    Public Function TransferirArchivos(ByVal frmParent As Form, _
                                       ByVal ServidorFTP As CFileRow, _
                                       ByVal bBackup As Boolean, _
                                       ByVal dir As eTXDirection, _
                                       ByRef bOk As Boolean) As IErrorDesc
        Dim errDesc As New CErrorDesc
        Dim sModo As String
        Dim objTXFiles As CTXFiles
        Dim bComprimirFicheros As Boolean
        Dim bImportarTodos As Boolean
        Dim bSoloCabeceras As Boolean
        Dim frmTX2 As frmSelTXFiles
        Dim frmCierre_ As frmCierre

        Const c_Me As String = "Comunicacion::TransferirArchivos()"

        Try
            ' The Finally block hides the cursor again, and Finally runs even on the Return
            ' statements inside this Try. Every exit path therefore restores the cursor.
            CWaitCursor.ShowWaitCursor(True)

            ' Column 6 of the server row holds the mode letter. Trimming lets a padded value such
            ' as " s " match the "S" case once it is uppercased.
            sModo = CStr(ServidorFTP.Value(6)).Trim

            If Not bBackup Then
                ' T, Z and O build the list with bTodos True, which means a scan of the local
                ' export folders. C, W and S build it with bTodos False, which means the transfer
                ' table configured for this server. bSoloCabeceras is True for C, W and S and is
                ' passed only to the selection form. Any other letter throws here, and the Catch
                ' turns that into the returned error.
                Select Case sModo.ToUpper
                    Case "T", "Z"
                        bSoloCabeceras = False
                        errDesc = LlenarListaConFicherosTransferencia(objTXFiles, True, ServidorFTP, dir)
                    Case "C", "W"
                        bSoloCabeceras = True
                        errDesc = LlenarListaConFicherosTransferencia(objTXFiles, False, ServidorFTP, dir)
                    Case "S"
                        bSoloCabeceras = True
                        errDesc = LlenarListaConFicherosTransferencia(objTXFiles, False, ServidorFTP, dir)
                    Case "O"
                        bSoloCabeceras = False
                        errDesc = LlenarListaConFicherosTransferencia(objTXFiles, True, ServidorFTP, dir)
                    Case Else
                        Throw New Exception("Valor erroneo en la configuracion de los datos del Servidor FTP " & vbCrLf _
                                            & "(Valor='" & sModo & "', Posibles: T/C/S/O)")
                End Select

                ' This return happens before objTXFiles is touched, so a failed list build never
                ' reaches the Count checks below.
                If errDesc.IsError Then
                    Return errDesc
                End If

                ' Only S and O show the selection form. If the user cancels it, the call ends as a
                ' normal finish with bOk True and no transfer. Otherwise the form's OUTTXFiles
                ' replaces the list, and that list may now be empty, which the check below
                ' handles.
                If objTXFiles.Count > 0 Then
                    Select Case sModo.ToUpper
                        Case "S"
                            frmTX2 = New frmSelTXFiles
                            If frmTX2.Inicializar(objTXFiles, bSoloCabeceras, dir) Then
                                frmTX2.MostrarForm(frmParent, True)
                            End If
                            If frmTX2.ExitSeleccion = frmSelTXFiles.eExitSeleccion.c_ES_CANCEL Then
                                bOk = True
                                Return errDesc
                            Else
                                objTXFiles = frmTX2.OUTTXFiles
                            End If
                        Case "O"
                            frmTX2 = New frmSelTXFiles
                            If frmTX2.Inicializar(objTXFiles, bSoloCabeceras, dir) Then
                                frmTX2.MostrarForm(frmParent, True)
                            End If
                            If frmTX2.ExitSeleccion = frmSelTXFiles.eExitSeleccion.c_ES_CANCEL Then
                                bOk = True
                                Return errDesc
                            Else
                                objTXFiles = frmTX2.OUTTXFiles
                            End If
                    End Select
                End If

                sModo = CStr(ServidorFTP.Value(6)).Trim

                ' An empty list ends an export with a message, but ends an import only in C, W or
                ' S mode. In T, Z and O modes an empty import list is expected and must fall
                ' through to the transfer.
                If objTXFiles.Count = 0 Then
                    If dir = eTXDirection.e_Exportacion Then
                        MsgBox(CIdiomaData.TRANS("No hay ficheros a exportar"))
                        bOk = True
                        Return errDesc
                    ElseIf dir = eTXDirection.e_Importacion Then
                        If sModo.ToUpper = "C" Or sModo.ToUpper = "W" Or sModo.ToUpper = "S" Then
                            MsgBox(CIdiomaData.TRANS("No hay ficheros configurados para importar"))
                            bOk = True
                            Return errDesc
                        End If
                    End If
                End If

                bImportarTodos = False
                ' dir is tested as a bit flag, so any direction value that includes the import bit
                ' counts here. In T, Z and O modes the file list gathers only export files, so an
                ' import in those modes always arrives with an empty list. The transfer screen then
                ' imports the agent's files it finds on the server.
                If (dir And eTXDirection.e_Importacion) = eTXDirection.e_Importacion Then
                    If sModo.ToUpper = "T" Or sModo.ToUpper = "Z" Or sModo.ToUpper = "O" Then
                        bImportarTodos = True
                    End If
                End If
            Else
                ' A backup ignores the mode letter and sends every sales-extension file found in
                ' the backup folder.
                errDesc = LlenarListaConFicherosBackup(objTXFiles, ServidorFTP)
                If errDesc.IsError Then
                    Return errDesc
                End If
                ' An empty backup list is reported to the user and treated as a normal finish, not
                ' as an error.
                If objTXFiles.Count = 0 Then
                    MsgBox(CIdiomaData.TRANS("No hay ficheros de backup a transferir"))
                    bOk = True
                    Return errDesc
                End If
                bImportarTodos = False
                ' A backup always transfers as an export and imports none of the server's files.
                ' Because bBackup is True, the closing screen is skipped.
                dir = eTXDirection.e_Exportacion
            End If

            ' A new transfer form is built for each call. The Finally block disposes it, so no
            ' window survives between transfers.
            m_frmTXFiles = New frmTXFiles
            ' Z and W are compared without ToUpper, so only the uppercase letters set
            ' bComprimirFicheros. Modes Z and W otherwise behave like T and C.
            If sModo = "Z" Or sModo = "W" Then
                bComprimirFicheros = True
            Else
                bComprimirFicheros = False
            End If

            ' The transfer form receives the server row, the list, the direction, the import-all
            ' flag, the backup flag and the compression flag. Its ErrorObject and Cancelar are
            ' read only after MostrarForm returns.
            m_frmTXFiles.Inicializar(ServidorFTP, objTXFiles, dir, bImportarTodos, bBackup, bComprimirFicheros)
            m_frmTXFiles.MostrarForm(frmParent, True)

            ' A transfer error is shown to the user here and not copied into errDesc. The caller
            ' therefore gets a result with no error even when the transfer failed.
            If m_frmTXFiles.ErrorObject IsNot Nothing Then
                m_frmTXFiles.ErrorObject.MsgBoxError()
            Else
                If Not m_frmTXFiles.Cancelar Then
                    ' The direction is compared by equality here, not by the bit tests used above,
                    ' so only these two exact values open the closing screen. The closing form
                    ' takes m_frmTXFiles as its parent, so it must run before the Finally block
                    ' disposes that form.
                    If Not bBackup And (dir = eTXDirection.e_Exportacion Or dir = eTXDirection.e_Sincronizacion) Then
                        frmCierre_ = New frmCierre
                        If frmCierre_.Inicializar Then
                            frmCierre_.MostrarForm(m_frmTXFiles, True)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            errDesc.Publish(ex, c_Me)
        Finally
            If m_frmTXFiles IsNot Nothing Then
                m_frmTXFiles.Dispose()
                m_frmTXFiles = Nothing
            End If
            ' frmTX2 exists only when mode S or O reached the selection step. In every other case
            ' it is Nothing and is skipped.
            If frmTX2 IsNot Nothing Then
                frmTX2.Dispose()
                frmTX2 = Nothing
            End If
            CWaitCursor.ShowWaitCursor(False)
        End Try

        Return errDesc
    End Function

    ''' <summary>
    ''' objTXFiles is always replaced with a new list, so whatever the caller held before is
    ''' dropped. With bTodos True only the export bit of dir is read, and local folders are scanned.
    ''' With bTodos False the transfer table rows for this server code are read, once for each
    ''' direction bit set in dir. A failed check inside either loop returns immediately, leaving the
    ''' entries added so far in objTXFiles.
    ''' </summary>
    Public Shared Function LlenarListaConFicherosTransferencia(ByRef objTXFiles As CTXFiles, _
                                                               ByVal bTodos As Boolean, _
                                                               ByVal objServer As CFileRow, _
                                                               ByVal dir As eTXDirection) As IErrorDesc
        Dim errDesc As New CErrorDesc
        Dim objFTDV As CFileTransferData
        Dim objTX As CFileRow
        Dim colTX As CFileRows
        Dim sCodigoServer As String
        Dim sNombreFichero As String
        Dim sNombreFicheroBase As String
        Dim sDirDatos As String
        Dim sDirLocal As String
        Dim oDirectory As System.IO.DirectoryInfo
        Dim oFiles() As System.IO.FileInfo
        Dim sRuta As String
        Dim oFile As System.IO.FileInfo
        Dim objCTXFile As CTXFile
        Dim bEsDeEmpresa As Boolean

        Const c_Me As String = "Comunicacion::LlenarListaConFicherosTransferencia()"

        Try

            If objTXFiles IsNot Nothing Then objTXFiles = Nothing
            objTXFiles = New CTXFiles
            ' Column 0 of the server row is its code. Only the configured branch uses it, as the
            ' key for BuscarPorCodigo.
            sCodigoServer = CStr(objServer.Value(0)).Trim

            If bTodos Then
                ' Each sales file in the sales folder is kept only if EsFicheroDeEmpresa accepts
                ' its name. The first failure of that check aborts the whole build.
                If (dir And eTXDirection.e_Exportacion) = eTXDirection.e_Exportacion Then
                    sDirLocal = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_VENTA)
                    oDirectory = New System.IO.DirectoryInfo(sDirLocal)
                    oFiles = oDirectory.GetFiles("*." & CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_VENTA))
                    For Each oFile In oFiles
                        errDesc = CConfigDir.EsFicheroDeEmpresa(oFile.Name, bEsDeEmpresa)
                        If errDesc.IsError Then
                            Return errDesc
                        End If
                        If bEsDeEmpresa Then
                            sRuta = oFile.DirectoryName
                            ' This ensures the path ends in a backslash before it goes into
                            ' CTXFile. For example, "\Datos\Venta" becomes "\Datos\Venta\", while
                            ' a path that already ends in "\" is left as it is.
                            If sRuta.Substring(sRuta.Length - 1, 1) <> "\" Then
                                sRuta = oFile.DirectoryName & "\"
                            End If
                            ' The second CTXFile argument stays the real local file name. The
                            ' third starts as the same name and then goes through
                            ' CAgenteData.AddCodigoToFileName, so the two names can differ.
                            sNombreFicheroBase = oFile.Name
                            CAgenteData.AddCodigoToFileName(sNombreFicheroBase)
                            objCTXFile = New CTXFile(sRuta, oFile.Name, sNombreFicheroBase, eTXDirection.e_Exportacion)
                            objTXFiles.Agregar(objCTXFile)
                        End If
                    Next

                    ' This repeats the sales-folder pass for the signature folder and its own
                    ' extension, with the same company check and naming.
                    sDirLocal = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_FIRMA)
                    oDirectory = New System.IO.DirectoryInfo(sDirLocal)
                    oFiles = oDirectory.GetFiles("*." & CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_FIRMA))
                    For Each oFile In oFiles
                        errDesc = CConfigDir.EsFicheroDeEmpresa(oFile.Name, bEsDeEmpresa)
                        If errDesc.IsError Then
                            Return errDesc
                        End If
                        If bEsDeEmpresa Then
                            sRuta = oFile.DirectoryName
                            If sRuta.Substring(sRuta.Length - 1, 1) <> "\" Then
                                sRuta = oFile.DirectoryName & "\"
                            End If
                            sNombreFicheroBase = oFile.Name
                            CAgenteData.AddCodigoToFileName(sNombreFicheroBase)
                            objCTXFile = New CTXFile(sRuta, oFile.Name, sNombreFicheroBase, eTXDirection.e_Exportacion)
                            objTXFiles.Agregar(objCTXFile)
                        End If
                    Next

                    ' The stock file is read from the temp folder under the temp extension. Its
                    ' base name is built with the sales extension, so it is sent under a different
                    ' extension than it has locally.
                    sNombreFichero = CStockData.NombreFichero & "." & CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_TEMP)

                    ' The folder from GetDirectorio is joined straight to the file name here with
                    ' no separator added, so this path is correct only when that folder string
                    ' ends in one. Unlike the sales and signature files, the stock file gets no
                    ' company check.
                    If System.IO.File.Exists(CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_TEMP) & sNombreFichero) Then
                        sNombreFicheroBase = CStockData.NombreFichero & "." & CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_VENTA)
                        CAgenteData.AddCodigoToFileName(sNombreFicheroBase)

                        objCTXFile = New CTXFile(CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_TEMP), _
                                                 sNombreFichero, _
                                                 sNombreFicheroBase, _
                                                 eTXDirection.e_Exportacion)
                        objTXFiles.Agregar(objCTXFile)
                    End If
                End If
            Else
                'Transferencia seleccionada
                objFTDV = New CFileTransferData
                ' Import entries come only from the configured rows and are not checked against
                ' local files, since these files are still to be received. Column 2 is the file
                ' name, column 3 the base name and column 4 the local folder.
                If (dir And eTXDirection.e_Importacion) = eTXDirection.e_Importacion Then
                    sDirDatos = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_DATOS)

                    errDesc = objFTDV.BuscarPorCodigo(sCodigoServer, _
                                                      CFileTransferData.eDireccion.e_Importacion, _
                                                      colTX, _
                                                      True)
                    If errDesc.IsError Then
                        Return errDesc
                    End If
                    For Each objTX In colTX
                        sNombreFichero = CStr(objTX.Value(2)).Trim
                        sNombreFicheroBase = CStr(objTX.Value(3)).Trim
                        sDirLocal = CStr(objTX.Value(4)).Trim
                        ' For imports the agent code goes into the second CTXFile argument,
                        ' sNombreFichero, and the company check runs on that coded name. Exports
                        ' do the reverse and code the third argument.
                        CAgenteData.AddCodigoToFileName(sNombreFichero)
                        errDesc = CConfigDir.EsFicheroDeEmpresa(sNombreFichero, bEsDeEmpresa)
                        If errDesc.IsError Then Return errDesc
                        If bEsDeEmpresa Then
                            objCTXFile = New CTXFile(sDirLocal, sNombreFichero, sNombreFicheroBase, eTXDirection.e_Importacion)
                            objTXFiles.Agregar(objCTXFile)
                        End If
                    Next
                End If
                ' Here column 2 is used as a search pattern in GetFiles. One configured row can
                ' therefore add several files, or none if nothing in the folder matches.
                If (dir And eTXDirection.e_Exportacion) = eTXDirection.e_Exportacion Then
                    errDesc = objFTDV.BuscarPorCodigo(sCodigoServer, _
                                                      CFileTransferData.eDireccion.e_Exportacion, _
                                                      colTX, _
                                                      True)
                    If errDesc.IsError Then
                        Return errDesc
                    End If
                    For Each objTX In colTX
                        sNombreFichero = CStr(objTX.Value(2)).Trim
                        sDirLocal = CStr(objTX.Value(4)).Trim
                        oDirectory = New System.IO.DirectoryInfo(sDirLocal)
                        ' For example, a pattern "*.txt" that matches "a.txt" adds CTXFile(folder,
                        ' "a.txt", coded "a.txt"). The folder from column 4 is passed exactly as
                        ' stored, with no backslash appended as in the scan branch.
                        oFiles = oDirectory.GetFiles(sNombreFichero)
                        For Each oFile In oFiles
                            sNombreFicheroBase = oFile.Name
                            errDesc = CConfigDir.EsFicheroDeEmpresa(sNombreFicheroBase, bEsDeEmpresa)
                            If errDesc.IsError Then Return errDesc
                            If bEsDeEmpresa Then
                                sNombreFicheroBase = oFile.Name
                                sNombreFichero = oFile.Name
                                CAgenteData.AddCodigoToFileName(sNombreFicheroBase)
                                objCTXFile = New CTXFile(sDirLocal, sNombreFichero, sNombreFicheroBase, eTXDirection.e_Exportacion)
                                objTXFiles.Agregar(objCTXFile)
                            End If
                        Next
                    Next
                End If
            End If
        Catch ex As Exception
            errDesc.Publish(ex, c_Me)
        Finally
            ' objFTDV is created only in the configured branch. In the bTodos branch it is still
            ' Nothing and is skipped here.
            If objFTDV IsNot Nothing Then
                objFTDV.Dispose()
                objFTDV = Nothing
            End If
        End Try

        Return errDesc
    End Function

    ''' <summary>
    ''' Every sales-extension file in the backup folder becomes an export entry. There is no company
    ''' check, and the base name gets the agent code just as in the scan branch. The old list in
    ''' objTXFiles is always replaced.
    ''' </summary>
    Public Shared Function LlenarListaConFicherosBackup(ByRef objTXFiles As CTXFiles, _
                                                        ByVal objServer As CFileRow) As IErrorDesc
        Dim errDesc As New CErrorDesc
        Dim objFDVT As CFileTransferData
        Dim sCodigoServer As String
        Dim sNombreFicheroBase As String
        Dim sDirBackup As String
        Dim oDirectory As System.IO.DirectoryInfo
        Dim oFiles() As System.IO.FileInfo
        Dim sRuta As String
        Dim oFile As System.IO.FileInfo
        Dim objCTXFile As CTXFile
        Const c_Me As String = "Comunicacion::LlenarListaConFicherosBackup()"

        Try

            If objTXFiles IsNot Nothing Then objTXFiles = Nothing
            objTXFiles = New CTXFiles
            sCodigoServer = CStr(objServer.Value(0)).Trim

            sDirBackup = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_VentaBackup)
            oDirectory = New System.IO.DirectoryInfo(sDirBackup)
            oFiles = oDirectory.GetFiles("*." & CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_VENTA))

            For Each oFile In oFiles
                sRuta = oFile.DirectoryName
                If sRuta.Substring(sRuta.Length - 1, 1) <> "\" Then
                    sRuta = oFile.DirectoryName & "\"
                End If
                sNombreFicheroBase = oFile.Name
                CAgenteData.AddCodigoToFileName(sNombreFicheroBase)
                objCTXFile = New CTXFile(sRuta, oFile.Name, sNombreFicheroBase, eTXDirection.e_Exportacion)
                objTXFiles.Agregar(objCTXFile)
            Next
        Catch ex As Exception
            errDesc.Publish(ex, c_Me)
        Finally
            If objFDVT IsNot Nothing Then
                objFDVT.Dispose()
                objFDVT = Nothing
            End If
        End Try

        Return errDesc
    End Function

    ''' <summary>
    ''' Load records are read by index until LeerAleatorio returns no row. Each record is merged
    ''' into the stock row with the same article code, and a missing stock row is created on the
    ''' fly. The progress bar is optional and may be Nothing.
    ''' </summary>
    Public Shared Function ProcesarCarga(ByVal objProgressBar As ProgressBar) As CErrorDesc
        Dim objCargaData As Importacion.CCargaData
        Dim objStockData As Temporales.CStockData
        Dim objFAR As CFileRow
        Dim bNuevo As Boolean
        Dim objFRST As CFileRow
        Dim objFArticulo As CFileRow
        Dim errDesc As New CErrorDesc
        Dim sTipoCarga As String
        Dim i As Int32
        Dim sCodigoArticulo As String
        Dim nCargado1 As Decimal
        Dim nCargado2 As Decimal
        Dim nCargado3 As Decimal
        Dim objArticuloData As Importacion.CArticuloData
        Dim sFamilia As String
        Dim c_Me As String = GetType(Comunicacion).Name & "::ProcesarCarga()"

        Try

            objStockData = New Temporales.CStockData
            objCargaData = New Importacion.CCargaData
            objArticuloData = New Importacion.CArticuloData


            ' Both files must open before any record is read. A failure returns at once, and the
            ' Finally block still disposes all three data objects.
            errDesc = objCargaData.AbrirFichero(True, System.IO.FileMode.Append)
            If errDesc.IsError Then
                Return errDesc
            End If

            errDesc = objStockData.AbrirFichero(True, System.IO.FileMode.Append)
            If errDesc.IsError Then
                Return errDesc
            End If

            ' The range is 1 to NumRegistros + 1, so the value i + 1 stays in range through the
            ' last pass, whose read finds no row. For example, 3 records give a maximum of 4 and
            ' the values 1, 2, 3 and 4.
            If objProgressBar IsNot Nothing Then
                objProgressBar.Minimum = 1
                objProgressBar.Maximum = objCargaData.NumRegistros + 1
            End If

            i = 0

            Do

                If objProgressBar IsNot Nothing Then
                    objProgressBar.Value = i + 1
                End If
                ' The loop stops only when this read returns Nothing. i increases only after a
                ' record has been handled, so each index is read once.
                errDesc = objCargaData.LeerAleatorio(i, objFAR)
                If errDesc.IsError Then
                    Return errDesc
                Else
                    If objFAR IsNot Nothing Then
                        ' Load record layout: column 0 is the article code, column 1 the load
                        ' type, and columns 2 to 4 the three quantities. The type is neither
                        ' trimmed nor uppercased, so the Select below matches it exactly.
                        sTipoCarga = CStr(objFAR.Value(1))
                        sCodigoArticulo = CStr(objFAR.Value(0)).Trim
                        errDesc = objStockData.BuscarPorCodigo(sCodigoArticulo, _
                                                                objFRST, _
                                                                False)
                        If errDesc.IsError Then
                            Return errDesc
                        End If

                        ' bNuevo decides at the end of the record whether the row is inserted or
                        ' modified.
                        If objFRST IsNot Nothing Then
                            bNuevo = False
                        Else
                            bNuevo = True
                            errDesc = objStockData.CrearFileRow(objFRST)
                            If errDesc.IsError Then
                                Return errDesc
                            End If
                            errDesc = objArticuloData.BuscarPorCodigo(sCodigoArticulo, _
                                                                      objFArticulo, _
                                                                      True)
                            If errDesc.IsError Then
                                Return errDesc
                            End If
                            ' A new stock row always gets the code; the family is filled from the
                            ' article file only when the article exists there.
                            objFRST.Value(0) = sCodigoArticulo
                            If objFArticulo IsNot Nothing Then
                                sFamilia = CStr(objFArticulo.Value(1)).Trim
                                objFRST.Value(1) = sFamilia
                            End If
                        End If

                        ' "A" adds the record's quantities to stock columns 5 to 7. For example, a
                        ' stored 10 plus a loaded 4 gives 14. "E" sets columns 2 to 4 to zero and
                        ' overwrites columns 5 to 7, so the same record leaves 4. Any other type
                        ' changes no quantities, but the row is still written below.
                        Select Case sTipoCarga
                            Case "A"
                                nCargado1 = CDec(objFRST.Value(5))
                                nCargado2 = CDec(objFRST.Value(6))
                                nCargado3 = CDec(objFRST.Value(7))
                                objFRST.Value(5) = nCargado1 + objFAR.Value(2)
                                objFRST.Value(6) = nCargado2 + objFAR.Value(3)
                                objFRST.Value(7) = nCargado3 + objFAR.Value(4)

                            Case "E"
                                objFRST.Value(2) = CDec(0)
                                objFRST.Value(3) = CDec(0)
                                objFRST.Value(4) = CDec(0)
                                objFRST.Value(5) = objFAR.Value(2)
                                objFRST.Value(6) = objFAR.Value(3)
                                objFRST.Value(7) = objFAR.Value(4)
                        End Select

                        ' A new row is placed by code: the search object's Valor is set to the
                        ' article code before InsertarOrdenado uses it. An existing row is updated
                        ' in place.
                        If bNuevo Then
                            objStockData.ObjetoBusquedaDicotomica.Valor = sCodigoArticulo
                            errDesc = objStockData.InsertarOrdenado(objFRST, objStockData.ObjetoBusquedaDicotomica, False)
                            If errDesc.IsError Then
                                Return errDesc
                            End If
                        Else
                            errDesc = objStockData.Modificar(objFRST)
                            If errDesc.IsError Then
                                Return errDesc
                            End If
                        End If

                        i += 1
                    End If
                End If
            Loop While objFAR IsNot Nothing

            ' The load file is closed and deleted only after every record has been merged. Any
            ' error return above skips this, so the load file is left on disk.
            objCargaData.CerrarFichero()
            objCargaData.BorrarFichero()

        Catch ex As Exception
            errDesc.Publish(ex, c_Me)
        Finally
            If objStockData IsNot Nothing Then
                objStockData.Dispose()
                objStockData = Nothing
            End If
            If objArticuloData IsNot Nothing Then
                objArticuloData.Dispose()
                objArticuloData = Nothing
            End If
            If objCargaData IsNot Nothing Then
                objCargaData.Dispose()
                objCargaData = Nothing
            End If
        End Try
        Return errDesc
    End Function

    ''' <summary>
    ''' If no server is configured, the user is told and bOK is False. If exactly one exists, it is
    ''' taken without showing a form. If there are several, the user chooses one, and a cancel gives
    ''' bOK False. ServidorFTPData is assigned only when bOK ends up True.
    ''' </summary>
    Public Shared Function SeleccionarServidorFTP(ByVal frmParent As Form, _
                                                  ByRef ServidorFTPData As CFileRow, _
                                                  ByRef bOK As Boolean) As IErrorDesc
        Dim errDesc As New CErrorDesc
        Dim objServidores As CFileRows
        Dim frmSelSF As frmSelServidorFTP

        Const c_Me As String = "CServidorFTPData::SeleccionarServidorFTP()"
        Try

            CWaitCursor.ShowWaitCursor(True)

            errDesc = CServidorFTPData.BuscarServidores(objServidores)
            If errDesc.IsError Then
                Return errDesc
            End If

            If objServidores.Count = 0 Then
                MsgBox(CIdiomaData.TRANS("No hay ningun servidor configurado para la comunicacion"))
                bOK = False
                Return errDesc
            End If

            If objServidores.Count = 1 Then
                ServidorFTPData = objServidores.Item(0)
                bOK = True
                Return errDesc
            End If

            frmSelSF = New frmSelServidorFTP
            If frmSelSF.Inicializar(objServidores) Then
                frmSelSF.MostrarForm(frmParent, True)
            End If

            If frmSelSF.ExitSeleccion = frmSelServidorFTP.eExitSeleccion.c_ES_CANCEL Then
                bOK = False
                Return errDesc
            End If

            ' The chosen row comes from the selection form and is read before the Finally block
            ' disposes that form.
            ServidorFTPData = frmSelSF.ServidorFTP
            bOK = True

        Catch ex As Exception
            errDesc.Publish(ex, c_Me)
        Finally
            If frmSelSF IsNot Nothing Then
                frmSelSF.Dispose()
                frmSelSF = Nothing
            End If
            CWaitCursor.ShowWaitCursor(False)
        End Try

        Return errDesc
    End Function

End Class
End Namespace
