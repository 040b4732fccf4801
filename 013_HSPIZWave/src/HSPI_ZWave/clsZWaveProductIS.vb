' Matches devices against product catalog entries. Constructing an instance fills the Shared list
' from ZWProductDataFill. The Shared lookups then compare the manufacturer ID, product type and
' product ID of each entry in order against a device's root data or a clsDevicesInfo. Until an
' instance has been built, the lookups return their empty results.
Imports ZWave_Company.ZWProductData
Imports Zensys.ZWave.CommandClasses
Namespace HSPI_ZWave
Friend Class clsZWaveProductIS
	''' <summary>
	''' Shared by every instance. Each new instance replaces the whole list.
	''' </summary>
	Private Shared col As List(Of ZWave_Company.ZWProductData.ZWProductData)
	Public Sub New()
		Dim DataFill As New ZWave_Company.ZWProductData.ZWProductDataFill
		col = DataFill.GetData
	End Sub
	''' <summary>
	''' Wraps text in double quotes. Nothing becomes a pair of quote characters.
	''' </summary>
	Private Function Q(sIN As String) As String
		If sIN Is Nothing Then sIN = ""
		Return """" & sIN & """"
	End Function
	''' <summary>
	''' Appends one entry to the Shared list, so the list must already have been loaded by the
	''' constructor.
	''' </summary>
	Private Sub AddData(Cert_ID As String, MFG_ID As UInt16, MFG_Prod_Type As UInt16, MFG_Prod_ID As UInt16,
					MFG_Trio As String, Product_SKU As String, Product_Name As String, Product_Frequency As String, Product_Category As String)
		Dim PD As New ZWave_Company.ZWProductData.ZWProductData
		PD.Cert_ID = Cert_ID
		PD.MFG_ID = MFG_ID
		PD.MFG_Prod_Type = MFG_Prod_Type
		PD.MFG_Prod_ID = MFG_Prod_ID
		PD.MFG_Trio = MFG_Trio
		PD.Product_SKU = Product_SKU
		PD.Product_Name = Product_Name
		PD.Product_Frequency = Product_Frequency
		PD.Product_Category = Product_Category
		col.Add(PD)
	End Sub
	''' <summary>
	''' Returns the first entry whose three IDs all match. When there is no list, no device, no
	''' match or no ZWData, it returns a new empty ZWProductData instead of Nothing.
	''' </summary>
	Friend Shared Function GetFirst(ByRef ZD As clsZWaveDevice) As ZWProductData
		If col Is Nothing Then Return New ZWProductData
		If col.Count < 1 Then Return New ZWProductData
		If ZD Is Nothing Then Return New ZWProductData
		If ZD.ZWData Is Nothing Then Return New ZWProductData
		For Each D As ZWProductData In col
			If Not D.MFG_ID = ZD.ZWRoot.Manufacturer_ID Then Continue For
			If Not D.MFG_Prod_Type = ZD.ZWRoot.Manufacturer_Prod_Type Then Continue For
			If Not D.MFG_Prod_ID = ZD.ZWRoot.Manufacturer_Prod_ID Then Continue For
			Return D
		Next
		Return New ZWProductData
	End Function
	''' <summary>
	''' Returns Nothing when the lookup cannot run, but an empty list when it runs and finds no
	''' match.
	''' </summary>
	Friend Shared Function GetAll(ByRef ZD As clsZWaveDevice) As List(Of ZWProductData)
		If col Is Nothing Then Return Nothing
		If col.Count < 1 Then Return Nothing
		If ZD Is Nothing Then Return Nothing
		If ZD.ZWData Is Nothing Then Return Nothing
		Dim ReturnList As New List(Of ZWProductData)
		For Each D As ZWProductData In col
			If Not D.MFG_ID = ZD.ZWRoot.Manufacturer_ID Then Continue For
			If Not D.MFG_Prod_Type = ZD.ZWRoot.Manufacturer_Prod_Type Then Continue For
			If Not D.MFG_Prod_ID = ZD.ZWRoot.Manufacturer_Prod_ID Then Continue For
			ReturnList.Add(D)
		Next
		Return ReturnList
	End Function
	Friend Shared Function GetAll(ByRef CD As clsDevicesInfo) As List(Of ZWProductData)
		If col Is Nothing Then Return Nothing
		If col.Count < 1 Then Return Nothing
		If CD Is Nothing Then Return Nothing
		' The sum works as a quick "all unknown" test. When all three IDs are 0 the sum is 0 and
		' no search is made.
		Dim DeviceUnknown As Integer = CD.Manufacturer_ID + CInt(CD.Manufacturer_Prod_ID) + CInt(CD.Manufacturer_Prod_Type)
		If DeviceUnknown = 0 Then Return Nothing
		Dim ReturnList As New List(Of ZWProductData)
		For Each D As ZWProductData In col
			If Not D.MFG_ID = CD.Manufacturer_ID Then Continue For
			If Not D.MFG_Prod_Type = CD.Manufacturer_Prod_Type Then Continue For
			If Not D.MFG_Prod_ID = CD.Manufacturer_Prod_ID Then Continue For
			ReturnList.Add(D)
		Next
		Return ReturnList
	End Function
End Class
End Namespace
