Friend Module Dialogs
  Friend mainWindow As Form
  ''' <summary>
  ''' Held by every reader and writer of BadBlockScanner._statusText.
  ''' </summary>
  Friend [syncLock] As New Object

  Friend Function GetTypeName(ByVal deviceType As cx.DeviceType) As String
    Return deviceType.ToString
  End Function

  Friend Sub ShowHelp(ByVal owner As Form, ByVal text As String)
    MessageBox.Show(owner, text, owner.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
  End Sub

  Friend NotInheritable Class ItemSet(Of T)
    Private ReadOnly _items As New HashSet(Of T)

    Friend Function xv(ByVal item As T) As Boolean
      Return _items.Contains(item)
    End Function

    Friend Sub xw(ByVal item As T)
      _items.Add(item)
    End Sub
  End Class

  ''' <summary>
  ''' Lets the window repaint during a long scan.
  ''' </summary>
  Friend Sub vv()
    Application.DoEvents()
  End Sub

  ''' <summary>
  ''' Reads a big-endian field that was loaded as little-endian.
  ''' </summary>
  Friend Function wf(ByVal value As UInt32) As Long
    Dim bytes() As Byte = BitConverter.GetBytes(value)
    Array.Reverse(bytes)
    Return BitConverter.ToUInt32(bytes, 0)
  End Function

  ''' <summary>
  ''' A byte count as text, in the largest unit that keeps it at 1 or more.
  ''' </summary>
  Friend Function wk(ByVal bytes As Long) As String
    Dim units() As String = {"B", "KB", "MB", "GB", "TB"}
    Dim size As Double = bytes
    Dim unit As Integer = 0
    Do While size >= 1024 AndAlso unit < units.Length - 1
      size /= 1024
      unit += 1
    Loop
    Return size.ToString("0.##") & " " & units(unit)
  End Function
End Module

Friend Module ErrorLogger
  ''' <summary>
  ''' Writes the text and the arguments given to the trace log.
  ''' </summary>
  Friend Sub Log(ByVal text As String, ByVal ParamArray args() As Object)
    Trace.WriteLine((text & " " & String.Join(" ", args.Where(Function(arg) arg IsNot Nothing))).TrimEnd)
  End Sub
End Module

Friend Module Reporter
  ''' <summary>
  ''' Shows the text and the arguments given to the user.
  ''' </summary>
  Friend Sub Report(ByVal text As String, ByVal ParamArray args() As Object)
    MessageBox.Show(Dialogs.mainWindow, (text & " " & String.Join(" ", args.Where(Function(arg) arg IsNot Nothing))).TrimEnd, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
  End Sub
End Module
