''' <summary>
''' Keeps light presets in the presets table and turns them into StateSet objects. GetGroups returns
''' the distinct preset group names, sorted. Snapshot reads a light's current state from a key of
''' the form serial_ID and stores it in group GrpName as a row named Snapshot, or Snapshot.1,
''' Snapshot.2 and so on when that name is taken. It then saves presets through SQLiteFunctions and
''' returns whether the light is on; an unknown light adds nothing and returns False. PresetStateSet
''' rebuilds a StateSet from a named row, setting bri only above zero and only the row's colormode
''' fields, and PresetClean zeroes the other colour fields.
''' </summary>
Friend NotInheritable Class MyPresets

    Friend Shared Function GetGroups() As List(Of String)
        Dim returnvalue As New List(Of String)
        Dim grouptable As DataTable = LanvalinProperties.MyPresetsTable.DefaultView.ToTable(True, "presetgroup")

        For Each row As DataRow In grouptable.Rows
            returnvalue.Add(row("presetgroup"))
        Next
        returnvalue.Sort()
        Return returnvalue
    End Function

    Friend Shared Function PresetStateSet(PresetName As String) As StateSet
        Dim row = LanvalinProperties.MyPresetsTable.FindByName(PresetName)
        If row Is Nothing Then Return Nothing
        Dim result As New StateSet
        If row.bri > 0 Then result.bri = row.bri
        Select Case row.colormode
            Case "hs"
                result.hue = row.hue
                result.sat = row.sat
            Case "ct"
                result.ct = row.ct
            Case "xy"
                result.xy = New List(Of Double)
                result.xy.Add(row.x)
                result.xy.Add(row.y)
        End Select
        Return result
    End Function

    Friend Shared Function Snapshot(GrpName As String, Lightkey As String) As Boolean
        'takes a snapshot and adds it to the database

        Dim snapshotRow As HueDataSet.MyPresetsTableRow = LanvalinProperties.MyPresetsTable.NewMyPresetsTableRow
        'lightkey is same datatype as bridgeserial & ID
        Dim light = LanvalinProperties.MyLightsTable.FindByBridgeSerialID(Lightkey.Split("_"c)(0), Lightkey.Split("_"c)(1))
        Dim i As Integer = 1
        Dim findkey As HueTools.IDKey = Nothing

        snapshotRow.presetgroup = GrpName
        snapshotRow.Name = "Snapshot"
        'uniqueify name
        If Not LanvalinProperties.MyPresetsTable.FindByName(snapshotRow.Name) Is Nothing Then
            'necessary
            While Not LanvalinProperties.MyPresetsTable.FindByName(snapshotRow.Name & "." & i) Is Nothing
                i += 1
            End While
            snapshotRow.Name &= "." & i
        End If

        If Not light Is Nothing Then

            snapshotRow.bri = light.state.bri

            snapshotRow.hue = If(light.state.hue, 0)
            snapshotRow.sat = If(light.state.sat, 0)

            snapshotRow.ct = If(light.state.ct, 0)

            ' The light state carries hue, sat, ct and xy values only on colour lights; otherwise they are zeroed.
            If light.state.xy IsNot Nothing Then
                snapshotRow.x = light.state.xy(0)
                snapshotRow.y = light.state.xy(1)
            Else
                snapshotRow.x = 0
                snapshotRow.y = 0
            End If
            snapshotRow.colormode = light.state.colormode
            LanvalinProperties.MyPresetsTable.AddMyPresetsTableRow(snapshotRow)
            SQLiteFunctions.UpdatePresets()
        End If
        'returns true if light is on
        If light Is Nothing Then Return False
        Return light.state.on
    End Function

    Friend Shared Sub PresetClean(ByRef PresetRow As HueDataSet.MyPresetsTableRow)
        Select Case PresetRow.colormode
            Case "hs"
                PresetRow.ct = 0

                PresetRow.x = 0
                PresetRow.y = 0
            Case "ct"
                PresetRow.hue = 0
                PresetRow.sat = 0

                PresetRow.x = 0
                PresetRow.y = 0
            Case "xy"
                PresetRow.hue = 0
                PresetRow.sat = 0
                PresetRow.ct = 0
            Case Else
                'no colormode info present
        End Select
    End Sub

End Class
