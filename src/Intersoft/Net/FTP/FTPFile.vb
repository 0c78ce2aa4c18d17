Namespace Intersoft.Net.FTP

    ''' <summary>
    ''' Una entrada del listado de un directorio del servidor FTP
    ''' </summary>
    Public Class FTPFile
        Implements IComparable

        ''' <summary>
        ''' Fields are set once by the constructor and never changed, since every exposed property
        ''' is read-only.
        ''' </summary>
        Private m_strName As String
        Private m_lSize As Long
        Private m_strOwner As String
        Private m_strGroup As String
        Private m_strPermissions As String
        Private m_dtFileDate As Date
        Private m_bIsDirectory As Boolean
        Private m_strCurrentDir As String

        ''' <summary>
        ''' Copies each argument into its field as given, with no check on any of them.
        ''' </summary>
        Public Sub New(ByVal Name As String, ByVal Size As Long, ByVal Owner As String, ByVal Group As String, ByVal Permissions As String, ByVal FileDate As Date, ByVal IsDirectory As Boolean, ByVal CurrentDir As String)
            m_strName = Name
            m_lSize = Size
            m_strOwner = Owner
            m_strGroup = Group
            m_strPermissions = Permissions
            m_dtFileDate = FileDate
            m_bIsDirectory = IsDirectory
            m_strCurrentDir = CurrentDir
        End Sub

        Public ReadOnly Property FileTitle() As String
            Get
                Return m_strName
            End Get
        End Property

        ''' <summary>La extensión sin el punto</summary>
        Public ReadOnly Property Extension() As String
            Get
                ' Path.GetExtension keeps the dot, so the first character is dropped: "datos.zip"
                ' gives ".zip" and then "zip". A name without a dot gives "", and the length test
                ' skips Substring(1), which would throw on an empty string. Case is kept as in the
                ' name.
                Dim strExt As String = System.IO.Path.GetExtension(m_strName)
                If strExt.Length > 0 Then strExt = strExt.Substring(1)
                Return strExt
            End Get
        End Property

        Public ReadOnly Property IsDirectory() As Boolean
            Get
                Return m_bIsDirectory
            End Get
        End Property

        ''' <summary>
        ''' Orders entries by name alone, with the default culture-sensitive, case-sensitive
        ''' String.Compare, so a sort mixes files and directories. The argument must be an FTPFile
        ''' or the CType throws InvalidCastException.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Return String.Compare(m_strName, CType(obj, FTPFile).FileTitle)
        End Function

    End Class

End Namespace
