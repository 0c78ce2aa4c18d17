' Keeps a small fixed-width file of tax rates, where each record holds a one-character code and
' two decimal rates, IVA_IGIC and RE. The constructor lays out the column offsets, builds a
' clustered index and a search object on the code column, and writes default rows when the file
' does not exist yet. Lookups by code use a binary search, which works because rows are inserted
' in code order. Callers either open the file themselves or let the lookup open and close it.
Imports PocketPC.Intersoft.Errors

Namespace Intersoft.Database.Tablas.Configuracion
Public Class CIVAData
    Inherits CFileTable

    ''' <summary>
    ''' Search descriptor on the code column. Inicializado and BuscarPorCodigo both set its Valor
    ''' before each use, so it keeps the last code searched.
    ''' </summary>
    Protected m_BusquedaCodigo As Intersoft.Database.Busqueda.CBusquedaCampo

    Protected Shared m_ExtensionFichero As String = "CFG"
    Protected Shared m_NombreFichero As String = "IVA"

    Public Overloads Shared ReadOnly Property Directorio() As String
        Get
            Return (CTablasConfiguracion.Dir())
        End Get
    End Property
    Public Overloads Shared ReadOnly Property NombreFichero() As String
        Get
            Return (PocketPC.Intersoft.Preventa.Config.CConfigDir.NombreFichero(m_NombreFichero, False))
        End Get
    End Property

    '// ------------------------------------------------------------------------
    '// Enumerado que identifica a los campos del fichero de configuracion
    '// ------------------------------------------------------------------------
    Public Enum CampoIndex
        c_CODIGO = 0
        c_IVA_IGIC
        c_RE
    End Enum

    Public Sub New()
        MyBase.New(Directorio, NombreFichero, m_ExtensionFichero, False)

        Dim Err As CErrorDesc = New CErrorDesc

        Dim pos As Integer = 0
        ReDim m_Columnas(3)

        ' Construcción de metadatos de la tabla fisica.
        m_Columnas(0) = New CFileColumn(CampoIndex.c_CODIGO, pos, 1, DbType.String, True)
        ' Offsets add up field by field: the code takes byte 0, the first rate takes bytes 1 to 8,
        ' and the second rate starts at byte 9.
        pos += 1
        m_Columnas(1) = New CFileColumn(CampoIndex.c_IVA_IGIC, pos, 8, DbType.Decimal, True)
        pos += 8
        m_Columnas(2) = New CFileColumn(CampoIndex.c_RE, pos, 8, DbType.Decimal, True)
        TamanoRegistro(m_TamanoReg)


        ' Definición de índice clusterizado
        ReDim m_DBIndex(1)
        m_DBIndex(0) = New CClusteredIndex(Me)
        ' The search compares against column 0, so sorting and lookups are always by code.
        m_BusquedaCodigo = New Intersoft.Database.Busqueda.CBusquedaCampo(m_Columnas(0))

        ' Seeding runs only when the file is missing, so rates already stored are never
        ' overwritten. A constructor cannot return an error, so a failed seed becomes an
        ' exception.
        If (Not System.IO.File.Exists(Me.Ruta)) Then
            Err = Me.Inicializado()
            If (Err.IsError) Then
                Throw New Exception(Err.ToString)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Opens or creates the file and inserts five default rows in ascending code order through
    ''' InsertarOrdenado. On any failed step it closes the file and returns that error. The Finally
    ''' block closes the file on every path.
    ''' </summary>
    Public Function Inicializado() As IErrorDesc
        Dim Err As CErrorDesc = New CErrorDesc
        Dim strFuncion As String = GetType(CContadorData).Name & "::Inicializado()"
        Dim dr As CFileRow

        Try
            Err = Me.AbrirFichero(True, System.IO.FileMode.OpenOrCreate)
            If Err.IsError Then Return Err

            Err = Me.CrearFileRow(dr)
            If Err.IsError Then
                Me.CerrarFichero()
                Return Err
            End If

            ' Primer registro
            dr(CampoIndex.c_CODIGO) = "1"
            dr(CampoIndex.c_IVA_IGIC) = 4D
            dr(CampoIndex.c_RE) = 0.5D
            ' The search value must match the row's code so the ordered insert can find where the
            ' row goes. The same dr is reused for each row.
            m_BusquedaCodigo.Valor = dr(CampoIndex.c_CODIGO)
            Err = Me.InsertarOrdenado(dr, m_BusquedaCodigo)
            If Err.IsError Then
                Me.CerrarFichero()
                Return Err
            End If
            dr(CampoIndex.c_CODIGO) = "2"
            dr(CampoIndex.c_IVA_IGIC) = 7D
            dr(CampoIndex.c_RE) = 1D
            m_BusquedaCodigo.Valor = dr(CampoIndex.c_CODIGO)
            Err = Me.InsertarOrdenado(dr, m_BusquedaCodigo)
            If Err.IsError Then
                Me.CerrarFichero()
                Return Err
            End If
            dr(CampoIndex.c_CODIGO) = "3"
            dr(CampoIndex.c_IVA_IGIC) = 16D
            dr(CampoIndex.c_RE) = 4D
            m_BusquedaCodigo.Valor = dr(CampoIndex.c_CODIGO)
            Err = Me.InsertarOrdenado(dr, m_BusquedaCodigo)
            If Err.IsError Then
                Me.CerrarFichero()
                Return Err
            End If
            ' Codes 4 and 5 both store zero for both rates.
            dr(CampoIndex.c_CODIGO) = "4"             ' Excento
            dr(CampoIndex.c_IVA_IGIC) = 0D
            dr(CampoIndex.c_RE) = 0D
            m_BusquedaCodigo.Valor = dr(CampoIndex.c_CODIGO)
            Err = Me.InsertarOrdenado(dr, m_BusquedaCodigo)
            If Err.IsError Then
                Me.CerrarFichero()
                Return Err
            End If
            dr(CampoIndex.c_CODIGO) = "5"             ' Excento
            dr(CampoIndex.c_IVA_IGIC) = 0D
            dr(CampoIndex.c_RE) = 0D
            m_BusquedaCodigo.Valor = dr(CampoIndex.c_CODIGO)
            Err = Me.InsertarOrdenado(dr, m_BusquedaCodigo)
            If Err.IsError Then
                Me.CerrarFichero()
                Return Err
            End If

        Catch ex As Exception
            ' Exceptions are not rethrown. They are returned in Err, so callers must check
            ' IsError.
            Err.Publish(ex, strFuncion)
        Finally
            Me.CerrarFichero()
        End Try
        Return Err
    End Function


    ''' <summary>
    ''' When bAbrirFichero is False, the file must already be open. For example, with the default
    ''' data, Codigo "3" fills dr with 16 and 4.
    ''' </summary>
    Public Function BuscarPorCodigo(ByVal Codigo As String, ByRef dr As CFileRow, Optional ByVal bAbrirFichero As Boolean = False) As IErrorDesc
        Dim Err As New CErrorDesc

        Dim strFuncion As String
        strFuncion = "CConfigData::BuscarPorCodigo('" & Codigo & "')"

        Try
            If bAbrirFichero Then
                Err = Me.AbrirFichero(True, System.IO.FileMode.OpenOrCreate)
                If Err.IsError Then Return Err
            End If

            m_BusquedaCodigo.Valor = Codigo
            ' The returned error reports whether the search found the code. dr is filled only
            ' through this call.
            Err = BusquedaDicotomica(m_BusquedaCodigo, dr)
        Catch ex As Exception
            Err.Publish(ex, strFuncion)
        Finally
            If bAbrirFichero Then CerrarFichero()
        End Try
        Return Err
    End Function

    ' Objeto para realizar la búsqueda dicotómica
    Public ReadOnly Property ObjetoBusquedaDicotomica() As PocketPC.Intersoft.Database.Busqueda.CBusquedaCampo
        Get
            ' Returns the shared search object, so a caller that changes its Valor changes the
            ' state this class's own searches use.
            Return (m_BusquedaCodigo)
        End Get
    End Property

End Class
End Namespace
