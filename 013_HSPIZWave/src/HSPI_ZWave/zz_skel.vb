Namespace HSPI_ZWave
<Serializable()> Friend Class clsZWaveRootSTORAGE
End Class
<Serializable()> Friend Class clsZWaveRootSTORAGE_V2
End Class
<Serializable()> Friend Class clsZWaveRoot
End Class
<Serializable()> Friend Class clsZWaveDataSTORAGE
End Class
<Serializable()> Friend Class clsZWaveDataSTORAGE_2dot0
End Class
<Serializable()> Friend Class clsZWaveDataV2dot2
End Class
<Serializable()> Friend Class clsZWaveData
End Class
Friend Class RFNSObject
End Class
Friend Class clsRescanObject
End Class
Friend Class DelayedExecute_Obj
End Class
<Serializable()> Friend Class EvTrig_ZWAVE
End Class
End Namespace
