
' Describes one Z-Wave interface by its model. The constructor accepts only defined model values,
' stores the model and derives the connection type from it, while ZModelName turns the model into
' a display name.
Namespace HSPI_ZWave
<Serializable>
Public Class clsZW_IFace
    Public ZModel As ZW_ConstantsEnums.ZwaveInterfaceModel
    Public ZType As ZW_ConstantsEnums.ZwaveInterfaceType
    Public ReadOnly Property ZModelName As String
        Get
            Try
                ' A model with no matching case gives "Unknown/None"; "Error/Unknown" appears only
                ' if the lookup throws.
                ZModelName = ZWInterfaceModelName()
            Catch ex As Exception
                ZModelName = "Error/Unknown"
            End Try
        End Get
    End Property

    Private Function ZWInterfaceModelName() As String
        Select Case ZModel
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.INTERNAL
                Return "Internal"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.a_NONE
                Return "None"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.b_ZTROLLER_SERIAL
                Return "HomeSeer Z-Troller"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.c_COMPORT
                Return "Generic Serial Controller"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.d_ETHERNET
                Return "Ethernet Interface"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.ZNET
                Return "HomeSeer Z-NET Ethernet"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.HS_UZB
                Return "HomeSeer SmartStick +"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.ZWAVE_ME_UZB
                Return "Z-Wave.me UZB"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.AEON_LABS
                Return "Aeon Labs Aeotec Z-Stick"
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.SIGMA_UZB
                Return "Sigma Designs UZB"
        End Select
        ' Reached for any model value that has no case above.
        Return "Unknown/None"
    End Function

    Public Sub New(Model As ZW_ConstantsEnums.ZwaveInterfaceModel)
        ' A cast integer outside the enum throws here, so at construction ZModel always holds a
        ' defined member.
        If Not [Enum].IsDefined(GetType(ZW_ConstantsEnums.ZwaveInterfaceModel), Model) Then
            Throw New Exception("You must provide a valid model when initializing this class.")
        End If
        ZModel = Model

        ' Only ZNET and d_ETHERNET map to ETHERNET; INTERNAL, a_NONE and every other model become
        ' SERIAL. ZType is set only here, so later changes to the public ZModel field do not
        ' update it.
        Select Case Model
            Case ZW_ConstantsEnums.ZwaveInterfaceModel.ZNET, ZW_ConstantsEnums.ZwaveInterfaceModel.d_ETHERNET
                Me.ZType = ZW_ConstantsEnums.ZwaveInterfaceType.ETHERNET
            Case Else
                Me.ZType = ZW_ConstantsEnums.ZwaveInterfaceType.SERIAL
        End Select
    End Sub
End Class
End Namespace
