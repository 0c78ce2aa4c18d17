' Holds the series values offered for size/color sales and a list that keeps them grouped by
' parent value. Each item has a code, display name, parent value, price and quantity, and is
' looked up by the parent followed by the code. The list tracks where the current parent group
' starts, so duplicate checks can scan only that group. It reports whether later groups repeat the
' first group's codes in order, and fills a combo box with the items of one parent.
Imports PocketPC.Intersoft.Database
Imports PocketPC.Intersoft.Database.Tablas

Imports PocketPC.Intersoft.Errors
Imports PocketPC.Intersoft.Database.Tablas.Articulos
Imports PocketPC.Intersoft.Database.Tablas.Configuracion

Namespace Intersoft.Preventa
Public Class SerieItem
    Protected m_Codigo As String
    Protected m_Nombre As String
    Protected m_Serie As String
    Protected m_Precio As Decimal
    Protected m_dr As CFileRow
    Protected m_Cantidad As Decimal

    Public Property Codigo() As String
        Get
            Return m_Codigo
        End Get
        Set(ByVal Value As String)
            m_Codigo = Value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return m_Nombre
        End Get
        Set(ByVal Value As String)
            m_Nombre = Value
        End Set
    End Property

    Public Property Serie() As String
        Get
            Return m_Serie
        End Get
        Set(ByVal Value As String)
            m_Serie = Value
        End Set
    End Property

    Public Property Precio() As Decimal
        Get
            Return m_Precio
        End Get
        Set(ByVal Value As Decimal)
            m_Precio = Value
        End Set
    End Property

    Public Property dr() As CFileRow
        Get
            Return m_dr
        End Get
        Set(ByVal Value As CFileRow)
            m_dr = Value
        End Set
    End Property

    Public Property Cantidad() As Decimal
        Get
            Return m_Cantidad
        End Get
        Set(ByVal Value As Decimal)
            m_Cantidad = Value
        End Set
    End Property

    ''' <summary>
    ''' This is the lookup key used by the list: the parent followed by the code with no separator,
    ''' so parent "S" with code "01" gives "S01".
    ''' </summary>
    Public ReadOnly Property FullCodigo() As String
        Get
            Return m_Serie & m_Codigo
        End Get
    End Property

    Public Sub New(ByVal Codigo As String, ByVal Nombre As String, ByVal Serie As String, ByVal Precio As Decimal)

        m_Codigo = Codigo
        m_Nombre = Nombre
        m_Serie = Serie
        m_Precio = Precio
        m_dr = Nothing
        m_Cantidad = 0

    End Sub

    ''' <summary>
    ''' Combo boxes display the item by this text, so the name is what RellenarCombo shows.
    ''' </summary>
    Public Overrides Function ToString() As String

        Return m_Nombre

    End Function

End Class

Public Class SerieItemLista
    Inherits System.Collections.CollectionBase

    ''' <summary>
    ''' These hold the start index and parent value of the current group, and the parent and size of
    ''' the first group, all maintained by Agregar.
    ''' </summary>
    Private m_UltimaSerie As String
    Private m_ultimoIndex As Integer
    Private m_PrimeraSerieStr As String
    Private m_PrimeraSerieNum As Integer
    Private m_SeriesIguales As Boolean = True
    Protected m_ValorComodin As String
    Protected m_Descripcion As String

    Public Property ValorComodin() As String
        Get
            Return m_ValorComodin
        End Get
        Set(ByVal Value As String)
            ' Stored trimmed so it matches the trimmed pieces that CTallasColores compares against
            ' it. The constructor taking a value stores it as given.
            m_ValorComodin = Value.Trim
        End Set
    End Property

    Public Property Descripcion() As String
        Get
            Return m_Descripcion
        End Get
        Set(ByVal Value As String)
            m_Descripcion = Value
        End Set
    End Property

    Public ReadOnly Property SeriesIguales() As Boolean
        Get
            Return m_SeriesIguales
        End Get
    End Property

    Public Sub New(ByVal ValorComodin As String)
        MyBase.New()
        m_ValorComodin = ValorComodin
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub Agregar(ByVal Codigo As String, ByVal Nombre As String, ByVal Serie As String, ByVal Precio As Decimal)

        Dim obj As SerieItem
        Dim i As Integer

        obj = New SerieItem(Codigo, Nombre, Serie, Precio)

        i = List.Add(obj)

        ' A new parent value, or the first item of a list (new or cleared for another model),
        ' starts a new group at this index. Visual Basic treats Nothing and "" as equal in string
        ' comparison, so items with parent "" leave the group start at 0.
        If (m_UltimaSerie <> Serie) OrElse i = 0 Then
            m_UltimaSerie = Serie
            m_ultimoIndex = i
        End If

        ' m_PrimeraSerieNum ends as the size of the first group. Each later item is compared with
        ' the item at the same place in that group. With a first group S, M, L, the fourth item is
        ' checked against index 3 Mod 3 = 0, which is S. A mismatch sets SeriesIguales to False,
        ' and only the first item of a list sets it back. A shorter later group is not detected.
        If (Count = 1) Then m_PrimeraSerieStr = Serie : m_SeriesIguales = True

        If (m_PrimeraSerieStr = Serie) Then
            m_PrimeraSerieNum = Count
        Else
            If (Codigo <> CType(List((Count - 1) Mod m_PrimeraSerieNum), SerieItem).Codigo) Then
                m_SeriesIguales = False
            End If
        End If


    End Sub

    ''' <summary>
    ''' With BuscarEnSerie the scan starts at the current group, so only the group being added to
    ''' and any later items are checked; otherwise the whole list is searched. Matching is on the
    ''' parent followed by the code.
    ''' </summary>
    Public Function Existe(ByVal Codigo As String, ByVal Serie As String, ByVal BuscarEnSerie As Boolean) As Boolean

        Dim obj As SerieItem

        If BuscarEnSerie Then
            obj = GetObject(Serie & Codigo, m_ultimoIndex)
        Else
            obj = GetObject(Serie & Codigo, 0)
        End If

        Return (Not obj Is Nothing)

    End Function


    Public Function Item(ByVal Index As Integer) As SerieItem
        'Devuelves el elemento de la lista que ocupa la posicion Index

        Return List(Index)

    End Function

    ''' <summary>
    ''' Searches the whole list for the first item with that parent and code, returning Nothing when
    ''' it is absent.
    ''' </summary>
    Public Function Item(ByVal Codigo As String, ByVal Serie As String) As SerieItem

        Dim obj As SerieItem

        obj = GetObject(Serie & Codigo, 0)

        Return obj

    End Function

    ''' <summary>
    ''' Linear scan from IndexInicio that returns the first item whose FullCodigo equals the key, or
    ''' Nothing. An IndexInicio at or past the end finds nothing.
    ''' </summary>
    Private Function GetObject(ByVal Codigo As String, ByVal IndexInicio As Integer) As SerieItem

        Dim i As Long
        Dim NumeroElementos As Long
        Dim obj As SerieItem

        NumeroElementos = List.Count

        For i = IndexInicio To NumeroElementos - 1

            obj = List.Item(i)
            If (obj.FullCodigo = Codigo) Then
                GetObject = obj
                Exit Function
            End If

        Next

        GetObject = Nothing

    End Function

    ''' <summary>
    ''' Appends to the combo, without clearing it, every item whose parent equals Filtro, or all
    ''' items when Filtro is empty. Nothing compares equal to "" in Visual Basic, so a Nothing
    ''' filter also adds all items.
    ''' </summary>
    Public Function RellenarCombo(ByRef objCombo As ComboBox, ByVal CodigoSeleccionado As String, ByVal Filtro As String) As CErrorDesc

        Dim cError As New CErrorDesc
        Dim NumItems As Long
        Dim i As Long
        Dim Index As Integer
        Dim objItem As SerieItem

        Try
            NumItems = List.Count

            For i = 0 To NumItems - 1
                objItem = List.Item(i)
                If (objItem.Serie = Filtro) OrElse Filtro = "" Then
                    Index = objCombo.Items.Add(List.Item(i))

                    ' Each item whose code equals CodigoSeleccionado becomes selected, so with
                    ' duplicates the last one wins. Codes are compared without the parent.
                    If (CType(List.Item(i), SerieItem).Codigo = CodigoSeleccionado) Then
                        objCombo.SelectedIndex = Index
                    End If
                End If
            Next

            ' Falls back to the first entry when only one entry exists or nothing was selected.
            ' With an empty combo this assignment throws, and the exception is returned published
            ' in the descriptor.
            If (objCombo.Items.Count = 1 OrElse objCombo.SelectedIndex = -1) Then
                objCombo.SelectedIndex = 0
            End If

        Catch ex As Exception
            cError.Publish(ex, Nothing)
            Return cError
        End Try

        Return cError

    End Function
End Class
End Namespace
