Imports System.Windows.Forms
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Tablas.Configuracion
Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.RAS

''' <summary>
''' Classes in the "Global" collection run one at a time under xUnit, which these tests need because
''' they share the phonebook, the .CFG files and the static company and agent rows.
''' </summary>
<Collection("Global")>
Public Class RasTests
    Private Shared ReadOnly Agenda As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "rasphone.txt")

    Private Shared Sub CrearEntradas()
        ' Starting from no phonebook file leaves the two created entries as the only ones, in
        ' creation order.
        File.Delete(Agenda)
        For Each e As String() In {New String() {"Movistar", "ana", "DOM", "900100200", "91", "Modem GSM"},
                                   New String() {"Vodafone", "luis", "", "900300400", "93", "Modem USB"}}
            ' The arguments are name, user, password "clave", domain, country code 34, phone, area
            ' code, device and an empty last value; the second entry's domain is empty.
            Dim err As CErrorDesc = CRASCom.CreateRasEntry(e(0), e(1), "clave", e(2), 34, e(3), e(4), e(5), "")
            Assert.False(err.IsError)
        Next
    End Sub

    <Fact>
    Public Sub CRASComWorksOverThePhonebook()
        CrearEntradas()
        Try
            Dim s, u, p, dom, tel, area, dev, res As String
            Dim pais As Integer
            ' Entry names come back joined by "\" in the order they were created.
            CRASCom.GetConnectionsEntries(s)
            Assert.Equal("Movistar\Vodafone", s)
            Dim err As CErrorDesc = CRASCom.GetRasData("Vodafone", u, p, dom, pais, tel, area, dev, res)
            ' The country code is compared as text, and the second entry's empty domain comes back
            ' empty.
            Assert.Equal({"luis", "clave", "", "34", "900300400", "93", "Modem USB"}, {u, p, dom, pais.ToString(), tel, area, dev})
            CRASCom.GetDevices(s)
            Assert.Equal("Modem GSM\Modem USB", s)

            Using ras As New CRASCom
                ' Both dials succeed, yet only the first entry is listed as connected afterwards.
                err = ras.Dial("Movistar")
                Assert.False(err.IsError)
                err = ras.Dial("Vodafone")
                Assert.False(err.IsError)
                Dim lista() As String
                CRASCom.GetConnections(s)
                ' The string and array overloads both report the same active connection.
                CRASCom.GetConnections(lista)
                Assert.Equal("Movistar", s)
                Assert.Equal("Movistar", lista(0))
                err = ras.HangUp()
                Assert.False(err.IsError)
                CRASCom.GetConnections(s)
                Assert.Equal("", s)
                ' Dialing a name that has no entry returns the error's name as the error text,
                ' padded, so it is trimmed before comparing.
                err = ras.Dial("Orange")
                Assert.Equal("ERROR_CANNOT_FIND_PHONEBOOK_ENTRY", err.ToString().Trim())
            End Using

            ' After the deletion, only the remaining entry is listed.
            err = CRASCom.DeleteEntry("Movistar")
            Assert.False(err.IsError)
            CRASCom.GetConnectionsEntries(s)
            Assert.Equal("Vodafone", s)
        Finally
            ' The phonebook is removed even when an assertion fails.
            File.Delete(Agenda)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one server row per argument, with codes "001", "002" …; column 8 holds the RAS entry
    ''' name, column 6 is "T" and column 7 is 30.
    ''' </summary>
    Private Shared Sub EscribirServidores(ByVal ParamArray ras() As String)
        Dim t As New CServidorFTPData
        t.AbrirFichero(True, FileMode.OpenOrCreate)
        For i As Integer = 0 To ras.Length - 1
            Dim dr As CFileRow
            t.CrearFileRow(dr)
            dr.Value(0) = (i + 1).ToString("000")
            dr.Value(1) = "Central " & i
            dr.Value(2) = "127.0.0.1"
            dr.Value(3) = 2121
            dr.Value(6) = "T"
            dr.Value(7) = 30
            dr.Value(8) = ras(i)
            t.AgregarAlFinal(dr)
        Next
        t.CerrarFichero()
        t.Dispose()
    End Sub

    Private Shared Function EntradaGuardada() As String
        Dim drs As CFileRows
        CServidorFTPData.BuscarServidores(drs)
        ' Column 8 of the first stored server is the saved RAS entry; Trim removes the fixed-width
        ' padding.
        Return CStr(drs.Item(0).Value(8)).Trim()
    End Function

    ''' <summary>
    ''' The combo text is followed by the seven text boxes joined with "|", the shape of the
    ''' expected strings in the test below.
    ''' </summary>
    Private Shared Function Datos(ByVal f As Form) As String
        Dim cmb As ComboBox = CType(Entorno.Campo(f, "cmbConexionesRAS"), ComboBox)
        Dim r As String = cmb.Text
        For Each t As String In {"txtServidorFTP", "txtUsuario", "txtDominio", "txtTelefono", "txtCountryCode", "txtAreaCode", "txtDispositivo"}
            r &= "|" & CType(Entorno.Campo(f, t), TextBox).Text
        Next
        Return r
    End Function

    ''' <summary>Conexión RAS from the main menu; the handler gets each screen that opens.</summary>
    Private Shared Sub AbrirConexionRas(ByVal handler As Func(Of Form, Boolean))
        ' Dialogs passes each screen opened by the menu click to the handler, and the main window
        ' is closed once the click returns.
        Using principal As New frmPrincipal, d As New Dialogs(handler)
            principal.Show()
            CType(Entorno.Campo(principal, "mnuConexionRAS"), MenuItem).PerformClick()
            principal.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ConexionRasShowsTheEntriesAndStoresTheChosenOne()
        CrearEntradas()
        ' Preparar(True) seeds EMP.CFG, starts the program and returns the temporary data root
        ' that Limpiar removes.
        Dim raiz As String = Entorno.Preparar(True)
        Try
            EscribirServidores("Vodafone")
            Dim vistos As New List(Of String)
            ' The screen runs twice over the same stored server, cancelled first and then
            ' accepted.
            For Each boton As String In {"mnuCancelar", "mnuAceptar"}
                AbrirConexionRas(Function(f As Form)
                                     If Not TypeOf f Is frmMantConexionRas Then Return False
                                     Dim cmb As ComboBox = CType(Entorno.Campo(f, "cmbConexionesRAS"), ComboBox)
                                     vistos.Add(String.Join(",", cmb.Items.Cast(Of Object).Select(Function(o) o.ToString())))
                                     vistos.Add(Datos(f))
                                     ' Index 1 is the first real entry after "<Sin conexion>", and
                                     ' selecting it refills the fields, as the third expected
                                     ' string shows.
                                     cmb.SelectedIndex = 1
                                     vistos.Add(Datos(f))
                                     CType(Entorno.Campo(f, boton), MenuItem).PerformClick()
                                     Return True
                                 End Function)
                vistos.Add(EntradaGuardada())
            Next
            ' These four strings come from the cancel pass: the item list, the stored entry's
            ' fields, the fields after selection, and the stored entry left unchanged by Cancel.
            Assert.Equal({"<Sin conexion>,Movistar,Vodafone",
                          "Vodafone|127.0.0.1|luis||900300400|34|93|Modem USB",
                          "Movistar|127.0.0.1|ana|DOM|900100200|34|91|Modem GSM",
                          "Vodafone"}, vistos.Take(4).ToArray())
            ' Item 7 is EntradaGuardada after the accept pass, so accepting stored the selected
            ' entry.
            Assert.Equal("Movistar", vistos(7))

            ' Two servers: frmSelServidorFTP asks first; cancelling it opens nothing more.
            File.Delete(New CServidorFTPData().Ruta)
            EscribirServidores("Vodafone", "")
            Dim pantallas As New List(Of String)
            AbrirConexionRas(Function(f As Form)
                                 If TypeOf f Is frmPrincipal Then Return False
                                 pantallas.Add(f.GetType().Name)
                                 ' Every screen except the main one is cancelled and recorded, so
                                 ' a single recorded name shows that nothing opened after the
                                 ' server choice.
                                 CType(f, frmBase).CerrarForm(DialogResult.Cancel)
                                 Return True
                             End Function)
            Assert.Equal({"frmSelServidorFTP"}, pantallas.ToArray())
        Finally
            Entorno.Limpiar(raiz)
            File.Delete(Agenda)
        End Try
    End Sub
End Class
