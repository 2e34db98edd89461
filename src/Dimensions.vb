''' <summary>
''' Stores a width and a height as plain integers, each read and written through its own get and set
''' pair, while the reported item size stays fixed.
''' </summary>
Friend NotInheritable Class Dimensions
    Inherits ItemBase
    Private m_width As Integer
    Public Function GetWidth() As Integer
        Return m_width
    End Function
    ''' <summary>
    ''' Any integer is stored unchanged, including zero or negative values.
    ''' </summary>
    Public Sub SetWidth(value As Integer)
        m_width = value
    End Sub

    Private m_height As Integer
    Public Function GetHeight() As Integer
        Return m_height
    End Function
    Public Sub SetHeight(value As Integer)
        m_height = value
    End Sub

    ''' <summary>
    ''' Returns 4 whatever width and height hold.
    ''' </summary>
    Public Overrides Function GetItemSize() As Byte
        Return 4
    End Function
End Class
