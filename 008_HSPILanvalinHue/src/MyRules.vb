' Mirrors the rules in each bridge's cache into the rules table and sends new rules to a bridge.
' One MyRules instance per bridge loads the rules when it is built. After that, the instance
' counts CheckRules events and reloads the rules once the count passes a limit set by the refresh
' rate; TriggerCheck raises that event from either a Hue or a deCONZ cache. Writes to the rules
' table are made under SyncLock on the table itself. Shared helpers find the rules that refer to a
' sensor and post a table row as a new rule, storing the ID the bridge returns.
Imports HomeSeerAPI

Public NotInheritable Class MyRules
    'subsribing to bridgecache updates
    Private bridgeserial As String = "" 'stored here for speed
    Private Counter As Integer = 0
    ''' <summary>
    ''' Number of CheckRules events between reloads; for example, a RefreshRate of 3000 gives 300,
    ''' and because the handler tests Counter &gt; Maxcounter, the reload happens on the 301st
    ''' event.
    ''' </summary>
    Private Maxcounter = 900000 / LanvalinProperties.RefreshRate
    ''' <summary>
    ''' Philips picks HueBridgeCaches over DeConzBridgeCaches in InitialRules; Dresden is only
    ''' logged in this class.
    ''' </summary>
    Private Philips As Boolean = False
    Private Dresden As Boolean = False

    Public Event CheckRules As EventHandler
    ''' <summary>
    ''' The cache is passed as the event sender, but the handler ignores it and uses the stored
    ''' bridgeserial.
    ''' </summary>
    Friend Sub TriggerCheck(bridgecache As HueCache)
        RaiseEvent CheckRules(bridgecache, EventArgs.Empty)
    End Sub
    Friend Sub TriggerCheck(bridgecache As DeCONZCache)
        RaiseEvent CheckRules(bridgecache, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' class to perdiodically update all rules as read from the bridge
    ''' </summary>
    ''' <param name="bridgerow"></param>
    Friend Sub New(bridgerow As HueDataSet.MyBridgesTableRow)
        Me.bridgeserial = bridgerow.BridgeSerial
        Me.Philips = bridgerow.Philips
        Me.Dresden = bridgerow.deCONZ

        If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log(bridgerow.Name & "  dresden: " & Dresden & " Philips:" & Philips, utils.LogLevel.Verbose)
        ' Rules are loaded before the handler is attached, so the table is filled as soon as the
        ' instance exists.
        InitialRules(Me.bridgeserial)
        ' CheckRulesEvent is the event's delegate field, which stays Nothing until a handler is
        ' attached; the check keeps the handler from being added twice.
        If CheckRulesEvent Is Nothing Then AddHandler Me.CheckRules, AddressOf TriggerCheckHandler
    End Sub
    Private Sub TriggerCheckHandler(ByVal bridgecache As Object, ByVal e As System.EventArgs)
        Counter += 1
        ' Counter is reset before the reload, so the next reload needs another Maxcounter + 1
        ' events.
        If Counter > Maxcounter Then
            Counter = 0
            InitialRules(bridgeserial)
        End If
    End Sub

    ''' <summary>
    ''' Upserts every cached rule for this bridge into the rules table and then deletes the table
    ''' rows whose IDs are no longer in the cache. An unknown serial or a missing bridge row throws
    ''' inside the outer Try; that error is logged and nothing is changed.
    ''' </summary>
    Friend Sub InitialRules(ByVal bridgeserial As String)
        'updating lights for bridge

        Try
            SyncLock LanvalinProperties.MyRulesTable
            Dim rules As Dictionary(Of String, Rule)
            Dim newRule As New Rule
            If Philips Then
                rules = LanvalinProperties.HueBridgeCaches(bridgeserial).rules
            Else
                rules = LanvalinProperties.DeConzBridgeCaches(bridgeserial).rules
            End If

            Dim Bridgerow = LanvalinProperties.MyBridgesTable.FindByBridgeSerial(bridgeserial)

            utils.Log("starting for '" & Bridgerow.Name & "'", utils.LogLevel.Debug)
            For Each key As String In rules.Keys
                ' The per-rule Try lets one failing rule be logged without stopping the others.
                Try
                    newRule = rules(key)
                    Dim rulerow As HueDataSet.MyRulesTableRow = LanvalinProperties.MyRulesTable.FindByIDBridgeSerial(key, Bridgerow.BridgeSerial)
                    If rulerow Is Nothing Then
                        rulerow = LanvalinProperties.MyRulesTable.NewMyRulesTableRow
                        rulerow.BridgeSerial = Bridgerow.BridgeSerial
                        rulerow.ID = key
                        LanvalinProperties.MyRulesTable.AddMyRulesTableRow(rulerow)
                        If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log("adding new rule to table " & rulerow.name & " from " & LanvalinProperties.MyBridgesTable.FindByBridgeSerial(rulerow.BridgeSerial).Name, utils.LogLevel.Verbose)
                    End If

                    'updating data part ( but not ID!)
                    rulerow.actions = newRule.actions
                    rulerow.conditions = newRule.conditions
                    rulerow.name = newRule.name
                    rulerow.creationtime = newRule.creationtime
                    rulerow.lasttriggered = newRule.lasttriggered
                    rulerow.owner = newRule.owner
                    rulerow.status = newRule.status
                    rulerow.timestriggered = newRule.timestriggered

                    ' AcceptChanges marks the row as unchanged, so these cache-driven edits are
                    ' not reported as pending changes.
                    rulerow.AcceptChanges()
                Catch ex As Exception
                    utils.Log(" -A- " & ex.Message, utils.LogLevel._Error)
                    If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log(utils.GetExceptionInfo(ex), utils.LogLevel.Verbose)

                End Try
            Next


            'deleting nonexisting rules from database
            Dim removelist As New List(Of String)

            ' Single quotes are doubled so that the serial stays a valid string literal in the
            ' DataTable filter expression.
            For Each rulerow As HueDataSet.MyRulesTableRow In LanvalinProperties.MyRulesTable.Select("bridgeserial='" & Replace(bridgeserial, "'", "''") & "'")
                If Not rules.Keys.Contains(rulerow.ID) Then removelist.Add(rulerow.ID)
            Next
            If removelist.Count > 0 Then
                For Each rule As String In removelist
                    ' Rows are deleted only after the scan has finished; AcceptChanges then
                    ' removes the deleted rows from the table.
                    LanvalinProperties.MyRulesTable.FindByIDBridgeSerial(rule, bridgeserial).Delete()
                Next
                LanvalinProperties.MyRulesTable.AcceptChanges()
            End If
            End SyncLock


        Catch ex As Exception
            utils.Log(ex.Message, utils.LogLevel._Error)
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log(utils.GetExceptionInfo(ex), utils.LogLevel.Verbose)
        End Try

    End Sub

    ''' <summary>
    ''' With LanvalinRules, returns every rule on the bridge whose name starts with "Lanvalin", ignoring
    ''' the sensor. Otherwise it checks the other rules for the sensor's address in their
    ''' conditions, and in their actions too when ConditionsOnly is False.
    ''' </summary>
    Friend Shared Function GetRulesForSensor(SensorRow As HueDataSet.MySensorsTableRow, Optional LanvalinRules As Boolean = False, Optional ConditionsOnly As Boolean = True) As List(Of HueDataSet.MyRulesTableRow)
        Dim Result As New List(Of HueDataSet.MyRulesTableRow)

        Dim Bridgeserial As String = SensorRow.BridgeSerial
        Dim Sensorid As String = "/sensors/" & SensorRow.ID
        Dim found As Boolean = False

        If LanvalinRules Then
            For Each rulerow As HueDataSet.MyRulesTableRow In LanvalinProperties.MyRulesTable.Select("bridgeserial = '" & Replace(Bridgeserial, "'", "''") & "' AND name LIKE 'Lanvalin%'")
                Result.Add(rulerow)
            Next
        Else
            For Each rulerow As HueDataSet.MyRulesTableRow In LanvalinProperties.MyRulesTable.Select("bridgeserial = '" & Replace(Bridgeserial, "'", "''") & "' AND name NOT LIKE 'Lanvalin%'")
                For Each cond As RuleCondition In rulerow.conditions
                    If cond.address = Sensorid OrElse cond.address.StartsWith(Sensorid & "/") Then
                        Result.Add(rulerow)
                        found = True
                        Exit For
                    End If
                Next
                'checking actions if no condition matched and conditionsonly is not set TRUE
                If Not ConditionsOnly And Not found Then
                    For Each act As RuleAction In rulerow.actions
                        If act.address = Sensorid OrElse act.address.StartsWith(Sensorid & "/") Then
                            Result.Add(rulerow)
                            found = True
                            Exit For
                        End If
                    Next
                End If
                ' found is reset for each rule so that a match on one rule does not skip the
                ' action check on the next.
                found = False
            Next
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Copies every field except ID and BridgeSerial, so the body posted by AddNewRuleThread
    ''' carries no ID and the bridge assigns one.
    ''' </summary>
    Friend Shared Function Row2Rule(Rulerow As HueDataSet.MyRulesTableRow) As Rule
        Dim result As New Rule
        result.actions = Rulerow.actions
        result.conditions = Rulerow.conditions
        result.creationtime = Rulerow.creationtime
        result.lasttriggered = Rulerow.lasttriggered
        result.name = Rulerow.name
        result.owner = Rulerow.owner
        result.status = Rulerow.status
        result.timestriggered = Rulerow.timestriggered
        Return result
    End Function
    ''' <summary>
    ''' Returns at once, because the POST runs on its own thread; rulerow.ID is only set later, when
    ''' the bridge reply arrives.
    ''' </summary>
    Friend Shared Sub AddNewRule(rulerow As HueDataSet.MyRulesTableRow)
        Dim RuleThread As New Threading.Thread(Sub() AddNewRuleThread(rulerow))
        RuleThread.Start()
    End Sub

    Private Shared Sub AddNewRuleThread(rulerow As HueDataSet.MyRulesTableRow)
        Try
        utils.Log("AddNewRule: Creating new rule " & rulerow.name & "  on bridge " & rulerow.BridgeSerial, utils.LogLevel.Debug)

        Dim Result As New LanvalinStructures.ReturnResultJson
        Dim url As String = LanvalinProperties.MyBridgesTable.FindByBridgeSerial(rulerow.BridgeSerial).BaseURL & "/rules"
        Dim httpresult As String = BridgeApi.SendJsonCommand(url, Row2Rule(rulerow), "POST", Result)
        ' A result of 0 means the request succeeded; only then are the JSON reply entries read.
        If httpresult = 0 Then
            For Each Action In Result.JsonResult
                If Not Action.success Is Nothing Then
                    SyncLock LanvalinProperties.MyRulesTable
                        ' Each success entry carries the ID the bridge gave the rule; if there are
                        ' several such entries, the last one is kept.
                        rulerow.ID = Action.success.id
                        rulerow.AcceptChanges()
                    End SyncLock

                End If
            Next
        End If
        Catch ex As Exception
            utils.Log(ex.Message, utils.LogLevel._Error)
            If LanvalinProperties.TrSwitchAll.TraceVerbose Then utils.Log(utils.GetExceptionInfo(ex), utils.LogLevel.Verbose)
        End Try
    End Sub
End Class
