Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Helpers
  ' Writes the bytes to a file of that name in a new folder.
  Friend Function NewFile(name As String, data() As Byte) As String
    Dim path As String = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName, name)
    Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
    File.WriteAllBytes(path, data)
    Return path
  End Function

  ' Runs the action; returns how many modal windows it opened, which a timer closes with the next
  ' of the answers, or with Cancel once they run out.
  Friend Function ClosingMessages(action As Action, ParamArray answers() As DialogResult) As Integer
    Dim closed As Integer = 0
    Using timer As New Timer With {.Interval = 100, .Enabled = True}
      AddHandler timer.Tick,
        Sub()
          For Each window As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList
            window.DialogResult = If(closed < answers.Length, answers(closed), DialogResult.Cancel)
            closed += 1
          Next
        End Sub
      action()
    End Using
    Return closed
  End Function

  ' A device of a million blocks whose writes take Delay ms and fail on block Bad.
  Friend NotInheritable Class FakeDevice
    Inherits DiskModel.DeviceBase
    Implements DiskModel.IDevice

    Friend Bad As Long = -1
    Friend Delay As Integer

    Friend Sub New()
      MyBase.New("fake")
    End Sub

    Private Function Size() As Long Implements DiskModel.IDevice.TotalBlocks
      Return 1000000
    End Function

    Private Function Write(firstBlock As Long, data As Byte()) As String Implements DiskModel.IDevice.WriteBlocks
      Threading.Thread.Sleep(Delay)
      Return If(Bad >= firstBlock AndAlso Bad < firstBlock + data.Length \ 512, "bad", String.Empty)
    End Function
  End Class
End Module
