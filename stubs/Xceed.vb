' Stand-in for the Xceed Zip for .NET Compact Framework library (Xceed.Zip, Xceed.FileSystem,
' Xceed.Compression), which no package registry serves. Only the members frmTXFiles calls,
' written from those calls, on System.IO.Compression. Licenser.LicenseKey is a plain setting:
' no licence is checked.
Imports System.IO
Imports System.IO.Compression

Namespace Xceed.Compression
    Public Enum CompressionLevel
        Highest = 9
    End Enum

    Public Enum CompressionMethod
        Deflated = 8
    End Enum
End Namespace

Namespace Xceed.FileSystem
    ''' <summary>A file or a folder, on disk or inside a zip archive.</summary>
    Public MustInherit Class FileSystemItem
        Public MustOverride Property Name() As String

        ''' <summary>Copies this item into the folder; returns the new item.</summary>
        Public Function CopyTo(ByVal destFolder As AbstractFolder, ByVal replaceExistingFiles As Boolean) As FileSystemItem
            ' Only files are copied in this stub: a folder fails the cast to AbstractFile and
            ' throws, whereas Xceed's CopyTo also copies a folder with its contents.
            Return destFolder.AddFile(CType(Me, AbstractFile), replaceExistingFiles)
        End Function

        ''' <summary>Copies this item into the folder and deletes it here; returns the new item.</summary>
        Public Function MoveTo(ByVal destFolder As AbstractFolder, ByVal replaceExistingFiles As Boolean) As FileSystemItem
            Dim objNew As FileSystemItem = CopyTo(destFolder, replaceExistingFiles)
            Delete()
            Return objNew
        End Function

        Public MustOverride Sub Delete()
    End Class

    Public MustInherit Class AbstractFile
        Inherits FileSystemItem

        Public MustOverride ReadOnly Property Size() As Long
        Public MustOverride Function OpenRead() As Stream
    End Class

    Public MustInherit Class AbstractFolder
        Inherits FileSystemItem

        Public MustOverride Function CreateFile(ByVal fileName As String, ByVal overwrite As Boolean) As AbstractFile

        ''' <summary>All the files of the folder; the filters are not applied (frmTXFiles passes none).</summary>
        Public MustOverride Function GetFiles(ByVal recursive As Boolean, ByVal ParamArray filters() As Object) As AbstractFile()

        ''' <summary>Writes a copy of the file into this folder under the file's name.</summary>
        Public MustOverride Function AddFile(ByVal objFile As AbstractFile, ByVal overwrite As Boolean) As AbstractFile
    End Class

    Public Class DiskFile
        Inherits AbstractFile

        Private m_strPath As String

        Public Sub New(ByVal fullName As String)
            m_strPath = fullName
        End Sub

        Public ReadOnly Property FullName() As String
            Get
                Return m_strPath
            End Get
        End Property

        Public Overrides Property Name() As String
            Get
                Return Path.GetFileName(m_strPath)
            End Get
            Set(ByVal value As String)
                Dim strNew As String = Path.Combine(Path.GetDirectoryName(m_strPath), value)
                File.Move(m_strPath, strNew)
                m_strPath = strNew
            End Set
        End Property

        Public Overrides ReadOnly Property Size() As Long
            Get
                Return New FileInfo(m_strPath).Length
            End Get
        End Property

        Public Overrides Function OpenRead() As Stream
            Return New FileStream(m_strPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        End Function

        Public Overrides Sub Delete()
            File.Delete(m_strPath)
        End Sub
    End Class

    Public Class DiskFolder
        Inherits AbstractFolder

        Private m_strPath As String

        Public Sub New(ByVal fullName As String)
            m_strPath = fullName
        End Sub

        Public Overrides Property Name() As String
            Get
                Return Path.GetFileName(m_strPath.TrimEnd(Path.DirectorySeparatorChar, "\"c))
            End Get
            Set(ByVal value As String)
                Throw New NotSupportedException()
            End Set
        End Property

        Public Overrides Function CreateFile(ByVal fileName As String, ByVal overwrite As Boolean) As AbstractFile
            Dim strPath As String = Path.Combine(m_strPath, fileName)
            Directory.CreateDirectory(m_strPath)
            Using fs As New FileStream(strPath, If(overwrite, FileMode.Create, FileMode.CreateNew))
            End Using
            Return New DiskFile(strPath)
        End Function

        Public Overrides Function GetFiles(ByVal recursive As Boolean, ByVal ParamArray filters() As Object) As AbstractFile()
            Dim lista As New List(Of AbstractFile)
            For Each strFile As String In Directory.GetFiles(m_strPath, "*", If(recursive, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
                lista.Add(New DiskFile(strFile))
            Next
            Return lista.ToArray()
        End Function

        Public Overrides Function AddFile(ByVal objFile As AbstractFile, ByVal overwrite As Boolean) As AbstractFile
            Dim strPath As String = Path.Combine(m_strPath, objFile.Name)
            Directory.CreateDirectory(m_strPath)
            Using sIn As Stream = objFile.OpenRead(), sOut As New FileStream(strPath, If(overwrite, FileMode.Create, FileMode.CreateNew))
                sIn.CopyTo(sOut)
            End Using
            Return New DiskFile(strPath)
        End Function

        Public Overrides Sub Delete()
            Directory.Delete(m_strPath, True)
        End Sub
    End Class
End Namespace

Namespace Xceed.Zip
    Public Class Licenser
        Private Shared m_strLicenseKey As String

        Public Shared Property LicenseKey() As String
            Get
                Return m_strLicenseKey
            End Get
            Set(ByVal value As String)
                m_strLicenseKey = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A zip archive kept in a file. Between BeginUpdate and EndUpdate the archive stays open
    ''' and is written once at EndUpdate; otherwise each change is written at once.
    ''' </summary>
    Public Class ZipArchive
        Inherits Xceed.FileSystem.AbstractFolder

        Private m_objFile As Xceed.FileSystem.AbstractFile
        Private m_zip As System.IO.Compression.ZipArchive
        Private m_iUpdates As Integer

        ' Settings frmTXFiles makes; AddFile always deflates at the optimal level and never spans.
        Public Property DefaultCompressionLevel As Xceed.Compression.CompressionLevel
        Public Property DefaultCompressionMethod As Xceed.Compression.CompressionMethod
        Public Property AllowSpanning As Boolean

        Public Sub New(ByVal zipFile As Xceed.FileSystem.AbstractFile)
            m_objFile = zipFile
        End Sub

        ''' <summary>
        ''' Only a DiskFile can back the archive in this stub: any other AbstractFile makes this
        ''' cast throw, whereas Xceed's ZipArchive reads and writes its data through any
        ''' AbstractFile.
        ''' </summary>
        Private ReadOnly Property RutaZip() As String
            Get
                Return CType(m_objFile, Xceed.FileSystem.DiskFile).FullName
            End Get
        End Property

        Public Overrides Property Name() As String
            Get
                Return m_objFile.Name
            End Get
            Set(ByVal value As String)
                m_objFile.Name = value
            End Set
        End Property

        Public Sub BeginUpdate()
            If m_iUpdates = 0 Then m_zip = Abrir()
            m_iUpdates += 1
        End Sub

        Public Sub EndUpdate()
            m_iUpdates -= 1
            If m_iUpdates = 0 Then
                m_zip.Dispose()
                m_zip = Nothing
            End If
        End Sub

        Private Function Abrir() As System.IO.Compression.ZipArchive
            Dim fs As New FileStream(RutaZip, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            Return New System.IO.Compression.ZipArchive(fs, ZipArchiveMode.Update)
        End Function

        ''' <summary>Runs the action on the open archive (opening and writing it when not updating).</summary>
        Friend Function Usar(Of T)(ByVal accion As Func(Of System.IO.Compression.ZipArchive, T)) As T
            If m_zip IsNot Nothing Then Return accion(m_zip)
            Using zip As System.IO.Compression.ZipArchive = Abrir()
                Return accion(zip)
            End Using
        End Function

        Public Overrides Function CreateFile(ByVal fileName As String, ByVal overwrite As Boolean) As Xceed.FileSystem.AbstractFile
            Usar(Function(zip)
                     Dim eOld As ZipArchiveEntry = zip.GetEntry(fileName)
                     If eOld IsNot Nothing Then
                         If Not overwrite Then Throw New IOException("El fichero ya existe en el zip: " & fileName)
                         eOld.Delete()
                     End If
                     zip.CreateEntry(fileName)
                     Return True
                 End Function)
            Return New ZippedFile(Me, fileName)
        End Function

        Public Overrides Function GetFiles(ByVal recursive As Boolean, ByVal ParamArray filters() As Object) As Xceed.FileSystem.AbstractFile()
            Return Usar(Function(zip)
                            Dim lista As New List(Of Xceed.FileSystem.AbstractFile)
                            For Each e As ZipArchiveEntry In zip.Entries
                                If e.Name.Length = 0 Then Continue For
                                If Not recursive AndAlso e.FullName.Contains("/") Then Continue For
                                lista.Add(New ZippedFile(Me, e.FullName))
                            Next
                            Return lista.ToArray()
                        End Function)
        End Function

        Public Overrides Function AddFile(ByVal objFile As Xceed.FileSystem.AbstractFile, ByVal overwrite As Boolean) As Xceed.FileSystem.AbstractFile
            Dim strName As String = objFile.Name
            Usar(Function(zip)
                     Dim eOld As ZipArchiveEntry = zip.GetEntry(strName)
                     If eOld IsNot Nothing Then
                         If Not overwrite Then Throw New IOException("El fichero ya existe en el zip: " & strName)
                         eOld.Delete()
                     End If
                     Using sOut As Stream = zip.CreateEntry(strName, System.IO.Compression.CompressionLevel.Optimal).Open(), sIn As Stream = objFile.OpenRead()
                         sIn.CopyTo(sOut)
                     End Using
                     Return True
                 End Function)
            Return New ZippedFile(Me, strName)
        End Function

        Public Overrides Sub Delete()
            m_objFile.Delete()
        End Sub
    End Class

    ''' <summary>An entry of a ZipArchive.</summary>
    Public Class ZippedFile
        Inherits Xceed.FileSystem.AbstractFile

        Private m_objArchivo As ZipArchive
        Private m_strFullName As String

        Friend Sub New(ByVal objArchivo As ZipArchive, ByVal strFullName As String)
            m_objArchivo = objArchivo
            m_strFullName = strFullName
        End Sub

        ''' <summary>The entry's name; setting it renames the entry inside the archive.</summary>
        Public Overrides Property Name() As String
            Get
                Return m_strFullName.Substring(m_strFullName.LastIndexOf("/"c) + 1)
            End Get
            Set(ByVal value As String)
                Dim strNew As String = m_strFullName.Substring(0, m_strFullName.LastIndexOf("/"c) + 1) & value
                If strNew = m_strFullName Then Return
                m_objArchivo.Usar(Function(zip)
                                      Dim eOld As ZipArchiveEntry = zip.GetEntry(m_strFullName)
                                      Dim eDup As ZipArchiveEntry = zip.GetEntry(strNew)
                                      If eDup IsNot Nothing Then eDup.Delete()
                                      Using sIn As Stream = eOld.Open(), sOut As Stream = zip.CreateEntry(strNew).Open()
                                          sIn.CopyTo(sOut)
                                      End Using
                                      eOld.Delete()
                                      Return True
                                  End Function)
                m_strFullName = strNew
            End Set
        End Property

        Public Overrides ReadOnly Property Size() As Long
            Get
                Return m_objArchivo.Usar(Function(zip) zip.GetEntry(m_strFullName).Length)
            End Get
        End Property

        Public Overrides Function OpenRead() As Stream
            Return m_objArchivo.Usar(Function(zip)
                                         Dim ms As New MemoryStream()
                                         Using s As Stream = zip.GetEntry(m_strFullName).Open()
                                             s.CopyTo(ms)
                                         End Using
                                         ms.Position = 0
                                         Return CType(ms, Stream)
                                     End Function)
        End Function

        Public Overrides Sub Delete()
            m_objArchivo.Usar(Function(zip)
                                  zip.GetEntry(m_strFullName).Delete()
                                  Return True
                              End Function)
        End Sub
    End Class
End Namespace
