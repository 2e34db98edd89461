Imports System.Xml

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

	Friend Function ParseLayout(ByVal document As XmlDocument) As DiskModel.DiskSection
		Return ParseNode(document.DocumentElement)
	End Function

	Friend Function IsLegacyFormat(ByVal node As XmlNode) As Boolean
		' Reads the root element whatever node is passed, so every node of one document gives the
		' same answer. The match is case-sensitive, and a missing attribute reads as an empty
		' string.
		Return node.OwnerDocument.DocumentElement.GetAttribute("format") = "legacy"
	End Function

	Friend Function LoadSection(ByVal fileName As String) As DiskModel.DiskSection
		' Path.Combine returns fileName alone when it is rooted, so an absolute name ignores
		' DeviceFolder.
		Dim path As String = IO.Path.Combine(Catalog.DeviceFolder, fileName)
		If Not IO.File.Exists(path) Then Return Nothing
		Dim section As New DiskModel.DeviceBase(path)
		' There are three outcomes: Nothing for a missing file, the shared EmptySection for a file
		' under 512 bytes (511 bytes gives Length 0), and otherwise the device itself.
		If section.Length = 0 Then Return DiskModel.EmptySection
		Return section
	End Function

	Friend MustInherit Class ItemContainer
		Inherits DiskModel.DiskSection

		Friend ReadOnly Items As New List(Of DiskModel.DiskSection)

		Friend Sub New(ByVal name As String)
			MyBase.New(name)
		End Sub

		Friend Sub AddItem(ByVal item As DiskModel.DiskSection)
			Items.Add(item)
		End Sub

		''' <summary>
		''' Walks depth-first in Items order and appends to the caller's list without clearing it.
		''' Containers themselves are never added, only the references found inside them at any
		''' depth.
		''' </summary>
		Friend Sub CollectItems(ByVal list As List(Of ItemReference))
			For Each item As DiskModel.DiskSection In Items
				If TypeOf item Is ItemReference Then list.Add(CType(item, ItemReference))
				If TypeOf item Is ItemContainer Then CType(item, ItemContainer).CollectItems(list)
			Next
		End Sub
	End Class

	' A range of its parent section. With no name of its own it carries its parent's.
	Friend NotInheritable Class ItemReference
		Inherits DiskModel.DiskSection
		Implements IComparable(Of ItemReference)

		Friend ReadOnly Start As Long
		Private ReadOnly _length As Long
		Private ReadOnly _parent As DiskModel.DiskSection
		Friend ReadOnly Names() As String
		Friend Role As DiskModel.SectionRole

		Friend Sub New(ByVal start As Long, ByVal length As Long, ByVal parent As DiskModel.DiskSection, ByVal name As String, ByVal secondName As String)
			' VB compares Nothing as equal to an empty string, so a Nothing name also takes the
			' parent's.
			MyBase.New(If(name = String.Empty, parent.Name, name))
			Me.Start = start
			_length = length
			_parent = parent
			' The first entry is the resolved name; the second is secondName as given.
			Names = {Me.Name, secondName}
		End Sub

		Friend Sub SetRole(ByVal role As DiskModel.SectionRole)
			Me.Role = role
		End Sub

		Friend Overrides ReadOnly Property Length() As Long
			Get
				Return _length
			End Get
		End Property

		Friend Overrides ReadOnly Property Key() As String
			Get
				' Example: a parent keyed "disk.img" with Start 2048 and length 100 gives
				' "disk.img:2048:100". Nested references chain their parents' keys.
				Return _parent.Key & ":" & Start & ":" & _length
			End Get
		End Property

		Friend Overrides Function TryGetBlock(offset As Long, ByRef block As DiskModel.BlockInfo, Optional force As Boolean = False) As Boolean
			' Offsets count from this range's start: with Start 2048 and length 100, offset 99
			' reads parent block 2147, and offset 100 returns False without asking the parent.
			Return offset >= 0 AndAlso offset < _length AndAlso _parent.TryGetBlock(Start + offset, block, force)
		End Function

		Friend Function CompareTo(ByVal other As ItemReference) As Integer Implements IComparable(Of ItemReference).CompareTo
			' Orders by Start alone; references with the same start compare equal, whatever their
			' length.
			Return Start.CompareTo(other.Start)
		End Function
	End Class

	Friend NotInheritable Class TextItem
		Inherits DiskModel.DiskSection

		Friend Sub New(ByVal text As String)
			MyBase.New(text)
		End Sub
	End Class

	Friend NotInheritable Class SegmentedItem
		Inherits ItemContainer

		Friend Sub New(ByVal sectionId As Long, ByVal dataId As Long, ByVal segments As List(Of Segment), ByVal name As String)
			MyBase.New(name)
		End Sub

		Friend NotInheritable Class Segment
			Friend Shared Function Parse(ByVal text As String) As Segment
				Return New Segment
			End Function
		End Class
	End Class

	Friend NotInheritable Class ReservedItem
		Inherits ItemContainer

		Friend Sub New(ByVal sectionId As Long, ByVal name As String)
			MyBase.New(name)
		End Sub
	End Class

	Friend NotInheritable Class GridCell
		Inherits ItemContainer

		Friend Sub New(ByVal sectionId As Long, ByVal stateIndex As Long, ByVal blockIndex As Long, ByVal mode As ExecutionMode, ByVal firstBlock As Long, ByVal lastBlock As Long, ByVal name As String)
			MyBase.New(name)
		End Sub
	End Class

	Friend NotInheritable Class ColumnItem
		Inherits ItemContainer

		Friend Sub New(ByVal sectionId As Long, ByVal face As Side, ByVal width As WidthMode, ByVal mode As ExecutionMode, ByVal splitting As SplitMode, ByVal role As Alignment, ByVal order As PairOrder, ByVal fetch As FetchMode, ByVal firstBlock As Long, ByVal lastBlock As Long, ByVal name As String)
			MyBase.New(name)
		End Sub
	End Class

	Friend NotInheritable Class PlacedItem
		Inherits ItemContainer

		Friend Sub New(ByVal sectionId As Long, ByVal place As Placement, ByVal block As Long)
			MyBase.New(String.Empty)
		End Sub
	End Class

	Friend NotInheritable Class ParityGroup
		Inherits ItemContainer

		Private ReadOnly _driveCount As Integer
		''' <summary>
		''' Keyed by plane id. Each array has one slot per drive, holding that drive's member index.
		''' </summary>
		Friend ReadOnly Members As New Dictionary(Of Long, Integer())

		Friend Sub New(ByVal driveCount As Integer, ByVal level As StubModule.RaidLevel, ByVal name As String)
			MyBase.New(name)
			_driveCount = driveCount
		End Sub

		Friend Sub SetMember(ByVal planeId As Long, ByVal drive As Integer, ByVal memberIndex As Integer, ByVal root As Integer)
			' The array is created on a plane's first SetMember and starts zero-filled, so drives
			' not yet set read 0. drive must lie from 0 to driveCount minus 1, or the store throws
			' IndexOutOfRangeException.
			If Not Members.ContainsKey(planeId) Then Members(planeId) = New Integer(_driveCount - 1) {}
			Members(planeId)(drive) = memberIndex
		End Sub
	End Class

End Module
