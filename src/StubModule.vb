' Holds program-wide state in module fields: a log stream, three flags that start False, and lists
' of pending and completed DiskSection items. Alongside it are DiskSection subclasses, an
' exception type, a two-parameter holder, a RAID level enum, and module-level read, write and
' list-view routines. Every routine except GetLevelName has an empty body, so functions return
' their type's default value and subs leave all state untouched.
Imports DiskModel

Friend Module StubModule
	''' <summary>
	''' Starts as Nothing; code using it must check or assign it first.
	''' </summary>
	Friend LogStream As System.IO.FileStream
	Friend IsEnabled As Boolean = False
	Friend IsDirty As Boolean = False
	Friend IsBusy As Boolean = False
	''' <summary>
	''' Both lists are created when the module initializes, so they start empty rather than Nothing.
	''' </summary>
	Friend PendingItems As New List(Of DiskSection)
	Friend CompletedItems As New List(Of DiskSection)

	Friend NotInheritable Class WrappingStub
		Inherits DiskSection

		''' <summary>
		''' The source argument is ignored; the new instance takes nothing from it.
		''' </summary>
		Public Sub New(source As DiskSection)
		End Sub

		Public Sub New()
		End Sub
	End Class
	Friend NotInheritable Class BlankStub
		Inherits DiskSection

		Public Sub New()
		End Sub
	End Class
	Friend NotInheritable Class UnimplementedStub
		Inherits DiskSection

		Public Sub New()
		End Sub
	End Class
	Friend NotInheritable Class DefaultStub
		Inherits DiskSection

		Public Sub New()
		End Sub

		''' <summary>
		''' Each override below has an empty body: Layout, Name, Describe, EncodeBlock and
		''' DescribeBlock give Nothing, Info gives its type's default, Length gives 0, the Try
		''' functions return False, and Commit, Flush, AddToView and WriteXml do nothing.
		''' </summary>
		Friend Overrides ReadOnly Property Info() As VolumeInfo
			Get
			End Get
		End Property
		Friend Overrides ReadOnly Property Layout() As VolumeLayout
			Get
			End Get
		End Property
		Friend Overrides Sub Commit()
		End Sub
		Friend Overrides ReadOnly Property Length() As Long
			Get
			End Get
		End Property
		Friend Overrides ReadOnly Property Name() As String
			Get
			End Get
		End Property
		''' <summary>
		''' ByRef buffer is left as passed, so a caller gets False with its buffer unchanged.
		''' </summary>
		Friend Overrides Function TryRead(offset As Long, count As Integer, ByRef buffer As Byte(), Optional verify As Boolean = True, Optional force As Boolean = False) As Boolean
		End Function
		Friend Overrides Function TryWrite(offset As Long, start As Long, length As Long, ByRef buffer As Byte(), bufferOffset As Long, Optional verify As Boolean = True) As Boolean
		End Function
		Friend Overrides Function TryGetBlock(offset As Long, ByRef block As BlockInfo, Optional force As Boolean = False) As Boolean
		End Function
		Friend Overrides Sub Flush()
		End Sub
		Friend Overrides Function Describe() As String
		End Function
		Friend Overrides Function EncodeBlock(offset As Long, data As Byte()) As String
		End Function
		Friend Overrides Sub AddToView(view As ListView, Optional indent As Integer = 0)
		End Sub
		Friend Overrides Function DescribeBlock(offset As Long, block As BlockInfo) As String
		End Function
		Friend Overrides Sub WriteXml(writer As Xml.XmlWriter)
		End Sub
	End Class
	Friend NotInheritable Class ProcessingException
		Inherits Exception

		Public Sub New(message As String)
			MyBase.New(message)
		End Sub
	End Class
	''' <summary>
	''' Both constructors ignore their arguments, so a Holder copies nothing from source.
	''' </summary>
	Friend NotInheritable Class Holder(Of T0, T1)
		Public Sub New(source As Holder(Of T0, T1))
		End Sub

		Public Sub New()
		End Sub
	End Class

	Friend NotInheritable Class ForwardingStub
		Inherits DiskSection

		Public Sub New(source As DiskSection)
		End Sub

		Public Sub New()
		End Sub
	End Class
	''' <summary>
	''' Backed by Byte, so casting a stored byte above 6 yields a value with no name here.
	''' </summary>
	Friend Enum RaidLevel As Byte
		Unknown = 0
		Simple = 1
		Mirror = 2
		Mirror3 = 3
		Parity = 4
		DoubleParity2 = 5
		DoubleParity3 = 6
	End Enum

	''' <summary>
	''' Returns 0, the Integer default, since the body has no Return.
	''' </summary>
	Friend Function ReadCount() As Integer

	End Function
	Friend Sub WriteOffsets(offsets As List(Of Long))

	End Sub
	Friend Function ReadOffsets() As List(Of Long)

	End Function
	Friend Sub WriteTimestamp(timestamp As Long)

	End Sub
	Friend Sub WriteFlag(flag As Byte)

	End Sub
	Friend Function ReadFlag() As Byte

	End Function
	Friend Sub WriteName(name As String)

	End Sub
	Friend Function ReadName() As String

	End Function
	Friend Function ReadEnabled() As Boolean
	End Function
	Friend Sub WriteTitle(title As String)

	End Sub
	Friend Function ReadIndexes() As List(Of Integer)

	End Function
	Friend Sub WriteIndexes(indexes As List(Of Integer))

	End Sub

	''' <summary>
	''' Returns Nothing rather than an empty list, so callers must test before iterating.
	''' </summary>
	Friend Function MergeItems(first As List(Of DiskSection), second As List(Of DiskSection), third As List(Of DiskSection), fourth As List(Of DiskSection)) As List(Of DiskSection)

	End Function
	Friend Function LoadXml(path As String) As Xml.XmlDocument

	End Function
	Friend Function ReadPairs() As Holder(Of Long, String)

	End Function
	Friend Sub WritePairs(pairs As Holder(Of Long, String))

	End Sub
	Friend Sub WriteRange(start As Long, length As Long, total As Long)

	End Sub
	Friend Function ReadHash() As ULong

	End Function
	Friend Sub WriteHash(hash As ULong)

	End Sub
	Friend Sub WriteMap(map As Dictionary(Of Integer, Integer))

	End Sub
	Friend Function ReadMap() As Dictionary(Of Integer, Integer)

	End Function
	Friend Sub WriteLookup(lookup As Holder(Of ULong, String))

	End Sub
	Friend Function ReadLookup() As Holder(Of ULong, String)

	End Function
	''' <summary>
	''' Returns 0 for any input, including Nothing.
	''' </summary>
	Friend Function ComputeChecksum(data As Byte()) As UInteger

	End Function
	Friend Sub SetReady(ready As Boolean)

	End Sub
	Friend Sub Register(section As DiskSection)

	End Sub

	Friend Function ReadStatus() As Byte

	End Function
	''' <summary>
	''' Gives String.Empty for every level, Unknown included.
	''' </summary>
	Friend Function GetLevelName(level As RaidLevel) As String
		Return String.Empty
	End Function
	Friend Sub AddListItem(item As ListViewItem, view As ListView, text As String, selected As Boolean)

	End Sub
	Friend Sub ClearList(view As ListView)

	End Sub
	Friend Sub RefreshForm(targetForm As Form)

	End Sub

End Module
