Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Busqueda
Imports PocketPC.Intersoft.Preventa.Config

Namespace Intersoft.Database.Tablas.Configuracion

    ''' <summary>
    ''' The salesman (agent) of the device: a fixed-width table beside EMP.CFG in the program's
    ''' folder, seeded with agent 001 when missing. The start loads the row into Agente; the
    ''' shared accessors read it. Record: code 0-2 (3), name 3-32 (30).
    ''' </summary>
    Public Class CAgenteData
        Inherits CFileTable

        ''' <summary>
        ''' Each value is the slot of its column in m_Columnas, so a row's Value(c_CODIGO) and
        ''' Value(c_NOMBRE) read the code and name fields.
        ''' </summary>
        Public Enum CampoIndex
            c_CODIGO = 0
            c_NOMBRE
        End Enum

#Region "Propiedades y Metodos de clase compartida"

        ''' <summary>
        ''' Stays Nothing until a caller assigns Agente; CodigoAgente, AddCodigoToFileName and
        ''' EsFicheroDeAgente all read it, so the row must be loaded before any of them is called.
        ''' </summary>
        Private Shared m_drAgente As CFileRow

        Public Shared Property Agente() As CFileRow
            Get
                Return m_drAgente
            End Get
            Set(ByVal Value As CFileRow)
                m_drAgente = Value
            End Set
        End Property

        Public Shared ReadOnly Property CodigoAgente() As String
            Get
                ' Trim removes the fixed-width padding: a stored code "7  " comes back as "7",
                ' which the file-name helpers then pad on the left to "007".
                Return CStr(m_drAgente.Value(CampoIndex.c_CODIGO)).Trim
            End Get
        End Property

        ''' <summary>
        ''' Puts the agent code, padded to three with zeros, after the first five characters:
        ''' "VEN01.DES" for agent "7" becomes "VEN01007.DES".
        ''' </summary>
        Public Shared Sub AddCodigoToFileName(ByRef NombreFichero As String)
            ' The name needs at least five characters, or Substring throws; nothing here catches
            ' that, so the exception reaches the caller.
            NombreFichero = NombreFichero.Substring(0, 5) & CodigoAgente.PadLeft(3, "0"c) & NombreFichero.Substring(5)
        End Sub

        ''' <summary>
        ''' True when characters 5 to 7 of the name are this agent's code padded to three.
        ''' </summary>
        Public Shared Function EsFicheroDeAgente(ByVal NombreFichero As String, ByRef bEsDeAgente As Boolean) As IErrorDesc
            Dim Err As New CErrorDesc
            Try
                ' AndAlso skips the Substring when the name is shorter than eight characters, so
                ' such names give False; any exception, such as one from reading the agent code,
                ' is published into Err and leaves bEsDeAgente unchanged.
                bEsDeAgente = NombreFichero.Length >= 8 AndAlso _
                    NombreFichero.Substring(5, 3) = CodigoAgente.PadLeft(3, "0"c)
            Catch ex As Exception
                Err.Publish(ex, "CAgenteData::EsFicheroDeAgente('" & NombreFichero & "')")
            End Try
            Return Err
        End Function

        Public Shared ReadOnly Property Directorio() As String
            Get
                Return CConfigDir.GetDirectorio(CConfigDir.eCodDir.c_DIR_APP)
            End Get
        End Property

#End Region

        Protected m_BusquedaCodigo As CBusquedaCampo
        Protected Shared m_ExtensionFichero As String = "CFG"
        ''' <summary>
        ''' Together with m_ExtensionFichero this names the table file AGE.CFG in Directorio.
        ''' </summary>
        Protected Shared m_NombreFichero As String = "AGE"

        Public Sub New()
            MyBase.New(Directorio, m_NombreFichero, m_ExtensionFichero, False)
            Dim Err As New CErrorDesc

            ReDim m_Columnas(2)
            ' The code starts at offset 0 and is 3 characters wide; the name starts at offset 3
            ' and is 30 wide, so the record is 33 characters.
            m_Columnas(CampoIndex.c_CODIGO) = New CFileColumn(CampoIndex.c_CODIGO, 0, 3, DbType.String, True, "001", CFileColumn.eAlineacion.Izquierda)
            m_Columnas(CampoIndex.c_NOMBRE) = New CFileColumn(CampoIndex.c_NOMBRE, 3, 30, DbType.String, False, "", CFileColumn.eAlineacion.Izquierda)
            Me.TamanoRegistro(m_TamanoReg)

            ReDim m_DBIndex(1)
            ' The clustered index keeps the table sorted by its code.
            m_DBIndex(CFileIndexBase.eTipoIndice.Clusterizado) = New CClusteredIndex(Me)

            ' Inicializado reuses this search object, so it must exist before the file check below
            ' calls it.
            m_BusquedaCodigo = New CBusquedaCampo(m_Columnas(CampoIndex.c_CODIGO))

            ' The table is seeded only on first use; if seeding fails, the error text is thrown
            ' from the constructor.
            If Not System.IO.File.Exists(Me.Ruta) Then
                Err = Inicializado()
                If Err.IsError Then Throw New Exception(Err.ToString)
            End If
        End Sub

        ''' <summary>
        ''' Writes the single default agent, code 001.
        ''' </summary>
        Public Function Inicializado() As IErrorDesc
            Dim dr As CFileRow
            Dim Err As New CErrorDesc
            Const c_Me As String = "CAgenteData::Inicializado()"
            Try
                ' OpenOrCreate creates the missing file before the default row is written.
                Err = AbrirFichero(True, System.IO.FileMode.OpenOrCreate)
                If Err.IsError Then Return Err
                Err = CrearFileRow(dr)
                If Err.IsError Then Return Err
                dr.Value(CampoIndex.c_CODIGO) = "001"
                dr.Value(CampoIndex.c_NOMBRE) = "Agente1"
                ' Setting the search value to the row's key lets InsertarOrdenado place the row by
                ' its code.
                m_BusquedaCodigo.Valor = dr.Value(CampoIndex.c_CODIGO)
                Err = InsertarOrdenado(dr, m_BusquedaCodigo, False)
            Catch ex As Exception
                Err.Publish(ex, c_Me)
            Finally
                ' The file is closed on every path, including the early returns and exceptions.
                Me.CerrarFichero()
            End Try
            Return Err
        End Function

    End Class

End Namespace
