Imports System.IO
Imports System.Runtime.InteropServices

Friend Module DiskModel

	Friend Enum SectionRole
		DataUserOrMedia
		DataStartupFirmaware
		DataBackup
	End Enum

	Friend Enum DeviceType
		DiskImage
		DeviceLink
	End Enum

	Friend LayoutFolder As String = Configuration.ConfigurationManager.AppSettings("LayoutFolder")

	''' <summary>
	''' One shared section with an empty name and zero length. LoadSection hands back this same
	''' instance for every device file shorter than one block.
	''' </summary>
	Friend ReadOnly EmptySection As New DiskSection

	Friend Function NewBlock() As BlockInfo
		Return New BlockInfo
	End Function

	Friend Interface IDevice
		Function TotalBlocks() As Long
		Function WriteBlocks(ByVal firstBlock As Long, ByVal data As Byte()) As String
	End Interface

	Friend NotInheritable Class BlockInfo
		''' <summary>
		''' Always 512 bytes. The array reference never changes, but TryGetBlock fills its contents
		''' in place, so one BlockInfo can be reused across reads.
		''' </summary>
		Friend ReadOnly Bytes(511) As Byte

		' Copies size bytes from offset into a class with a marshalled layout. Ansi ByValTStr text is
		' read one character per byte up to its first zero: Mono would read it as UTF-8 and throw on
		' binary bytes.
		Friend Sub ReadStructure(ByVal offset As Integer, ByVal size As Integer, ByVal target As Object)
			Dim buffer As IntPtr = Marshal.AllocHGlobal(size)
			Dim texts As New Dictionary(Of Reflection.FieldInfo, String)
			Try
				' Throws if offset plus size runs past the 512 bytes; the Finally below still
				' frees the buffer.
				Marshal.Copy(Bytes, offset, buffer, size)
				If target.GetType.StructLayoutAttribute.CharSet = CharSet.Ansi Then
					For Each field As Reflection.FieldInfo In target.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
						Dim format As MarshalAsAttribute = CType(Attribute.GetCustomAttribute(field, GetType(MarshalAsAttribute)), MarshalAsAttribute)
						If format Is Nothing OrElse format.Value <> UnmanagedType.ByValTStr Then Continue For
						Dim start As Integer = CInt(Marshal.OffsetOf(target.GetType, field.Name))
						' Code page 28591 is Latin-1, which maps every byte to exactly one
						' character, so any byte sequence decodes without error. The text ends at
						' the first zero.
						texts(field) = Text.Encoding.GetEncoding(28591).GetString(Bytes, offset + start, format.SizeConst).Split(ChrW(0))(0)
						' Zeroing the field in the unmanaged copy leaves PtrToStructure an empty
						' string to read there, so its own text decoding cannot fail on binary
						' bytes.
						Marshal.Copy(New Byte(format.SizeConst - 1) {}, 0, buffer + start, format.SizeConst)
					Next
				End If
				Marshal.PtrToStructure(buffer, target)
				For Each entry As KeyValuePair(Of Reflection.FieldInfo, String) In texts
					' Must run after PtrToStructure, which would otherwise overwrite these fields
					' with its own reading.
					entry.Key.SetValue(target, entry.Value)
				Next
			Finally
				Marshal.FreeHGlobal(buffer)
			End Try
		End Sub
	End Class

	' A range of 512-byte blocks. Offsets and Length count blocks.
	Friend Class DiskSection
		Private ReadOnly _name As String
		Friend Blocks As Long
		' Bytes per sector.
		Friend BytesPerSector As Integer = 512
		' End offsets of the partitions found in this section, each once.
		Friend ReadOnly PartitionEnds As New List(Of Long)

		Friend Sub New(Optional ByVal name As String = "")
			_name = name
		End Sub

		''' <summary>
		''' These auto-properties have no setter, so on the base class they stay Nothing or 0.
		''' Length is 0 unless a subclass overrides it.
		''' </summary>
		Friend Overridable ReadOnly Property Info() As VolumeInfo
		Friend Overridable ReadOnly Property Layout() As VolumeLayout
		Friend Overridable ReadOnly Property Length() As Long

		Friend Overridable ReadOnly Property Name() As String
			Get
				Return _name
			End Get
		End Property

		' The key that tells two sections apart.
		Friend Overridable ReadOnly Property Key() As String
			Get
				' Two sections with the same name share this key; ItemReference adds start and
				' length to tell its ranges apart.
				Return Name
			End Get
		End Property

		''' <summary>
		''' The base versions below do nothing and return their type's default, so TryGetBlock and
		''' the other Boolean checks answer False and the text functions return Nothing.
		''' </summary>
		Friend Overridable Function GetDefinitionId() As String
		End Function

		Friend Overridable Function GetWorldWideName() As Long
		End Function

		Friend Overridable Function TryGetBlock(offset As Long, ByRef block As BlockInfo, Optional force As Boolean = False) As Boolean
		End Function

		Friend Overridable Sub Commit()
		End Sub
		Friend Overridable Function TryRead(offset As Long, count As Integer, ByRef buffer As Byte(), Optional verify As Boolean = True, Optional force As Boolean = False) As Boolean
		End Function
		Friend Overridable Function TryWrite(offset As Long, start As Long, length As Long, ByRef buffer As Byte(), bufferOffset As Long, Optional verify As Boolean = True) As Boolean
		End Function
		Friend Overridable Sub Flush()
		End Sub
		Friend Overridable Function Describe() As String
		End Function
		Friend Overridable Function EncodeBlock(offset As Long, data As Byte()) As String
		End Function
		Friend Overridable Sub AddToView(view As ListView, Optional indent As Integer = 0)
		End Sub
		Friend Overridable Function DescribeBlock(offset As Long, block As BlockInfo) As String
		End Function
		Friend Overridable Sub WriteXml(writer As Xml.XmlWriter)
		End Sub
	End Class

	Friend NotInheritable Class VolumeInfo
	End Class

	Friend Class DeviceBase
		Inherits DiskSection
		Implements IDevice

		Private ReadOnly _path As String
		Private _held As FileStream

		Friend Sub New(ByVal path As String)
			MyBase.New(IO.Path.GetFileName(path))
			' Resolved once against the current directory, so a later change of directory does not
			' move the device.
			_path = IO.Path.GetFullPath(path)
		End Sub

		Friend Function GetDisplayName() As String
			Return Name
		End Function

		Friend Function GetPath() As String
			Return _path
		End Function

		Friend Function GetDeviceType() As DeviceType
			' A reparse point, such as a symbolic link, counts as a link. File.GetAttributes
			' throws if the path no longer exists.
			If (File.GetAttributes(_path) And FileAttributes.ReparsePoint) <> 0 Then Return DeviceType.DeviceLink
			Return DeviceType.DiskImage
		End Function

		Friend Function GetArguments() As String
			Return String.Empty
		End Function

		Friend Function SupportsFunction(ByVal name As String) As Boolean
			Return name = Me.Name
		End Function

		Friend Overrides Function GetDefinitionId() As String
			Return GetDeviceType().ToString
		End Function

		Friend Overrides ReadOnly Property Length() As Long
			Get
				' While Validate holds the file, its stream answers, so a validated scan opens none of its own.
				If _held IsNot Nothing Then Return _held.Length \ 512
				' A missing file reports zero blocks rather than throwing.
				If Not File.Exists(_path) Then Return 0
				Using stream As New FileStream(_path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
					' Integer division drops a partial last block: a 1000-byte file reports 1
					' block.
					Return stream.Seek(0, SeekOrigin.End) \ 512
				End Using
			End Get
		End Property

		Friend Function TotalBlocks() As Long Implements IDevice.TotalBlocks
			Return Length
		End Function

		Friend Overrides Function TryGetBlock(offset As Long, ByRef block As BlockInfo, Optional force As Boolean = False) As Boolean
			If offset < 0 Then Return False
			' Each call opens and closes its own stream. Sharing ReadWrite lets it open while
			' Validate holds the file, even with the lock.
			Using stream As New FileStream(_path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
				stream.Position = offset * 512
				' A short read counts as failure: in a 1000-byte file, block 1 starts at 512 and
				' yields only 488 bytes, so the result is False. block must already exist.
				Return stream.Read(block.Bytes, 0, 512) = 512
			End Using
		End Function

		Friend Function WriteBlocks(ByVal firstBlock As Long, ByVal data As Byte()) As String Implements IDevice.WriteBlocks
			Dim stream As FileStream = _held
			Try
				' Opens a write stream only when none is held. FileMode.Open fails on a missing
				' file, and that failure comes back as the message.
				If stream Is Nothing Then stream = New FileStream(_path, FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
				stream.Position = firstBlock * 512
				stream.Write(data, 0, data.Length)
				stream.Flush()
				Return String.Empty
			Catch ex As Exception
				Return ex.Message
			Finally
				' Disposes only a stream opened here; the held one stays open for later calls.
				If stream IsNot _held Then stream?.Dispose()
			End Try
		End Function

		' With lock, other writers are kept out until Release or the next Validate.
		Friend Function Validate(ByVal lock As Boolean, ByRef heldHandles As List(Of IntPtr)) As Boolean
			' Releasing first means at most one stream is ever held. If the open below fails,
			' nothing stays held and heldHandles keeps what the caller passed.
			Release(heldHandles)
			Try
				_held = New FileStream(_path, FileMode.Open, FileAccess.ReadWrite, If(lock, FileShare.Read, FileShare.ReadWrite))
			Catch ex As Exception
				Return False
			End Try
			' The raw handle stays valid only while _held is open; Release closes it.
			heldHandles = New List(Of IntPtr) From {_held.SafeFileHandle.DangerousGetHandle}
			Return True
		End Function

		Friend Sub Release(ByVal heldHandles As List(Of IntPtr))
			_held?.Dispose()
			_held = Nothing
		End Sub
	End Class

	Friend NotInheritable Class DataFile
		Implements IDisposable

		Friend ReadOnly TypeId As String
		Private ReadOnly _name As String
		Private ReadOnly _deviceType As DeviceType
		Private _layout As LayoutParser.ItemContainer

		Friend Sub New(ByVal letter As String)
			TypeId = letter
			Dim document As New Xml.XmlDocument
			document.Load(Path.Combine(LayoutFolder, letter & ".xml"))
			_name = document.DocumentElement.GetAttribute("name")
			' A missing or unknown type leaves DiskImage, the enum's first value, since TryParse
			' sets the default on failure.
			[Enum].TryParse(document.DocumentElement.GetAttribute("type"), True, _deviceType)
			' The root element must parse to an ItemContainer, or the cast throws
			' InvalidCastException.
			_layout = CType(LayoutParser.ParseLayout(document), LayoutParser.ItemContainer)
		End Sub

		Friend Function GetLayout() As LayoutParser.ItemContainer
			Return _layout
		End Function

		Friend Function GetDisplayName() As String
			Return _name
		End Function

		Friend Function GetDeviceType() As DeviceType
			Return _deviceType
		End Function

		Friend Sub Dispose() Implements IDisposable.Dispose
			_layout = Nothing
		End Sub
	End Class
End Module
