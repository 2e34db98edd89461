Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' The disk model: sections that are read block by block, the device files that hold them, the
''' blocks themselves and the layout files that name devices.
''' </summary>
Friend Module cx

    ''' <summary>
    ''' The role of a section found by a partition scan.
    ''' </summary>
    Friend Enum db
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
    ''' The one section that stands for a file with no data.
    ''' </summary>
    Friend ReadOnly EmptySection As New DiskSection

    Friend Function aia() As BlockInfo
        Return New BlockInfo
    End Function

    Friend Interface IDevice
        ''' <summary>
        ''' The device's size in 512-byte blocks.
        ''' </summary>
        Function TotalBlocks() As Long
        ''' <summary>
        ''' Returns String.Empty on success, else the error.
        ''' </summary>
        Function WriteBlocks(ByVal firstBlock As Long, ByVal data As Byte()) As String
    End Interface

    ''' <summary>
    ''' One 512-byte block.
    ''' </summary>
    Friend NotInheritable Class BlockInfo
        Friend ReadOnly ajx(511) As Byte

        ''' <summary>
        ''' Copies size bytes from offset into a class with a marshalled layout.
        ''' </summary>
        Friend Sub ajz(ByVal offset As Integer, ByVal size As Integer, ByVal target As Object)
            Dim buffer As IntPtr = Marshal.AllocHGlobal(size)
            Try
                Marshal.Copy(ajx, offset, buffer, size)
                Marshal.PtrToStructure(buffer, target)
            Finally
                Marshal.FreeHGlobal(buffer)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' A range of 512-byte blocks. Offsets and Length count blocks.
    ''' </summary>
    Friend Class DiskSection
        Private ReadOnly _name As String = String.Empty
        Friend Blocks As Long
        ''' <summary>
        ''' Bytes per sector.
        ''' </summary>
        Friend aoz As Integer = 512
        ''' <summary>
        ''' End offsets of the partitions found in this section, each once.
        ''' </summary>
        Friend ReadOnly aof As New List(Of Long)

        Friend Sub New()
        End Sub

        Friend Sub New(ByVal name As String)
            _name = name
        End Sub

        Friend Overridable ReadOnly Property Info() As VolumeInfo
        Friend Overridable ReadOnly Property Layout() As VolumeLayout
        Friend Overridable ReadOnly Property Length() As Long

        Friend Overridable ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        ''' <summary>
        ''' The key that tells two sections apart.
        ''' </summary>
        Friend Overridable ReadOnly Property aou() As String
            Get
                Return Name
            End Get
        End Property

        Friend Overridable Function GetDefinitionId() As String
            Return String.Empty
        End Function

        Friend Overridable Function GetWorldWideName() As Long
            Return 0L
        End Function

        ''' <summary>
        ''' Reads the block at offset; False when there is none.
        ''' </summary>
        Friend Overridable Function TryGetBlock(offset As Long, ByRef block As BlockInfo, Optional force As Boolean = False) As Boolean
            Return False
        End Function

        Friend Overridable Sub Commit()
        End Sub
        Friend Overridable Function TryRead(offset As Long, count As Integer, ByRef buffer As Byte(), Optional verify As Boolean = True, Optional force As Boolean = False) As Boolean
            Return False
        End Function
        Friend Overridable Function TryWrite(offset As Long, start As Long, length As Long, ByRef buffer As Byte(), bufferOffset As Long, Optional verify As Boolean = True) As Boolean
            Return False
        End Function
        Friend Overridable Sub Flush()
        End Sub
        Friend Overridable Function Describe() As String
            Return Name
        End Function
        Friend Overridable Function EncodeBlock(offset As Long, data As Byte()) As String
            Return String.Empty
        End Function
        Friend Overridable Sub AddToView(view As ListView, Optional indent As Integer = 0)
        End Sub
        Friend Overridable Function DescribeBlock(offset As Long, block As BlockInfo) As String
            Return String.Empty
        End Function
        Friend Overridable Sub WriteXml(writer As Xml.XmlWriter)
        End Sub
    End Class

    Friend NotInheritable Class VolumeInfo
    End Class

    ''' <summary>
    ''' A device that the main window lists and BadBlockScanner writes.
    ''' </summary>
    Friend MustInherit Class DeviceBase
        Inherits DiskSection

        Friend Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        Friend Function GetDisplayName() As String
            Return Name
        End Function

        ''' <summary>
        ''' True when the name that a layout's reference carries is this device's.
        ''' </summary>
        Friend Function SupportsFunction(ByVal name As String) As Boolean
            Return name = Me.Name
        End Function

        Friend Overrides Function GetDefinitionId() As String
            Return GetDeviceType().ToString
        End Function

        Friend MustOverride Function GetPath() As String
        Friend MustOverride Function GetDeviceType() As DeviceType
        Friend MustOverride Function GetArguments() As String
        ''' <summary>
        ''' True when the device may be written. Its handles come back in heldHandles; with lock they stay
        ''' held for the scan, which writes through them.
        ''' </summary>
        Friend MustOverride Function Validate(ByVal lock As Boolean, ByRef heldHandles As List(Of IntPtr)) As Boolean
        ''' <summary>
        ''' Releases the handles that Validate gave.
        ''' </summary>
        Friend MustOverride Sub ApplyValidation(ByVal heldHandles As List(Of IntPtr))
    End Class

    ''' <summary>
    ''' A device file: a disk image, or a link to a block device.
    ''' </summary>
    Friend NotInheritable Class DeviceFile
        Inherits DeviceBase
        Implements IDevice

        Private ReadOnly _path As String
        Private _held As FileStream

        Friend Sub New(ByVal path As String)
            MyBase.New(IO.Path.GetFileName(path))
            _path = IO.Path.GetFullPath(path)
        End Sub

        Friend Overrides Function GetPath() As String
            Return _path
        End Function

        Friend Overrides Function GetDeviceType() As DeviceType
            If (File.GetAttributes(_path) And FileAttributes.ReparsePoint) <> 0 Then Return DeviceType.DeviceLink
            Return DeviceType.DiskImage
        End Function

        Friend Overrides Function GetArguments() As String
            Return String.Empty
        End Function

        Friend Overrides ReadOnly Property aou() As String
            Get
                Return _path
            End Get
        End Property

        ''' <summary>
        ''' A device whose file is missing has no blocks.
        ''' </summary>
        Friend Overrides ReadOnly Property Length() As Long
            Get
                Try
                    Using stream As New FileStream(_path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        Return stream.Seek(0, SeekOrigin.End) \ 512
                    End Using
                Catch ex As FileNotFoundException
                    Return 0
                End Try
            End Get
        End Property

        Friend Function TotalBlocks() As Long Implements IDevice.TotalBlocks
            Return Length
        End Function

        Friend Overrides Function TryGetBlock(offset As Long, ByRef block As BlockInfo, Optional force As Boolean = False) As Boolean
            If offset < 0 Then Return False
            Using stream As New FileStream(_path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                stream.Position = offset * 512
                Return stream.Read(block.ajx, 0, 512) = 512
            End Using
        End Function

        Friend Function WriteBlocks(ByVal firstBlock As Long, ByVal data As Byte()) As String Implements IDevice.WriteBlocks
            Dim stream As FileStream = _held
            Try
                If stream Is Nothing Then stream = New FileStream(_path, FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
                stream.Position = firstBlock * 512
                stream.Write(data, 0, data.Length)
                stream.Flush()
                Return String.Empty
            Catch ex As Exception
                Return ex.Message
            Finally
                If stream IsNot _held Then stream?.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Opens the file for writing. With lock, other writers are kept out until the next Validate.
        ''' </summary>
        Friend Overrides Function Validate(ByVal lock As Boolean, ByRef heldHandles As List(Of IntPtr)) As Boolean
            _held?.Dispose()
            _held = Nothing
            Try
                _held = New FileStream(_path, FileMode.Open, FileAccess.ReadWrite, If(lock, FileShare.Read, FileShare.ReadWrite))
            Catch ex As Exception
                Return False
            End Try
            heldHandles = New List(Of IntPtr) From {_held.SafeFileHandle.DangerousGetHandle}
            Return True
        End Function

        Friend Overrides Sub ApplyValidation(ByVal heldHandles As List(Of IntPtr))
            If _held IsNot Nothing AndAlso heldHandles.Contains(_held.SafeFileHandle.DangerousGetHandle) Then
                _held.Dispose()
                _held = Nothing
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The layout file of one type letter, from the folder that the LayoutFolder setting names. A
    ''' missing or unreadable file throws in New.
    ''' </summary>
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
            [Enum].TryParse(document.DocumentElement.GetAttribute("type"), True, _deviceType)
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
