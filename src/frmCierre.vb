' Closes out the terminal's sales after the user confirms. It clears temporary report files and
' this company's signature bitmaps, then moves the company's sales files into a backup directory.
' After that it either rolls the truck stock forward for the next round or writes an unload note
' and deletes the stock file. Inicializar prepares the form before it is shown, and
' btnBorrar_Click runs CopiarVentas and then ActualizarStock or BorrarStock, each reporting
' through an IErrorDesc. Both buttons close with DialogResult.OK, so callers must read
' m_ExitSeleccion to learn whether the closing completed.
Imports System.Data.OleDb
Imports System.IO

Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Tablas.Ventas
Imports PocketPC.Intersoft.Database.Tablas.Documento
Imports PocketPC.Intersoft.Database.Tablas.Temporales
Imports PocketPC.Intersoft.Database.Tablas.Configuracion
Imports PocketPC.Intersoft.Database.Tablas.Exportacion
Imports PocketPC.Intersoft.Controls
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Preventa.Config
Imports PocketPC.Intersoft.Tools.PocketPC

Public Class frmCierre
    Inherits frmBase

    ''' <summary>
    ''' Only c_ES_OK is set explicitly elsewhere; it takes the value 1 by implicit numbering after
    ''' c_ES_CANCEL.
    ''' </summary>
    Public Enum ExitSeleccion
        c_ES_CANCEL = 0
        c_ES_OK
    End Enum
    ''' <summary>
    ''' Stays c_ES_CANCEL unless btnBorrar_Click finishes without errors; btnSalir resets it
    ''' explicitly.
    ''' </summary>
    Public m_ExitSeleccion As ExitSeleccion = ExitSeleccion.c_ES_CANCEL

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        InicializarDisposicionControles()
        Traducir(btnSalir, "Salir")
        Traducir(btnBorrar, "Borrar")
        Traducir(rbtnVaciar, "Vaciar el Camion")
        Traducir(rbtnMantener, "Mantener Stock del camion")
        ' The label text is built from three separately translated fragments joined with spaces,
        ' so each fragment needs its own translation entry.
        Traducir(Label1, "Esta opcion borra las ventas del terminal.")
        Label1.Text &= " " & Traducir("Verifique que la descarga se ha efectuado")
        Label1.Text &= " " & Traducir("correctamente antes del borrado.")
        Traducir(Me, "Borrado de Ventas")
    End Sub

    ''' <summary>
    ''' Returns False after showing the error if the stock file cannot be read. OpenOrCreate creates
    ''' a missing stock file, which then has zero records and hides the stock options panel.
    ''' </summary>
    Public Function Inicializar() As Boolean
        Dim oErrorDesc As New CErrorDesc
        Dim oStock As CStockData

        Try
            oStock = New CStockData

            oStock.AbrirFichero(True, FileMode.OpenOrCreate)
            If oStock.NumRegs = 0 Then
                Panel1.Visible = False
            Else
                Panel1.Visible = True
            End If
            ' Keeping the stock is the preselected choice, so BorrarStock runs only when the user
            ' selects rbtnVaciar instead.
            rbtnMantener.Checked = True

            oStock.CerrarFichero()

            Return True

        Catch ex As Exception
            oErrorDesc.Publish(ex, Nothing)
            oErrorDesc.MsgBoxError()
            Return False

        Finally
            ' Dispose runs even when an exception skipped CerrarFichero above.
            If oStock IsNot Nothing Then oStock.Dispose() : oStock = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Returns an empty CErrorDesc on success. On failure the error is both published and shown
    ''' here, and the caller treats it as a reason to leave the stock untouched.
    ''' </summary>
    Private Function CopiarVentas() As IErrorDesc
        Dim oErrorDesc As New CErrorDesc
        Dim oDirVentasBackup As String
        Dim oDirTemp As String
        Dim oDirVentas As String
        Dim oDirInfo As DirectoryInfo
        Dim oFileInfo As FileInfo
        Dim oFileInfo2() As FileInfo
        Try
            'ELIMINAMOS LOS FICHEROS TEMPORALES
            oDirVentasBackup = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_VentaBackup)
            oDirVentas = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_VENTA)
            oDirTemp = CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_TEMP)
            oDirInfo = New DirectoryInfo(oDirTemp)

            ' Report files in the temp directory are removed regardless of company.
            For Each oFileInfo In oDirInfo.GetFiles("*." & CConfigExtension.GetExtension(CConfigExtension.eCodExtension.c_DIR_INFORME))
                oFileInfo.Delete()
            Next
            oDirInfo = Nothing

            oDirInfo = New DirectoryInfo(CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_FIRMA))
            ' Only signature bitmaps whose names start with the current company code are removed.
            For Each oFileInfo In oDirInfo.GetFiles(CEmpresaData.CodigoEmpresa & "*.bmp")
                oFileInfo.Delete()
            Next
            oDirInfo = Nothing

            oDirInfo = New DirectoryInfo(oDirVentas)
            ' Sales files are matched by wildcard characters, the company code and any extension;
            ' the same pattern is used for the backup cleanup and for the move.
            oFileInfo2 = oDirInfo.GetFiles("???" & CEmpresaData.CodigoEmpresa & ".*")
            ' An empty array has upper bound -1, so with no sales files the method returns success
            ' without touching the backup directory, leaving the previous backup in place; the
            ' temp and signature cleanup above has already happened.
            If oFileInfo2.GetUpperBound(0) < 0 Then
                Return oErrorDesc
            End If

            ' The backup path ends with a separator, which is stripped for the existence check
            ' (for example "\Backup\" becomes "\Backup"). The trailing separator is still needed
            ' below, where the file name is appended to it directly.
            If Directory.Exists(oDirVentasBackup.Substring(0, oDirVentasBackup.Length - 1)) Then
                oDirInfo = New DirectoryInfo(oDirVentasBackup)
                ' Old backups of this company are deleted first because FileInfo.MoveTo fails when
                ' the destination file already exists.
                For Each oFileInfo In oDirInfo.GetFiles("???" & CEmpresaData.CodigoEmpresa & ".*")
                    oFileInfo.Delete()
                Next
            Else
                Directory.CreateDirectory(oDirVentasBackup)
            End If

            oDirInfo = New DirectoryInfo(oDirVentas)
            oFileInfo2 = oDirInfo.GetFiles("???" & CEmpresaData.CodigoEmpresa & ".*")
            For Each oFileInfo In oFileInfo2
                ' If a move throws partway, the files already moved stay in the backup and the
                ' rest stay in the sales directory.
                oFileInfo.MoveTo(oDirVentasBackup & oFileInfo.Name)
            Next

        Catch ex As Exception
            oErrorDesc.Publish(ex, Nothing)
            MsgBox(ex.Message)
            Return oErrorDesc

        End Try
        Return oErrorDesc
    End Function

    ''' <summary>
    ''' Rolls every stock record forward: fields 2-4 become fields 2-4 plus fields 5-7 minus fields
    ''' 8-10, and fields 5 to 22 are zeroed. Records are read by index from 0 until LeerAleatorio
    ''' yields no row.
    ''' </summary>
    Private Function ActualizarStock() As IErrorDesc
        Dim oErrorDesc As New CErrorDesc
        Dim oStock As CStockData
        Dim oRow As CFileRow

        Dim nUnidad1_1 As Decimal
        Dim nUnidad2_1 As Decimal
        Dim nUnidad3_1 As Decimal
        Dim nUnidad1_2 As Decimal
        Dim nUnidad2_2 As Decimal
        Dim nUnidad3_2 As Decimal
        Dim nCont As Int32 = 0

        Try
            oStock = New CStockData
            oStock.AbrirFichero(True, FileMode.OpenOrCreate)

            ProgressBar1.Visible = True
            ProgressBar1.Minimum = 0
            ProgressBar1.Maximum = oStock.NumRegs
            Do
                ' On a read error the method returns at once; Finally still disposes the file and
                ' hides the progress bar.
                oErrorDesc = oStock.LeerAleatorio(nCont, oRow)
                If oErrorDesc.IsError Then Return oErrorDesc
                If oRow IsNot Nothing Then
                    ProgressBar1.Value = nCont
                    Dim nSalida1 As Decimal = CType(oRow.Value(8), Decimal)
                    Dim nSalida2 As Decimal = CType(oRow.Value(9), Decimal)
                    Dim nSalida3 As Decimal = CType(oRow.Value(10), Decimal)

                    nUnidad1_1 = CType(oRow.Value(2), Decimal)
                    nUnidad2_1 = CType(oRow.Value(3), Decimal)
                    nUnidad3_1 = CType(oRow.Value(4), Decimal)

                    nUnidad1_2 = CType(oRow.Value(5), Decimal)
                    nUnidad2_2 = CType(oRow.Value(6), Decimal)
                    nUnidad3_2 = CType(oRow.Value(7), Decimal)

                    ' Example: field 2 = 10, field 5 = 5 and field 8 = 3 gives a new field 2 of
                    ' 12; fields 5 and 8 are then zeroed.
                    oRow.Value(2) = nUnidad1_1 + nUnidad1_2 - nSalida1
                    oRow.Value(3) = nUnidad2_1 + nUnidad2_2 - nSalida2
                    oRow.Value(4) = nUnidad3_1 + nUnidad3_2 - nSalida3

                    oRow.Value(8) = 0D
                    oRow.Value(9) = 0D
                    oRow.Value(10) = 0D
                    oRow.Value(5) = 0D
                    oRow.Value(6) = 0D
                    oRow.Value(7) = 0D
                    oRow.Value(11) = 0D
                    oRow.Value(12) = 0D
                    oRow.Value(13) = 0D
                    oRow.Value(14) = 0D
                    oRow.Value(15) = 0D
                    oRow.Value(16) = 0D
                    oRow.Value(17) = 0D
                    oRow.Value(18) = 0D
                    oRow.Value(19) = 0D
                    oRow.Value(20) = 0D
                    oRow.Value(21) = 0D
                    oRow.Value(22) = 0D

                    ' The modified row is written back over the record just read.
                    oStock.Modificar(oRow)
                End If
                nCont += 1
            Loop While oRow IsNot Nothing

            oStock.CerrarFichero()

        Catch ex As Exception
            ' The exception is only published here; the caller's MsgBoxError call is what displays
            ' it.
            oErrorDesc.Publish(ex, Nothing)

        Finally
            If oStock IsNot Nothing Then oStock.Dispose() : oStock = Nothing
            oRow = Nothing
            ProgressBar1.Visible = False
        End Try
        Return oErrorDesc
    End Function

    ''' <summary>
    ''' Writes an unload note, made of one header and one line per article with remaining units, and
    ''' then deletes the stock file. With an empty stock file it returns before taking a note number
    ''' or creating any note.
    ''' </summary>
    Private Function BorrarStock() As IErrorDesc
        Dim oErrorDesc As New CErrorDesc
        Dim oStock As CStockData
        Dim oCargaHead As CCargaCabeceraData
        Dim oCargaLine As Tablas.Exportacion.CCargaLineaData
        Dim oRowCabecera As CFileRow
        Dim oRow As CFileRow

        Dim sCodCarga As String
        Dim nContador As Int32
        Dim nUnidad1_1 As Decimal
        Dim nUnidad2_1 As Decimal
        Dim nUnidad3_1 As Decimal
        Dim nUnidad1_2 As Decimal
        Dim nUnidad2_2 As Decimal
        Dim nUnidad3_2 As Decimal
        Dim nCont As Int32 = 0

        Try
            oStock = New CStockData
            oCargaHead = New CCargaCabeceraData
            oCargaLine = New Tablas.Exportacion.CCargaLineaData

            oErrorDesc = oStock.AbrirFichero(True, FileMode.OpenOrCreate)
            If oStock.NumRegs = 0 Then
                oStock.CerrarFichero()
                Return oErrorDesc
            End If

            ' The counter is stored right after reading it, so this unload number is not
            ' handed to another note.
            oErrorDesc = CContadorData.GetValor(CContadorData.CodContador.c_CONTADOR_CARGA, sCodCarga, nContador)
            ' A failure reading the counter aborts before any note is written.
            If oErrorDesc.IsError Then Return oErrorDesc
            oErrorDesc = CContadorData.SetValor(CContadorData.CodContador.c_CONTADOR_CARGA, nContador)

            oCargaHead.AbrirFichero(True, FileMode.OpenOrCreate)

            oCargaHead.CrearFileRow(oRowCabecera)
            ' The header gets agent "000", the current date, the new note number, the unload type
            ' and a fixed observation text.
            oRowCabecera.Value(CCargaCabeceraData.CampoIndex.c_COD_AGENTE) = "000"
            oRowCabecera.Value(CCargaCabeceraData.CampoIndex.c_FECHA) = Date.Now
            oRowCabecera.Value(CCargaCabeceraData.CampoIndex.c_NUM_CARGA) = sCodCarga
            oRowCabecera.Value(CCargaCabeceraData.CampoIndex.c_COD_TIPO_CARGA) = Tablas.Temporales.CCargaLineaData.TipoNotaCarga(Tablas.Temporales.CCargaLineaData.eTipoCarga.c_Descarga)
            oRowCabecera.Value(CCargaCabeceraData.CampoIndex.c_OBSERVACIONES) = "Borrado Stock"
            oCargaHead.AgregarAlFinal(oRowCabecera)

            ' The header file is closed before the line file is opened, so only one note file is
            ' open at a time.
            oCargaHead.CerrarFichero()

            oCargaLine.AbrirFichero(True, FileMode.OpenOrCreate)
            ' The header row variable is reused: CrearFileRow replaces it with a line-table row,
            ' which is refilled and appended for each article. Every field written below is set
            ' again on each pass, so no value leaks from the previous article.
            oCargaLine.CrearFileRow(oRowCabecera)

            ProgressBar1.Visible = True
            ProgressBar1.Minimum = 0
            ProgressBar1.Maximum = oStock.NumRegs
            Do
                oErrorDesc = oStock.LeerAleatorio(nCont, oRow)
                If oErrorDesc.IsError Then Return oErrorDesc
                If oRow IsNot Nothing Then
                    ProgressBar1.Value = nCont
                    Dim nSalida1 As Decimal = CType(oRow.Value(8), Decimal)
                    Dim nSalida2 As Decimal = CType(oRow.Value(9), Decimal)
                    Dim nSalida3 As Decimal = CType(oRow.Value(10), Decimal)

                    nUnidad1_1 = CType(oRow.Value(2), Decimal)
                    nUnidad2_1 = CType(oRow.Value(3), Decimal)
                    nUnidad3_1 = CType(oRow.Value(4), Decimal)

                    nUnidad1_2 = CType(oRow.Value(5), Decimal)
                    nUnidad2_2 = CType(oRow.Value(6), Decimal)
                    nUnidad3_2 = CType(oRow.Value(7), Decimal)

                    'Si se deja a 0 no se trata y no sale en la exportacion

                    If nUnidad1_1 + nUnidad1_2 - nSalida1 > 0 OrElse nUnidad2_1 + nUnidad2_2 - nSalida2 > 0 OrElse _
                    nUnidad3_1 + nUnidad3_2 - nSalida3 > 0 Then

                        ' A line is written when any of the three remaining quantities is
                        ' positive. For example, remainders of 0, -2 and 4 produce a line carrying
                        ' -2 and 4 as they are; all-zero or all-negative articles are skipped.
                        oRowCabecera.Value(Tablas.Exportacion.CCargaLineaData.CampoIndex.c_COD_TIPO_CARGA) = Tablas.Temporales.CCargaLineaData.TipoNotaCarga(Tablas.Temporales.CCargaLineaData.eTipoCarga.c_Descarga)
                        oRowCabecera.Value(Tablas.Exportacion.CCargaLineaData.CampoIndex.c_NUM_CARGA) = sCodCarga
                        ' Field 0 of the stock record holds the article code.
                        oRowCabecera.Value(Tablas.Exportacion.CCargaLineaData.CampoIndex.c_COD_ARTICULO) = oRow.Value(0)
                        oRowCabecera.Value(Tablas.Exportacion.CCargaLineaData.CampoIndex.c_UNIDADES_1) = nUnidad1_1 + nUnidad1_2 - nSalida1
                        oRowCabecera.Value(Tablas.Exportacion.CCargaLineaData.CampoIndex.c_UNIDADES_2) = nUnidad2_1 + nUnidad2_2 - nSalida2
                        oRowCabecera.Value(Tablas.Exportacion.CCargaLineaData.CampoIndex.c_UNIDADES_3) = nUnidad3_1 + nUnidad3_2 - nSalida3
                        oCargaLine.AgregarAlFinal(oRowCabecera)
                    End If
                End If
                nCont += 1
            Loop While oRow IsNot Nothing

            ' The note lines are closed before the stock file is deleted, so the unload note is
            ' complete before the stock it records disappears.
            oCargaLine.CerrarFichero()

            oStock.CerrarFichero()
            ' The stock file is closed first, since BorrarFichero removes the file itself; a
            ' failure is shown here and also returned.
            oErrorDesc = oStock.BorrarFichero()
            If oErrorDesc.IsError Then
                oErrorDesc.MsgBoxError()
                Return oErrorDesc
            End If

        Catch ex As Exception
            ' As in ActualizarStock, the exception is only published; the caller displays it.
            oErrorDesc.Publish(ex, Nothing)

        Finally
            If oStock IsNot Nothing Then oStock.Dispose() : oStock = Nothing
            If oCargaHead IsNot Nothing Then oCargaHead.Dispose() : oCargaHead = Nothing
            If oCargaLine IsNot Nothing Then oCargaLine.Dispose() : oCargaLine = Nothing
        End Try
        Return oErrorDesc
    End Function

    ''' <summary>
    ''' Answering No leaves the form open with nothing changed; otherwise the sales are moved first
    ''' and the stock step runs only if that move succeeded.
    ''' </summary>
    Private Sub btnBorrar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBorrar.Click
        Dim oErrorDesc As New CErrorDesc

        If MsgBox(Traducir("¿Seguro que quieres borrar las ventas?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question, Traducir("Confirmacion")) = MsgBoxResult.No Then
            MsgBox(Traducir("No se han borrado las ventas"), MsgBoxStyle.Critical, "")
            Return
        End If

        ' The wait cursor covers both steps; the three helper methods catch their own exceptions,
        ' so it is reset below.
        CWaitCursor.ShowWaitCursor(True)
        oErrorDesc = CopiarVentas()
        If oErrorDesc.IsError Then
            ' The move failed: the stock is left as it is and the closing is not concluded.
        ElseIf rbtnMantener.Checked Then
            oErrorDesc = ActualizarStock()
        Else
            oErrorDesc = BorrarStock()
        End If
        CWaitCursor.ShowWaitCursor(False)

        ' MsgBoxError serves both as the success test and as the display of any pending error; on
        ' success the form closes with m_ExitSeleccion set to OK.
        If Not oErrorDesc.MsgBoxError Then
            MsgBox(Traducir("Proceso de borrado concluido con exito"), MsgBoxStyle.Information, "")
            m_ExitSeleccion = ExitSeleccion.c_ES_OK
            CerrarForm(Windows.Forms.DialogResult.OK)
        Else
            MsgBox(Traducir("Se han producido errores en el proceso de borrado.") & ControlChars.NewLine & _
                Traducir("Proceso NO concluido"), MsgBoxStyle.Critical, "")
        End If
    End Sub

    Private Sub btnSalir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSalir.Click
        m_ExitSeleccion = ExitSeleccion.c_ES_CANCEL
        ' Closes with DialogResult.OK as well, so only m_ExitSeleccion tells a cancel apart from a
        ' completed closing.
        CerrarForm(Windows.Forms.DialogResult.OK)
    End Sub

End Class
