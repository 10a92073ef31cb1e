''' <summary>
''' Gives typed access to a raw byte buffer laid out as a power broadcast message: a 32-bit event
''' type at offset 0, 32-bit state flags at offset 4, a 32-bit length at offset 8, and that many
''' bytes of state data starting at offset 12. New(size) allocates size + 1 bytes, because a VB
''' array bound is an upper index, and SystemPowerState likewise returns a Length + 1 array holding
''' Length copied bytes.
''' </summary>
Public Class PowerBroadcast
    Private m_data() As Byte

    Public Sub New(ByVal size As Integer)
        m_data = New Byte(size) {}
    End Sub

    Public ReadOnly Property Data() As Byte()
        Get
            Return m_data
        End Get
    End Property
    Public Property Message() As TPlatform.PowerEventType
        Get
            Return CType(BitConverter.ToInt32(m_data, 0), TPlatform.PowerEventType)
        End Get
        Set(ByVal Value As TPlatform.PowerEventType)
            BitConverter.GetBytes(CInt(Value)).CopyTo(m_data, 0)
        End Set
    End Property
    Public Property Flags() As TPlatform.PowerState
        Get
            Return CType(BitConverter.ToInt32(m_data, 4), TPlatform.PowerState)
        End Get
        Set(ByVal Value As TPlatform.PowerState)
            BitConverter.GetBytes(CInt(Value)).CopyTo(m_data, 4)
        End Set
    End Property
    Public ReadOnly Property Length() As Integer
        Get
            Return BitConverter.ToInt32(m_data, 8)
        End Get
    End Property
    Public ReadOnly Property SystemPowerState() As Byte()
        Get
            Dim result(Length) As Byte
            Buffer.BlockCopy(m_data, 12, result, 0, Length)
            Return result
        End Get
    End Property
End Class
