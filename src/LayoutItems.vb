Imports System.Xml

''' <summary>
''' The items that ParseNode builds and the entry that parses a layout document.
''' </summary>
Partial Module LayoutParser

    Friend Enum ExecutionMode
        [Async]
        Sync
    End Enum

    Friend Enum Side
        Left
        Right
    End Enum

    Friend Enum SplitMode
        NoSplit
        Split
    End Enum

    Friend Enum PairOrder
        PQ
        QP
        XX
    End Enum

    Friend Enum FetchMode
        Normal
        Promise
    End Enum

    Friend Enum Alignment
        Ptop
        Pbottom
    End Enum

    Friend Enum WidthMode
        Normal
        Wide
    End Enum

    Friend Enum Placement
        Undefined
        Near
        Promise
    End Enum

    ''' <summary>
    ''' Parses a layout document: its root element is the root item.
    ''' </summary>
    Friend Function ParseLayout(ByVal document As XmlDocument) As cx.DiskSection
        Return ParseNode(document.DocumentElement)
    End Function

    ''' <summary>
    ''' A document is in the legacy format when its root element has format="legacy".
    ''' </summary>
    Friend Function IsLegacyFormat(ByVal node As XmlNode) As Boolean
        Return node.OwnerDocument.DocumentElement.GetAttribute("format") = "legacy"
    End Function

    ''' <summary>
    ''' The section of a device file in the device folder: EmptySection when it holds no data,
    ''' Nothing when there is no such file.
    ''' </summary>
    Friend Function LoadSection(ByVal fileName As String) As cx.DiskSection
        Dim path As String = IO.Path.Combine(Catalog.DeviceFolder, fileName)
        If Not IO.File.Exists(path) Then Return Nothing
        Dim section As New cx.DeviceFile(path)
        If section.Length = 0 Then Return cx.EmptySection
        Return section
    End Function

    Friend MustInherit Class ItemContainer
        Inherits cx.DiskSection

        Friend ReadOnly Items As New List(Of cx.DiskSection)

        Friend Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        Friend Sub AddItem(ByVal item As cx.DiskSection)
            Items.Add(item)
        End Sub

        ''' <summary>
        ''' Adds every ItemReference below this container, depth first in document order.
        ''' </summary>
        Friend Sub CollectItems(ByVal list As List(Of ItemReference))
            For Each item As cx.DiskSection In Items
                If TypeOf item Is ItemReference Then list.Add(CType(item, ItemReference))
                If TypeOf item Is ItemContainer Then CType(item, ItemContainer).CollectItems(list)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A range of its parent section, read through the parent at its start. A reference with no name
    ''' of its own carries its parent's. References sort by start.
    ''' </summary>
    Friend NotInheritable Class ItemReference
        Inherits cx.DiskSection
        Implements IComparable(Of ItemReference)

        Friend ReadOnly cug As Long
        Private ReadOnly _length As Long
        Private ReadOnly _parent As cx.DiskSection
        Friend ReadOnly Names() As String
        Friend Role As cx.db

        Friend Sub New(ByVal start As Long, ByVal length As Long, ByVal parent As cx.DiskSection, ByVal name As String, ByVal secondName As String)
            MyBase.New(If(name = String.Empty, parent.Name, name))
            cug = start
            _length = length
            _parent = parent
            Names = {Me.Name, secondName}
        End Sub

        Friend Sub aor(ByVal role As cx.db)
            Me.Role = role
        End Sub

        Friend Overrides ReadOnly Property Length() As Long
            Get
                Return _length
            End Get
        End Property

        Friend Overrides ReadOnly Property aou() As String
            Get
                Return _parent.aou & ":" & cug & ":" & _length
            End Get
        End Property

        Friend Overrides Function TryGetBlock(offset As Long, ByRef block As cx.BlockInfo, Optional force As Boolean = False) As Boolean
            Return offset >= 0 AndAlso offset < _length AndAlso _parent.TryGetBlock(cug + offset, block, force)
        End Function

        Friend Function CompareTo(ByVal other As ItemReference) As Integer Implements IComparable(Of ItemReference).CompareTo
            Return cug.CompareTo(other.cug)
        End Function
    End Class

    Friend NotInheritable Class TextItem
        Inherits cx.DiskSection

        Friend Sub New(ByVal text As String)
            MyBase.New(text)
        End Sub
    End Class

    Friend NotInheritable Class SegmentedItem
        Inherits ItemContainer

        Friend ReadOnly SectionId, DataId As Long
        Friend ReadOnly Segments As List(Of Segment)

        Friend Sub New(ByVal sectionId As Long, ByVal dataId As Long, ByVal segments As List(Of Segment), ByVal name As String)
            MyBase.New(name)
            Me.SectionId = sectionId
            Me.DataId = dataId
            Me.Segments = segments
        End Sub

        ''' <summary>
        ''' One entry of a map's states list.
        ''' </summary>
        Friend NotInheritable Class Segment
            Friend ReadOnly State As String

            Private Sub New(ByVal state As String)
                Me.State = state
            End Sub

            Friend Shared Function Parse(ByVal text As String) As Segment
                Return New Segment(text)
            End Function
        End Class
    End Class

    Friend NotInheritable Class ReservedItem
        Inherits ItemContainer

        Friend ReadOnly SectionId As Long

        Friend Sub New(ByVal sectionId As Long, ByVal name As String)
            MyBase.New(name)
            Me.SectionId = sectionId
        End Sub
    End Class

    Friend NotInheritable Class GridCell
        Inherits ItemContainer

        Friend ReadOnly SectionId, StateIndex, BlockIndex, FirstBlock, LastBlock As Long
        Friend ReadOnly Mode As ExecutionMode

        Friend Sub New(ByVal sectionId As Long, ByVal stateIndex As Long, ByVal blockIndex As Long, ByVal mode As ExecutionMode, ByVal firstBlock As Long, ByVal lastBlock As Long, ByVal name As String)
            MyBase.New(name)
            Me.SectionId = sectionId
            Me.StateIndex = stateIndex
            Me.BlockIndex = blockIndex
            Me.Mode = mode
            Me.FirstBlock = firstBlock
            Me.LastBlock = lastBlock
        End Sub
    End Class

    Friend NotInheritable Class ColumnItem
        Inherits ItemContainer

        Friend ReadOnly SectionId, FirstBlock, LastBlock As Long
        Friend ReadOnly Face As Side
        Friend ReadOnly Width As WidthMode
        Friend ReadOnly Mode As ExecutionMode
        Friend ReadOnly Splitting As SplitMode
        Friend ReadOnly Role As Alignment
        Friend ReadOnly Order As PairOrder
        Friend ReadOnly Fetch As FetchMode

        Friend Sub New(ByVal sectionId As Long, ByVal face As Side, ByVal width As WidthMode, ByVal mode As ExecutionMode, ByVal splitting As SplitMode, ByVal role As Alignment, ByVal order As PairOrder, ByVal fetch As FetchMode, ByVal firstBlock As Long, ByVal lastBlock As Long, ByVal name As String)
            MyBase.New(name)
            Me.SectionId = sectionId
            Me.Face = face
            Me.Width = width
            Me.Mode = mode
            Me.Splitting = splitting
            Me.Role = role
            Me.Order = order
            Me.Fetch = fetch
            Me.FirstBlock = firstBlock
            Me.LastBlock = lastBlock
        End Sub
    End Class

    Friend NotInheritable Class PlacedItem
        Inherits ItemContainer

        Friend ReadOnly SectionId, Block As Long
        Friend ReadOnly Place As Placement

        Friend Sub New(ByVal sectionId As Long, ByVal place As Placement, ByVal block As Long)
            MyBase.New(String.Empty)
            Me.SectionId = sectionId
            Me.Place = place
            Me.Block = block
        End Sub
    End Class

    ''' <summary>
    ''' A group of drives. Each plane holds one member per drive and a root.
    ''' </summary>
    Friend NotInheritable Class ParityGroup
        Inherits ItemContainer

        Friend ReadOnly DriveCount As Integer
        Friend ReadOnly Level As StubModule.RaidLevel
        Friend ReadOnly Members As New Dictionary(Of Long, Integer())
        Friend ReadOnly Roots As New Dictionary(Of Long, Integer)

        Friend Sub New(ByVal driveCount As Integer, ByVal level As StubModule.RaidLevel, ByVal name As String)
            MyBase.New(name)
            Me.DriveCount = driveCount
            Me.Level = level
        End Sub

        Friend Sub SetMember(ByVal planeId As Long, ByVal drive As Integer, ByVal memberIndex As Integer, ByVal root As Integer)
            If Not Members.ContainsKey(planeId) Then Members(planeId) = New Integer(DriveCount - 1) {}
            Members(planeId)(drive) = memberIndex
            Roots(planeId) = root
        End Sub
    End Class

End Module
