Namespace Intersoft.Controls

    ''' <summary>
    ''' Elemento de una lista (ComboBox, ListBox): el texto que se ve y el dato que lleva
    ''' </summary>
    Public Class CListItem
        Private m_Texto As String
        Public m_ItemData As Object

        Public Sub New(ByVal Texto As String, ByVal ItemData As Object)
            m_Texto = Texto
            m_ItemData = ItemData
        End Sub

        Public Overrides Function ToString() As String
            Return m_Texto
        End Function
    End Class

    ''' <summary>
    ''' Elemento de un ListView con un dato asociado
    ''' </summary>
    Public Class CListViewItem
        Inherits ListViewItem

        Private m_ItemData As Object

        Public Sub New(ByVal Texto As String, ByVal ItemData As Object)
            MyBase.New(Texto)
            m_ItemData = ItemData
        End Sub

        Public Property ItemData() As Object
            Get
                Return m_ItemData
            End Get
            Set(ByVal Value As Object)
                m_ItemData = Value
            End Set
        End Property
    End Class

End Namespace
