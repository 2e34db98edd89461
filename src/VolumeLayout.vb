''' <summary>
''' Holds six layout values behind Get/Set pairs that store and return them with no checks or
''' computation.
''' </summary>
Friend NotInheritable Class VolumeLayout
    ''' <summary>
    ''' First and last are signed Integer while the other four are UInteger, so only these two can
    ''' hold negatives, and no setter checks first against last.
    ''' </summary>
    Private m_first As Integer
    Private m_last As Integer
    Private m_size As UInteger
    Private m_offset As UInteger
    ''' <summary>
    ''' Holds whatever SetChecksum stores; nothing in this class computes or verifies it.
    ''' </summary>
    Private m_checksum As UInteger
    Private m_flags As UInteger

    Public Function GetFirst() As Integer
        Return m_first
    End Function

    Public Sub SetFirst(value As Integer)
        m_first = value
    End Sub

    Public Function GetLast() As Integer
        Return m_last
    End Function

    Public Sub SetLast(value As Integer)
        m_last = value
    End Sub

    Public Function GetSize() As UInteger
        Return m_size
    End Function

    Public Sub SetSize(value As UInteger)
        m_size = value
    End Sub

    Public Function GetOffset() As UInteger
        Return m_offset
    End Function

    Public Sub SetOffset(value As UInteger)
        m_offset = value
    End Sub

    Public Function GetChecksum() As UInteger
        Return m_checksum
    End Function

    Public Sub SetChecksum(value As UInteger)
        m_checksum = value
    End Sub

    Public Function GetFlags() As UInteger
        Return m_flags
    End Function

    Public Sub SetFlags(value As UInteger)
        m_flags = value
    End Sub
End Class
