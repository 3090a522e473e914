''' <summary>
''' Keeps one shared, in-memory table of request time windows, where each slot pairs a high-zone
''' half and a low-zone half, each with its own key, window and active flag, and answers rate and
''' offset queries against it. Initialize empties the table, then Add inserts requests one at a
''' time. For each request, Add calls getAddIndex in a loop that walks the slots the request
''' overlaps, stretching, splitting or skipping them while it moves the request's start forward and
''' shrinks its remaining hours. The result is then appended as a new slot, or placed by InsertSlot
''' when a split produced a separate slot. getIndex, getRate, getOffsetIndex, setDuration and
''' getLightsRate read the table afterwards, and every window length is turned into fractional hours
''' by getTimeDifferenceHours. Because all state is Shared, every caller in the process sees the
''' same table.
''' </summary>
Public Class NetBilling
    ''' <summary>
    ''' Sentinel index meaning no existing slot matched. getAddIndex starts with it as its result,
    ''' and when Add receives it, Add appends a fresh slot.
    ''' </summary>
    Public Const NEW_PAIR As Integer = -1
    Public Const HI_ZONE As Integer = 1
    Public Const LO_ZONE As Integer = 2


    ''' <summary>
    ''' Declared without a type, so it is an Object. Initialize sets it to True.
    ''' </summary>
    Public Shared Enabled = False
    ''' <summary>
    ''' Add sets this to the table length after an insert. The two early overlap returns inside Add
    ''' leave it as it was.
    ''' </summary>
    Public Shared RequestsCount As Integer = 0
    ''' <summary>
    ''' Stays Nothing until the first Add. After that, each new pair grows it by exactly one element
    ''' through ReDim Preserve.
    ''' </summary>
    Public Shared allPairedZones() As NetBillRequest = Nothing
    Public Shared iRelatedPair As Integer = -1
    Public Shared TenantPK As String = ""
    Public Shared NetOffset As Double = 0
    Public Shared NetHVAC As Double = 0
    Public Shared NetLights As Double = 0

    ''' <summary>
    ''' One table entry. The HI_ and LO_ fields describe two halves that may each be active or not.
    ''' Duration is in hours, and OverlapExists is set once both halves are active in the same slot.
    ''' </summary>
    Public Structure NetBillRequest
        Dim HI_startTime As DateTime
        Dim HI_endTime As DateTime
        Dim LO_endTime As DateTime
        Dim LO_startTime As DateTime
        Dim Duration As Double
        Dim HI_pk As String
        Dim LO_pk As String
        ''' <summary>
        ''' Add stores the negated rate here for a low-zone request, so a rate of 2.5 is kept as
        ''' -2.5. getRate returns this value.
        ''' </summary>
        Dim HourlyOffset As Double
        Dim HI_active As Boolean
        Dim LO_active As Boolean
        Dim OverlapExists As Boolean
        Dim OverlapStartTime As DateTime
        Dim OverlapEndTime As DateTime
        Dim HI_request_pk As String
        Dim LO_request_pk As String
        ''' <summary>
        ''' Rate and zone numbers come from the most recent Add that touched the slot. getLightsRate
        ''' matches on either zone number.
        ''' </summary>
        Dim LowRate As Double
        Dim l_ZoneNumber As Integer
        Dim h_ZoneNumber As Integer
    End Structure
    ''' <summary>
    ''' Resets the table, the tenant key, NetOffset and iRelatedPair before a fresh series of Add
    ''' calls. RequestsCount, NetHVAC and NetLights keep their previous values.
    ''' </summary>
    Public Shared Sub Initialize(ByVal _tenantPK As String)
        Enabled = True
        TenantPK = _tenantPK
        NetOffset = 0
        allPairedZones = Nothing

        iRelatedPair = -1
    End Sub
    ''' <summary>
    ''' Returns the slot as a structure value, so changing the result does not change the table. A
    ''' negative or too-large index, or an empty table, gives a default structure with both halves
    ''' inactive and every key Nothing.
    ''' </summary>
    Public Shared Function getRequest(ByVal index As Integer) As NetBillRequest
        Dim RequestDetails As New NetBillRequest
        If allPairedZones IsNot Nothing Then
            If index >= 0 And index < allPairedZones.Length Then
                RequestDetails = allPairedZones(index)
            Else
                ' this would be a default struct
            End If
        Else
            ' this also would be default
        End If

        Return RequestDetails
    End Function
    ''' <summary>
    ''' Scans from index 0, testing each slot's high half before its low half. getRate depends on
    ''' this to find the slot that covers a start time for a key.
    ''' </summary>
    Public Shared Function getIndex(ByVal fpk As String, _
                                    ByRef startDateTime As DateTime, _
                                    ByRef newReqDuration As Double) As Integer
        If allPairedZones Is Nothing Then Return NEW_PAIR

        ' The first slot whose active half for this key holds the start; both ends are inclusive.
        For i As Integer = 0 To allPairedZones.Length - 1
            With allPairedZones(i)
                If .HI_pk = fpk AndAlso .HI_active AndAlso startDateTime >= .HI_startTime AndAlso startDateTime <= .HI_endTime Then Return i
                If .LO_pk = fpk AndAlso .LO_active AndAlso startDateTime >= .LO_startTime AndAlso startDateTime <= .LO_endTime Then Return i
            End With
        Next
        Return NEW_PAIR
    End Function
    ''' <summary>
    ''' Finds, from startIndex on, the first slot whose active high half for fPK overlaps the
    ''' request window from startDateTime to startDateTime plus duration. It writes the offset hours
    ''' and moves the ByRef start and duration past that slot, so a caller can call again with the
    ''' returned index plus one to walk the following slots. It returns -1 when nothing more
    ''' overlaps.
    ''' </summary>
    Public Shared Function getOffsetIndex(ByVal fPK As String, _
                                          ByRef startDateTime As DateTime, _
                                          ByRef duration As Double, _
                                          ByRef offsetDuration As Double, _
                                          ByVal startIndex As Integer) As Integer
        Dim i As Integer = -1

        If allPairedZones IsNot Nothing Then
            Dim Req As NetBillRequest
            For i = startIndex To allPairedZones.Length - 1
                Req = allPairedZones(i)
                With Req
                    ' Assigning the Double to an Integer rounds to the nearest whole minute, so
                    ' 0.75 hours becomes 45 minutes. A negative duration is treated as its
                    ' magnitude.
                    Dim ReqDurationMin As Integer = Math.Abs(duration) * 60
                    Dim ReqEndTime As DateTime = DateAdd(DateInterval.Minute, ReqDurationMin, startDateTime)
                    ' Both boundary comparisons are inclusive, so a request that ends exactly at
                    ' HI_startTime still counts as overlapping.
                    If .HI_pk = fPK AndAlso .HI_active AndAlso (startDateTime <= .HI_endTime And ReqEndTime >= .HI_startTime) Then
                        ' Across these four branches, offsetDuration runs from the latest of the
                        ' request start, HI_startTime and LO_startTime to the earlier of
                        ' ReqEndTime and LO_endTime. For example, HI 10:00-12:00, LO 11:00-13:00
                        ' and a request at 09:00 for 4 hours gives 11:00 to 13:00, which is 2
                        ' hours.
                        If .HI_startTime > startDateTime Then
                            If .HI_startTime >= .LO_startTime Then
                                If ReqEndTime > .LO_endTime Then
                                    offsetDuration = getTimeDifferenceHours(.HI_startTime, .LO_endTime)

                                Else
                                    offsetDuration = getTimeDifferenceHours(.HI_startTime, ReqEndTime)

                                End If
                            Else
                                If ReqEndTime > .LO_endTime Then
                                    offsetDuration = getTimeDifferenceHours(.LO_startTime, .LO_endTime)
                                Else
                                    offsetDuration = getTimeDifferenceHours(.LO_startTime, ReqEndTime)

                                End If
                            End If
                        Else
                            If startDateTime >= .LO_startTime Then
                                If ReqEndTime > .LO_endTime Then
                                    offsetDuration = getTimeDifferenceHours(startDateTime, .LO_endTime)
                                Else
                                    offsetDuration = getTimeDifferenceHours(startDateTime, ReqEndTime)

                                End If
                            Else
                                If ReqEndTime > .LO_endTime Then
                                    offsetDuration = getTimeDifferenceHours(.LO_startTime, .LO_endTime)
                                Else
                                    offsetDuration = getTimeDifferenceHours(.LO_startTime, ReqEndTime)

                                End If
                            End If
                        End If
                        ' Moves the request cursor to the end of this high window. In the example
                        ' above, ReqEndTime 13:00 is later than HI_endTime 12:00, so duration
                        ' drops by the 3 hours from 09:00 to 12:00, leaving 1, and the start
                        ' becomes 12:00.
                        If ReqEndTime > .HI_endTime Then
                            duration = duration - Math.Abs(DateDiff(DateInterval.Second, startDateTime, .HI_endTime)) / 60 / 60
                            startDateTime = .HI_endTime
                        Else
                            ' The request ends inside this window, so nothing remains. The start
                            ' moves to the request's own end.
                            duration = 0
                            If ReqEndTime < .HI_endTime Then
                                startDateTime = ReqEndTime
                            Else
                                startDateTime = .HI_endTime
                            End If
                        End If
                        Return i
                    End If
                End With
            Next
        End If


        Return -1
    End Function
    ''' <summary>
    ''' Joins the calendar date of date1 with the time of day of time1. Milliseconds are dropped,
    ''' and the Kind defaults to Unspecified.
    ''' </summary>
    Public Shared Function getDateTime(ByVal date1 As DateTime, ByVal time1 As DateTime) As DateTime
        Dim dateTime1 As New DateTime(date1.Year, date1.Month, date1.Day, time1.Hour, time1.Minute, time1.Second)
        Return dateTime1
    End Function
    ''' <summary>
    ''' Inserts one request into the high or low half depending on isHighZone, and returns the index
    ''' of the slot it touched or created. Because startDateTime and _duration are passed ByRef to
    ''' getAddIndex, they hold only the untrimmed remainder when the slot is filled further down.
    ''' </summary>
    Public Shared Function Add(ByVal thisHI_PK As String, ByVal thisLO_PK As String, ByVal isHighZone As Boolean, ByVal startDateTime As DateTime, ByVal _duration As Double, ByVal thisrate As Double, ByVal lowZoneNumber As Integer, ByVal highZoneNumber As Integer) As Integer
        Dim tempStartDateTime As DateTime = startDateTime
        Dim ReqDurationMin As Integer = Math.Abs(_duration) * 60
        Dim ReqEndTime As DateTime = DateAdd(DateInterval.Minute, ReqDurationMin, startDateTime)

        Dim requestIndex As Integer = NEW_PAIR
        Dim newSlot As New NetBillRequest
        Dim KeepLooking As Boolean = False
        Dim skipAdd As Boolean = False
        If isHighZone Then
            ' Each pass of getAddIndex may consume one overlapping slot, advance the start, shrink
            ' the hours and record that slot in requestIndex so the next pass skips it. The loop
            ' ends once no pass asks to continue.
            Do
                Add = getAddIndex(thisHI_PK, startDateTime, _duration, requestIndex, newSlot, KeepLooking, skipAdd)
            Loop While KeepLooking = True
        Else
            Do
                Add = getAddIndex(thisLO_PK, startDateTime, _duration, requestIndex, newSlot, KeepLooking, skipAdd)
            Loop While KeepLooking = True
        End If



        ' A split hands back newSlot with one of its halves active. It takes the request's rate and
        ' zone numbers, as the slot at Add does.
        Dim splitMadeNewSlot As Boolean = newSlot.HI_active Or newSlot.LO_active
        newSlot.LowRate = thisrate
        newSlot.l_ZoneNumber = lowZoneNumber
        newSlot.h_ZoneNumber = highZoneNumber

        ' No existing slot absorbed the request, so the table grows by one. The new element is the
        ' last index, or 0 when the table was empty.
        If Add = NEW_PAIR Then
            ' > new request
            If allPairedZones Is Nothing Then
                Add = 0
                ReDim allPairedZones(Add)
            Else
                Add = allPairedZones.Length
                ReDim Preserve allPairedZones(Add)
            End If
            ' Nothing on a structure resets every field, so both halves start inactive.
            ' always new request
            allPairedZones(Add) = Nothing
        End If

        ' skipAdd is set when getAddIndex has already folded the request into an existing slot. In
        ' that case the slot's fields are left exactly as getAddIndex set them.
        If Not skipAdd Then
            With allPairedZones(Add)

                Dim SlotDurationMin As Integer = Math.Abs(_duration) * 60

                .LowRate = thisrate
                .l_ZoneNumber = lowZoneNumber
                .h_ZoneNumber = highZoneNumber

                If isHighZone Then
                    ' test 9/2 - solved issue caused by clash. redundant code
                    If splitMadeNewSlot Then
                        ' A split produced newSlot; it is placed by InsertSlot instead of filling
                        ' this slot's fields. A remainder with no newSlot fills this slot as a
                        ' new request.
                        InsertSlot(requestIndex, Add, newSlot)
                    Else

                        ' The high half takes the remaining start and hours after any trimming.
                        ' The low key is recorded even when the low half stays inactive.
                        .HI_active = True
                        .HI_startTime = startDateTime
                        .HI_endTime = DateAdd(DateInterval.Minute, SlotDurationMin, startDateTime)
                        .HI_pk = thisHI_PK
                        ' With both halves now active, the slot is flagged as overlapping and Add
                        ' returns at once. This skips the Duration update and the RequestsCount
                        ' refresh below.
                        If .LO_active Then
                            .OverlapExists = True
                            Return Add
                        Else
                            .LO_pk = thisLO_PK
                            .LO_startTime = Nothing
                            .LO_endTime = Nothing
                        End If
                    End If
                Else
                    ' test 9/2 - solved issue caused by clash. redundant code
                    If splitMadeNewSlot Then
                        InsertSlot(requestIndex, Add, newSlot)
                    Else
                        .LO_active = True
                        ' The low half stores the negated rate as its hourly offset. For example,
                        ' a rate of 3 becomes -3, and that is what getRate later returns for the
                        ' low key.
                        .HourlyOffset = thisrate * -1
                        .LO_startTime = startDateTime
                        .LO_endTime = DateAdd(DateInterval.Minute, SlotDurationMin, startDateTime)
                        .LO_pk = thisLO_PK
                        ' Same early return as on the high side: both halves active means overlap,
                        ' and Duration and RequestsCount are not updated on this path.
                        If .HI_active Then
                            .OverlapExists = True
                            Return Add
                        Else
                            .HI_active = False
                            .HI_pk = thisHI_PK
                            .HI_startTime = Nothing
                            .HI_endTime = Nothing
                        End If
                    End If
                End If

                ' A slot that InsertSlot placed or moved keeps its own Duration.
                If Not splitMadeNewSlot Then
                    ' Duration is the request's remaining hours after getAddIndex trimmed it, not
                    ' necessarily the hours originally passed in.
                    .Duration = _duration
                    .OverlapExists = False
                End If

            End With
        End If

        ' Refreshed here so that callers can read the table size without touching allPairedZones.
        If NetBilling.allPairedZones IsNot Nothing Then
            RequestsCount = NetBilling.allPairedZones.Length
        Else
            RequestsCount = 0
        End If

        Return Add
    End Function
    ''' <summary>
    ''' Places a slot that a split produced. A low-half slot goes just before the first later low
    ''' slot with the same key found after curIndex, which keeps those low windows in start order.
    ''' Any other slot goes to newIndex.
    ''' </summary>
    Private Shared Sub InsertSlot(ByVal curIndex As Integer, ByVal newIndex As Integer, ByVal newSlot As NetBillRequest)
        Dim inserted As Boolean = False
        If newSlot.LO_active Then
            Dim i As Integer
            ' When curIndex is NEW_PAIR the search starts at index 0, because -1 plus 1 is 0.
            For i = curIndex + 1 To allPairedZones.Length - 1
                With allPairedZones(i)
                    Dim j As Integer
                    If .LO_pk = newSlot.LO_pk And .LO_active And newSlot.LO_startTime < .LO_startTime Then

                        ' Shifts every element from i onward up by one, discarding the last
                        ' element. When Add has just grown the table, that last element is the
                        ' fresh empty slot, so no filled slot is lost.
                        For j = allPairedZones.Length - 1 To i + 1 Step -1
                            allPairedZones(j) = allPairedZones(j - 1)
                        Next

                        allPairedZones(i) = newSlot
                        inserted = True
                        Exit Sub
                    End If
                End With
            Next
        End If
        ' A high-half slot, or a low-half slot with no later match, lands in the slot Add
        ' reserved.
        If Not inserted Then allPairedZones(newIndex) = newSlot
    End Sub
    ''' <summary>
    ''' Looks for a slot whose key matches fpk and overlaps the request, and reshapes it. It returns
    ''' the slot's index when the request is fully absorbed, or NEW_PAIR when Add must create a
    ''' slot. KeepLooking asks Add to call again with the advanced start and hours, OtherIndex names
    ''' the slot just handled, and newSlot carries any piece split off. skipAdd is only ever set to
    ''' True here, so it must start as False in the caller.
    ''' </summary>
    Private Shared Function getAddIndex( _
                                        ByVal fpk As String, _
                                        ByRef startDateTime As DateTime, _
                                        ByRef newReqDuration As Double, _
                                        ByRef OtherIndex As Integer, _
                                        ByRef newSlot As NetBillRequest, _
                                        ByRef KeepLooking As Boolean, _
                                        ByRef skipAdd As Boolean) As Object
        ' Result used when the loop finds no matching slot.
        getAddIndex = NEW_PAIR

        KeepLooking = False
        If allPairedZones Is Nothing Then Return NEW_PAIR
        Dim i As Integer
        For i = 0 To allPairedZones.Length - 1
            With allPairedZones(i)
                Dim ReqDurationMin As Integer = Math.Abs(newReqDuration) * 60
                Dim ReqEndTime As DateTime = DateAdd(DateInterval.Minute, ReqDurationMin, startDateTime)
                If .HI_pk = fpk Then
                    ' Skips the slot handled on the previous pass, so the advanced start, which
                    ' equals that slot's end, does not match it again.
                    If i = OtherIndex Then Continue For

                    If .HI_active Then
                        ' The request begins inside this active high window, with both ends
                        ' inclusive.
                        If startDateTime <= .HI_endTime And startDateTime >= .HI_startTime Then
                            ' overlap zone exists
                            If ReqEndTime > .HI_endTime Then

                                If .LO_active Then
                                    ' The request ends within the low window, so the high window
                                    ' is stretched to the request's end. Duration is then
                                    ' recomputed from the earlier of the two starts, using
                                    ' LO_startTime on a tie.
                                    If ReqEndTime <= .LO_endTime Then
                                        ' new item will be inside an existing slot, truncate current
                                        ' current should be the last part
                                        .HI_endTime = ReqEndTime
                                        If .HI_startTime < .LO_startTime Then
                                            .Duration = getTimeDifferenceHours(.HI_startTime, .HI_endTime)
                                        Else
                                            .Duration = getTimeDifferenceHours(.LO_startTime, .HI_endTime)
                                        End If
                                        skipAdd = True
                                    Else
                                        ' The request runs past both halves. The rest, from
                                        ' LO_endTime to the request end, is carried to the next
                                        ' pass without changing this slot.
                                        startDateTime = .LO_endTime
                                        newReqDuration = getTimeDifferenceHours(startDateTime, ReqEndTime)
                                        OtherIndex = i
                                        KeepLooking = True
                                        Return NEW_PAIR
                                    End If
                                Else
                                    ' look for next 
                                    newReqDuration = getTimeDifferenceHours(.HI_endTime, ReqEndTime)
                                    ' There is no low half to consider. For example, HI
                                    ' 10:00-12:00 and a request at 11:00 for 3 hours leaves 2
                                    ' hours starting at 12:00 for the next pass.
                                    startDateTime = .HI_endTime
                                    OtherIndex = i
                                    KeepLooking = True
                                    Return NEW_PAIR
                                End If
                            Else
                                ' adding within boundaries of hi_slot so no need to add anything else
                                ' this case should be coming from when a similar slot in lo exists already exists
                                skipAdd = True
                            End If
                            Return i
                        End If
                    Else
                        ' first get whole slots...
                        If startDateTime <= .LO_endTime Then
                            ' otherwise existing slot is in lo cycle, but within the new request
                            If ReqEndTime > .LO_startTime Then
                                ' existing HI slot IS overlapping LO slot
                                .OverlapExists = True
                                ' This slot has only a low window for this key, and the request
                                ' overlaps it. The high half is switched on from the request's
                                ' start, which may be before LO_startTime, and the three branches
                                ' below set where it ends.
                                .HI_active = True
                                .HI_startTime = startDateTime
                                ' these situations affects three things.
                                ' existing and new request line adjustments
                                ' adjusting current and previous pointer
                                If ReqEndTime > .LO_endTime Then
                                    ' overlap zone exists and existing LO item is located inside the new request

                                    .HI_endTime = .LO_endTime
                                    ' The low window sits inside the request. The high half ends
                                    ' at LO_endTime, and the tail up to ReqEndTime becomes a
                                    ' separate high-only newSlot. Its Duration is the hours left
                                    ' after subtracting from HI_startTime to LO_endTime.
                                    startDateTime = .LO_endTime
                                    newReqDuration = newReqDuration - getTimeDifferenceHours(.HI_startTime, .LO_endTime)
                                    OtherIndex = i
                                    newSlot = Nothing
                                    newSlot.LO_pk = .LO_pk
                                    newSlot.HI_pk = .HI_pk
                                    newSlot.HI_active = True
                                    newSlot.LO_active = False
                                    newSlot.Duration = newReqDuration
                                    newSlot.HI_startTime = .LO_endTime
                                    newSlot.HI_endTime = ReqEndTime
                                    KeepLooking = True
                                    Return NEW_PAIR
                                ElseIf ReqEndTime < .LO_endTime Then
                                    ' current slot start at lo and ends at hi
                                    .HI_endTime = ReqEndTime
                                    ' The request ends inside the low window, so the low window is
                                    ' split. For example, LO 10:00-14:00 and a high request at
                                    ' 09:00 for 3 hours gives HI 09:00-12:00 and LO 10:00-12:00
                                    ' here. A new low-only slot from 12:00 to 14:00 is created
                                    ' with 2 hours and the same hourly offset, and this slot's
                                    ' Duration drops by those 2 hours.
                                    newReqDuration = getTimeDifferenceHours(ReqEndTime, .LO_endTime)
                                    .Duration = .Duration - newReqDuration
                                    newSlot = Nothing
                                    newSlot.LO_pk = .LO_pk
                                    newSlot.HI_pk = .HI_pk
                                    newSlot.HI_active = False
                                    newSlot.LO_active = True
                                    newSlot.HourlyOffset = .HourlyOffset
                                    newSlot.Duration = newReqDuration

                                    newSlot.LO_startTime = ReqEndTime
                                    newSlot.LO_endTime = .LO_endTime
                                    .LO_endTime = ReqEndTime

                                    startDateTime = .HI_endTime
                                    OtherIndex = i
                                    KeepLooking = False

                                    Return NEW_PAIR
                                Else
                                    ' overlap zone exists, which is the tail end of LO slot
                                    .HI_endTime = .LO_endTime
                                    ' The request ends exactly at LO_endTime, so this slot now
                                    ' holds it entirely and Add adds nothing.
                                    skipAdd = True
                                End If
                                Return i
                            End If
                        Else
                            ' existing slot starts in low zone after or where new slot ends, no need to truncate
                        End If
                    End If
                Else
                    If .LO_pk = fpk Then


                        If i = OtherIndex Then Continue For

                        If .LO_active Then
                            ' The mirror case for a low-zone request that begins inside an active
                            ' low window, with inclusive ends.
                            If startDateTime <= .LO_endTime And startDateTime >= .LO_startTime Then
                                ' overlap zone exists
                                If ReqEndTime > .LO_endTime Then
                                    ' adding multiple slots
                                    ' continue with next slot
                                    startDateTime = .LO_endTime
                                    ' The part beyond LO_endTime is prepared as a low-only newSlot
                                    ' spanning to ReqEndTime with the same offset. The loop
                                    ' continues so later slots can still absorb it.
                                    newReqDuration = getTimeDifferenceHours(.LO_endTime, ReqEndTime)
                                    OtherIndex = i
                                    newSlot = Nothing
                                    newSlot.HI_pk = .HI_pk
                                    newSlot.LO_pk = .LO_pk
                                    newSlot.LO_active = True
                                    newSlot.HI_active = False
                                    newSlot.HourlyOffset = .HourlyOffset
                                    newSlot.Duration = newReqDuration
                                    newSlot.LO_startTime = startDateTime
                                    newSlot.LO_endTime = ReqEndTime
                                    KeepLooking = True
                                    Return NEW_PAIR
                                Else
                                    ' adding within boundaries of lo_slot so no need to add anything else
                                    ' this case should be coming from when a similar slot in lo exists already exists
                                    skipAdd = True
                                End If
                                Return i
                            End If
                        Else
                            ' first get whole slots...
                            If .HI_active Then
                                ' This slot has only a high window for this key. The request
                                ' overlaps it when it starts no later than HI_endTime and ends
                                ' after HI_startTime.
                                If startDateTime <= .HI_endTime Then
                                    ' otherwise existing slot is in hi cycle, but within the new request
                                    If ReqEndTime > .HI_startTime Then
                                        ' existing HI slot IS overlapping LO slot
                                        .OverlapExists = True
                                        .LO_active = True
                                        .LO_startTime = startDateTime

                                        If ReqEndTime > .HI_endTime Then
                                            ' overlap zone exists and existing LO item is located inside the new request

                                            .LO_endTime = .HI_endTime
                                            startDateTime = .HI_endTime
                                            ' The high window lies inside the request. The low
                                            ' half ends at HI_endTime, and the remainder becomes a
                                            ' low-only newSlot from HI_endTime to ReqEndTime.
                                            newReqDuration = newReqDuration - getTimeDifferenceHours(.LO_startTime, .HI_endTime)
                                            OtherIndex = i
                                            newSlot = Nothing
                                            newSlot.HI_pk = .HI_pk
                                            newSlot.LO_pk = .LO_pk
                                            newSlot.LO_active = True
                                            newSlot.HI_active = False
                                            newSlot.HourlyOffset = .HourlyOffset
                                            newSlot.Duration = newReqDuration
                                            newSlot.LO_startTime = .HI_endTime
                                            newSlot.LO_endTime = ReqEndTime
                                            KeepLooking = True
                                            Return NEW_PAIR

                                        ElseIf ReqEndTime < .HI_endTime Then
                                            ' current slot start at lo and ends at hi
                                            .LO_endTime = ReqEndTime
                                            ' The request ends inside the high window, so the high
                                            ' window is split at ReqEndTime. The tail moves to a
                                            ' high-only newSlot, and this slot's Duration loses
                                            ' the tail's hours.
                                            newReqDuration = getTimeDifferenceHours(ReqEndTime, .HI_endTime)
                                            .Duration = .Duration - newReqDuration
                                            startDateTime = .LO_endTime

                                            OtherIndex = i

                                            newSlot = Nothing
                                            newSlot.HI_pk = .HI_pk
                                            newSlot.LO_pk = .LO_pk
                                            newSlot.LO_active = False
                                            newSlot.HI_active = True
                                            newSlot.Duration = newReqDuration
                                            newSlot.HI_startTime = ReqEndTime
                                            newSlot.HI_endTime = .HI_endTime
                                            .HI_endTime = ReqEndTime   ' because of current situation
                                            ' The request is used up, so Add stops and places newSlot.
                                            KeepLooking = False
                                            Return NEW_PAIR
                                        Else
                                            ' overlap zone exists, which is the tail end of LO slot
                                            .LO_endTime = .HI_endTime
                                        End If
                                        ' When ReqEndTime equals HI_endTime, this path returns i
                                        ' without setting skipAdd. Add then rewrites this slot's
                                        ' low half from the request's own start and hours, which
                                        ' also end at HI_endTime.
                                        Return i

                                    End If
                                Else
                                    ' existing slot starts in low zone after or where new slot ends, no need to truncate
                                End If
                            End If
                        End If
                    End If
                End If
            End With
        Next
    End Function
    ''' <summary>
    ''' Sets Duration and the overlap window to the stretch shared by both halves: from the later
    ''' start, LO on a tie, to the earlier end. For example, HI 10:00-12:00 and LO 11:00-13:00 give
    ''' 11:00 to 12:00, which is 1 hour.
    ''' </summary>
    Public Shared Sub setDuration(ByRef thisPair As NetBillRequest)
        Dim thisStart As DateTime
        Dim thisEnd As DateTime

        Dim LO_startTime As DateTime = thisPair.LO_startTime
        If LO_startTime >= thisPair.HI_startTime Then
            Dim LO_endTime As DateTime = thisPair.LO_endTime
            If LO_endTime >= thisPair.HI_endTime Then
                thisStart = thisPair.LO_startTime
                thisEnd = thisPair.HI_endTime
            ElseIf LO_endTime < thisPair.HI_endTime Then
                thisStart = thisPair.LO_startTime
                thisEnd = thisPair.LO_endTime
            Else
                ' same period
            End If
        ElseIf LO_startTime < thisPair.HI_startTime Then
            Dim LO_endTime As DateTime = thisPair.LO_endTime
            If LO_endTime >= thisPair.HI_endTime Then
                thisStart = thisPair.HI_startTime
                thisEnd = thisPair.HI_endTime
            ElseIf LO_endTime < thisPair.HI_endTime Then
                thisStart = thisPair.HI_startTime
                thisEnd = thisPair.LO_endTime
            Else
                ' same period
            End If
        Else
            ' same start??
        End If

        ' When the halves do not overlap, the end is before the start and the hours come out
        ' negative.
        thisPair.Duration = getTimeDifferenceHours(thisStart, thisEnd)
        thisPair.OverlapStartTime = thisStart
        thisPair.OverlapEndTime = thisEnd
    End Sub
    ''' <summary>
    ''' Returns the hourly offset for a key at a start time. A key matching the slot's high half
    ''' gives 0. The low half's HourlyOffset is returned only when the slot's HI_pk is Nothing.
    ''' Every other case, including a start that no slot covers, gives 0.
    ''' </summary>
    Public Shared Function getRate(ByVal fPK As String, ByVal startDateTime As DateTime, ByVal duration As Double)
        Dim offset As Double = 0

        Dim thisIndex As Integer = getIndex(fPK, startDateTime, duration)

        If thisIndex > NEW_PAIR Then
            Try
                With allPairedZones(thisIndex)

                    ' If HI_pk is set but differs from fPK, the low key is not checked, so the
                    ' result is 0.
                    If .HI_pk IsNot Nothing Then
                        If .HI_pk = fPK Then
                            Return 0
                        End If
                    Else
                        If .LO_pk = fPK Then
                            Return .HourlyOffset
                        End If
                    End If
                End With

            Catch ex As Exception
                ' most likely an empty structure
            End Try
        End If

        Return offset
    End Function
    ''' <summary>
    ''' Counts whole seconds, so fractions of a second are dropped. For example, 10:00 to 11:30 is
    ''' 5400 seconds divided by 3600, giving 1.5. The result is negative when time2 is before time1.
    ''' </summary>
    Public Shared Function getTimeDifferenceHours(ByVal time1 As DateTime, ByVal time2 As DateTime) As Double
        ' returns difference in hours and minutes converted into a decimal
        Return DateDiff(DateInterval.Second, time1, time2) / 3600
    End Function

    ''' <summary>
    ''' For each submitted curtailment on reqPK, stretches or shrinks reqDuration so the request
    ''' ends where the curtailment ends, then marks that curtailment as overridden in the caller's
    ''' array. With several matches, the last one in the list sets reqDuration. Nothing happens
    ''' while the table is empty.
    ''' </summary>
    Public Shared Sub CheckCurtailments(ByVal CurtailmentRequestsList() As OverrideRequest.RequestInfo, ByVal reqStart As DateTime, ByRef reqDuration As Double, ByVal reqPK As String)
        If CurtailmentRequestsList Is Nothing Or allPairedZones Is Nothing Then Exit Sub
        Dim i As Integer
        For i = 0 To CurtailmentRequestsList.Length - 1
            With CurtailmentRequestsList(i)
                If .fPK = reqPK Then
                    If .RequestState = OverrideState.ReqState_Submitted Then
                        ' The curtailment start joins StartDate's calendar day with StartTime's
                        ' time of day, in the same way as getDateTime.
                        Dim curtStart As New DateTime(.StartDate.Year, .StartDate.Month, .StartDate.Day, .StartTime.Hour, .StartTime.Minute, .StartTime.Second)
                        Dim curtEnd As DateTime = DateAdd(DateInterval.Minute, .iHours * 60 + .iMinutes, curtStart)

                        ' For example, reqStart 08:00 and a curtailment from 09:00 lasting 2 hours
                        ' 30 minutes end at 11:30, giving 12600 seconds, so reqDuration becomes
                        ' 3.5 hours.
                        Dim curtEndSpan As Double = DateDiff(DateInterval.Second, reqStart, curtEnd)
                        reqDuration = curtEndSpan / 3600
                        ' Assigned through the array index so the state change stays in the list
                        ' the caller passed. That list is then skipped on later calls, because
                        ' only Submitted entries are handled.
                        CurtailmentRequestsList(i).RequestState = OverrideState.ReqState_Override
                    End If
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Returns the LowRate of the first slot whose low or high zone number equals thisZoneNum,
    ''' scanning from index 0, or 0 when the table is empty or no slot matches.
    ''' </summary>
    Public Shared Function getLightsRate(ByVal thisZoneNum As Integer) As Double
        If allPairedZones Is Nothing Then Return 0
        Dim i As Integer
        For i = 0 To allPairedZones.Length - 1
            If allPairedZones(i).l_ZoneNumber = thisZoneNum Or allPairedZones(i).h_ZoneNumber = thisZoneNum Then
                Return allPairedZones(i).LowRate
            End If
        Next

        Return 0
    End Function
End Class
