''' <summary>
''' The typed tables and rows of HueDataSet: the plug-in's in-memory picture of bridges, lights,
''' groups, sensors, rules, scenes, presets, usage and lamp and sensor types. Columns are read as
''' their type, and an empty (DBNull) column reads as Nothing.
''' </summary>
Partial Public Class HueDataSet

    ''' <summary>
    ''' Only a Remove action re-runs InitVars; Add and Refresh changes also reach this handler and
    ''' are ignored.
    ''' </summary>
    Private Sub SchemaChanged(ByVal sender As Object, ByVal e As Global.System.ComponentModel.CollectionChangeEventArgs)
        If e.Action = Global.System.ComponentModel.CollectionChangeAction.Remove Then Me.InitVars()
    End Sub

    ''' <summary>
    ''' Builds the XML schema type used when a HueDataSet sits inside another serialized type. The
    ''' full dataset schema goes into the caller's set, and the complex type handed back is only a
    ''' sequence holding one wildcard bound to the dataset's namespace.
    ''' </summary>
    Public Shared Function GetTypedDataSetSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
        ' A new instance is made on each call only to supply its schema and Namespace; none of its
        ' rows are used.
        Dim ds As New HueDataSet()
        Dim type As New Global.System.Xml.Schema.XmlSchemaComplexType()
        Dim sequence As New Global.System.Xml.Schema.XmlSchemaSequence()
        ' The schema has to be in xs for the wildcard to mean anything, because the wildcard names
        ' only a namespace and leaves every element definition to this schema.
        xs.Add(ds.GetSchemaSerializable())
        ' An xs:any limited to ds.Namespace lets any element of the dataset's schema appear,
        ' instead of each table being spelled out here.
        Dim any As New Global.System.Xml.Schema.XmlSchemaAny()
        any.Namespace = ds.Namespace
        sequence.Items.Add(any)
        type.Particle = sequence
        Return type
    End Function

    ''' <summary>
    ''' What every typed table shares: its columns and key, and rows of its own row type.
    ''' </summary>
    Public MustInherit Class TypedTable(Of TRow As DataRow)
        Inherits DataTable
        ''' <summary>
        ''' Columns and types are parallel arrays read by the same index, so types must be at least
        ''' as long as columns or the loop throws IndexOutOfRangeException, and a repeated column
        ''' name makes Columns.Add throw DuplicateNameException. Each key entry must name one of the
        ''' columns just added. Example: MyLightsTable passes 17 names and 17 types, with
        ''' BridgeSerial and ID as its key.
        ''' </summary>
        Protected Sub New(ByVal name As String, ByVal key() As String, ByVal columns() As String, ByVal types() As Type)
            MyBase.New(name)
            For i As Integer = 0 To columns.Length - 1
                Dim c As DataColumn = Me.Columns.Add(columns(i), types(i))
                ' Value-type columns get the zero value of their type as default, so a freshly
                ' made row holds 0, 0.0, False or Date.MinValue there instead of DBNull;
                ' reference-type columns, String included, start as DBNull.
                If types(i).IsValueType Then c.DefaultValue = Activator.CreateInstance(types(i))
            Next
            ' Setting PrimaryKey makes the key columns unique and non-nullable, so adding a row
            ' whose key is empty or already present throws. The order of the key array is the
            ' order Rows.Find expects its values in: with BridgeSerial then ID, a lookup passes
            ' the serial first.
            Me.PrimaryKey = Array.ConvertAll(key, Function(k) Me.Columns(k))
        End Sub
        ''' <summary>
        ''' Does nothing: every column property looks its column up by name on each call, so no
        ''' column references are held that would need refreshing.
        ''' </summary>
        Friend Sub InitVars()
        End Sub
        ''' <summary>
        ''' DataTable builds rows of this type, which is what lets each table's NewXxxRow method
        ''' cast the result of NewRow to its own row class.
        ''' </summary>
        Protected Overrides Function GetRowType() As Type
            Return GetType(TRow)
        End Function
        ''' <summary>
        ''' Every row class has a non-public constructor taking one DataRowBuilder, so reflection
        ''' needs NonPublic and Instance to reach it; a row type lacking exactly that constructor
        ''' makes Activator throw MissingMethodException the first time its table creates a row.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return CType(Activator.CreateInstance(GetType(TRow), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {builder}, Nothing), DataRow)
        End Function
        ''' <summary>
        ''' DataTable calls this when it copies its structure, as in Clone or Copy, so the copy is
        ''' the same concrete table class with the same typed columns; Activator relies on the
        ''' public parameterless constructor each concrete table defines.
        ''' </summary>
        Protected Overrides Function CreateInstance() As DataTable
            Return CType(Activator.CreateInstance(Me.GetType()), DataTable)
        End Function
    End Class

    ''' <summary>
    ''' A typed row: a column reads DBNull as Nothing and takes Nothing as DBNull.
    ''' </summary>
    Public MustInherit Class TypedRow
        Inherits DataRow
        ''' <summary>
        ''' Reached only through NewRowFromBuilder; DataRow needs the builder to tie the new row to
        ''' its table.
        ''' </summary>
        Protected Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        ''' <summary>
        ''' The name lookup falls back to a case-insensitive match, which is how inherited
        ''' properties such as Name reach the lowercase name column of sensors, rules and bridge
        ''' scenes; a name with no match at all throws ArgumentException. The typed getters then
        ''' convert the result the usual Visual Basic way, so an empty Integer cell reads 0, a
        ''' Boolean False and a Double 0.0.
        ''' </summary>
        Protected Function GetValue(ByVal column As String) As Object
            Dim v As Object = Me(column)
            Return If(IsDBNull(v), Nothing, v)
        End Function
        ''' <summary>
        ''' Clearing a key column of a row already in its table breaks the non-null rule set with
        ''' the primary key and throws. A value of another kind is converted to the column's type by
        ''' DataRow, and one that cannot be converted makes the assignment throw.
        ''' </summary>
        Protected Sub SetValue(ByVal column As String, ByVal value As Object)
            Me(column) = If(value, DBNull.Value)
        End Sub
        ''' <summary>
        ''' The row of type T that this row points at through one of its table's parent relations.
        ''' </summary>
        Protected Function Parent(Of T As DataRow)() As T
            ' Walks the table's parent relations in collection order and takes the first whose
            ' parent table holds T rows, so with two relations to the same parent table only the
            ' first is followed. GetParentRow gives Nothing when no parent row carries the child's
            ' key values, and Nothing also comes back when no such relation exists. Example: a
            ' light row asking for its UsageTableRow matches only a relation whose parent is
            ' UsageTableDataTable.
            For Each relation As DataRelation In Me.Table.ParentRelations
                ' The test works through the generic base class: MyBridgesTableDataTable is a
                ' TypedTable(Of MyBridgesTableRow), so it matches T = MyBridgesTableRow and no
                ' other row type.
                If TypeOf relation.ParentTable Is TypedTable(Of T) Then Return CType(Me.GetParentRow(relation), T)
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' A table of a bridge's lights, groups, sensors, scenes or saved light states, keyed by bridge and ID.
    ''' </summary>
    Public MustInherit Class BridgeTable(Of TRow As DataRow)
        Inherits TypedTable(Of TRow)
        ''' <summary>
        ''' The key is always BridgeSerial then ID, so the same ID on two bridges gives two separate
        ''' rows. Every table built on this base lists both names first among its columns, as the
        ''' key requires.
        ''' </summary>
        Protected Sub New(ByVal name As String, ByVal columns() As String, ByVal types() As Type)
            MyBase.New(name, {"BridgeSerial", "ID"}, columns, types)
        End Sub
        ''' <summary>
        ''' Like every column property here, it looks the column up by name on each call rather than
        ''' keeping a reference.
        ''' </summary>
        Public ReadOnly Property BridgeSerialColumn As DataColumn
            Get
                Return Me.Columns("BridgeSerial")
            End Get
        End Property
        Public ReadOnly Property IDColumn As DataColumn
            Get
                Return Me.Columns("ID")
            End Get
        End Property
        ''' <summary>
        ''' Rows.Find compares the values with the key in key order, serial first, and gives Nothing
        ''' when no row has that pair; the cast of Nothing is still Nothing.
        ''' </summary>
        Public Function FindByBridgeSerialID(ByVal BridgeSerial As String, ByVal ID As String) As TRow
            Return CType(Me.Rows.Find(New Object() {BridgeSerial, ID}), TRow)
        End Function
    End Class

    ''' <summary>
    ''' A row of one of a bridge's lights, groups, sensors, rules or scenes.
    ''' </summary>
    Public MustInherit Class BridgeRow
        Inherits TypedRow
        ''' <summary>
        ''' Shared by the light, group, sensor, rule and bridge-scene rows; its properties read
        ''' columns by name, so any table behind one of these rows needs BridgeSerial, ID and a Name
        ''' column in some letter case, or the property throws when read.
        ''' </summary>
        Protected Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public Property BridgeSerial As String
            Get
                Return GetValue("BridgeSerial")
            End Get
            Set(ByVal value As String)
                SetValue("BridgeSerial", value)
            End Set
        End Property
        ''' <summary>
        ''' IDs are text, so Find compares them as strings: an ID of 3 and an ID of 03 are different
        ''' rows.
        ''' </summary>
        Public Property ID As String
            Get
                Return GetValue("ID")
            End Get
            Set(ByVal value As String)
                SetValue("ID", value)
            End Set
        End Property
        ''' <summary>
        ''' In the sensor, rule and bridge-scene tables the column is spelled name, which the
        ''' case-insensitive lookup still finds.
        ''' </summary>
        Public Property Name As String
            Get
                Return GetValue("Name")
            End Get
            Set(ByVal value As String)
                SetValue("Name", value)
            End Set
        End Property
        ''' <summary>
        ''' Nothing unless the dataset holds a relation from MyBridgesTable to this row's table and
        ''' a bridge row carries the matching key values.
        ''' </summary>
        Public ReadOnly Property MyBridgesTableRow As MyBridgesTableRow
            Get
                Return Parent(Of MyBridgesTableRow)()
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A light, group or sensor row: what it is and the HomeSeer device that shows it.
    ''' </summary>
    Public MustInherit Class DeviceRow
        Inherits BridgeRow
        ''' <summary>
        ''' Adds the columns lights, groups and sensors share; the sensor table spells them type,
        ''' modelid, uniqueid and ref, which the name lookup still resolves.
        ''' </summary>
        Protected Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public Property Type As String
            Get
                Return GetValue("Type")
            End Get
            Set(ByVal value As String)
                SetValue("Type", value)
            End Set
        End Property
        Public Property Modelid As String
            Get
                Return GetValue("Modelid")
            End Get
            Set(ByVal value As String)
                SetValue("Modelid", value)
            End Set
        End Property
        Public Property Uniqueid As String
            Get
                Return GetValue("Uniqueid")
            End Get
            Set(ByVal value As String)
                SetValue("Uniqueid", value)
            End Set
        End Property
        ''' <summary>
        ''' An Integer column with a 0 default, so a row whose Ref was never set reads 0 rather than
        ''' Nothing.
        ''' </summary>
        Public Property Ref As Integer
            Get
                Return GetValue("Ref")
            End Get
            Set(ByVal value As Integer)
                SetValue("Ref", value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A light or group row: its state and the devices of its brightness, colour temperature, hue and saturation.
    ''' </summary>
    Public MustInherit Class LampRow
        Inherits DeviceRow
        ''' <summary>
        ''' Light and group rows both derive from this, so code can read RefBri, RefCT, RefHue,
        ''' RefSat and state without knowing which of the two tables the row came from.
        ''' </summary>
        Protected Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        ''' <summary>
        ''' Like Ref, this and the other three device references start at 0 in a new row.
        ''' </summary>
        Public Property RefBri As Integer
            Get
                Return GetValue("RefBri")
            End Get
            Set(ByVal value As Integer)
                SetValue("RefBri", value)
            End Set
        End Property
        Public Property RefCT As Integer
            Get
                Return GetValue("RefCT")
            End Get
            Set(ByVal value As Integer)
                SetValue("RefCT", value)
            End Set
        End Property
        Public Property RefHue As Integer
            Get
                Return GetValue("RefHue")
            End Get
            Set(ByVal value As Integer)
                SetValue("RefHue", value)
            End Set
        End Property
        Public Property RefSat As Integer
            Get
                Return GetValue("RefSat")
            End Get
            Set(ByVal value As Integer)
                SetValue("RefSat", value)
            End Set
        End Property
        ''' <summary>
        ''' Assigning Nothing empties the cell, and GetValue turns an empty cell into Nothing before
        ''' it is converted to State.
        ''' </summary>
        Friend Property state As State
            Get
                Return GetValue("state")
            End Get
            Set(ByVal value As State)
                SetValue("state", value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Lights of every bridge, one row per bridge serial and light ID.
    ''' </summary>
    Public Class MyLightsTableDataTable
        Inherits BridgeTable(Of MyLightsTableRow)
        Public Sub New()
            ' Seventeen columns: text for names and identifiers, Integer for the five device
            ' references, a State object, and two Boolean flags that start False.
            MyBase.New("MyLightsTable", {"BridgeSerial", "ID", "Name", "Type", "Modelid", "Uniqueid", "LuminaireUniqueID", "manufacturername", "swversion", "Ref", "RefBri", "RefCT", "RefHue", "RefSat", "state", "RecoverUnreachable", "SuspectAfterDeRegistration"}, {GetType(String), GetType(String), GetType(String), GetType(String), GetType(String), GetType(String), GetType(String), GetType(String), GetType(String), GetType(Integer), GetType(Integer), GetType(Integer), GetType(Integer), GetType(Integer), GetType(State), GetType(Boolean), GetType(Boolean)})
        End Sub
        ''' <summary>
        ''' Builds the same empty table as New(); the table passed in is not read.
        ''' </summary>
        Friend Sub New(ByVal table As DataTable)
            Me.New()
        End Sub
        ''' <summary>
        ''' ModelidColumn and UniqueidColumn return the DataColumn itself rather than the value of a
        ''' row.
        ''' </summary>
        Public ReadOnly Property ModelidColumn As DataColumn
            Get
                Return Me.Columns("Modelid")
            End Get
        End Property
        Public ReadOnly Property UniqueidColumn As DataColumn
            Get
                Return Me.Columns("Uniqueid")
            End Get
        End Property
        ''' <summary>
        ''' The row comes back detached: it is in no Rows collection until AddMyLightsTableRow, and
        ''' its BridgeSerial and ID must be set before then because the key columns refuse DBNull.
        ''' </summary>
        Public Function NewMyLightsTableRow() As MyLightsTableRow
            Return CType(Me.NewRow(), MyLightsTableRow)
        End Function
        ''' <summary>
        ''' Rows.Add enforces the key, so a second row with the same BridgeSerial and ID throws
        ''' ConstraintException and the table is left unchanged.
        ''' </summary>
        Public Sub AddMyLightsTableRow(ByVal row As MyLightsTableRow)
            Me.Rows.Add(row)
        End Sub
    End Class

    ''' <summary>
    ''' Adds the light-only columns to what LampRow already reads.
    ''' </summary>
    Public Class MyLightsTableRow
        Inherits LampRow
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public Property LuminaireUniqueID As String
            Get
                Return GetValue("LuminaireUniqueID")
            End Get
            Set(ByVal value As String)
                SetValue("LuminaireUniqueID", value)
            End Set
        End Property
        Public Property manufacturername As String
            Get
                Return GetValue("manufacturername")
            End Get
            Set(ByVal value As String)
                SetValue("manufacturername", value)
            End Set
        End Property
        Public Property swversion As String
            Get
                Return GetValue("swversion")
            End Get
            Set(ByVal value As String)
                SetValue("swversion", value)
            End Set
        End Property
        ''' <summary>
        ''' This and SuspectAfterDeRegistration start False, the zero value given to every Boolean
        ''' column.
        ''' </summary>
        Public Property RecoverUnreachable As Boolean
            Get
                Return GetValue("RecoverUnreachable")
            End Get
            Set(ByVal value As Boolean)
                SetValue("RecoverUnreachable", value)
            End Set
        End Property
        Public Property SuspectAfterDeRegistration As Boolean
            Get
                Return GetValue("SuspectAfterDeRegistration")
            End Get
            Set(ByVal value As Boolean)
                SetValue("SuspectAfterDeRegistration", value)
            End Set
        End Property
        ''' <summary>
        ''' Nothing when the dataset holds no relation from UsageTable to the lights table or no
        ''' usage row matches; usage rows are keyed by UniqueId.
        ''' </summary>
        Public ReadOnly Property UsageTableRow As UsageTableRow
            Get
                Return Parent(Of UsageTableRow)()
            End Get
        End Property
        ''' <summary>
        ''' Found the same way as UsageTableRow; lamp type rows are keyed by ModelID, so a light
        ''' whose model has no row reads Nothing.
        ''' </summary>
        Public ReadOnly Property LampTypesTableRow As LampTypesTableRow
            Get
                Return Parent(Of LampTypesTableRow)()
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One row per bridge, keyed by BridgeSerial alone.
    ''' </summary>
    Public Class MyBridgesTableDataTable
        Inherits TypedTable(Of MyBridgesTableRow)
        Public Sub New()
            ' Twenty columns: Port is kept as text, Ref as an Integer starting at 0, the four
            ' Boolean flags start False, and the two swupdate columns each hold an object of their
            ' own class.
            MyBase.New("MyBridgesTable", {"BridgeSerial"}, {"BridgeSerial", "Name", "IPAddress", "Port", "User", "BaseURL", "Ref", "Registered", "Reachable", "Philips", "deCONZ", "manufacturer", "modelid", "apiversion", "swversion", "macaddress", "devicename", "replacesbridgeid", "swupdate", "swupdate2"}, {GetType(String), GetType(String), GetType(String), GetType(String), GetType(String), GetType(String), GetType(Integer), GetType(Boolean), GetType(Boolean), GetType(Boolean), GetType(Boolean), GetType(String), GetType(String), GetType(String), GetType(String), GetType(String), GetType(String), GetType(String), GetType(BaseBridgeConfig.ObjSwupdate), GetType(Hue.BridgeConfig.ObjSwupdate2)})
        End Sub
        Friend Sub New(ByVal table As DataTable)
            Me.New()
        End Sub
        Public ReadOnly Property BridgeSerialColumn As DataColumn
            Get
                Return Me.Columns("BridgeSerial")
            End Get
        End Property
        Public Function NewMyBridgesTableRow() As MyBridgesTableRow
            Return CType(Me.NewRow(), MyBridgesTableRow)
        End Function
        Public Sub AddMyBridgesTableRow(ByVal row As MyBridgesTableRow)
            Me.Rows.Add(row)
        End Sub
        ''' <summary>
        ''' Nothing when no bridge has that serial.
        ''' </summary>
        Public Function FindByBridgeSerial(ByVal BridgeSerial As String) As MyBridgesTableRow
            Return CType(Me.Rows.Find(New Object() {BridgeSerial}), MyBridgesTableRow)
        End Function
    End Class

    ''' <summary>
    ''' Derives from TypedRow rather than BridgeRow because its table has no ID column, which
    ''' BridgeRow's ID property would need.
    ''' </summary>
    Public Class MyBridgesTableRow
        Inherits TypedRow
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public Property BridgeSerial As String
            Get
                Return GetValue("BridgeSerial")
            End Get
            Set(ByVal value As String)
                SetValue("BridgeSerial", value)
            End Set
        End Property
        Public Property Name As String
            Get
                Return GetValue("Name")
            End Get
            Set(ByVal value As String)
                SetValue("Name", value)
            End Set
        End Property
        Public Property IPAddress As String
            Get
                Return GetValue("IPAddress")
            End Get
            Set(ByVal value As String)
                SetValue("IPAddress", value)
            End Set
        End Property
        Public Property Port As String
            Get
                Return GetValue("Port")
            End Get
            Set(ByVal value As String)
                SetValue("Port", value)
            End Set
        End Property
        Public Property User As String
            Get
                Return GetValue("User")
            End Get
            Set(ByVal value As String)
                SetValue("User", value)
            End Set
        End Property
        Public Property BaseURL As String
            Get
                Return GetValue("BaseURL")
            End Get
            Set(ByVal value As String)
                SetValue("BaseURL", value)
            End Set
        End Property
        Public Property Ref As Integer
            Get
                Return GetValue("Ref")
            End Get
            Set(ByVal value As Integer)
                SetValue("Ref", value)
            End Set
        End Property
        ''' <summary>
        ''' Registered, Reachable, Philips and deCONZ all start False in a new row, since each is a
        ''' Boolean column.
        ''' </summary>
        Public Property Registered As Boolean
            Get
                Return GetValue("Registered")
            End Get
            Set(ByVal value As Boolean)
                SetValue("Registered", value)
            End Set
        End Property
        Public Property Reachable As Boolean
            Get
                Return GetValue("Reachable")
            End Get
            Set(ByVal value As Boolean)
                SetValue("Reachable", value)
            End Set
        End Property
        Public Property Philips As Boolean
            Get
                Return GetValue("Philips")
            End Get
            Set(ByVal value As Boolean)
                SetValue("Philips", value)
            End Set
        End Property
        Public Property deCONZ As Boolean
            Get
                Return GetValue("deCONZ")
            End Get
            Set(ByVal value As Boolean)
                SetValue("deCONZ", value)
            End Set
        End Property
        Public Property manufacturer As String
            Get
                Return GetValue("manufacturer")
            End Get
            Set(ByVal value As String)
                SetValue("manufacturer", value)
            End Set
        End Property
        Public Property modelid As String
            Get
                Return GetValue("modelid")
            End Get
            Set(ByVal value As String)
                SetValue("modelid", value)
            End Set
        End Property
        Public Property apiversion As String
            Get
                Return GetValue("apiversion")
            End Get
            Set(ByVal value As String)
                SetValue("apiversion", value)
            End Set
        End Property
        Public Property swversion As String
            Get
                Return GetValue("swversion")
            End Get
            Set(ByVal value As String)
                SetValue("swversion", value)
            End Set
        End Property
        Public Property macaddress As String
            Get
                Return GetValue("macaddress")
            End Get
            Set(ByVal value As String)
                SetValue("macaddress", value)
            End Set
        End Property
        Public Property devicename As String
            Get
                Return GetValue("devicename")
            End Get
            Set(ByVal value As String)
                SetValue("devicename", value)
            End Set
        End Property
        Public Property replacesbridgeid As String
            Get
                Return GetValue("replacesbridgeid")
            End Get
            Set(ByVal value As String)
                SetValue("replacesbridgeid", value)
            End Set
        End Property
        ''' <summary>
        ''' Holds the assigned object; an empty cell reads as Nothing, as does swupdate2 below.
        ''' </summary>
        Friend Property swupdate As BaseBridgeConfig.ObjSwupdate
            Get
                Return GetValue("swupdate")
            End Get
            Set(ByVal value As BaseBridgeConfig.ObjSwupdate)
                SetValue("swupdate", value)
            End Set
        End Property
        Friend Property swupdate2 As Hue.BridgeConfig.ObjSwupdate2
            Get
                Return GetValue("swupdate2")
            End Get
            Set(ByVal value As Hue.BridgeConfig.ObjSwupdate2)
                SetValue("swupdate2", value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Groups of every bridge, keyed like lights by BridgeSerial and ID.
    ''' </summary>
    Public Class MyGroupsTableDataTable
        Inherits BridgeTable(Of MyGroupsTableRow)
        Public Sub New()
            ' Sixteen columns; Lights holds a List(Of String) and action a StateSet, each kept
            ' whole in one cell, and like lights the five Ref columns start at 0.
            MyBase.New("MyGroupsTable", {"BridgeSerial", "ID", "Name", "Type", "_class", "Lights", "Modelid", "Uniqueid", "devicemembership", "Ref", "RefBri", "RefCT", "RefHue", "RefSat", "state", "action"}, {GetType(String), GetType(String), GetType(String), GetType(String), GetType(String), GetType(List(Of String)), GetType(String), GetType(String), GetType(String), GetType(Integer), GetType(Integer), GetType(Integer), GetType(Integer), GetType(Integer), GetType(State), GetType(StateSet)})
        End Sub
        Friend Sub New(ByVal table As DataTable)
            Me.New()
        End Sub
        ''' <summary>
        ''' Detached until AddMyGroupsTableRow; BridgeSerial and ID must be set before the row is
        ''' added.
        ''' </summary>
        Public Function NewMyGroupsTableRow() As MyGroupsTableRow
            Return CType(Me.NewRow(), MyGroupsTableRow)
        End Function
        Public Sub AddMyGroupsTableRow(ByVal row As MyGroupsTableRow)
            Me.Rows.Add(row)
        End Sub
    End Class

    ''' <summary>
    ''' A group row is a LampRow, so groups expose the same device references and state as lights.
    ''' </summary>
    Public Class MyGroupsTableRow
        Inherits LampRow
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public Property _class As String
            Get
                Return GetValue("_class")
            End Get
            Set(ByVal value As String)
                SetValue("_class", value)
            End Set
        End Property
        ''' <summary>
        ''' Returns the List(Of String) held in the cell, or Nothing when none was assigned.
        ''' </summary>
        Public Property Lights As List(Of String)
            Get
                Return GetValue("Lights")
            End Get
            Set(ByVal value As List(Of String))
                SetValue("Lights", value)
            End Set
        End Property
        Public Property devicemembership As String
            Get
                Return GetValue("devicemembership")
            End Get
            Set(ByVal value As String)
                SetValue("devicemembership", value)
            End Set
        End Property
        ''' <summary>
        ''' An empty cell reads as Nothing.
        ''' </summary>
        Friend Property action As StateSet
            Get
                Return GetValue("action")
            End Get
            Set(ByVal value As StateSet)
                SetValue("action", value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Scenes keyed by Name alone, with no bridge column, so two scenes can never share a name.
    ''' </summary>
    Public Class MyScenesTableDataTable
        Inherits TypedTable(Of MyScenesTableRow)
        Public Sub New()
            ' SceneSet holds a whole hsCollection; Version starts at 0 and every other column as
            ' DBNull.
            MyBase.New("MyScenesTable", {"Name"}, {"Name", "Group", "SceneSet", "Version", "BridgeScene"}, {GetType(String), GetType(String), GetType(Classes.hsCollection), GetType(Integer), GetType(String)})
        End Sub
        Friend Sub New(ByVal table As DataTable)
            Me.New()
        End Sub
        Public Function NewMyScenesTableRow() As MyScenesTableRow
            Return CType(Me.NewRow(), MyScenesTableRow)
        End Function
        Public Sub AddMyScenesTableRow(ByVal row As MyScenesTableRow)
            Me.Rows.Add(row)
        End Sub
        ''' <summary>
        ''' Nothing when no scene has that name.
        ''' </summary>
        Public Function FindByName(ByVal Name As String) As MyScenesTableRow
            Return CType(Me.Rows.Find(New Object() {Name}), MyScenesTableRow)
        End Function
    End Class

    ''' <summary>
    ''' Derives from TypedRow because scene rows have neither BridgeSerial nor ID.
    ''' </summary>
    Public Class MyScenesTableRow
        Inherits TypedRow
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public Property Name As String
            Get
                Return GetValue("Name")
            End Get
            Set(ByVal value As String)
                SetValue("Name", value)
            End Set
        End Property
        Public Property Group As String
            Get
                Return GetValue("Group")
            End Get
            Set(ByVal value As String)
                SetValue("Group", value)
            End Set
        End Property
        ''' <summary>
        ''' Returns the hsCollection held in the cell, or Nothing for a scene that has none.
        ''' </summary>
        Public Property SceneSet As Classes.hsCollection
            Get
                Return GetValue("SceneSet")
            End Get
            Set(ByVal value As Classes.hsCollection)
                SetValue("SceneSet", value)
            End Set
        End Property
        ''' <summary>
        ''' Starts at 0 in a new row.
        ''' </summary>
        Public Property Version As Integer
            Get
                Return GetValue("Version")
            End Get
            Set(ByVal value As Integer)
                SetValue("Version", value)
            End Set
        End Property
        Public Property BridgeScene As String
            Get
                Return GetValue("BridgeScene")
            End Get
            Set(ByVal value As String)
                SetValue("BridgeScene", value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Sensors keyed by BridgeSerial and ID; unlike the other device tables, most of its column
    ''' names are lowercase.
    ''' </summary>
    Public Class MySensorsTableDataTable
        Inherits BridgeTable(Of MySensorsTableRow)
        Public Sub New()
            ' Fourteen columns; correction is typed Object so it takes a value of any type, ref
            ' and batteryref start at 0, and sensorconfig and sensorstate hold objects of their
            ' own classes.
            MyBase.New("MySensorsTable", {"BridgeSerial", "ID", "name", "type", "modelid", "productid", "manufacturer", "swversion", "uniqueid", "ref", "batteryref", "correction", "sensorconfig", "sensorstate"}, {GetType(String), GetType(String), GetType(String), GetType(String), GetType(String), GetType(String), GetType(String), GetType(String), GetType(String), GetType(Integer), GetType(Integer), GetType(Object), GetType(SensorConfig), GetType(Sensorstate)})
        End Sub
        Friend Sub New(ByVal table As DataTable)
            Me.New()
        End Sub
        ''' <summary>
        ''' The column is named type; DeviceRow's Type property finds it through the
        ''' case-insensitive lookup.
        ''' </summary>
        Public ReadOnly Property typeColumn As DataColumn
            Get
                Return Me.Columns("type")
            End Get
        End Property
        Public Function NewMySensorsTableRow() As MySensorsTableRow
            Return CType(Me.NewRow(), MySensorsTableRow)
        End Function
        Public Sub AddMySensorsTableRow(ByVal row As MySensorsTableRow)
            Me.Rows.Add(row)
        End Sub
    End Class

    ''' <summary>
    ''' As a DeviceRow it reads Name, Type, Modelid, Uniqueid and Ref from the lowercase name, type,
    ''' modelid, uniqueid and ref columns.
    ''' </summary>
    Public Class MySensorsTableRow
        Inherits DeviceRow
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public Property productid As String
            Get
                Return GetValue("productid")
            End Get
            Set(ByVal value As String)
                SetValue("productid", value)
            End Set
        End Property
        Public Property manufacturer As String
            Get
                Return GetValue("manufacturer")
            End Get
            Set(ByVal value As String)
                SetValue("manufacturer", value)
            End Set
        End Property
        Public Property swversion As String
            Get
                Return GetValue("swversion")
            End Get
            Set(ByVal value As String)
                SetValue("swversion", value)
            End Set
        End Property
        ''' <summary>
        ''' Starts at 0 like ref.
        ''' </summary>
        Public Property batteryref As Integer
            Get
                Return GetValue("batteryref")
            End Get
            Set(ByVal value As Integer)
                SetValue("batteryref", value)
            End Set
        End Property
        ''' <summary>
        ''' No conversion happens here: the caller gets back whatever object was stored, or Nothing
        ''' when the cell is empty.
        ''' </summary>
        Public Property correction As Object
            Get
                Return GetValue("correction")
            End Get
            Set(ByVal value As Object)
                SetValue("correction", value)
            End Set
        End Property
        Friend Property sensorconfig As SensorConfig
            Get
                Return GetValue("sensorconfig")
            End Get
            Set(ByVal value As SensorConfig)
                SetValue("sensorconfig", value)
            End Set
        End Property
        Friend Property sensorstate As Sensorstate
            Get
                Return GetValue("sensorstate")
            End Get
            Set(ByVal value As Sensorstate)
                SetValue("sensorstate", value)
            End Set
        End Property
        ''' <summary>
        ''' Nothing when no relation to the sensor types table exists or no sensor type row matches.
        ''' </summary>
        Public ReadOnly Property SensorTypesTableRow As SensorTypesTableRow
            Get
                Return Parent(Of SensorTypesTableRow)()
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Rules keyed by ID then BridgeSerial, the reverse of the bridge tables' order; the table
    ''' derives from TypedTable directly and has its own finder that follows this order.
    ''' </summary>
    Public Class MyRulesTableDataTable
        Inherits TypedTable(Of MyRulesTableRow)
        Public Sub New()
            ' Ten columns: the times and the trigger count are kept as text, and actions and
            ' conditions hold whole lists of RuleAction and RuleCondition.
            MyBase.New("MyRulesTable", {"ID", "BridgeSerial"}, {"ID", "BridgeSerial", "name", "owner", "status", "creationtime", "lasttriggered", "timestriggered", "actions", "conditions"}, {GetType(String), GetType(String), GetType(String), GetType(String), GetType(String), GetType(String), GetType(String), GetType(String), GetType(List(Of RuleAction)), GetType(List(Of RuleCondition))})
        End Sub
        Friend Sub New(ByVal table As DataTable)
            Me.New()
        End Sub
        Public ReadOnly Property BridgeSerialColumn As DataColumn
            Get
                Return Me.Columns("BridgeSerial")
            End Get
        End Property
        Public Function NewMyRulesTableRow() As MyRulesTableRow
            Return CType(Me.NewRow(), MyRulesTableRow)
        End Function
        Public Sub AddMyRulesTableRow(ByVal row As MyRulesTableRow)
            Me.Rows.Add(row)
        End Sub
        ''' <summary>
        ''' Arguments go in key order, ID first; passing the serial first finds nothing.
        ''' </summary>
        Public Function FindByIDBridgeSerial(ByVal ID As String, ByVal BridgeSerial As String) As MyRulesTableRow
            Return CType(Me.Rows.Find(New Object() {ID, BridgeSerial}), MyRulesTableRow)
        End Function
    End Class

    ''' <summary>
    ''' A BridgeRow, so BridgeSerial, ID and Name are read by column name whatever the key order.
    ''' </summary>
    Public Class MyRulesTableRow
        Inherits BridgeRow
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public Property owner As String
            Get
                Return GetValue("owner")
            End Get
            Set(ByVal value As String)
                SetValue("owner", value)
            End Set
        End Property
        Public Property status As String
            Get
                Return GetValue("status")
            End Get
            Set(ByVal value As String)
                SetValue("status", value)
            End Set
        End Property
        Public Property creationtime As String
            Get
                Return GetValue("creationtime")
            End Get
            Set(ByVal value As String)
                SetValue("creationtime", value)
            End Set
        End Property
        Public Property lasttriggered As String
            Get
                Return GetValue("lasttriggered")
            End Get
            Set(ByVal value As String)
                SetValue("lasttriggered", value)
            End Set
        End Property
        ''' <summary>
        ''' Kept as text, not as a number.
        ''' </summary>
        Public Property timestriggered As String
            Get
                Return GetValue("timestriggered")
            End Get
            Set(ByVal value As String)
                SetValue("timestriggered", value)
            End Set
        End Property
        ''' <summary>
        ''' Returns the list held in the cell, or Nothing when none was assigned; conditions below
        ''' works the same way.
        ''' </summary>
        Friend Property actions As List(Of RuleAction)
            Get
                Return GetValue("actions")
            End Get
            Set(ByVal value As List(Of RuleAction))
                SetValue("actions", value)
            End Set
        End Property
        Friend Property conditions As List(Of RuleCondition)
            Get
                Return GetValue("conditions")
            End Get
            Set(ByVal value As List(Of RuleCondition))
                SetValue("conditions", value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Scenes held on each bridge, keyed by BridgeSerial and ID like the other bridge tables.
    ''' </summary>
    Public Class MyBridgeSceneTableDataTable
        Inherits BridgeTable(Of MyBridgeSceneTableRow)
        Public Sub New()
            ' Eleven columns; lights and appdata are typed Object, recycle and locked start False,
            ' and version starts at 0.
            MyBase.New("MyBridgeSceneTable", {"BridgeSerial", "ID", "name", "lights", "owner", "recycle", "locked", "appdata", "picture", "lastupdated", "version"}, {GetType(String), GetType(String), GetType(String), GetType(Object), GetType(String), GetType(Boolean), GetType(Boolean), GetType(Object), GetType(String), GetType(String), GetType(Integer)})
        End Sub
        Friend Sub New(ByVal table As DataTable)
            Me.New()
        End Sub
        ''' <summary>
        ''' No finder is declared here, but FindByBridgeSerialID from BridgeTable works on this key.
        ''' </summary>
        Public Function NewMyBridgeSceneTableRow() As MyBridgeSceneTableRow
            Return CType(Me.NewRow(), MyBridgeSceneTableRow)
        End Function
        Public Sub AddMyBridgeSceneTableRow(ByVal row As MyBridgeSceneTableRow)
            Me.Rows.Add(row)
        End Sub
    End Class

    Public Class MyBridgeSceneTableRow
        Inherits BridgeRow
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        ''' <summary>
        ''' Typed Object, so the cell keeps whatever form of light list was assigned; appdata below
        ''' works the same way.
        ''' </summary>
        Public Property lights As Object
            Get
                Return GetValue("lights")
            End Get
            Set(ByVal value As Object)
                SetValue("lights", value)
            End Set
        End Property
        Public Property owner As String
            Get
                Return GetValue("owner")
            End Get
            Set(ByVal value As String)
                SetValue("owner", value)
            End Set
        End Property
        Public Property recycle As Boolean
            Get
                Return GetValue("recycle")
            End Get
            Set(ByVal value As Boolean)
                SetValue("recycle", value)
            End Set
        End Property
        Public Property locked As Boolean
            Get
                Return GetValue("locked")
            End Get
            Set(ByVal value As Boolean)
                SetValue("locked", value)
            End Set
        End Property
        Public Property appdata As Object
            Get
                Return GetValue("appdata")
            End Get
            Set(ByVal value As Object)
                SetValue("appdata", value)
            End Set
        End Property
        Public Property picture As String
            Get
                Return GetValue("picture")
            End Get
            Set(ByVal value As String)
                SetValue("picture", value)
            End Set
        End Property
        Public Property lastupdated As String
            Get
                Return GetValue("lastupdated")
            End Get
            Set(ByVal value As String)
                SetValue("lastupdated", value)
            End Set
        End Property
        Public Property version As Integer
            Get
                Return GetValue("version")
            End Get
            Set(ByVal value As Integer)
                SetValue("version", value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Presets keyed by Name.
    ''' </summary>
    Public Class MyPresetsTableDataTable
        Inherits TypedTable(Of MyPresetsTableRow)
        Public Sub New()
            ' Nine columns; bri, hue, sat and ct start at 0, x and y at 0.0, and colormode and
            ' presetgroup as DBNull.
            MyBase.New("MyPresetsTable", {"Name"}, {"Name", "bri", "hue", "sat", "ct", "x", "y", "colormode", "presetgroup"}, {GetType(String), GetType(Integer), GetType(Integer), GetType(Integer), GetType(Integer), GetType(Double), GetType(Double), GetType(String), GetType(String)})
        End Sub
        Friend Sub New(ByVal table As DataTable)
            Me.New()
        End Sub
        Public Function NewMyPresetsTableRow() As MyPresetsTableRow
            Return CType(Me.NewRow(), MyPresetsTableRow)
        End Function
        Public Sub AddMyPresetsTableRow(ByVal row As MyPresetsTableRow)
            Me.Rows.Add(row)
        End Sub
        ''' <summary>
        ''' Nothing when no preset has that name.
        ''' </summary>
        Public Function FindByName(ByVal Name As String) As MyPresetsTableRow
            Return CType(Me.Rows.Find(New Object() {Name}), MyPresetsTableRow)
        End Function
    End Class

    ''' <summary>
    ''' Derives from TypedRow because presets have no bridge or ID columns.
    ''' </summary>
    Public Class MyPresetsTableRow
        Inherits TypedRow
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public Property Name As String
            Get
                Return GetValue("Name")
            End Get
            Set(ByVal value As String)
                SetValue("Name", value)
            End Set
        End Property
        Public Property bri As Integer
            Get
                Return GetValue("bri")
            End Get
            Set(ByVal value As Integer)
                SetValue("bri", value)
            End Set
        End Property
        Public Property hue As Integer
            Get
                Return GetValue("hue")
            End Get
            Set(ByVal value As Integer)
                SetValue("hue", value)
            End Set
        End Property
        Public Property sat As Integer
            Get
                Return GetValue("sat")
            End Get
            Set(ByVal value As Integer)
                SetValue("sat", value)
            End Set
        End Property
        Public Property ct As Integer
            Get
                Return GetValue("ct")
            End Get
            Set(ByVal value As Integer)
                SetValue("ct", value)
            End Set
        End Property
        ''' <summary>
        ''' A Double, so fractional values are kept; y below is the same.
        ''' </summary>
        Public Property x As Double
            Get
                Return GetValue("x")
            End Get
            Set(ByVal value As Double)
                SetValue("x", value)
            End Set
        End Property
        Public Property y As Double
            Get
                Return GetValue("y")
            End Get
            Set(ByVal value As Double)
                SetValue("y", value)
            End Set
        End Property
        Public Property colormode As String
            Get
                Return GetValue("colormode")
            End Get
            Set(ByVal value As String)
                SetValue("colormode", value)
            End Set
        End Property
        Public Property presetgroup As String
            Get
                Return GetValue("presetgroup")
            End Get
            Set(ByVal value As String)
                SetValue("presetgroup", value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Saved light values keyed by BridgeSerial and ID, so a light has at most one saved row at a
    ''' time.
    ''' </summary>
    Public Class RecoverLightTableDataTable
        Inherits BridgeTable(Of RecoverLightTableRow)
        Public Sub New()
            ' Eight columns; _On is an Integer rather than a Boolean and, like Bri, Hue, Sat and
            ' ct, starts at 0, while TimeStamp is text.
            MyBase.New("RecoverLightTable", {"BridgeSerial", "ID", "_On", "Bri", "Hue", "Sat", "ct", "TimeStamp"}, {GetType(String), GetType(String), GetType(Integer), GetType(Integer), GetType(Integer), GetType(Integer), GetType(Integer), GetType(String)})
        End Sub
        Friend Sub New(ByVal table As DataTable)
            Me.New()
        End Sub
        Public Function NewRecoverLightTableRow() As RecoverLightTableRow
            Return CType(Me.NewRow(), RecoverLightTableRow)
        End Function
        Public Sub AddRecoverLightTableRow(ByVal row As RecoverLightTableRow)
            Me.Rows.Add(row)
        End Sub
    End Class

    ''' <summary>
    ''' Derives from TypedRow and declares BridgeSerial and ID itself, since its table has no Name
    ''' column for BridgeRow's Name to read.
    ''' </summary>
    Public Class RecoverLightTableRow
        Inherits TypedRow
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public Property BridgeSerial As String
            Get
                Return GetValue("BridgeSerial")
            End Get
            Set(ByVal value As String)
                SetValue("BridgeSerial", value)
            End Set
        End Property
        Public Property ID As String
            Get
                Return GetValue("ID")
            End Get
            Set(ByVal value As String)
                SetValue("ID", value)
            End Set
        End Property
        ''' <summary>
        ''' An Integer, so the column holds any whole number; nothing here limits it to 0 and 1.
        ''' </summary>
        Public Property _On As Integer
            Get
                Return GetValue("_On")
            End Get
            Set(ByVal value As Integer)
                SetValue("_On", value)
            End Set
        End Property
        Public Property Bri As Integer
            Get
                Return GetValue("Bri")
            End Get
            Set(ByVal value As Integer)
                SetValue("Bri", value)
            End Set
        End Property
        Public Property Hue As Integer
            Get
                Return GetValue("Hue")
            End Get
            Set(ByVal value As Integer)
                SetValue("Hue", value)
            End Set
        End Property
        Public Property Sat As Integer
            Get
                Return GetValue("Sat")
            End Get
            Set(ByVal value As Integer)
                SetValue("Sat", value)
            End Set
        End Property
        Public Property ct As Integer
            Get
                Return GetValue("ct")
            End Get
            Set(ByVal value As Integer)
                SetValue("ct", value)
            End Set
        End Property
        ''' <summary>
        ''' Stored as text, not as a Date.
        ''' </summary>
        Public Property TimeStamp As String
            Get
                Return GetValue("TimeStamp")
            End Get
            Set(ByVal value As String)
                SetValue("TimeStamp", value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Usage per lamp, keyed by UniqueId rather than by bridge and ID.
    ''' </summary>
    Public Class UsageTableDataTable
        Inherits TypedTable(Of UsageTableRow)
        Public Sub New()
            ' Seven columns; LastOn, LastOff and TotalTimeOn are text, TotalSwitches starts at 0,
            ' PurchaseDate at Date.MinValue and CurrentState at False.
            MyBase.New("UsageTable", {"UniqueId"}, {"UniqueId", "LastOn", "LastOff", "TotalTimeOn", "TotalSwitches", "PurchaseDate", "CurrentState"}, {GetType(String), GetType(String), GetType(String), GetType(String), GetType(Integer), GetType(Date), GetType(Boolean)})
        End Sub
        Friend Sub New(ByVal table As DataTable)
            Me.New()
        End Sub
        Public ReadOnly Property UniqueIdColumn As DataColumn
            Get
                Return Me.Columns("UniqueId")
            End Get
        End Property
        Public Function NewUsageTableRow() As UsageTableRow
            Return CType(Me.NewRow(), UsageTableRow)
        End Function
        Public Sub AddUsageTableRow(ByVal row As UsageTableRow)
            Me.Rows.Add(row)
        End Sub
        ''' <summary>
        ''' Nothing when no usage row has that UniqueId.
        ''' </summary>
        Public Function FindByUniqueId(ByVal UniqueId As String) As UsageTableRow
            Return CType(Me.Rows.Find(New Object() {UniqueId}), UsageTableRow)
        End Function
    End Class

    Public Class UsageTableRow
        Inherits TypedRow
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public Property UniqueId As String
            Get
                Return GetValue("UniqueId")
            End Get
            Set(ByVal value As String)
                SetValue("UniqueId", value)
            End Set
        End Property
        Public Property LastOn As String
            Get
                Return GetValue("LastOn")
            End Get
            Set(ByVal value As String)
                SetValue("LastOn", value)
            End Set
        End Property
        Public Property LastOff As String
            Get
                Return GetValue("LastOff")
            End Get
            Set(ByVal value As String)
                SetValue("LastOff", value)
            End Set
        End Property
        Public Property TotalTimeOn As String
            Get
                Return GetValue("TotalTimeOn")
            End Get
            Set(ByVal value As String)
                SetValue("TotalTimeOn", value)
            End Set
        End Property
        ''' <summary>
        ''' Starts at 0.
        ''' </summary>
        Public Property TotalSwitches As Integer
            Get
                Return GetValue("TotalSwitches")
            End Get
            Set(ByVal value As Integer)
                SetValue("TotalSwitches", value)
            End Set
        End Property
        ''' <summary>
        ''' A row never given a purchase date reads Date.MinValue, the column default, not Nothing.
        ''' </summary>
        Public Property PurchaseDate As Date
            Get
                Return GetValue("PurchaseDate")
            End Get
            Set(ByVal value As Date)
                SetValue("PurchaseDate", value)
            End Set
        End Property
        Public Property CurrentState As Boolean
            Get
                Return GetValue("CurrentState")
            End Get
            Set(ByVal value As Boolean)
                SetValue("CurrentState", value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Lamp types keyed by ModelID.
    ''' </summary>
    Public Class LampTypesTableDataTable
        Inherits TypedTable(Of LampTypesTableRow)
        Public Sub New()
            ' Eleven columns; the three power figures start at 0.0, IconType and GamutType as
            ' DBNull, and OffNoTransition as False.
            MyBase.New("LampTypesTable", {"ModelID"}, {"ModelID", "StandbyPower", "MaxUsage", "MaxPower", "IconType", "GamutType", "HueEnabled", "ctEnabled", "xyEnabled", "BrightEnabled", "OffNoTransition"}, {GetType(String), GetType(Double), GetType(Double), GetType(Double), GetType(String), GetType(String), GetType(Boolean), GetType(Boolean), GetType(Boolean), GetType(Boolean), GetType(Boolean)})
            ' A new lamp type has every feature until CheckLampTypes or CreateNewLampType switches one off.
            For Each feature As String In {"HueEnabled", "ctEnabled", "xyEnabled", "BrightEnabled"}
                ' Replaces the False default the base constructor set; a DefaultValue applies only
                ' to rows created after it is set, which here is every row because the table is
                ' still empty.
                Me.Columns(feature).DefaultValue = True
            Next
        End Sub
        Friend Sub New(ByVal table As DataTable)
            Me.New()
        End Sub
        Public ReadOnly Property ModelIDColumn As DataColumn
            Get
                Return Me.Columns("ModelID")
            End Get
        End Property
        Public Function NewLampTypesTableRow() As LampTypesTableRow
            Return CType(Me.NewRow(), LampTypesTableRow)
        End Function
        Public Sub AddLampTypesTableRow(ByVal row As LampTypesTableRow)
            Me.Rows.Add(row)
        End Sub
        ''' <summary>
        ''' Nothing when the model is unknown.
        ''' </summary>
        Public Function FindByModelID(ByVal ModelID As String) As LampTypesTableRow
            Return CType(Me.Rows.Find(New Object() {ModelID}), LampTypesTableRow)
        End Function
    End Class

    Public Class LampTypesTableRow
        Inherits TypedRow
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public Property ModelID As String
            Get
                Return GetValue("ModelID")
            End Get
            Set(ByVal value As String)
                SetValue("ModelID", value)
            End Set
        End Property
        Public Property StandbyPower As Double
            Get
                Return GetValue("StandbyPower")
            End Get
            Set(ByVal value As Double)
                SetValue("StandbyPower", value)
            End Set
        End Property
        Public Property MaxUsage As Double
            Get
                Return GetValue("MaxUsage")
            End Get
            Set(ByVal value As Double)
                SetValue("MaxUsage", value)
            End Set
        End Property
        Public Property MaxPower As Double
            Get
                Return GetValue("MaxPower")
            End Get
            Set(ByVal value As Double)
                SetValue("MaxPower", value)
            End Set
        End Property
        Public Property IconType As String
            Get
                Return GetValue("IconType")
            End Get
            Set(ByVal value As String)
                SetValue("IconType", value)
            End Set
        End Property
        Public Property GamutType As String
            Get
                Return GetValue("GamutType")
            End Get
            Set(ByVal value As String)
                SetValue("GamutType", value)
            End Set
        End Property
        Public Property HueEnabled As Boolean
            Get
                Return GetValue("HueEnabled")
            End Get
            Set(ByVal value As Boolean)
                SetValue("HueEnabled", value)
            End Set
        End Property
        Public Property ctEnabled As Boolean
            Get
                Return GetValue("ctEnabled")
            End Get
            Set(ByVal value As Boolean)
                SetValue("ctEnabled", value)
            End Set
        End Property
        Public Property xyEnabled As Boolean
            Get
                Return GetValue("xyEnabled")
            End Get
            Set(ByVal value As Boolean)
                SetValue("xyEnabled", value)
            End Set
        End Property
        Public Property BrightEnabled As Boolean
            Get
                Return GetValue("BrightEnabled")
            End Get
            Set(ByVal value As Boolean)
                SetValue("BrightEnabled", value)
            End Set
        End Property
        ''' <summary>
        ''' Unlike the four Enabled flags, this keeps the base default of False.
        ''' </summary>
        Public Property OffNoTransition As Boolean
            Get
                Return GetValue("OffNoTransition")
            End Get
            Set(ByVal value As Boolean)
                SetValue("OffNoTransition", value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Sensor types keyed by Type.
    ''' </summary>
    Public Class SensorTypesTableDataTable
        Inherits TypedTable(Of SensorTypesTableRow)
        Public Sub New()
            ' Twelve columns; all ten Boolean flags, DeviceCreationDefault included, start False,
            ' unlike the lamp types, whose four feature flags start True.
            MyBase.New("SensorTypesTable", {"Type"}, {"Type", "commonname", "ButtoneventEnabled", "PresenceEnabled", "TemperatureEnabled", "LightlevelEnabled", "OpenEnabled", "HumidityEnabled", "DaylightEnabled", "FlagEnabled", "StatusEnabled", "DeviceCreationDefault"}, {GetType(String), GetType(String), GetType(Boolean), GetType(Boolean), GetType(Boolean), GetType(Boolean), GetType(Boolean), GetType(Boolean), GetType(Boolean), GetType(Boolean), GetType(Boolean), GetType(Boolean)})
        End Sub
        Friend Sub New(ByVal table As DataTable)
            Me.New()
        End Sub
        Public ReadOnly Property TypeColumn As DataColumn
            Get
                Return Me.Columns("Type")
            End Get
        End Property
        Public Function NewSensorTypesTableRow() As SensorTypesTableRow
            Return CType(Me.NewRow(), SensorTypesTableRow)
        End Function
        Public Sub AddSensorTypesTableRow(ByVal row As SensorTypesTableRow)
            Me.Rows.Add(row)
        End Sub
        ''' <summary>
        ''' Nothing when the type is unknown.
        ''' </summary>
        Public Function FindByType(ByVal Type As String) As SensorTypesTableRow
            Return CType(Me.Rows.Find(New Object() {Type}), SensorTypesTableRow)
        End Function
    End Class

    ''' <summary>
    ''' Derives from TypedRow; its Type is its own key column, not the one DeviceRow reads.
    ''' </summary>
    Public Class SensorTypesTableRow
        Inherits TypedRow
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public Property Type As String
            Get
                Return GetValue("Type")
            End Get
            Set(ByVal value As String)
                SetValue("Type", value)
            End Set
        End Property
        Public Property commonname As String
            Get
                Return GetValue("commonname")
            End Get
            Set(ByVal value As String)
                SetValue("commonname", value)
            End Set
        End Property
        Public Property ButtoneventEnabled As Boolean
            Get
                Return GetValue("ButtoneventEnabled")
            End Get
            Set(ByVal value As Boolean)
                SetValue("ButtoneventEnabled", value)
            End Set
        End Property
        Public Property PresenceEnabled As Boolean
            Get
                Return GetValue("PresenceEnabled")
            End Get
            Set(ByVal value As Boolean)
                SetValue("PresenceEnabled", value)
            End Set
        End Property
        Public Property TemperatureEnabled As Boolean
            Get
                Return GetValue("TemperatureEnabled")
            End Get
            Set(ByVal value As Boolean)
                SetValue("TemperatureEnabled", value)
            End Set
        End Property
        Public Property LightlevelEnabled As Boolean
            Get
                Return GetValue("LightlevelEnabled")
            End Get
            Set(ByVal value As Boolean)
                SetValue("LightlevelEnabled", value)
            End Set
        End Property
        Public Property OpenEnabled As Boolean
            Get
                Return GetValue("OpenEnabled")
            End Get
            Set(ByVal value As Boolean)
                SetValue("OpenEnabled", value)
            End Set
        End Property
        Public Property HumidityEnabled As Boolean
            Get
                Return GetValue("HumidityEnabled")
            End Get
            Set(ByVal value As Boolean)
                SetValue("HumidityEnabled", value)
            End Set
        End Property
        Public Property DaylightEnabled As Boolean
            Get
                Return GetValue("DaylightEnabled")
            End Get
            Set(ByVal value As Boolean)
                SetValue("DaylightEnabled", value)
            End Set
        End Property
        Public Property FlagEnabled As Boolean
            Get
                Return GetValue("FlagEnabled")
            End Get
            Set(ByVal value As Boolean)
                SetValue("FlagEnabled", value)
            End Set
        End Property
        Public Property StatusEnabled As Boolean
            Get
                Return GetValue("StatusEnabled")
            End Get
            Set(ByVal value As Boolean)
                SetValue("StatusEnabled", value)
            End Set
        End Property
        ''' <summary>
        ''' Starts False like the other flags.
        ''' </summary>
        Public Property DeviceCreationDefault As Boolean
            Get
                Return GetValue("DeviceCreationDefault")
            End Get
            Set(ByVal value As Boolean)
                SetValue("DeviceCreationDefault", value)
            End Set
        End Property
    End Class
End Class
