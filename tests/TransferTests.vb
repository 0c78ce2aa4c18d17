Imports System.Windows.Forms
Imports PocketPC
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Tablas.Configuracion
Imports PocketPC.Intersoft.Database.Tablas.Importacion
Imports PocketPC.Intersoft.Database.Tablas.Temporales
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Net.FTP
Imports PocketPC.Intersoft.Preventa.FTP

''' <summary>
''' The transfer with the central: Comunicacion.TransferirArchivos and the transfer
''' screen against vsftpd on 127.0.0.1:2121. Company "01", agent "7": remote names carry "007".
''' </summary>
<Collection("Global")>
Public Class TransferTests
    Inherits EntornoTablas

    ''' <summary>
    ''' The table is used only to make a blank row and is disposed at once, so nothing is stored.
    ''' The columns are 0 code, 1 name, 2 host, 3 port, 4 user, 5 password, 6 mode letter, 7 5000, 8
    ''' RAS entry and 13 the remote folder.
    ''' </summary>
    Private Function Servidor(ByVal modo As String, Optional ByVal usuario As String = "anonymous", Optional ByVal ras As String = "") As CFileRow
        Dim dr As CFileRow = Nothing
        Dim t As New CServidorFTPData
        t.CrearFileRow(dr)
        t.Dispose()
        dr(0) = "001" : dr(1) = "Central" : dr(2) = "127.0.0.1" : dr(3) = FtpServer.Puerto
        ' Any password suits the anonymous login configured in FtpServer; usuario "nobody" is
        ' refused with a 530 reply in the last test.
        dr(4) = usuario : dr(5) = "x" : dr(6) = modo : dr(7) = 5000 : dr(8) = ras : dr(13) = "upload"
        Return dr
    End Function

    Private Sub Escribir(ByVal ruta As String, ByVal ParamArray lineas() As String)
        ' Every line ends with CRLF, so "linea 1" and "linea 2" become "linea 1\r\nlinea 2\r\n",
        ' the exact text that ExportaTodoModoT expects on the server.
        File.WriteAllText(Raiz & ruta, String.Join(vbCrLf, lineas) & vbCrLf)
    End Sub

    ''' <summary>The sales, signature and stock files of an export (stock: 3 records).</summary>
    Private Sub FicherosDeVenta()
        ' The files belong to company "01", except VEN02, which belongs to company 02 and must not
        ' be sent; the three stock lines match "Copiado (3)".
        Escribir("Venta/VEN01.DES", "linea 1", "linea 2")
        Escribir("Venta/VEN02.DES", "otra empresa")
        Escribir("Firma/FIR01.BMP", "firma")
        Escribir("Temp/STK01.TMP", "a", "b", "c")
    End Sub

    ''' <summary>
    ''' Holds the outcome: the returned error, the ByRef Ok flag, the final label, the list rows as
    ''' "name status", whether the close-of-day screen appeared, and the message box texts.
    ''' </summary>
    Private Class Resultado
        Public Err As CErrorDesc
        Public Ok As Boolean
        Public Info As String
        Public Lineas As New List(Of String)
        Public Cierre As Boolean
        Public Mensajes As List(Of String)
    End Class

    ''' <summary>
    ''' Runs the transfer as the menu does. The transfer screen is closed with its button once
    ''' it has finished (its list and label are kept); the close-of-day screen is left with Salir;
    ''' other screens go to seleccion; message boxes get the answers given.
    ''' </summary>
    Private Function Transferir(ByVal dr As CFileRow, ByVal dir As eTXDirection, Optional ByVal bBackup As Boolean = False, Optional ByVal seleccion As Func(Of Form, Boolean) = Nothing, Optional ByVal respuestas() As DialogResult = Nothing) As Resultado
        Dim r As New Resultado
        Dim handler As Func(Of Form, Boolean) =
            Function(f As Form) As Boolean
                If TypeOf f Is frmTXFiles Then
                    Dim lbl As Label = f.Controls.OfType(Of Label)().First()
                    Dim btn As Button = f.Controls.OfType(Of Button)().First()
                    ' The handler returns False until the button is enabled and the label shows a
                    ' finished state, so the list is read only once the transfer has ended.
                    If Not btn.Enabled OrElse Not (lbl.Text.Contains("Finalizado") OrElse lbl.Text.StartsWith("Transferencia")) Then Return False
                    r.Info = lbl.Text
                    For Each it As ListViewItem In f.Controls.OfType(Of ListView)().First().Items
                        ' Each row joins its text and its second column, for example "VEN01.DES
                        ' Copiado (2)".
                        r.Lineas.Add(it.Text & " " & it.SubItems(1).Text)
                    Next
                    btn.PerformClick()
                    Return True
                ElseIf TypeOf f Is frmCierre Then
                    r.Cierre = True
                    f.Controls.OfType(Of Button)().First(Function(b) b.Text = "Salir").PerformClick()
                    Return True
                End If
                ' Any other screen goes to seleccion; when none is given, the handler leaves it
                ' unhandled by returning False.
                Return seleccion IsNot Nothing AndAlso seleccion(f)
            End Function
        ' The answers go to the message boxes in order; with no answers given, an empty array is
        ' passed.
        Using d As New Dialogs(handler, If(respuestas, New DialogResult() {}))
            r.Err = CType(New Comunicacion().TransferirArchivos(Nothing, dr, bBackup, dir, r.Ok), CErrorDesc)
            ' The message texts are read before Dialogs is disposed.
            r.Mensajes = d.Textos
        End Using
        Return r
    End Function

    ''' <summary>The FTP client with its control socket in sight; Tamano reads a "150" reply given here.</summary>
    Private Class FTPPrueba
        Inherits FTPConnection
        Private m_strRespuesta As String
        Public Sub New()
            MyBase.New("127.0.0.1", True, 5000, FtpServer.Puerto)
        End Sub
        Public ReadOnly Property BytesSinLeer As Integer
            Get
                ' This counts the bytes still waiting on the control socket; zero means every
                ' reply has been read.
                Return m_clientSocket.Available
            End Get
        End Property
        Public Function Tamano(ByVal strRespuesta As String, ByRef lTamano As Long) As SocketError
            m_strRespuesta = strRespuesta
            ' WaitFileSize gets its reply through WaitForResponse, which the override below
            ' replaces with the canned text.
            Return WaitFileSize(lTamano)
        End Function
        Protected Overrides Function WaitForResponse(ByRef objResp() As FTPResponse) As SocketError
            ' Until Tamano sets a canned reply, the real server's replies are read; after that,
            ' every wait returns the canned reply.
            If m_strRespuesta Is Nothing Then Return MyBase.WaitForResponse(objResp)
            objResp = New FTPResponse() {New FTPResponse(m_strRespuesta)}
            ' A new SocketError is returned, which the tests treat as no error.
            Return New SocketError
        End Function
    End Class

    ''' <summary>Listing lines as a server sends them, read through a data connection.</summary>
    Private Function Listado(ByVal ParamArray lineas() As String) As FTPFile()
        ' Port 0 makes the system pick a free port, and the listener plays the server's side of
        ' the data connection.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim dc As New DataConnection()
        Assert.False(dc.Connect("127.0.0.1", CType(l.LocalEndpoint, Net.IPEndPoint).Port).IsError)
        ' The lines are written and the connection is closed before ReceiveDirList runs, so the
        ' listing ends at the end of the stream.
        Using c As Net.Sockets.TcpClient = l.AcceptTcpClient()
            Dim b() As Byte = Text.Encoding.ASCII.GetBytes(String.Join(vbCrLf, lineas) & vbCrLf)
            c.GetStream().Write(b, 0, b.Length)
        End Using
        l.Stop()
        Dim items() As FTPFile = Nothing
        Dim err As SocketError = dc.ReceiveDirList("/", items)
        dc.Close()
        Assert.False(err.IsError, err.ToString())
        Return items
    End Function

    Private Shared Function Campo(ByVal f As FTPFile, ByVal nombre As String) As Object
        ' Date and size are read from FTPFile's private fields by name, because the tests check
        ' them directly.
        Return GetType(FTPFile).GetField(nombre, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
    End Function

    ''' <summary>
    ''' Listings. Unix lines with a time and no year are from the last twelve months; DOS lines
    ''' (IIS) carry the size, a 12-hour time and a two- or four-digit year. A name with a letter
    ''' outside ASCII, listed by vsftpd, downloads by its listed name.
    ''' </summary>
    <Fact>
    Public Sub LosListadosSeLeenEnteros()
        ' Two days ago falls inside the past twelve months, while tomorrow in a yearless Unix line
        ' would lie in the future, so the parser must place it in the previous year.
        Dim antes As Date = Now.AddDays(-2), manana As Date = Now.AddDays(1)
        ' InvariantCulture gives English month abbreviations, as in Unix listings.
        Dim unix As String = "-rw-r--r--    1 ftp      ftp            5 {0:MMM dd HH:mm} {1}"
        Dim items() As FTPFile = Listado("05-14-99  09:23PM                 7525 DIA.ZIP",
                                         "12-01-2003  12:05AM                  100 NOCHE.TXT",
                                         String.Format(Globalization.CultureInfo.InvariantCulture, unix, antes, "ANTES.TXT"),
                                         String.Format(Globalization.CultureInfo.InvariantCulture, unix, manana, "MANANA.TXT"))
        ' The items come back sorted by name, not in the order the lines were sent.
        Assert.Equal({"ANTES.TXT", "DIA.ZIP", "MANANA.TXT", "NOCHE.TXT"}, items.Select(Function(f) f.FileTitle))
        Assert.Equal(antes.Year, CDate(Campo(items(0), "m_dtFileDate")).Year)
        Assert.Equal(7525L, CLng(Campo(items(1), "m_lSize")))
        ' The two-digit year 99 is read as 1999, and 09:23PM becomes 21:23.
        Assert.Equal(#5/14/1999 9:23:00 PM#, CDate(Campo(items(1), "m_dtFileDate")))
        Assert.Equal(manana.Year - 1, CDate(Campo(items(2), "m_dtFileDate")).Year)
        ' 12:05AM is five minutes after midnight.
        Assert.Equal(#12/1/2003 12:05:00 AM#, CDate(Campo(items(3), "m_dtFileDate")))
        Using srv As New FtpServer()
            File.WriteAllText(Path.Combine(srv.Carpeta, "AÑO007.TXT"), "anual")
            Dim ftp As New FTPPrueba()
            Dim strDir As String = ""
            Assert.False(ftp.Connect("anonymous", "x").IsError)
            Assert.False(ftp.SetCurrentDir("upload").IsError)
            Assert.False(ftp.GetDirFiles(strDir, items).IsError)
            ' The file with the non-ASCII letter is the folder's only file, so items(0) is that
            ' file, and it is downloaded by its listed name.
            Assert.False(ftp.DownloadFile(items(0).FileTitle, Raiz & "Temp/A.TXT").IsError)
            Assert.Equal("anual", File.ReadAllText(Raiz & "Temp/A.TXT"))
            ftp.Dispose()
        End Using
    End Sub

    ''' <summary>A "150" reply without "(N bytes)", which many servers send, leaves the size unknown.</summary>
    <Fact>
    Public Sub UnaRespuesta150SinTamano()
        Dim ftp As New FTPPrueba()
        Dim lTamano As Long
        ' The size is taken from the "(20 bytes)" part of the reply.
        Assert.False(ftp.Tamano("150 Opening BINARY mode data connection for A.TXT (20 bytes).", lTamano).IsError)
        Assert.Equal(20L, lTamano)
        ' Resetting to 0 lets the next assertion show that a reply without a size writes nothing.
        lTamano = 0
        Assert.False(ftp.Tamano("150 Opening data connection.", lTamano).IsError)
        Assert.Equal(0L, lTamano)
    End Sub

    ''' <summary>
    ''' A download's closing "226" reply is read with it: left unread, every later reply is one
    ''' behind and the next PASV fails.
    ''' </summary>
    <Fact>
    Public Sub LaDescargaLeeSuRespuestaFinal()
        Using srv As New FtpServer()
            ' New Byte(20000000) has 20000001 bytes, because the bound is the last index; the
            ' length check below expects that count.
            File.WriteAllBytes(Path.Combine(srv.Carpeta, "A.TXT"), New Byte(20000000) {}) ' long: its "226" comes on its own
            Dim ftp As New FTPPrueba()
            Assert.False(ftp.Connect("anonymous", "x").IsError)
            Assert.False(ftp.SetCurrentDir("upload").IsError)
            Assert.False(ftp.DownloadFile("A.TXT", Raiz & "Temp/A.TXT").IsError)
            ' The pause lets any late reply reach the socket before the unread bytes are counted.
            Threading.Thread.Sleep(200)
            Assert.Equal(0, ftp.BytesSinLeer)
            Assert.Equal(20000001, New FileInfo(Raiz & "Temp/A.TXT").Length)
            ftp.Dispose()
        End Using
    End Sub

    <Fact>
    Public Sub ExportaTodoModoT()
        FicherosDeVenta()
        Using srv As New FtpServer()
            File.WriteAllText(Path.Combine(srv.Carpeta, "VEN01007.DES"), "ayer")
            Process.Start("chmod", "666 " & Path.Combine(srv.Carpeta, "VEN01007.DES")).WaitForExit() ' writable by vsftpd's anonymous user
            ' The answers are given in order; the first meets the "Ya esta en destino" question
            ' for the existing remote file, as Mensajes(0) shows.
            Dim r = Transferir(Servidor("T"), eTXDirection.e_Exportacion, respuestas:={DialogResult.Yes, DialogResult.Yes})
            Assert.False(r.Err.IsError, r.Err.ToString())
            Assert.Equal("------ Finalizado ------", r.Info)
            Assert.Contains("Ya esta en destino", r.Mensajes(0))
            ' The remote file's old content is replaced by the two local lines.
            Assert.Equal("linea 1" & vbCrLf & "linea 2" & vbCrLf, File.ReadAllText(Path.Combine(srv.Carpeta, "VEN01007.DES")))
            Assert.True(File.Exists(Path.Combine(srv.Carpeta, "FIR01007.BMP")))
            ' The local STK01.TMP arrives as STK01007.DES, and the agent code "007" is inserted
            ' after the company code in every remote name.
            Assert.True(File.Exists(Path.Combine(srv.Carpeta, "STK01007.DES")))
            Assert.False(File.Exists(Path.Combine(srv.Carpeta, "VEN02007.DES")))
            ' A FIN file on the server lists the files that were exported.
            Assert.Contains("Exp: VEN01007.DES", File.ReadAllText(Path.Combine(srv.Carpeta, "FIN01007.DES")))
            Assert.Contains("VEN01.DES Copiado (2)", r.Lineas)
            Assert.Contains("STK01.TMP Copiado (3)", r.Lineas)
            ' An export ends on the close-of-day screen.
            Assert.True(r.Cierre)
        End Using
    End Sub

    <Fact>
    Public Sub ExportaComprimidoModoZ()
        FicherosDeVenta()
        Using srv As New FtpServer()
            Dim r = Transferir(Servidor("Z"), eTXDirection.e_Exportacion)
            Assert.Equal("------ Finalizado ------", r.Info)
            ' Mode Z uploads a single zip named after the sales file, together with the FIN file;
            ' the names inside the zip already carry "007".
            Assert.Equal({"FIN01007.DES", "VEN01007.zip"}, Directory.GetFiles(srv.Carpeta).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
            Using zip = IO.Compression.ZipFile.OpenRead(Path.Combine(srv.Carpeta, "VEN01007.zip"))
                Assert.Equal({"FIR01007.BMP", "STK01007.DES", "VEN01007.DES"}, zip.Entries.Select(Function(e) e.Name).OrderBy(Function(n) n).ToArray())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ImportaTodoModoT()
        ' Stock of 10 loaded units of article 1, and a load file of 2 more, written as the program's own tables
        Dim stk As New CStockData, fila As CFileRow = Nothing
        stk.AbrirFichero(True, FileMode.OpenOrCreate)
        stk.CrearFileRow(fila)
        ' Column 0 is the article code and column 5 its quantity; the row is inserted in order,
        ' using "1" as the binary-search key.
        fila(0) = "1" : fila(5) = 10D
        stk.ObjetoBusquedaDicotomica.Valor = "1"
        stk.InsertarOrdenado(fila, stk.ObjetoBusquedaDicotomica)
        stk.Dispose()
        Dim car As New CCargaData, dr As CFileRow = Nothing
        car.AbrirFichero(True, FileMode.OpenOrCreate)
        car.CrearFileRow(dr)
        dr(0) = "1" : dr(1) = "A" : dr(2) = 2D
        car.AgregarAlFinal(dr)
        car.Dispose()
        Using srv As New FtpServer()
            ' The load file is written locally by the program's own table and then moved to the
            ' server under its agent name; after the import, the local copy is gone and the stock
            ' has grown from 10 to 12.
            File.Move(Raiz & "Datos/CAR01.DAT", Path.Combine(srv.Carpeta, "CAR01007.DAT"))
            File.WriteAllText(Path.Combine(srv.Carpeta, "CLI01007.CFG"), "config")
            ' The files for another agent or another company are not taken, which leaves Config
            ' with a single file.
            File.WriteAllText(Path.Combine(srv.Carpeta, "CLI01008.CFG"), "otro agente")
            File.WriteAllText(Path.Combine(srv.Carpeta, "CLI02007.CFG"), "otra empresa")
            File.WriteAllText(Path.Combine(srv.Carpeta, "AUX01007.TMP"), "temporal")
            Using zip = IO.Compression.ZipFile.Open(Path.Combine(srv.Carpeta, "DAT01007.ZIP"), IO.Compression.ZipArchiveMode.Create)
                Using w As New StreamWriter(zip.CreateEntry("PRO01007.DAT").Open())
                    w.Write("proveedores")
                End Using
                Using w As New StreamWriter(zip.CreateEntry("VEN01007.DES").Open()) ' sales: not taken
                    w.Write("ventas")
                End Using
            End Using
            Dim r = Transferir(Servidor("T"), eTXDirection.e_Importacion)
            Assert.False(r.Err.IsError, r.Err.ToString())
            Assert.Equal("------ Finalizado ------", r.Info)
            Assert.Equal("config", File.ReadAllText(Raiz & "Config/CLI01.CFG"))
            Assert.Equal("temporal", File.ReadAllText(Raiz & "Temp/AUX01.TMP"))
            Assert.Equal("proveedores", File.ReadAllText(Raiz & "Datos/PRO01.DAT"))
            Assert.False(File.Exists(Raiz & "Datos/VEN01.DES"))
            ' The downloaded zip is not left in Temp once it has been extracted.
            Assert.False(File.Exists(Raiz & "Temp/DAT01.ZIP"))
            Assert.False(File.Exists(Raiz & "Datos/CAR01.DAT"))
            Assert.Equal(1, Directory.GetFiles(Raiz & "Config").Length)
            Assert.False(r.Cierre)
        End Using
        stk = New CStockData
        stk.BuscarPorCodigo("1", fila, True)
        stk.Dispose()
        ' The stock is the 10 loaded units plus the 2 from the load file.
        Assert.Equal(12D, CDec(fila(5)))
    End Sub

    <Fact>
    Public Sub ImportaConfiguradosModoC()
        Dim ftr As New CFileTransferData, dr As CFileRow = Nothing
        ftr.AbrirFichero(True, FileMode.OpenOrCreate)
        ftr.CrearFileRow(dr)
        ' The transfer row gives server 001, direction "I", the remote and local names, and the
        ' local folder; mode C takes only files listed like this, so ART01007.DAT stays on the
        ' server.
        dr(0) = "001" : dr(1) = "I" : dr(2) = "CLI01.CFG" : dr(3) = "CLI01.CFG" : dr(4) = Raiz & "Config/"
        ftr.AgregarAlFinal(dr)
        ftr.Dispose()
        Using srv As New FtpServer()
            File.WriteAllText(Path.Combine(srv.Carpeta, "CLI01007.CFG"), "config")
            File.WriteAllText(Path.Combine(srv.Carpeta, "ART01007.DAT"), "no configurado")
            Dim r = Transferir(Servidor("C"), eTXDirection.e_Importacion)
            Assert.Equal("------ Finalizado ------", r.Info)
            Assert.Equal("config", File.ReadAllText(Raiz & "Config/CLI01.CFG"))
            Assert.DoesNotContain(r.Lineas, Function(l) l.StartsWith("ART"))
        End Using
    End Sub

    <Fact>
    Public Sub EligeLosFicherosModoO()
        FicherosDeVenta()
        Dim vistos As New List(Of String)
        Dim seleccion As Func(Of Form, Boolean) =
            Function(f As Form) As Boolean
                If Not TypeOf f Is frmSelTXFiles Then Return False
                For Each it As ListViewItem In f.Controls.OfType(Of ListView)().First().Items
                    vistos.Add(it.Text)
                    ' Only VEN01.DES is checked, and the first menu item confirms the choice.
                    it.Checked = (it.Text = "VEN01.DES")
                Next
                f.Menu.MenuItems(0).PerformClick()
                Return True
            End Function
        Using srv As New FtpServer()
            Dim r = Transferir(Servidor("O"), eTXDirection.e_Exportacion, seleccion:=seleccion)
            Assert.Equal("------ Finalizado ------", r.Info)
            ' The screen offers the local names, without the agent code.
            Assert.Equal({"FIR01.BMP", "STK01.TMP", "VEN01.DES"}, vistos.OrderBy(Function(n) n).ToArray())
            ' Only the checked file is uploaded, together with the FIN file.
            Assert.Equal({"FIN01007.DES", "VEN01007.DES"}, Directory.GetFiles(srv.Carpeta).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub Sincroniza()
        FicherosDeVenta()
        Using srv As New FtpServer()
            File.WriteAllText(Path.Combine(srv.Carpeta, "CLI01007.CFG"), "config")
            ' Synchronising both uploads the sales file and downloads the configuration, and it
            ' ends on the close-of-day screen.
            Dim r = Transferir(Servidor("T"), eTXDirection.e_Sincronizacion)
            Assert.Equal("------ Finalizado ------", r.Info)
            Assert.True(File.Exists(Path.Combine(srv.Carpeta, "VEN01007.DES")))
            Assert.Equal("config", File.ReadAllText(Raiz & "Config/CLI01.CFG"))
            Assert.True(r.Cierre)
        End Using
    End Sub

    <Fact>
    Public Sub EnviaBackup()
        Escribir("VentaBackup/VEN01.DES", "copia")
        Using srv As New FtpServer()
            ' With bBackup, the sales file in VentaBackup is uploaded even though the direction is
            ' import, and no close-of-day screen follows.
            Dim r = Transferir(Servidor("T"), eTXDirection.e_Importacion, bBackup:=True)
            Assert.Equal("------ Finalizado ------", r.Info)
            Assert.Equal("copia" & vbCrLf, File.ReadAllText(Path.Combine(srv.Carpeta, "VEN01007.DES")))
            Assert.False(r.Cierre)
        End Using
    End Sub

    <Fact>
    Public Sub ConexionRasInexistente()
        FicherosDeVenta()
        Using srv As New FtpServer()
            ' A RAS entry that the phonebook lacks ends the transfer with an error label and a
            ' message naming 623 or the phonebook, and nothing is uploaded.
            Dim r = Transferir(Servidor("T", ras:="NoExiste"), eTXDirection.e_Exportacion)
            Assert.Equal("Transferencia con error", r.Info)
            Assert.Contains(r.Mensajes, Function(m) m.Contains("623") OrElse m.ToLower.Contains("phonebook"))
            Assert.Empty(Directory.GetFiles(srv.Carpeta))
        End Using
    End Sub

    <Fact>
    Public Sub EligeElServidor()
        Dim t As New CServidorFTPData
        t.AbrirFichero(True, FileMode.OpenOrCreate)
        For Each nombre As String In {"Central", "Delegacion"}
            Dim fila As CFileRow = Servidor("T")
            fila(1) = nombre
            t.AgregarAlFinal(fila)
        Next
        t.Dispose()
        Dim nombres As New List(Of String)
        Dim handler As Func(Of Form, Boolean) =
            Function(f As Form) As Boolean
                ' Only the server selection opens here; its list shows the names in stored order,
                ' and index 1 picks the second server.
                Dim lst As ListBox = f.Controls.OfType(Of ListBox)().First()
                For Each it As Object In lst.Items
                    nombres.Add(it.ToString())
                Next
                lst.SelectedIndex = 1
                f.Menu.MenuItems(0).PerformClick()
                Return True
            End Function
        Dim dr As CFileRow = Nothing, bOk As Boolean
        Using d As New Dialogs(handler)
            Comunicacion.SeleccionarServidorFTP(Nothing, dr, bOk)
        End Using
        Assert.True(bOk)
        Assert.Equal({"Central", "Delegacion"}, nombres)
        ' The name is trimmed because the column is padded.
        Assert.Equal("Delegacion", CStr(dr(1)).Trim)
    End Sub

    <Fact>
    Public Sub ErroresQueElProgramaControla()
        ' No server configured
        Dim dr As CFileRow = Nothing, bOk As Boolean = True
        Using d As New Dialogs()
            ' With no server configured, the error carries no exception, bOk is set to False and a
            ' single message is shown.
            Assert.Null(Comunicacion.SeleccionarServidorFTP(Nothing, dr, bOk).InnerException)
            Assert.False(bOk)
            Assert.Equal({"No hay ningun servidor configurado para la comunicacion"}, d.Textos)
        End Using
        ' A wrong mode letter
        Dim r = Transferir(Servidor("X"), eTXDirection.e_Exportacion)
        ' An unknown mode letter is rejected with "Valor erroneo".
        Assert.Contains("Valor erroneo", r.Err.ToString())
        ' Nothing to export
        r = Transferir(Servidor("T"), eTXDirection.e_Exportacion)
        Assert.True(r.Ok)
        Assert.Equal({"No hay ficheros a exportar"}, r.Mensajes)
        ' A server that refuses the login
        FicherosDeVenta()
        Using srv As New FtpServer()
            ' The server allows only anonymous logins, so "nobody" is refused with a 530 reply,
            ' which appears in the messages.
            r = Transferir(Servidor("T", usuario:="nobody"), eTXDirection.e_Exportacion)
            Assert.Equal("Transferencia con error", r.Info)
            Assert.Contains(r.Mensajes, Function(m) m.Contains("530"))
            Assert.False(r.Cierre)
        End Using
    End Sub
End Class
