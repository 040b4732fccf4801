Namespace HSPI_ZWave
Friend Class RFNSObject
End Class
Friend Class clsRescanObject
End Class
Friend Class DelayedExecute_Obj
End Class
<Serializable()> Friend Class EvTrig_ZWAVE
End Class
End Namespace
