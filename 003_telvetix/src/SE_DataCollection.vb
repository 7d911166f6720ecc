''' <summary>
''' Stores SE_DataContainer items and gives each one a sequential loop number starting at 0. It also
''' keeps a map from that number to the item's list position, so the indexer finds items by loop
''' number rather than by position.
''' </summary>
Public Class SE_DataCollection
    Private Dic As New Dictionary(Of Integer, Integer)
    Private LastLoopNumber As Integer = -1
    Private InternalList As New List(Of SE_DataContainer)
    Public Function Add(SeD As SE_DataContainer) As Integer
        LastLoopNumber += 1
        SeD.LoopNumber = LastLoopNumber
        InternalList.Add(SeD)
        ' IndexOf finds the first occurrence, so a container added twice maps both of its numbers
        ' to its first position.
        Dim Index As Integer = InternalList.IndexOf(SeD)
        Dic.Add(SeD.LoopNumber, Index)
        Return LastLoopNumber
    End Function
    Default Public Property Item(Index As Integer) As SE_DataContainer
        Get
            Return InternalList(Dic(Index))
        End Get
        Set(value As SE_DataContainer)
            InternalList(Dic(Index)) = value
        End Set
    End Property
    Public ReadOnly Property Items As List(Of SE_DataContainer)
        Get
            Return InternalList
        End Get
    End Property

    Public Sub New()

    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return InternalList.Count
        End Get
    End Property
End Class
