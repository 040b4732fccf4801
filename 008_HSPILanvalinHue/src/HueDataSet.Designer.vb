'''<summary>
'''Represents a strongly typed in-memory cache of data.
'''</summary>
<Global.System.Serializable(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.ComponentModel.ToolboxItem(true),  _
 Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedDataSetSchema"),  _
 Global.System.Xml.Serialization.XmlRootAttribute("HueDataSet"),  _
 Global.System.ComponentModel.Design.HelpKeywordAttribute("vs.data.DataSet")>  _
Partial Public Class HueDataSet
    Inherits Global.System.Data.DataSet
    
    Private tableMyLightsTable As MyLightsTableDataTable
    
    Private tableMyBridgesTable As MyBridgesTableDataTable
    
    Private tableMyGroupsTable As MyGroupsTableDataTable
    
    Private tableMyScenesTable As MyScenesTableDataTable
    
    Private tableMySensorsTable As MySensorsTableDataTable
    
    Private tableMyRulesTable As MyRulesTableDataTable
    
    Private tableMyBridgeSceneTable As MyBridgeSceneTableDataTable
    
    Private tableMyPresetsTable As MyPresetsTableDataTable
    
    Private tableRecoverLightTable As RecoverLightTableDataTable
    
    Private tableUsageTable As UsageTableDataTable
    
    Private tableLampTypesTable As LampTypesTableDataTable
    
    Private tableSensorTypesTable As SensorTypesTableDataTable
    
    Private relationMyBridges_MyLightsTable As Global.System.Data.DataRelation
    
    Private relationMyBridgesTable_MySensorsTable As Global.System.Data.DataRelation
    
    Private relationMyBridgesTable_MyRulesTabel As Global.System.Data.DataRelation
    
    Private relationBridgeSerial_BridgeScenes As Global.System.Data.DataRelation
    
    Private relationRecoverLight_MyBridgesTable As Global.System.Data.DataRelation
    
    Private relationRecoverLightTable_MyLightsTable As Global.System.Data.DataRelation
    
    Private relationMySensorsTable_MyBridgesTable As Global.System.Data.DataRelation
    
    Private relationMyRulesTable_MyBridgesTable As Global.System.Data.DataRelation
    
    Private relationMyBridgesTable_MyGroupsTable As Global.System.Data.DataRelation
    
    Private relationUsageTable_MyLightsTable As Global.System.Data.DataRelation
    
    Private relationLampTypesTabl_MyLightsTable As Global.System.Data.DataRelation
    
    Private relationSensorTypesTable_MySensorsTable As Global.System.Data.DataRelation
    
    Private _schemaSerializationMode As Global.System.Data.SchemaSerializationMode = Global.System.Data.SchemaSerializationMode.IncludeSchema
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Public Sub New()
        MyBase.New
        Me.BeginInit
        Me.InitClass
        Dim schemaChangedHandler As Global.System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler MyBase.Relations.CollectionChanged, schemaChangedHandler
        Me.EndInit
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context, false)
        If (Me.IsBinarySerialized(info, context) = true) Then
            Me.InitVars(false)
            Dim schemaChangedHandler1 As Global.System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
            AddHandler Me.Tables.CollectionChanged, schemaChangedHandler1
            AddHandler Me.Relations.CollectionChanged, schemaChangedHandler1
            Return
        End If
        Dim strSchema As String = CType(info.GetValue("XmlSchema", GetType(String)),String)
        If (Me.DetermineSchemaSerializationMode(info, context) = Global.System.Data.SchemaSerializationMode.IncludeSchema) Then
            Dim ds As Global.System.Data.DataSet = New Global.System.Data.DataSet()
            ds.ReadXmlSchema(New Global.System.Xml.XmlTextReader(New Global.System.IO.StringReader(strSchema)))
            If (Not (ds.Tables("MyLightsTable")) Is Nothing) Then
                MyBase.Tables.Add(New MyLightsTableDataTable(ds.Tables("MyLightsTable")))
            End If
            If (Not (ds.Tables("MyBridgesTable")) Is Nothing) Then
                MyBase.Tables.Add(New MyBridgesTableDataTable(ds.Tables("MyBridgesTable")))
            End If
            If (Not (ds.Tables("MyGroupsTable")) Is Nothing) Then
                MyBase.Tables.Add(New MyGroupsTableDataTable(ds.Tables("MyGroupsTable")))
            End If
            If (Not (ds.Tables("MyScenesTable")) Is Nothing) Then
                MyBase.Tables.Add(New MyScenesTableDataTable(ds.Tables("MyScenesTable")))
            End If
            If (Not (ds.Tables("MySensorsTable")) Is Nothing) Then
                MyBase.Tables.Add(New MySensorsTableDataTable(ds.Tables("MySensorsTable")))
            End If
            If (Not (ds.Tables("MyRulesTable")) Is Nothing) Then
                MyBase.Tables.Add(New MyRulesTableDataTable(ds.Tables("MyRulesTable")))
            End If
            If (Not (ds.Tables("MyBridgeSceneTable")) Is Nothing) Then
                MyBase.Tables.Add(New MyBridgeSceneTableDataTable(ds.Tables("MyBridgeSceneTable")))
            End If
            If (Not (ds.Tables("MyPresetsTable")) Is Nothing) Then
                MyBase.Tables.Add(New MyPresetsTableDataTable(ds.Tables("MyPresetsTable")))
            End If
            If (Not (ds.Tables("RecoverLightTable")) Is Nothing) Then
                MyBase.Tables.Add(New RecoverLightTableDataTable(ds.Tables("RecoverLightTable")))
            End If
            If (Not (ds.Tables("UsageTable")) Is Nothing) Then
                MyBase.Tables.Add(New UsageTableDataTable(ds.Tables("UsageTable")))
            End If
            If (Not (ds.Tables("LampTypesTable")) Is Nothing) Then
                MyBase.Tables.Add(New LampTypesTableDataTable(ds.Tables("LampTypesTable")))
            End If
            If (Not (ds.Tables("SensorTypesTable")) Is Nothing) Then
                MyBase.Tables.Add(New SensorTypesTableDataTable(ds.Tables("SensorTypesTable")))
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            Me.Merge(ds, false, Global.System.Data.MissingSchemaAction.Add)
            Me.InitVars
        Else
            Me.ReadXmlSchema(New Global.System.Xml.XmlTextReader(New Global.System.IO.StringReader(strSchema)))
        End If
        Me.GetSerializationData(info, context)
        Dim schemaChangedHandler As Global.System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler Me.Relations.CollectionChanged, schemaChangedHandler
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property MyLightsTable() As MyLightsTableDataTable
        Get
            Return Me.tableMyLightsTable
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property MyBridgesTable() As MyBridgesTableDataTable
        Get
            Return Me.tableMyBridgesTable
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property MyGroupsTable() As MyGroupsTableDataTable
        Get
            Return Me.tableMyGroupsTable
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property MyScenesTable() As MyScenesTableDataTable
        Get
            Return Me.tableMyScenesTable
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property MySensorsTable() As MySensorsTableDataTable
        Get
            Return Me.tableMySensorsTable
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property MyRulesTable() As MyRulesTableDataTable
        Get
            Return Me.tableMyRulesTable
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property MyBridgeSceneTable() As MyBridgeSceneTableDataTable
        Get
            Return Me.tableMyBridgeSceneTable
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property MyPresetsTable() As MyPresetsTableDataTable
        Get
            Return Me.tableMyPresetsTable
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property RecoverLightTable() As RecoverLightTableDataTable
        Get
            Return Me.tableRecoverLightTable
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property UsageTable() As UsageTableDataTable
        Get
            Return Me.tableUsageTable
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property LampTypesTable() As LampTypesTableDataTable
        Get
            Return Me.tableLampTypesTable
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property SensorTypesTable() As SensorTypesTableDataTable
        Get
            Return Me.tableSensorTypesTable
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
     Global.System.ComponentModel.BrowsableAttribute(true),  _
     Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Visible)>  _
    Public Overrides Property SchemaSerializationMode() As Global.System.Data.SchemaSerializationMode
        Get
            Return Me._schemaSerializationMode
        End Get
        Set
            Me._schemaSerializationMode = value
        End Set
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
     Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Shadows ReadOnly Property Tables() As Global.System.Data.DataTableCollection
        Get
            Return MyBase.Tables
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0"),  _
     Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Shadows ReadOnly Property Relations() As Global.System.Data.DataRelationCollection
        Get
            Return MyBase.Relations
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Protected Overrides Sub InitializeDerivedDataSet()
        Me.BeginInit
        Me.InitClass
        Me.EndInit
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Public Overrides Function Clone() As Global.System.Data.DataSet
        Dim cln As HueDataSet = CType(MyBase.Clone,HueDataSet)
        cln.InitVars
        cln.SchemaSerializationMode = Me.SchemaSerializationMode
        Return cln
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Protected Overrides Function ShouldSerializeTables() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Protected Overrides Function ShouldSerializeRelations() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Protected Overrides Sub ReadXmlSerializable(ByVal reader As Global.System.Xml.XmlReader)
        If (Me.DetermineSchemaSerializationMode(reader) = Global.System.Data.SchemaSerializationMode.IncludeSchema) Then
            Me.Reset
            Dim ds As Global.System.Data.DataSet = New Global.System.Data.DataSet()
            ds.ReadXml(reader)
            If (Not (ds.Tables("MyLightsTable")) Is Nothing) Then
                MyBase.Tables.Add(New MyLightsTableDataTable(ds.Tables("MyLightsTable")))
            End If
            If (Not (ds.Tables("MyBridgesTable")) Is Nothing) Then
                MyBase.Tables.Add(New MyBridgesTableDataTable(ds.Tables("MyBridgesTable")))
            End If
            If (Not (ds.Tables("MyGroupsTable")) Is Nothing) Then
                MyBase.Tables.Add(New MyGroupsTableDataTable(ds.Tables("MyGroupsTable")))
            End If
            If (Not (ds.Tables("MyScenesTable")) Is Nothing) Then
                MyBase.Tables.Add(New MyScenesTableDataTable(ds.Tables("MyScenesTable")))
            End If
            If (Not (ds.Tables("MySensorsTable")) Is Nothing) Then
                MyBase.Tables.Add(New MySensorsTableDataTable(ds.Tables("MySensorsTable")))
            End If
            If (Not (ds.Tables("MyRulesTable")) Is Nothing) Then
                MyBase.Tables.Add(New MyRulesTableDataTable(ds.Tables("MyRulesTable")))
            End If
            If (Not (ds.Tables("MyBridgeSceneTable")) Is Nothing) Then
                MyBase.Tables.Add(New MyBridgeSceneTableDataTable(ds.Tables("MyBridgeSceneTable")))
            End If
            If (Not (ds.Tables("MyPresetsTable")) Is Nothing) Then
                MyBase.Tables.Add(New MyPresetsTableDataTable(ds.Tables("MyPresetsTable")))
            End If
            If (Not (ds.Tables("RecoverLightTable")) Is Nothing) Then
                MyBase.Tables.Add(New RecoverLightTableDataTable(ds.Tables("RecoverLightTable")))
            End If
            If (Not (ds.Tables("UsageTable")) Is Nothing) Then
                MyBase.Tables.Add(New UsageTableDataTable(ds.Tables("UsageTable")))
            End If
            If (Not (ds.Tables("LampTypesTable")) Is Nothing) Then
                MyBase.Tables.Add(New LampTypesTableDataTable(ds.Tables("LampTypesTable")))
            End If
            If (Not (ds.Tables("SensorTypesTable")) Is Nothing) Then
                MyBase.Tables.Add(New SensorTypesTableDataTable(ds.Tables("SensorTypesTable")))
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            Me.Merge(ds, false, Global.System.Data.MissingSchemaAction.Add)
            Me.InitVars
        Else
            Me.ReadXml(reader)
            Me.InitVars
        End If
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Protected Overrides Function GetSchemaSerializable() As Global.System.Xml.Schema.XmlSchema
        Dim stream As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
        Me.WriteXmlSchema(New Global.System.Xml.XmlTextWriter(stream, Nothing))
        stream.Position = 0
        Return Global.System.Xml.Schema.XmlSchema.Read(New Global.System.Xml.XmlTextReader(stream), Nothing)
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Friend Overloads Sub InitVars()
        Me.InitVars(true)
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Friend Overloads Sub InitVars(ByVal initTable As Boolean)
        Me.tableMyLightsTable = CType(MyBase.Tables("MyLightsTable"),MyLightsTableDataTable)
        If (initTable = true) Then
            If (Not (Me.tableMyLightsTable) Is Nothing) Then
                Me.tableMyLightsTable.InitVars
            End If
        End If
        Me.tableMyBridgesTable = CType(MyBase.Tables("MyBridgesTable"),MyBridgesTableDataTable)
        If (initTable = true) Then
            If (Not (Me.tableMyBridgesTable) Is Nothing) Then
                Me.tableMyBridgesTable.InitVars
            End If
        End If
        Me.tableMyGroupsTable = CType(MyBase.Tables("MyGroupsTable"),MyGroupsTableDataTable)
        If (initTable = true) Then
            If (Not (Me.tableMyGroupsTable) Is Nothing) Then
                Me.tableMyGroupsTable.InitVars
            End If
        End If
        Me.tableMyScenesTable = CType(MyBase.Tables("MyScenesTable"),MyScenesTableDataTable)
        If (initTable = true) Then
            If (Not (Me.tableMyScenesTable) Is Nothing) Then
                Me.tableMyScenesTable.InitVars
            End If
        End If
        Me.tableMySensorsTable = CType(MyBase.Tables("MySensorsTable"),MySensorsTableDataTable)
        If (initTable = true) Then
            If (Not (Me.tableMySensorsTable) Is Nothing) Then
                Me.tableMySensorsTable.InitVars
            End If
        End If
        Me.tableMyRulesTable = CType(MyBase.Tables("MyRulesTable"),MyRulesTableDataTable)
        If (initTable = true) Then
            If (Not (Me.tableMyRulesTable) Is Nothing) Then
                Me.tableMyRulesTable.InitVars
            End If
        End If
        Me.tableMyBridgeSceneTable = CType(MyBase.Tables("MyBridgeSceneTable"),MyBridgeSceneTableDataTable)
        If (initTable = true) Then
            If (Not (Me.tableMyBridgeSceneTable) Is Nothing) Then
                Me.tableMyBridgeSceneTable.InitVars
            End If
        End If
        Me.tableMyPresetsTable = CType(MyBase.Tables("MyPresetsTable"),MyPresetsTableDataTable)
        If (initTable = true) Then
            If (Not (Me.tableMyPresetsTable) Is Nothing) Then
                Me.tableMyPresetsTable.InitVars
            End If
        End If
        Me.tableRecoverLightTable = CType(MyBase.Tables("RecoverLightTable"),RecoverLightTableDataTable)
        If (initTable = true) Then
            If (Not (Me.tableRecoverLightTable) Is Nothing) Then
                Me.tableRecoverLightTable.InitVars
            End If
        End If
        Me.tableUsageTable = CType(MyBase.Tables("UsageTable"),UsageTableDataTable)
        If (initTable = true) Then
            If (Not (Me.tableUsageTable) Is Nothing) Then
                Me.tableUsageTable.InitVars
            End If
        End If
        Me.tableLampTypesTable = CType(MyBase.Tables("LampTypesTable"),LampTypesTableDataTable)
        If (initTable = true) Then
            If (Not (Me.tableLampTypesTable) Is Nothing) Then
                Me.tableLampTypesTable.InitVars
            End If
        End If
        Me.tableSensorTypesTable = CType(MyBase.Tables("SensorTypesTable"),SensorTypesTableDataTable)
        If (initTable = true) Then
            If (Not (Me.tableSensorTypesTable) Is Nothing) Then
                Me.tableSensorTypesTable.InitVars
            End If
        End If
        Me.relationMyBridges_MyLightsTable = Me.Relations("MyBridges_MyLightsTable")
        Me.relationMyBridgesTable_MySensorsTable = Me.Relations("MyBridgesTable_MySensorsTable")
        Me.relationMyBridgesTable_MyRulesTabel = Me.Relations("MyBridgesTable_MyRulesTabel")
        Me.relationBridgeSerial_BridgeScenes = Me.Relations("BridgeSerial_BridgeScenes")
        Me.relationRecoverLight_MyBridgesTable = Me.Relations("RecoverLight_MyBridgesTable")
        Me.relationRecoverLightTable_MyLightsTable = Me.Relations("RecoverLightTable_MyLightsTable")
        Me.relationMySensorsTable_MyBridgesTable = Me.Relations("MySensorsTable_MyBridgesTable")
        Me.relationMyRulesTable_MyBridgesTable = Me.Relations("MyRulesTable_MyBridgesTable")
        Me.relationMyBridgesTable_MyGroupsTable = Me.Relations("MyBridgesTable_MyGroupsTable")
        Me.relationUsageTable_MyLightsTable = Me.Relations("UsageTable_MyLightsTable")
        Me.relationLampTypesTabl_MyLightsTable = Me.Relations("LampTypesTabl_MyLightsTable")
        Me.relationSensorTypesTable_MySensorsTable = Me.Relations("SensorTypesTable_MySensorsTable")
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Sub InitClass()
        Me.DataSetName = "HueDataSet"
        Me.Prefix = ""
        Me.Namespace = "http://tempuri.org/DataSet1.xsd"
        Me.EnforceConstraints = true
        Me.SchemaSerializationMode = Global.System.Data.SchemaSerializationMode.IncludeSchema
        Me.tableMyLightsTable = New MyLightsTableDataTable()
        MyBase.Tables.Add(Me.tableMyLightsTable)
        Me.tableMyBridgesTable = New MyBridgesTableDataTable()
        MyBase.Tables.Add(Me.tableMyBridgesTable)
        Me.tableMyGroupsTable = New MyGroupsTableDataTable()
        MyBase.Tables.Add(Me.tableMyGroupsTable)
        Me.tableMyScenesTable = New MyScenesTableDataTable()
        MyBase.Tables.Add(Me.tableMyScenesTable)
        Me.tableMySensorsTable = New MySensorsTableDataTable()
        MyBase.Tables.Add(Me.tableMySensorsTable)
        Me.tableMyRulesTable = New MyRulesTableDataTable()
        MyBase.Tables.Add(Me.tableMyRulesTable)
        Me.tableMyBridgeSceneTable = New MyBridgeSceneTableDataTable()
        MyBase.Tables.Add(Me.tableMyBridgeSceneTable)
        Me.tableMyPresetsTable = New MyPresetsTableDataTable()
        MyBase.Tables.Add(Me.tableMyPresetsTable)
        Me.tableRecoverLightTable = New RecoverLightTableDataTable()
        MyBase.Tables.Add(Me.tableRecoverLightTable)
        Me.tableUsageTable = New UsageTableDataTable()
        MyBase.Tables.Add(Me.tableUsageTable)
        Me.tableLampTypesTable = New LampTypesTableDataTable()
        MyBase.Tables.Add(Me.tableLampTypesTable)
        Me.tableSensorTypesTable = New SensorTypesTableDataTable()
        MyBase.Tables.Add(Me.tableSensorTypesTable)
        Me.relationMyBridges_MyLightsTable = New Global.System.Data.DataRelation("MyBridges_MyLightsTable", New Global.System.Data.DataColumn() {Me.tableMyBridgesTable.BridgeSerialColumn}, New Global.System.Data.DataColumn() {Me.tableMyLightsTable.BridgeSerialColumn}, false)
        Me.Relations.Add(Me.relationMyBridges_MyLightsTable)
        Me.relationMyBridgesTable_MySensorsTable = New Global.System.Data.DataRelation("MyBridgesTable_MySensorsTable", New Global.System.Data.DataColumn() {Me.tableMyBridgesTable.BridgeSerialColumn}, New Global.System.Data.DataColumn() {Me.tableMySensorsTable.BridgeSerialColumn}, false)
        Me.Relations.Add(Me.relationMyBridgesTable_MySensorsTable)
        Me.relationMyBridgesTable_MyRulesTabel = New Global.System.Data.DataRelation("MyBridgesTable_MyRulesTabel", New Global.System.Data.DataColumn() {Me.tableMyBridgesTable.BridgeSerialColumn}, New Global.System.Data.DataColumn() {Me.tableMyRulesTable.BridgeSerialColumn}, false)
        Me.Relations.Add(Me.relationMyBridgesTable_MyRulesTabel)
        Me.relationBridgeSerial_BridgeScenes = New Global.System.Data.DataRelation("BridgeSerial_BridgeScenes", New Global.System.Data.DataColumn() {Me.tableMyBridgesTable.BridgeSerialColumn}, New Global.System.Data.DataColumn() {Me.tableMyBridgeSceneTable.BridgeSerialColumn}, false)
        Me.Relations.Add(Me.relationBridgeSerial_BridgeScenes)
        Me.relationRecoverLight_MyBridgesTable = New Global.System.Data.DataRelation("RecoverLight_MyBridgesTable", New Global.System.Data.DataColumn() {Me.tableRecoverLightTable.BridgeSerialColumn}, New Global.System.Data.DataColumn() {Me.tableMyBridgesTable.BridgeSerialColumn}, false)
        Me.Relations.Add(Me.relationRecoverLight_MyBridgesTable)
        Me.relationRecoverLightTable_MyLightsTable = New Global.System.Data.DataRelation("RecoverLightTable_MyLightsTable", New Global.System.Data.DataColumn() {Me.tableRecoverLightTable.IDColumn}, New Global.System.Data.DataColumn() {Me.tableMyLightsTable.IDColumn}, false)
        Me.Relations.Add(Me.relationRecoverLightTable_MyLightsTable)
        Me.relationMySensorsTable_MyBridgesTable = New Global.System.Data.DataRelation("MySensorsTable_MyBridgesTable", New Global.System.Data.DataColumn() {Me.tableMySensorsTable.BridgeSerialColumn}, New Global.System.Data.DataColumn() {Me.tableMyBridgesTable.BridgeSerialColumn}, false)
        Me.Relations.Add(Me.relationMySensorsTable_MyBridgesTable)
        Me.relationMyRulesTable_MyBridgesTable = New Global.System.Data.DataRelation("MyRulesTable_MyBridgesTable", New Global.System.Data.DataColumn() {Me.tableMyRulesTable.BridgeSerialColumn}, New Global.System.Data.DataColumn() {Me.tableMyBridgesTable.BridgeSerialColumn}, false)
        Me.Relations.Add(Me.relationMyRulesTable_MyBridgesTable)
        Me.relationMyBridgesTable_MyGroupsTable = New Global.System.Data.DataRelation("MyBridgesTable_MyGroupsTable", New Global.System.Data.DataColumn() {Me.tableMyBridgesTable.BridgeSerialColumn}, New Global.System.Data.DataColumn() {Me.tableMyGroupsTable.BridgeSerialColumn}, false)
        Me.Relations.Add(Me.relationMyBridgesTable_MyGroupsTable)
        Me.relationUsageTable_MyLightsTable = New Global.System.Data.DataRelation("UsageTable_MyLightsTable", New Global.System.Data.DataColumn() {Me.tableUsageTable.UniqueIdColumn}, New Global.System.Data.DataColumn() {Me.tableMyLightsTable.UniqueidColumn}, false)
        Me.Relations.Add(Me.relationUsageTable_MyLightsTable)
        Me.relationLampTypesTabl_MyLightsTable = New Global.System.Data.DataRelation("LampTypesTabl_MyLightsTable", New Global.System.Data.DataColumn() {Me.tableLampTypesTable.ModelIDColumn}, New Global.System.Data.DataColumn() {Me.tableMyLightsTable.ModelidColumn}, false)
        Me.Relations.Add(Me.relationLampTypesTabl_MyLightsTable)
        Me.relationSensorTypesTable_MySensorsTable = New Global.System.Data.DataRelation("SensorTypesTable_MySensorsTable", New Global.System.Data.DataColumn() {Me.tableSensorTypesTable.TypeColumn}, New Global.System.Data.DataColumn() {Me.tableMySensorsTable.typeColumn}, false)
        Me.Relations.Add(Me.relationSensorTypesTable_MySensorsTable)
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeMyLightsTable() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeMyBridgesTable() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeMyGroupsTable() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeMyScenesTable() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "15.0.0.0")>  _
    Private Function ShouldSerializeMySensorsTable() As Boolean
        Return false
    End Function
    
End Class
