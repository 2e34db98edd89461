''' <summary>
''' Shared helpers for the window layer. Report and Log join their arguments the same way, dropping
''' Nothing values and the trailing space left when none remain.
''' </summary>
Friend Module Dialogs
  Friend mainWindow As Form
  Friend [syncLock] As New Object

  Friend Function GetTypeName(ByVal deviceType As DiskModel.DeviceType) As String
    Return deviceType.ToString
  End Function

  Friend Sub ShowHelp(ByVal owner As Form, ByVal text As String)
    MessageBox.Show(owner, text, owner.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
  End Sub

  ' A big-endian field that was loaded as little-endian.
  Friend Function FromBigEndian(ByVal value As UInt32) As Long
    Dim bytes() As Byte = BitConverter.GetBytes(value)
    Array.Reverse(bytes)
    ' Example: &H11223344 is reversed to &H44332211. The result is read as unsigned, so it never
    ' comes back negative.
    Return BitConverter.ToUInt32(bytes, 0)
  End Function

  Friend Function FormatSize(ByVal bytes As Long) As String
    ' Example: 1536 gives a logarithm of about 1.06, so unit 1 and "1.5 KB". Zero or negative
    ' sizes use 1 for the logarithm, so they get unit 0, and sizes of 1024 TB and up stay in TB.
    Dim unit As Integer = CInt(Math.Min(4, Math.Floor(Math.Log(Math.Max(bytes, 1), 1024))))
    Return (bytes / 1024 ^ unit).ToString("0.##") & " " & {"B", "KB", "MB", "GB", "TB"}(unit)
  End Function
End Module

Friend Module ErrorLogger
  Friend Sub Log(ByVal text As String, ByVal ParamArray args() As Object)
    Trace.WriteLine((text & " " & String.Join(" ", args.Where(Function(arg) arg IsNot Nothing))).TrimEnd)
  End Sub
End Module

Friend Module Reporter
  Friend Sub Report(ByVal text As String, ByVal ParamArray args() As Object)
    MessageBox.Show(Dialogs.mainWindow, (text & " " & String.Join(" ", args.Where(Function(arg) arg IsNot Nothing))).TrimEnd, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
  End Sub
End Module
