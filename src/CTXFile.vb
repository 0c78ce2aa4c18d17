''' <summary>
''' Sentido de una transferencia con la central (se comprueba como banderas)
''' </summary>
Public Enum eTXDirection
    e_Unknouwn = 0
    e_Importacion = 1
    e_Exportacion = 2
    e_Sincronizacion = 3
End Enum

''' <summary>
''' Un fichero a transferir: el local es Dir &amp; nombre local (el origen de una exportación,
''' el destino de una importación); el otro nombre es el del servidor
''' </summary>
Public Class CTXFile
    Private m_strDir As String
    Private m_strFileNameOrigen As String
    Private m_strFileNameDestino As String
    Private m_Direccion As eTXDirection

    Public Sub New(ByVal strDir As String, ByVal strFileNameOrigen As String, ByVal strFileNameDestino As String, ByVal Direccion As eTXDirection)
        m_strDir = strDir
        m_strFileNameOrigen = strFileNameOrigen
        m_strFileNameDestino = strFileNameDestino
        m_Direccion = Direccion
    End Sub

    ''' <summary>El texto que muestra la lista de la pantalla para el nombre dado</summary>
    Default Public ReadOnly Property Item(ByVal strNombre As String) As String
        Get
            Return strNombre
        End Get
    End Property

    Public ReadOnly Property Direcion() As eTXDirection
        Get
            Return m_Direccion
        End Get
    End Property

    Public ReadOnly Property Dir() As String
        Get
            Return m_strDir
        End Get
    End Property

    Public ReadOnly Property FileNameOrigen() As String
        Get
            Return m_strFileNameOrigen
        End Get
    End Property

    Public ReadOnly Property FileNameDestino() As String
        Get
            Return m_strFileNameDestino
        End Get
    End Property

    Public ReadOnly Property OrigenPath() As String
        Get
            If m_Direccion = eTXDirection.e_Importacion Then Return m_strFileNameOrigen
            Return m_strDir & m_strFileNameOrigen
        End Get
    End Property

    Public ReadOnly Property DestinoPath() As String
        Get
            If m_Direccion = eTXDirection.e_Importacion Then Return m_strDir & m_strFileNameDestino
            Return m_strFileNameDestino
        End Get
    End Property

    ''' <summary>
    ''' Registros (líneas) del fichero local; 0 si no existe
    ''' </summary>
    Public Function NumRegistros(ByVal bLocal As Boolean) As Integer
        Dim strPath As String
        Dim iNum As Integer = 0

        If m_Direccion = eTXDirection.e_Importacion Then
            strPath = DestinoPath
        Else
            strPath = OrigenPath
        End If
        If Not System.IO.File.Exists(strPath) Then Return 0
        For Each strLinea As String In System.IO.File.ReadAllLines(strPath)
            If strLinea.Length > 0 Then iNum += 1
        Next
        Return iNum
    End Function
End Class

''' <summary>
''' Lista de ficheros a transferir
''' </summary>
Public Class CTXFiles
    Inherits CollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Integer) As CTXFile
        Get
            Return CType(List(Index), CTXFile)
        End Get
    End Property

    Public Sub Agregar(ByVal objFile As CTXFile)
        List.Add(objFile)
    End Sub

    Public Sub Quitar(ByVal objFile As CTXFile)
        List.Remove(objFile)
    End Sub

    Public ReadOnly Property NumFicherosExportacion() As Integer
        Get
            Dim iNum As Integer = 0
            For Each objFile As CTXFile In List
                If objFile.Direcion = eTXDirection.e_Exportacion Then iNum += 1
            Next
            Return iNum
        End Get
    End Property

    ''' <summary>
    ''' Si hay en la lista un fichero con el mismo nombre en el servidor (FileNameDestino)
    ''' </summary>
    Public Function EstaEnLista(ByVal objFile As CTXFile) As Boolean
        For Each objItem As CTXFile In List
            If objItem.FileNameDestino.ToUpper = objFile.FileNameDestino.ToUpper Then Return True
        Next
        Return False
    End Function
End Class
