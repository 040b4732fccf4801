' Builds a plain-text scan report for every node in colDevicesCreate. Each report joins the node's
' stored data with product lookups, the network's command class lists, associations, meter scale
' support and child class records. Each node's lines are collected in their own list, and all of
' those lists are held in MyReport until every node has been processed. The report is written to a
' file under the executable's Debug Logs folder only when Globals.gDebugLog is set; otherwise it
' is built and then discarded. A network object must be available, because the class lists are
' read from MyNetwork.
Imports Scheduler
Imports System.Text.RegularExpressions
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports System.Linq
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Collections.Generic
Imports Zensys.ZWave
Imports Zensys.ZWave.Enums
Imports Zensys.ZWave.Xml

Namespace HSPI_ZWave
Partial Class clsZwave



    ''' <summary>
    ''' Res is only used when the scan collection is empty, where it is handed to Util.LogInfo with
    ''' the message.
    ''' </summary>
    Friend Sub Devices_XX_DumpInfo(Optional ByRef Res As ControllerFunction = Nothing)

        ' A missing or empty collection is logged and ends the method before any file work, so an
        ' earlier report file is left untouched.
        If colDevicesCreate Is Nothing OrElse colDevicesCreate.Count <= 0 Then
            Util.LogInfo("There is no node information in the device scan collection to process.", Res, "")
            Exit Sub
        End If

        ' Without a network object the class lists cannot be read, so the method exits here
        ' without logging anything.
        If MyNetwork() Is Nothing Then
            Exit Sub
        End If

        Dim MyLines As List(Of String) = Nothing

        ' Each entry is one node's list of lines; the file is written only after the loop has
        ' finished every node.
        Dim MyReport As New List(Of List(Of String))

        Dim MyText As String

        For Each Nod As clsDevicesInfo In colDevicesCreate

            ' Null entries produce no section in the report.
            If Nod Is Nothing Then
                Continue For
            End If

            MyLines = New List(Of String)
            MyLines.Add(" ")
            MyLines.Add(" ========================= Node " & Nod.Node_ID.ToString & " ============================")
            ' The device name is appended whenever FoundDevice is set, independently of the Found
            ' flag.
            MyLines.Add("Z-Wave Device is " & Util.IIf(Nod.Found, "FOUND", "NOT Found") & Util.IIf(Nod.FoundDevice IsNot Nothing, " and is called " & Util.DeviceName(Nod.FoundDevice), ""))

            MyLines.Add("Generic Type = " & ZWave_Utils.GenericTypeName(Nod.ZWRoot.GenericType))
            MyLines.Add("Basic Type = " & ZWave_Utils.BasicTypeName(Nod.ZWRoot.BasicType))
            ' The specific type name is resolved within its generic type, so both values are
            ' passed.
            MyLines.Add("Specific Type = " & ZWave_Utils.SpecificTypeName(Nod.ZWRoot.GenericType, Nod.ZWRoot.SpecificType))
            ' Hex gives uppercase digits without leading zeros, e.g. a capability of 83 prints as
            ' "0x53".
            MyLines.Add("Capabilities=0x" & Hex(Nod.ZWRoot.Capability))
            MyLines.Add("Security=0x" & Hex(Nod.ZWRoot.Security))
            MyLines.Add("Manufacturer = " & MfgIDToString(Nod.Manufacturer_ID) & " (0x" & Hex(Nod.Manufacturer_ID) & "), Type 0x" & Hex(Nod.Manufacturer_Prod_Type) & ", ID 0x" & Hex(Nod.Manufacturer_Prod_ID))

            Dim MyProds As List(Of ZWave_Company.ZWProductData.ZWProductData) = Nothing

            ' GetAll may return several matching products, and each one gets its own line below.
            MyProds = clsZWaveProductIS.GetAll(Nod)

            If MyProds IsNot Nothing AndAlso MyProds.Count > 0 Then

                For Each MyProd As ZWave_Company.ZWProductData.ZWProductData In MyProds
                    ' The null fields are set to empty strings on the returned objects so the
                    ' concatenation and the Trim call on the frequency cannot fail on Nothing.
                    If MyProd.Product_Frequency Is Nothing Then MyProd.Product_Frequency = ""
                    If MyProd.Product_Name Is Nothing Then MyProd.Product_Name = ""
                    If MyProd.Product_SKU Is Nothing Then MyProd.Product_SKU = ""
                    If MyProd.Cert_ID Is Nothing Then MyProd.Cert_ID = ""

                    MyLines.Add(".... Product is " & MyProd.Product_SKU & " = " & MyProd.Product_Name & " (" & MyProd.Product_Frequency.Trim & ") Cert=" & MyProd.Cert_ID)

                Next

            Else
                MyLines.Add("Manufacturer information does NOT match any certified or known products.")
            End If

            ' Channel and Instance are handled exclusively; any other status adds no line.
            If Nod.Multi_Channel = ZW_ConstantsEnums.Multi_Channel_Status.Channel Then
                MyLines.Add("Supports Multi-CHANNEL and has " & Nod.Multi_Channel_Endpoints.ToString & " Endpoints.")
            ElseIf Nod.Multi_Channel = ZW_ConstantsEnums.Multi_Channel_Status.Instance Then
                ' The enum name is shortened, e.g. COMMAND_CLASS_SWITCH_BINARY becomes
                ' SWITCH_BINARY.
                MyLines.Add("Supports Multi-INSTANCE and has " & Nod.Multi_Instance_Info.MICCCount.ToString & " instances of " & Nod.Multi_Instance_Info.MICC.ToString.Replace("COMMAND_CLASS_", ""))
            End If

            ' All four class lists are read only when Classes_Present is true; each list is
            ' fetched once for the null and count check and again for the loop.
            If MyNetwork.Classes_Present(Nod.Node_ID) Then

                MyLines.Add("Classes are Present:")

                If MyNetwork.Classes_Supported(Nod.Node_ID) IsNot Nothing AndAlso MyNetwork.Classes_Supported(Nod.Node_ID).Count > 0 Then

                    For Each CL As Zensys.ZWave.CommandClasses.Types In MyNetwork.Classes_Supported(Nod.Node_ID)
                        MyLines.Add(".........." & "Supported: " & CL.ToString)

                    Next

                End If

                If MyNetwork.Classes_Supported_Secure(Nod.Node_ID) IsNot Nothing AndAlso MyNetwork.Classes_Supported_Secure(Nod.Node_ID).Count > 0 Then

                    For Each CL As Zensys.ZWave.CommandClasses.Types In MyNetwork.Classes_Supported_Secure(Nod.Node_ID)
                        MyLines.Add(".........." & "Supported Secure: " & CL.ToString)

                    Next

                End If

                If MyNetwork.Classes_Controlled(Nod.Node_ID) IsNot Nothing AndAlso MyNetwork.Classes_Controlled(Nod.Node_ID).Count > 0 Then

                    For Each CL As Zensys.ZWave.CommandClasses.Types In MyNetwork.Classes_Controlled(Nod.Node_ID)
                        MyLines.Add(".........." & "Controlled: " & CL.ToString)

                    Next

                End If

                If MyNetwork.Classes_Controlled_Secure(Nod.Node_ID) IsNot Nothing AndAlso MyNetwork.Classes_Controlled_Secure(Nod.Node_ID).Count > 0 Then

                    For Each CL As Zensys.ZWave.CommandClasses.Types In MyNetwork.Classes_Controlled_Secure(Nod.Node_ID)
                        MyLines.Add(".........." & "Controlled Secure: " & CL.ToString)

                    Next

                End If


            Else
                MyLines.Add("Classes are NOT Present")

            End If

            MyLines.Add("HomeID = " & Nod.ZWRoot.HomeID)
            MyLines.Add("Version = " & Nod.ZWRoot.Version)

            ' The highest group is shown only when the node reported its group limits.
            If Nod.Got_Assoc_Group_Limits Then
                MyLines.Add("Reports that it has association group limits, with a max of " & Nod.Associations.Highest_Ass_Group.ToString)
            End If

            ' Group numbers are joined with ", ", and the first entry is detected by the text
            ' still being empty, e.g. groups 1, 2 and 3 give "1, 2, 3".
            If Nod.Associations.Num_Ass_Groups_Added > 0 Then
                MyText = ""
                For Each MyG As Byte In Nod.Associations.AssGroupList
                    If String.IsNullOrEmpty(MyText.Trim) Then
                        MyText = MyG.ToString
                    Else
                        MyText &= ", " & MyG.ToString
                    End If
                Next
                MyLines.Add("Has Association Groups: " & MyText)
            Else
                MyLines.Add("No Association Groups")
            End If

            ' The same variable is reused for each group's association array.
            Dim MyAss As Class_NoObfuscation.AssNodeEnd() = Nothing

            If Nod.Associations IsNot Nothing AndAlso Nod.Associations.Num_Ass_Groups_Added > 0 Then

                MyLines.Add("Has The Following Associations:")

                MyText = ""
                For Each MyG As Byte In Nod.Associations.AssGroupList
                    ' The trailing " = " marks that no node has been appended yet, e.g. group 1
                    ' with nodes 1 and 5 gives "..........Group 1 = 1, 5".
                    MyText = ".........." & "Group " & MyG.ToString & " = "

                    MyAss = Nod.Associations.AssGroup_GetAssociations(MyG)

                    If MyAss IsNot Nothing AndAlso MyAss.Count > 0 Then
                        For Each ass As Class_NoObfuscation.AssNodeEnd In MyAss
                            If MyText.EndsWith(" = ") Then
                                MyText &= ass.Node.ToString
                            Else
                                MyText &= ", " & ass.Node.ToString
                            End If
                        Next
                    Else
                        MyText &= "Has no nodes"
                    End If
                    MyLines.Add(MyText)
                Next
            Else
                MyLines.Add("Has NO Associations Data")
            End If

            ' The meter line is emitted only when a meter support object exists.
            If Nod.Meter_Support_Obj IsNot Nothing Then
                MyLines.Add("Has METER Capabilities:")
                MyText = ""

                MyText &= "Meter=" & Nod.Meter_Support_Obj.Meter_Type.ToString
                MyText &= " Reset=" & Nod.Meter_Support_Obj.Reset_Supported.ToString

                MyText &= " Scale Supp="

                Dim tVal As String

                ' sValue is the scale index from 0 to 7, and Flag is its bit mask (1, 2, 4 up to
                ' 128) passed to Scale_Supported. Scales whose name is NOT_SUPPORTED, compared
                ' case-insensitively, are left out.
                For sValue As Byte = 0 To 7
                    ' 2 ^ sValue is a Double; the largest value, 128, still fits in a Byte.
                    Dim Flag As Byte = CByte(2 ^ sValue)
                    ' Only the first listed entry is written without a leading ", " separator.
                    If sValue = 0 Then
                        tVal = Nod.Meter_Support_Obj.Scale_Supported(Flag).ToString
                        If Not tVal.ToUpper = "NOT_SUPPORTED" Then
                            MyText &= sValue.ToString & "=" & tVal
                        End If
                    Else
                        tVal = Nod.Meter_Support_Obj.Scale_Supported(Flag).ToString
                        If Not tVal.ToUpper = "NOT_SUPPORTED" Then
                            ' The comma is skipped while the text still ends with " Scale Supp=",
                            ' so if scale 0 is unsupported the first listed scale gets no leading
                            ' separator, e.g. "1=…, 3=…".
                            MyText &= Util.IIf(MyText.EndsWith(" Scale Supp="), "", ", ") & sValue.ToString & "=" & tVal
                        End If
                    End If
                Next

                MyLines.Add(MyText)

            End If


            Dim MyConst As List(Of clsZWaveDataV3dot0) = Nod.ChildClasses

            ' Each child record gets a block between "+" rule lines.
            If MyConst IsNot Nothing AndAlso MyConst.Count > 0 Then
                For Each CC As clsZWaveDataV3dot0 In MyConst
                    If CC Is Nothing Then Continue For
                    MyLines.Add("        " & "++++++++++++++++++++++++++")
                    MyText = CC.CommandClass.ToString.Replace("COMMAND_CLASS_", "")
                    ' The endpoint is printed only when the instance is above zero; Type, SubType
                    ' and Scale below follow the same rule.
                    If CC.CommandClass_Instance > 0 Then
                        MyText &= " EndPoint=" & CC.CommandClass_Instance.ToString
                    End If
                    MyText &= " Ver=" & CC.CommandClass_Version.ToString

                    If CC.ccs_Type > 0 Then
                        MyText &= " Type=" & CC.ccs_Type.ToString
                    End If

                    If CC.ccs_SubType > 0 Then
                        MyText &= " SubType=" & CC.ccs_SubType.ToString
                    End If

                    If CC.ccs_Scale > 0 Then
                        MyText &= " Scale=" & CC.ccs_Scale.ToString
                    End If

                    MyLines.Add(MyText)
                    ' The text is reset to an eight-space indent after each emitted line so that
                    ' the following detail lines stay indented inside the block.
                    MyText = "        "

                    If CC.Scene_Button > 0 Then
                        MyText &= "Scene Button=" & CC.Scene_Button.ToString
                        MyLines.Add(MyText)
                        MyText = "        "
                    End If

                    If CC.Support_Byte IsNot Nothing AndAlso CC.Support_Byte.Length > 0 Then
                        MyText &= "Support Bytes=" & ZWaveAPI.Debug_Frame(CC.Support_Byte)
                        MyLines.Add(MyText)
                        MyText = "        "
                    End If

                    ' The wake-up values belong to the node rather than the child record, so this
                    ' same line repeats in every child block whenever Maximum_Time is above zero.
                    If Nod.WakeUp_Support.Maximum_Time > 0 Then
                        MyText &= "Wake Up Min=" & Nod.WakeUp_Support.Minimum_Time.ToString
                        MyText &= ", Max=" & Nod.WakeUp_Support.Maximum_Time.ToString
                        MyText &= ", Default=" & Nod.WakeUp_Support.Default_Time.ToString
                        MyText &= ", Interval=" & Nod.WakeUp_Support.Interval_Time.ToString
                        MyText &= ", VALID=" & Nod.WakeUp_Support.ValidData.ToString

                        MyLines.Add(MyText)
                        MyText = "        "
                    End If

                    MyLines.Add("        " & "++++++++++++++++++++++++++")
                Next
            Else
                MyLines.Add(" -- No Child Class Records --")
            End If

            ' A node is labelled root when either count exceeds one; Or does not short-circuit, so
            ' both counts are always evaluated.
            If Count_Device_Command_Classes(Nod) > 1 Or Nod.ChildClassesCount > 1 Then
                MyLines.Add(" *** ROOT DEVICE ***")
            Else
                MyLines.Add(" *** non-root device ***")
            End If

            MyLines.Add(" --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- --- ---")

            MyReport.Add(MyLines)

        Next Nod

        ' Without the debug log flag the whole report is discarded.
        If Globals.gDebugLog Then

            ' The Debug Logs folder is created beneath the executable path if it is missing,
            ' before the first write.
            Dim path = Util.FixPath(Globals.gExePath & "\Debug Logs\ZWave_Scan_Report.txt")
            If Not Directory.Exists(Util.FixPath(Globals.gExePath & "\Debug Logs")) Then
                Directory.CreateDirectory(Util.FixPath(Globals.gExePath & "\Debug Logs"))
            End If

            ' Passing False overwrites the file with the date and time header, so each run
            ' replaces the previous report.
            My.Computer.FileSystem.WriteAllText(path, DateTime.Now.ToLongDateString & " at " & DateTime.Now.ToLongTimeString & vbCrLf, False)

            For Each MyLines In MyReport
                ' Every list added above is non-null, so this check only guards the loop.
                If MyLines Is Nothing Then Continue For

                For Each Line As String In MyLines
                    ' Each line is appended with its own WriteAllText call, which opens and closes
                    ' the file once per line.
                    My.Computer.FileSystem.WriteAllText(path, Line & vbCrLf, True)
                Next

            Next


        End If

    End Sub

End Class
End Namespace
