namespace HSPI_ZWaveGui.Model.ZWave
{
    /// <summary>
    /// The controller functions of the advanced functions page; GetKey gives the name the Z-Wave
    /// plugin's ZwaveFunction takes.
    /// </summary>
    public enum EControllerFunction
    {
        Add,
        Remove,
        AddUnsecure,
        NodeTest,
        Optimize,
        OptimizeFull,
        RestartInterface
    }

    /// <summary>
    /// Interface models. They travel as numbers between this plugin and the Z-Wave plugin, so each
    /// value equals the Z-Wave plugin's ZwaveInterfaceModel.
    /// </summary>
    public enum EInterfaceModel
    {
        NONE = 0,
        b_ZTROLLER_SERIAL = 1,
        c_COMPORT = 2,
        d_ETHERNET = 3,
        ZNET = 4,
        HS_UZB = 5,
        ZWAVE_ME_UZB = 6,
        AEON_LABS = 7,
        SIGMA_UZB = 8,
        INTERNAL = 9
    }

    /// <summary>How an interface model is connected; values equal the Z-Wave plugin's ZwaveInterfaceType.</summary>
    public enum EInterfaceType
    {
        SERIAL = 0,
        ETHERNET = 1,
        USB_HID = 2,
        USB_FTDI_Cooper = 3
    }
}
