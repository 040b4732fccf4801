' Defines a Hue light animation: a numbered list of scene steps, each with a transition time and a
' wait time, plus numbered loops that repeat a span of steps. The editing methods add, remove and
' renumber steps and loops so their keys stay 1..n. Approved checks that structure, and
' ShowHTMLAnimation renders it. Execute plays steps 1..n through ExecuteLoop, which recursively
' replays a higher-numbered loop when that loop's end step is reached and polls StopRun during
' waits. It can also snapshot all lights before the run and restore them afterward.
Imports Newtonsoft.Json
Imports System.Threading
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu

''' <summary>
''' Holds one animation's steps and loops plus its run flags. Step keys and loop keys are expected
''' to run 1..n without gaps, which Approved checks and the remove and renumber methods restore.
''' </summary>
<Serializable>
Friend Class Animation
    Private ID As String
    <JsonIgnore> Friend ReadOnly Property Sequence As Dictionary(Of Integer, SequenceItem)
        Get
            Return mSequence
        End Get
    End Property
    ''' <summary>
    ''' The private backing fields carry JsonProperty so Json.NET serializes them, while the
    ''' read-only wrapper properties are marked JsonIgnore so each table is written only once.
    ''' </summary>
    <JsonProperty>
    Private mSequence As New Dictionary(Of Integer, SequenceItem)
    <JsonIgnore> Friend ReadOnly Property AnimationLoop As SortedDictionary(Of Integer, AnimationLoop)
        Get
            Return mAnimationLoop
        End Get
    End Property
    <JsonProperty>
    Private mAnimationLoop As New SortedDictionary(Of Integer, AnimationLoop)
    <JsonIgnore> Friend ReadOnly Property CurrentStep
        Get
            Return mCurrentstep
        End Get
    End Property
    <JsonProperty>
    Private mCurrentstep As Integer = 1
    ''' <summary>
    ''' MaxSequence and MaxLoop are the last keys handed out and only go down when an Add fails.
    ''' After a removal, the next new key can therefore leave a gap, which Approved later closes by
    ''' renumbering.
    ''' </summary>
    <JsonProperty>
    Private MaxSequence As Integer = 0
    <JsonProperty>
    Private MaxLoop As Integer = 0
    ''' <summary>
    ''' Snapshot of every light's state keyed "bridgeserial,id", filled by SaveSettingsPerLight and
    ''' replayed by RestoreSettingsPerLight.
    ''' </summary>
    <JsonProperty>
    Private OldStateSettings As New Dictionary(Of String, StateSet)
    Friend Name As String = "New Animation"
    Friend ContinueAtOtherCommand As Boolean = False
    Friend ReturnToOldSettingAfterRun As Boolean
    ''' <summary>
    ''' When set, wait times become multiples of BaseLineTime milliseconds instead of tenths of a
    ''' second.
    ''' </summary>
    Friend Stretch As Boolean = False
    ''' <summary>
    ''' Running is set by ExecuteLoop and cleared when Execute ends. StopRun is polled before each
    ''' pass, before each wait chunk and before every infinite replay, so a run can be stopped from
    ''' outside.
    ''' </summary>
    Friend Running As Boolean = False
    Friend StopRun As Boolean = False
    Friend Canceled As Boolean = False
    Friend BaseLineTime As Integer = 0

    ''' <summary>
    ''' Both constructors add one empty step with key 1, so a new animation is never empty;
    ''' ShowHTMLAnimation treats that lone unnamed step as not yet started.
    ''' </summary>
    Sub New()
        NewSequence()
    End Sub
    Sub New(ByVal mName As String)
        Name = mName
        NewSequence()
    End Sub

    ''' <summary>
    ''' Check if Animation has been defined properly
    ''' </summary>
    Friend Function Approved() As Boolean
        ' Valid means at least two steps with keys 1..n in enumeration order, each step with a
        ' scene name and a wait of at least 1. Loops must also be numbered 1..n, each with its
        ' start not after its end, and no loop may follow an infinite one.
        Dim lKey As Integer = 1
        Approved = False
        If mSequence.Count < 2 Then
            Return False
        End If
        For Each mKey As Integer In mSequence.Keys
            If mKey <> lKey Then
                ' Renumbering changes the stored keys as a side effect, but this call still
                ' returns False, so a second call can succeed on the repaired numbering.
                ReSequence()
                Return False
            ElseIf mSequence.Item(mKey).SceneName = "" Then
                Return False
            ElseIf mSequence.Item(mKey).Waittime < 1 Then
                Return False
            End If
            lKey += 1
        Next
        lKey = 1
        If mAnimationLoop.Count > 0 Then
            ' Once an infinite loop is seen, any further loop key makes the animation invalid, so
            ' an infinite loop can only be the highest-numbered one.
            Dim LastKey As Boolean = False
            For Each mKey As Integer In mAnimationLoop.Keys
                If LastKey = True Then
                    Return False
                ElseIf mKey <> lKey Then
                    ReSequenceLoop()
                    Return False
                ElseIf mAnimationLoop.Item(mKey).StartSequenceItem > mAnimationLoop.Item(mKey).EndSequenceItem Then
                    Return False
                End If
                If mAnimationLoop.Item(mKey).Infinite = True Then
                    LastKey = True
                End If
                lKey += 1
            Next
        End If

        Approved = True
    End Function

    ''' <summary>
    ''' Adjust sequence numbers
    ''' </summary>
    Private Sub ReSequence()
        ' Copies steps into a new table under keys 1, 2, 3… in enumeration order and repoints loop
        ' start and end references from each old key to its new one. Example: keys 1, 3, 4 become
        ' 1, 2, 3, and a loop spanning 3 to 4 becomes 2 to 3.
        Dim mTempSequence As New Dictionary(Of Integer, SequenceItem)
        Dim lNewKey As Integer = 1
        For Each lkey As Integer In mSequence.Keys
            If lkey <> lNewKey Then
                For Each mLoop As Integer In Me.AnimationLoop.Keys
                    If Me.AnimationLoop.Item(mLoop).StartSequenceItem = lkey Then
                        Me.AnimationLoop.Item(mLoop).StartSequenceItem = lNewKey
                    End If
                    If Me.AnimationLoop.Item(mLoop).EndSequenceItem = lkey Then
                        Me.AnimationLoop.Item(mLoop).EndSequenceItem = lNewKey
                    End If
                Next
            End If
            mTempSequence.Add(lNewKey, mSequence.Item(lkey))
            lNewKey += 1
        Next
        mSequence = New Dictionary(Of Integer, SequenceItem)
        mSequence = mTempSequence
    End Sub
    ''' <summary>
    ''' Adjust Loopnumbers
    ''' </summary>
    Private Sub ReSequenceLoop()
        ' Loops keep the ascending order of the SortedDictionary and get keys 1..n; their start
        ' and end step references are left unchanged.
        Dim mTempSequence As New SortedDictionary(Of Integer, AnimationLoop)
        Dim lNewKey As Integer = 1
        For Each lkey As Integer In Me.AnimationLoop.Keys
            mTempSequence.Add(lNewKey, Me.AnimationLoop.Item(lkey))
            lNewKey += 1
        Next
        mAnimationLoop = New SortedDictionary(Of Integer, AnimationLoop)
        mAnimationLoop = mTempSequence
    End Sub
    ''' <summary>
    ''' Add new animation sequence
    ''' </summary>
    Friend Function NewSequence(Optional SequenceItem As SequenceItem = Nothing) As Integer
        Try
            ' The counter is raised before Add so the new key is known. If Add throws, for
            ' instance on an already used key, the counter is rolled back and -1 is returned.
            MaxSequence += 1
            If IsNothing(SequenceItem) Then
                SequenceItem = New SequenceItem
            End If
            Sequence.Add(MaxSequence, SequenceItem)
        Catch ex As Exception
            MaxSequence -= 1
            Log("Error adding new animation sequence:" & ex.Message, LogLevel._Error)
            Return -1
        End Try
        Return MaxSequence
    End Function

    ''' <summary>
    ''' Add new Animation loop
    ''' </summary>
    Friend Function NewLoop(Optional AnimationLoop As AnimationLoop = Nothing) As Integer
        Try
            ' Same pattern as NewSequence, but failure returns 0, which is never a loop key
            ' because loop keys start at 1.
            MaxLoop += 1
            If IsNothing(AnimationLoop) Then
                AnimationLoop = New AnimationLoop
            End If
            mAnimationLoop.Add(MaxLoop, AnimationLoop)
        Catch ex As Exception
            MaxLoop -= 1
            Log("Error adding new animation sequence:" & ex.Message, LogLevel._Error)
            Return 0
        End Try
        Return MaxLoop
    End Function

    ''' <summary>
    ''' Show the animation as HTML
    ''' </summary>
    Friend Function ShowHTMLAnimation() As String
        ShowHTMLAnimation = ""
        Dim mLoopEndCount As New List(Of Integer)
        Dim lLooped As Boolean = False
        Dim mPrefix As String = ""


        ' Calling Approved first can renumber keys, so the rendering below already uses the
        ' repaired numbering.
        If Approved() Then
            ShowHTMLAnimation = "<img src='images/Homeseer/ui/Enable-Check.png'  alt='commplete' width='20' height= '20'>&nbsp"
        Else
            ShowHTMLAnimation = "<img src='images/Homeseer/ui/caution-blue.png'  alt='not commplete' width='20' height= '20'>&nbsp"
        End If
        ' Only the lone empty step created by the constructor shows the prompt instead of the
        ' sequence.
        If mSequence.Count = 1 AndAlso mSequence.Item(1).SceneName = "" Then
            ShowHTMLAnimation &= clsPageBuilder.SpanStart("sequencestart", "style='color:red'") & " Please select a first sequence scene" & clsPageBuilder.SpanEnd()
            Return ShowHTMLAnimation
        End If

        ' Each step renders as a "(" for every loop starting there, the scene name and a bracketed
        ' timing part, then a ")" plus repeat markers for every loop ending there, with steps
        ' joined by " + ". Example: loop 1 runs from step 1 to step 2 with 3 loops, step A waits
        ' 10, and step B has transition 5 and wait 20. This gives (A[W:1sec] + B[T:0.5sec
        ' W:2sec]){L-3} with bold and italic tags.
        For Each mKey As Integer In mSequence.Keys
            lLooped = False
            mLoopEndCount = New List(Of Integer)
            ShowHTMLAnimation &= mPrefix
            For Each mLoopKey In mAnimationLoop.Keys
                If mAnimationLoop.Item(mLoopKey).StartSequenceItem = mKey Then
                    ShowHTMLAnimation &= "<b>(</b>"
                End If
                If mAnimationLoop.Item(mLoopKey).EndSequenceItem = mKey Then
                    lLooped = True
                    mLoopEndCount.Add(mLoopKey)
                End If
            Next
            ShowHTMLAnimation &= mSequence.Item(mKey).SceneName
            ' The first timing part opens with "[" and later parts are separated by a space;
            ' mSafix having become a space is how the closing "]" knows something was written.
            Dim mSafix As String = "["
            Dim mEndSafix As String = "]"
            If mSequence.Item(mKey).TransitionTime > 0 Then
                'kan ook alternative option zijn. Mits goed ingevuld dan idem aan scene. Anders gewoon de tijd geven
                Dim H_Time As Double
                ' Times are shown as tenths of a second, so a value of 15 displays as T:1.5sec.
                H_Time = mSequence.Item(mKey).TransitionTime / 10
                ShowHTMLAnimation &= mSafix & "T:" & H_Time.ToString("0.#") & "sec"
                mSafix = " "
            End If
            If mSequence.Item(mKey).Waittime > 0 Then
                Dim H_Time As Double
                H_Time = mSequence.Item(mKey).Waittime / 10
                ' In stretch mode the raw wait value is shown as a multiplier of BaseLineTime
                ' rather than converted to seconds.
                If Stretch Then
                    ShowHTMLAnimation &= mSafix & "S*" & mSequence.Item(mKey).Waittime
                Else
                    ShowHTMLAnimation &= mSafix & "W:" & H_Time.ToString("0.#") & "sec"
                End If
                mSafix = " "
            End If
            If mSafix = " " Then
                ShowHTMLAnimation &= mEndSafix
            End If

            If lLooped Then
                For Each lEnd In mLoopEndCount
                    ShowHTMLAnimation &= "<b>)</b>"
                    If mAnimationLoop.Item(lEnd).NumberOfLoops > 0 Then
                        ShowHTMLAnimation &= "<i>{L-" & mAnimationLoop.Item(lEnd).NumberOfLoops & "}</i>"
                    End If
                    If mAnimationLoop.Item(lEnd).Infinite Then
                        ShowHTMLAnimation &= "<i>{*Infinite*}</i>"
                    End If
                Next
            End If

            mPrefix = " + "
        Next
        Return ShowHTMLAnimation
    End Function

    ''' <summary>
    ''' Returns the step keys before CurrentSequence where a new loop ending at CurrentSequence may
    ''' start without crossing an existing loop. It begins with every earlier key, then each
    ''' existing loop removes keys according to the first case it matches below.
    ''' </summary>
    Friend Function PossibleLoopstarts(CurrentSequence As Integer, Optional MinLoopid As Integer = 0) As List(Of Integer)
        Dim mStop As Boolean = False
        Dim mStopAt As Integer = 0
        PossibleLoopstarts = New List(Of Integer)
        For Each mKey As Integer In mSequence.Keys
            If mKey < CurrentSequence Then
                PossibleLoopstarts.Add(mKey)
            End If
        Next
        If mAnimationLoop.Count > 0 Then
            For Each mKey As Integer In mAnimationLoop.Keys
                Select Case True
                    ' A loop lying wholly before the current step removes its inner keys
                    ' start+1..end, so a new loop may enclose it or start at its start but not
                    ' begin inside it. Example: a loop from 2 to 4 with current step 6 leaves 1, 2
                    ' and 5.
                    Case mAnimationLoop.Item(mKey).StartSequenceItem < CurrentSequence And mAnimationLoop.Item(mKey).EndSequenceItem < CurrentSequence
                        For i As Integer = mAnimationLoop.Item(mKey).StartSequenceItem + 1 To mAnimationLoop.Item(mKey).EndSequenceItem
                            Try
                                PossibleLoopstarts.Remove(i)
                            Catch ex As Exception
                            End Try
                        Next
                    ' A loop spanning the current step forces the new loop to nest inside it, so
                    ' all keys before that loop's start are removed.
                    Case mAnimationLoop.Item(mKey).StartSequenceItem < CurrentSequence And mAnimationLoop.Item(mKey).EndSequenceItem > CurrentSequence
                        For i As Integer = 1 To mAnimationLoop.Item(mKey).StartSequenceItem - 1
                            Try
                                PossibleLoopstarts.Remove(i)
                            Catch ex As Exception

                            End Try
                        Next
                    ' When a loop already starts at the current step, every earlier key is
                    ' removed, leaving no possible start.
                    Case mAnimationLoop.Item(mKey).StartSequenceItem = CurrentSequence
                        Try
                            For i As Integer = 1 To mAnimationLoop.Item(mKey).StartSequenceItem - 1
                                PossibleLoopstarts.Remove(i)
                            Next
                        Catch ex As Exception

                        End Try

                    ' A loop already ending here counts only when its key is at most MinLoopid.
                    ' Keys from its start up to the current step are then removed, so the new loop
                    ' must start before it and enclose it.
                    Case mAnimationLoop.Item(mKey).EndSequenceItem = CurrentSequence
                        If Not mKey > MinLoopid Then
                            For i As Integer = mAnimationLoop.Item(mKey).StartSequenceItem To CurrentSequence
                                Try
                                    PossibleLoopstarts.Remove(i)
                                Catch ex As Exception
                                End Try
                            Next
                        End If
                End Select
            Next
        End If
    End Function
    ''' <summary>
    ''' Returns the lowest loop key above MinKey whose end is CurrentSequence, or 0 when there is
    ''' none. Keys ascend in the SortedDictionary, so repeated calls that pass the last result as
    ''' MinKey walk through every loop ending at that step.
    ''' </summary>
    Friend Function IsEndofLoop(CurrentSequence As Integer, Optional MinKey As Integer = 0) As Integer
        IsEndofLoop = 0
        For Each mkey In Me.AnimationLoop.Keys
            If CurrentSequence = Me.AnimationLoop.Item(mkey).EndSequenceItem And mkey > MinKey Then
                Return mkey
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' After removal, loop keys are renumbered so they stay 1..n as Approved requires; the steps
    ''' are unchanged.
    ''' </summary>
    Friend Function RemoveLoop(lKey As Integer) As Boolean
        If Not mAnimationLoop.ContainsKey(lKey) Then
            Return False
        End If
        Try
            mAnimationLoop.Remove(lKey)
            ReSequenceLoop()
        Catch ex As Exception
            Log("Error removing Animation loop: " & lKey & " " & ex.Message, LogLevel._Error)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Loops ending at the removed step are dropped and the rest are renumbered 1..n. The step is
    ''' then removed, and ReSequence closes the gap and shifts loop references to the new step keys.
    ''' Example: removing step 2 of steps 1..4 turns old steps 3 and 4 into 2 and 3.
    ''' </summary>
    Friend Function RemoveSequence(Key As Integer) As Boolean
        Dim mNewAnimationLoop As New SortedDictionary(Of Integer, AnimationLoop)
        Dim NewKey As Integer = 1
        Try
            If Not mSequence.ContainsKey(Key) Then
                Return False
            End If
            For Each mLoop As Integer In mAnimationLoop.Keys
                With Me.AnimationLoop.Item(mLoop)
                    If .EndSequenceItem = Key Then
                        Continue For
                    End If
                    mNewAnimationLoop.Add(NewKey, mAnimationLoop.Item(mLoop))
                    NewKey += 1
                End With
            Next
            mAnimationLoop = mNewAnimationLoop
            mSequence.Remove(Key)
            ReSequence()
        Catch ex As Exception
            Log("Error removing Animation sequence: " & Key & " " & ex.Message, LogLevel._Error)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Executes the Animation
    ''' </summary>
    Friend Sub Execute()
        Try
            Log("Execute: Animation " & Name & " with " & Sequence.Count & " steps and " & Me.AnimationLoop.Count & " different inner loops", LogLevel.Debug)
            ' Running is only set inside ExecuteLoop, so this check turns away a second call while
            ' a run is in progress.
            If Running Then
                Log("Animation " & Name & " is already running. Skipping.", LogLevel.Warning)
                Exit Sub
            End If
            ' The light snapshot must be taken before the first scene changes any light.
            If ReturnToOldSettingAfterRun Then
                SaveSettingsPerLight()
            End If
            Log("Start of animation " & Name, LogLevel.Normal)
            ' LoopID 0 plays every step once; nested loops are started from inside ExecuteLoop as
            ' their end steps are reached.
            ExecuteLoop(1, Sequence.Count, 0)

            Dim mInfinite As Integer = 0
            ' For each infinite loop the whole sequence is replayed until StopRun is set. Keys are
            ' enumerated as strings and implicitly converted back to integers when indexing.
            For Each mKey As String In mAnimationLoop.Keys
                If Me.AnimationLoop.Item(mKey).Infinite Then
                    While Not StopRun
                        ExecuteLoop(1, Sequence.Count, mInfinite)
                    End While
                    mInfinite += 1
                End If
            Next

            ' Restoring happens only after all passes, including any infinite replays, have ended.
            If ReturnToOldSettingAfterRun Then
                Thread.Sleep(1000)
                RestoreSettingsPerLight()
            End If
            ' Both flags are cleared on normal exit and on error, so the next Execute starts
            ' fresh.
            Running = False
            StopRun = False
            Log("Animation " & Name & " Finished", LogLevel.Normal)
        Catch ex As Exception
            Log("Animation:" & ex.Message, LogLevel._Error)
            Running = False
            StopRun = False
        End Try
    End Sub
    ''' <summary>
    ''' execute loop sequence
    ''' </summary>
    Private Sub ExecuteLoop(StartSequence As Integer, EndSequence As Integer, LoopID As Integer)
        ' Plays steps StartSequence..EndSequence NumberOfLoops times. For a real loop the count is
        ' one less than configured, because the enclosing pass has already played the span once
        ' before reaching its end step. A loop set to 3 therefore replays twice more, and one set
        ' to 1 adds nothing.
        Dim NumberOfLoops As Integer = 1

        If LoopID <> 0 Then
            NumberOfLoops = Me.AnimationLoop.Item(LoopID).NumberOfLoops - 1
        Else
            NumberOfLoops = 1
        End If
        Running = True
        Log("ExecuteLoop: starting loop " & LoopID & " from sequence " & StartSequence & " till " & EndSequence, LogLevel.Debug)
        Try
            For i = 1 To NumberOfLoops
                Log("ExecuteLoop no " & i & " in loop " & (LoopID + 1), LogLevel.Debug)
                If StopRun Then
                    Exit For
                End If
                ' Each step starts its scene with the step's transition time, waits, then
                ' recursively starts any higher-numbered loop ending at this step. This keeps a
                ' loop from retriggering itself while letting inner loops with larger keys repeat
                ' inside it.
                For mSequenceItem = StartSequence To EndSequence
                    If Stretch Then
                        Log("Animation " & Name & " starting scene " & Sequence(mSequenceItem).SceneName, LogLevel.Normal)
                    End If
                    Dim mscene As Scene = MyScenes.RowtoScene(Sequence(mSequenceItem).SceneName)
                    If TrSwitchAll.TraceVerbose Then
                        Log("ExecuteLoop: sequence " & mSequenceItem & " starting scene " & mscene.Name & " " & TimeOfDay, LogLevel.Verbose)
                    End If
                    mscene.Execute(Sequence(mSequenceItem).TransitionTime)
                    Dim WaitTime As Integer
                    Dim WaitTime2 As Integer
                    If Stretch Then
                        ' In stretch mode the wait is BaseLineTime times the step value in
                        ' milliseconds; otherwise the value is in tenths of a second, so 45 means
                        ' 4500 ms.
                        WaitTime = BaseLineTime * Sequence(mSequenceItem).Waittime
                    Else
                        WaitTime = Sequence(mSequenceItem).Waittime * 100
                    End If
                    Log("ExecuteLoop: Waittime: " & WaitTime & " milliseconds " & TimeOfDay, LogLevel.Debug)
                    ' The wait is slept in chunks of at most 2000 ms, so StopRun is noticed within
                    ' two seconds; 4500 ms sleeps 2000, 2000, then 500. Exit For here leaves the
                    ' step loop, and the outer pass loop then stops at its own StopRun check.
                    While WaitTime <> 0
                        If StopRun Then
                            Exit For
                        End If
                        If WaitTime > 2000 Then
                            WaitTime2 = 2000
                            WaitTime -= 2000
                        Else
                            WaitTime2 = WaitTime
                            WaitTime = 0
                        End If
                        System.Threading.Thread.Sleep(WaitTime2)
                    End While

                    For Each mLoop In Me.AnimationLoop.Keys
                        If mLoop > LoopID Then 'prevent same loop to ajust
                            If Me.AnimationLoop.Item(mLoop).EndSequenceItem = mSequenceItem Then
                                If TrSwitchAll.TraceVerbose Then
                                    Log("Starting new loop", LogLevel.Verbose)
                                End If
                                ExecuteLoop(Me.AnimationLoop.Item(mLoop).StartSequenceItem, Me.AnimationLoop.Item(mLoop).EndSequenceItem, mLoop)
                            End If
                        End If
                    Next
                Next
            Next
        Catch ex As Exception
            ' Errors are logged and both flags cleared here instead of being rethrown, so the
            ' caller carries on as if the pass had ended.
            Log("Animation " & ex.Message, LogLevel._Error)
            Running = False
            StopRun = False
        End Try
    End Sub
    Private Sub SaveSettingsPerLight()

        ' The table is rebuilt on every save. For each light it records on and brightness, plus
        ' only the colour fields that match its colormode.
        OldStateSettings = New Dictionary(Of String, StateSet)
        Dim LStateSet As StateSet
        Dim Key As String
        For Each mLight As HueDataSet.MyLightsTableRow In MyLightsTable.Rows
            LStateSet = New StateSet
            LStateSet.on = mLight.state.on
            LStateSet.bri = mLight.state.bri
            Select Case mLight.state.colormode
                Case ""
                    ' Do nothing
                Case "hs"
                    LStateSet.hue = mLight.state.hue
                    LStateSet.sat = mLight.state.sat
                Case "xy"
                    LStateSet.xy = mLight.state.xy
                Case "ct"
                    LStateSet.ct = mLight.state.ct
            End Select
            'bridgeserial,id
            Key = mLight.BridgeSerial & "," & mLight.ID
            ' A repeated bridge serial and ID pair makes Add throw, which ends the run through
            ' Execute's handler before any scene plays.
            OldStateSettings.Add(Key, LStateSet)
        Next

    End Sub
    Private Sub RestoreSettingsPerLight()
        If TrSwitchAll.TraceVerbose Then
            Log("Restoring lights to original settings " & TimeOfDay, LogLevel.Verbose)
        End If
        Dim mIDKey As IDKey
        ' Each key is split at the comma back into bridge serial and light ID, and the saved state
        ' is sent to that light.
        For Each skey In OldStateSettings.Keys
            mIDKey.BridgeSerial = skey.Split(","c)(0)
            mIDKey.ID = skey.Split(","c)(1)
            BridgeApi.SetState(ApiSubTypes.Light, mIDKey, OldStateSettings(skey))
        Next
        If TrSwitchAll.TraceVerbose Then
            Log("Restoring lights finished " & TimeOfDay, LogLevel.Verbose)
        End If
    End Sub

End Class

''' <summary>
''' One step: the scene to start, the transition time passed to that scene, and the wait after it.
''' Waittime defaults to 1, the minimum Approved accepts.
''' </summary>
<Serializable>
Friend Class SequenceItem
    Friend SceneName As String = ""
    Friend AltTransitiontime As Boolean = False
    Friend TransitionTime As Integer = 0     ' milleseconds 
    Friend Waittime As Integer = 1
End Class
''' <summary>
''' Steps StartSequenceItem..EndSequenceItem are replayed when EndSequenceItem is reached, and -1
''' marks an unset bound. NumberOfLoops counts all passes including the first, and an infinite loop
''' makes Execute repeat the whole sequence until stopped.
''' </summary>
<Serializable>
Friend Class AnimationLoop
    Friend StartSequenceItem As Integer = -1
    Friend EndSequenceItem As Integer = -1
    Friend NumberOfLoops As Integer = 1
    Friend Infinite As Boolean = False
End Class
