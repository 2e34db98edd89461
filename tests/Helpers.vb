Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helpers: temporary folders, disk images, a device whose writes can fail, and a way past the
''' messages that Reporter shows.
''' </summary>
Friend Module Helpers
  Friend Function NewFolder() As String
    Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Directory.CreateDirectory(path)
    Return path
  End Function

  ''' <summary>
  ''' Writes one 16-byte MBR slot into the block and marks the block as a boot record.
  ''' </summary>
  Friend Sub PutSlot(image() As Byte, block As Long, slot As Integer, type As Byte, start As UInteger, count As UInteger, Optional status As Byte = 0)
    Dim at As Long = block * 512 + 446 + slot * 16
    image(at) = status
    image(at + 4) = type
    BitConverter.GetBytes(start).CopyTo(image, at + 8)
    BitConverter.GetBytes(count).CopyTo(image, at + 12)
    image(block * 512 + 510) = &H55
    image(block * 512 + 511) = &HAA
  End Sub

  ''' <summary>
  ''' Runs the action while a timer closes every modal window that opens meanwhile; returns how many.
  ''' </summary>
  Friend Function ClosingMessages(action As Action) As Integer
    Dim closed As Integer = 0
    Using timer As New Timer With {.Interval = 100}
      AddHandler timer.Tick, Sub()
                               For Each window As Form In Application.OpenForms.Cast(Of Form).ToList()
                                 If window.Modal Then window.Close() : closed += 1
                               Next
                             End Sub
      timer.Start()
      action()
    End Using
    Return closed
  End Function

  ''' <summary>
  ''' A device of the given size whose writes fail on the blocks in Bad, each after Delay ms.
  ''' </summary>
  Friend NotInheritable Class FakeDevice
    Inherits cx.DeviceBase
    Implements cx.IDevice

    Friend ReadOnly Bad As New HashSet(Of Long)
    Friend Delay As Integer
    Private ReadOnly _blocks As Long

    Friend Sub New(blocks As Long)
      MyBase.New("fake")
      _blocks = blocks
    End Sub

    Friend Function TotalBlocks() As Long Implements cx.IDevice.TotalBlocks
      Return _blocks
    End Function

    Friend Function WriteBlocks(firstBlock As Long, data As Byte()) As String Implements cx.IDevice.WriteBlocks
      Threading.Thread.Sleep(Delay)
      Return If(Enumerable.Range(0, data.Length \ 512).Any(Function(i) Bad.Contains(firstBlock + i)), "bad", String.Empty)
    End Function

    Friend Overrides Function GetPath() As String
      Return String.Empty
    End Function
    Friend Overrides Function GetDeviceType() As cx.DeviceType
      Return cx.DeviceType.DiskImage
    End Function
    Friend Overrides Function GetArguments() As String
      Return String.Empty
    End Function
    Friend Overrides Function Validate(lock As Boolean, ByRef heldHandles As List(Of IntPtr)) As Boolean
      Return True
    End Function
    Friend Overrides Sub ApplyValidation(heldHandles As List(Of IntPtr))
    End Sub
  End Class
End Module
