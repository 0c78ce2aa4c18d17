Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Tablas.Configuracion

''' <summary>Tabla de columnas de un carácter: da filas libres para la empresa y el agente.</summary>
Friend Class TablaLibre
    Inherits CFileTable
    ''' <summary>
    ''' Declares n columns, each built as CFileColumn(i, i, 1) from its own index, then sets the
    ''' record size from m_TamanoReg, so rows of this table carry n values in index order.
    ''' </summary>
    Public Sub New(ByVal n As Integer)
        MyBase.New("", "libre", "tmp", False)
        ReDim m_Columnas(n - 1)
        For i As Integer = 0 To n - 1
            m_Columnas(i) = New CFileColumn(i, i, 1)
        Next
        TamanoRegistro(m_TamanoReg)
    End Sub
    ''' <summary>
    ''' Values fill columns 0, 1, 2 … in the order passed, so callers pass at most as many values as
    ''' the table has columns.
    ''' </summary>
    Public Function Fila(ByVal ParamArray valores() As Object) As CFileRow
        Dim dr As CFileRow = Nothing
        CrearFileRow(dr)
        For i As Integer = 0 To valores.Length - 1
            dr(i) = valores(i)
        Next
        Return dr
    End Function
End Class

''' <summary>Carpetas de datos propias bajo una raíz temporal, empresa 01 y agente 7.</summary>
Public MustInherit Class EntornoTablas
    Implements IDisposable
    Protected ReadOnly Raiz As String

    Protected Sub New()
        ' A new GUID folder per instance keeps tests from sharing files, and the trailing slash
        ' lets later code append folder names by plain concatenation, as in Raiz & "Datos/".
        Raiz = Path.Combine(Path.GetTempPath(), "hb" & Guid.NewGuid.ToString("N")) & "/"
        For Each s As String In New String() {"Config", "Datos", "Temp", "Venta", "VentaBackup", "Firma", "Imagenes", "Informes", "Varios"}
            Directory.CreateDirectory(Raiz & s)
        Next
        ' The company row's thirteenth value is Raiz, and the transfer tests then find the
        ' program's files under that folder; the agent row holds code "7", which appears as "007"
        ' in remote names.
        CEmpresaData.Empresa = New TablaLibre(13).Fila("01", "Prueba", 2, 2, "N", "S", Raiz)
        CAgenteData.Agente = New TablaLibre(2).Fila("7", "Agente")
    End Sub

    ''' <summary>Fichero de importación: cada trozo es (posición, texto), con relleno y CRLF.</summary>
    Protected Sub Importar(ByVal Fichero As String, ByVal Ancho As Integer, ByVal ParamArray Registros()() As Object)
        Dim sb As New System.Text.StringBuilder
        For Each reg As Object() In Registros
            Dim linea As New System.Text.StringBuilder(New String(" "c, Ancho))
            For i As Integer = 0 To reg.Length - 1 Step 2
                ' Each (position, text) pair overwrites the spaces at that position with the text,
                ' keeping the line's width: (3, "AB") in a width of 6 gives "   AB ".
                linea.Remove(CInt(reg(i)), CStr(reg(i + 1)).Length).Insert(CInt(reg(i)), CStr(reg(i + 1)))
            Next
            sb.Append(linea.ToString).Append(vbCrLf)
        Next
        File.WriteAllText(Raiz & "Datos/" & Fichero, sb.ToString, System.Text.Encoding.GetEncoding(28591))
    End Sub

    Protected Shared Sub Ok(ByVal e As IErrorDesc)
        ' Casts to CErrorDesc to read IsError, and uses the error's own text as the failure
        ' message.
        Assert.False(CType(e, CErrorDesc).IsError, e.ToString)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The shared rows are cleared before the folder is deleted, so the next test does not see
        ' this instance's company or agent.
        CEmpresaData.Empresa = Nothing
        CAgenteData.Agente = Nothing
        Directory.Delete(Raiz, True)
    End Sub
End Class
