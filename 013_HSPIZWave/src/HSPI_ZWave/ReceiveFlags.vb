Namespace HSPI_ZWave
''' <summary>
''' The encapsulations a received command came in, as eReceiveFlags bits.
''' </summary>
Friend Class ReceiveFlags
    ''' <summary>
    ''' Starts with no bits set. The Set methods only OR bits in and nothing here clears them, so a
    ''' flag stays set once set.
    ''' </summary>
    Private mvarFlags As eReceiveFlags = eReceiveFlags.flag_None

    Friend ReadOnly Property IsCRC16 As Boolean
        Get
            ' Masks out just the CRC16 bit, so the result is true whatever other encapsulation
            ' bits are also set.
            Return (mvarFlags And eReceiveFlags.flag_CRC16) <> 0
        End Get
    End Property

    Friend ReadOnly Property IsSecurity As Boolean
        Get
            Return (mvarFlags And eReceiveFlags.flag_Security) <> 0
        End Get
    End Property

    Friend Sub SetCRC16()
        ' Calling this again has no further effect, because ORing a bit that is already set leaves
        ' the flags unchanged.
        mvarFlags = mvarFlags Or eReceiveFlags.flag_CRC16
    End Sub

    Friend Sub SetMultiChannel()
        mvarFlags = mvarFlags Or eReceiveFlags.flag_MultiChannel
    End Sub

    Friend Sub SetMultiCommand()
        mvarFlags = mvarFlags Or eReceiveFlags.flag_MultiCommand
    End Sub

    Friend Sub SetSecurity()
        mvarFlags = mvarFlags Or eReceiveFlags.flag_Security
    End Sub

    Friend Sub SetTransport()
        mvarFlags = mvarFlags Or eReceiveFlags.flag_Transport
    End Sub
End Class
End Namespace
