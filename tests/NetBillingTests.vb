''' <summary>
''' Tests NetBilling, whose request slots live in shared state that Initialize clears for a tenant,
''' so the constructor and each mid-test Initialize start from an empty list. Add pairs a high and a
''' low zone half by PK and time, and fills a partner's slot, splits a slot or stores a remainder
''' when the periods meet. getRequest reads a slot by index, and getRate, getOffsetIndex and
''' getLightsRate query the slots by PK, time or zone number. setDuration, the time helpers and
''' CheckCurtailments are also tested on their own. All times are built from a fixed 10:00 base, so
''' expected starts and ends are exact.
''' </summary>
Public Class NetBillingTests
    Private ReadOnly ten As New Date(2026, 3, 2, 10, 0, 0)

    Public Sub New()
        NetBilling.Initialize("T1")
    End Sub

    <Fact>
    Public Sub GetRate_GivesTheLowZoneOffsetInsideItsSlotOnly()
        ' Add's arguments are high PK, low PK, True for the high half, start, hours, rate, low
        ' zone number and high zone number; a low half with no high PK is stored alone.
        NetBilling.Add(Nothing, "L1", False, ten, 2, 4, 7, 3)
        NetBilling.Add("H1", "L2", True, ten, 2, 3, 8, 4)

        ' Inside L1's slot, 10:00 to 12:00, getRate gives the negated rate, -4; a high PK gives 0,
        ' and 13:00 lies past the slot.
        Assert.Equal(-4.0, NetBilling.getRate("L1", ten.AddMinutes(30), 1))
        Assert.Equal(0.0, NetBilling.getRate("H1", ten.AddMinutes(30), 1))
        Assert.Equal(0.0, NetBilling.getRate("L1", ten.AddHours(3), 1))
        ' Neither request pairs with the other, so each takes its own slot.
        Assert.Equal(2, NetBilling.RequestsCount)
    End Sub

    <Fact>
    Public Sub GetOffsetIndex_GivesTheLowZoneHoursInsideTheHighPeriod()
        ' High 10:00-14:00, then its low zone 12:00-16:00: the pair overlaps from 12:00 to 14:00.
        NetBilling.Add("H1", "L1", True, ten, 4, 3, 7, 3)
        ' The second Add fills the low half of H1's slot rather than adding a slot, so slot 0 has
        ' both halves active.
        NetBilling.Add("H1", "L1", False, ten.AddHours(2), 4, 4, 7, 3)
        Dim pair As NetBilling.NetBillRequest = NetBilling.getRequest(0)
        Assert.True(pair.HI_active And pair.LO_active And pair.OverlapExists)
        ' The low end is start plus hours: 12:00 + 4 = 16:00.
        Assert.Equal(ten.AddHours(4), pair.LO_endTime)

        Dim start As Date = ten.AddHours(1)
        Dim duration As Double = 2
        Dim offset As Double = -1
        ' From 11:00 for 2 hours under H1, slot 0 matches and the ByRef values are rewritten:
        ' offset becomes 1.0, start moves to 13:00 and duration drops to 0.
        Assert.Equal(0, NetBilling.getOffsetIndex("H1", start, duration, offset, 0))
        Assert.Equal(1.0, offset)
        Assert.Equal(0.0, duration)
        Assert.Equal(ten.AddHours(3), start)

        ' With the now-zero duration, the call for L1 gives -1; an index past the list, such as 5,
        ' gives an empty request rather than an error.
        Assert.Equal(-1, NetBilling.getOffsetIndex("L1", start, duration, offset, 0))
        Assert.False(NetBilling.getRequest(5).HI_active Or NetBilling.getRequest(5).LO_active)
    End Sub

    <Fact>
    Public Sub Add_StoresTheRestOfARequestAndLeavesAMovedSlotAlone()
        ' A high request running past its slot keeps its rest, 02:00-03:30, in a slot of its own.
        Dim one As Date = ten.Date.AddHours(1)
        ' H7 runs 01:00 to 02:00, and the second request, 01:30 to 03:30, runs past that slot.
        NetBilling.Add("H7", "L7", True, one, 1, 3, 7, 3)
        NetBilling.Add("H7", "L7", True, one.AddMinutes(30), 2, 3, 7, 3)
        Dim rest As NetBilling.NetBillRequest = NetBilling.getRequest(1)
        Assert.True(rest.HI_active)
        ' The rest starts where the slot ends, 02:00, and keeps 1.5 of the 2 hours.
        Assert.Equal({"H7", one.AddHours(1), one.AddHours(2.5), 1.5}, New Object() {rest.HI_pk, rest.HI_startTime, rest.HI_endTime, rest.Duration})

        ' A high request splits the 09:00-13:00 low slot; the later 15:00-17:00 slot moves along.
        NetBilling.Initialize("T1")
        Dim nine As Date = ten.AddHours(-1)
        ' Low slots 09:00 to 13:00 and 15:00 to 17:00, then H6 from 10:00 to 12:00.
        NetBilling.Add("H6", "L6", False, nine, 4, 3, 6, 2)
        NetBilling.Add("H6", "L6", False, nine.AddHours(6), 2, 3, 6, 2)
        NetBilling.Add("H6", "L6", True, ten, 2, 3, 6, 2)
        Dim moved As NetBilling.NetBillRequest = NetBilling.getRequest(2)
        ' The 15:00 slot keeps its start and 2 hours but moves to index 2, because the split was
        ' inserted before it.
        Assert.Equal(New Object() {nine.AddHours(6), 2.0}, {moved.LO_startTime, moved.Duration})
        Dim inserted As NetBilling.NetBillRequest = NetBilling.getRequest(1)
        ' The split's later part starts at 12:00, when H6 ends, and carries the low slot's rate
        ' and zone numbers.
        Assert.Equal(New Object() {nine.AddHours(3), 3.0, 6, 2}, {inserted.LO_startTime, inserted.LowRate, inserted.l_ZoneNumber, inserted.h_ZoneNumber})

        ' A low request ending inside the 10:00-14:00 high period leaves its high tail, 11:00-14:00,
        ' though another low slot, 10:30-11:30, holds the request's end.
        NetBilling.Initialize("T1")
        NetBilling.Add("H9", "L5", False, ten.AddMinutes(30), 1, 4, 5, 9)
        NetBilling.Add("H5", "L5", True, ten, 4, 4, 5, 9)
        NetBilling.Add("H5", "L5", False, nine, 2, 4, 5, 9)
        Dim tail As NetBilling.NetBillRequest = NetBilling.getRequest(2)
        ' The low request 09:00 to 11:00 meets H5 at 10:00, and H5's remainder, 11:00 to 14:00,
        ' becomes the high-only slot at index 2.
        Assert.Equal(New Object() {True, "H5", ten.AddHours(1), ten.AddHours(4)}, {tail.HI_active, tail.HI_pk, tail.HI_startTime, tail.HI_endTime})
    End Sub

    <Fact>
    Public Sub SetDuration_IsTheOverlapOfTheTwoHalves()
        Dim pair As New NetBilling.NetBillRequest With {.HI_startTime = ten, .HI_endTime = ten.AddHours(4), _
                                                        .LO_startTime = ten.AddHours(2), .LO_endTime = ten.AddHours(6)}
        ' High 10:00 to 14:00 and low 12:00 to 16:00 overlap from 12:00 to 14:00, so Duration is
        ' 2.
        NetBilling.setDuration(pair)
        Assert.Equal(2.0, pair.Duration)
        Assert.Equal(ten.AddHours(2), pair.OverlapStartTime)

        pair.LO_startTime = ten.AddHours(5)
        pair.LO_endTime = ten.AddHours(6)
        NetBilling.setDuration(pair)
        ' Halves that don't meet (low from 15:00) set Duration to -1.
        Assert.Equal(-1.0, pair.Duration)
        Assert.Equal(1.5, NetBilling.getTimeDifferenceHours(ten, ten.AddMinutes(90)))
        ' getDateTime takes the date from the first value and the time of day from the second, a
        ' time-only value on the 12/30/1899 base.
        Assert.Equal(New Date(2026, 3, 2, 7, 5, 9), NetBilling.getDateTime(ten, New Date(1899, 12, 30, 7, 5, 9)))
    End Sub

    <Fact>
    Public Sub CheckCurtailments_EndsTheRequestAtASubmittedCurtailmentOnce()
        NetBilling.Add(Nothing, "L1", False, ten, 2, 4, 7, 3)
        Dim curtailments(0) As OverrideRequest.RequestInfo
        curtailments(0).fPK = "R1"
        curtailments(0).RequestState = OverrideState.ReqState_Submitted
        curtailments(0).StartDate = ten.Date
        curtailments(0).StartTime = New Date(1899, 12, 30, 7, 0, 0)
        curtailments(0).iHours = 3
        curtailments(0).iMinutes = 30

        Dim duration As Double = 8
        ' R1 runs 3.5 hours from 07:00, to 10:30; checked at 08:00, the duration shrinks from 8 to
        ' the 2.5 hours left, and the request is marked executed.
        NetBilling.CheckCurtailments(curtailments, ten.Date.AddHours(8), duration, "R1")
        Assert.Equal(2.5, duration)
        Assert.Equal(OverrideRequest.REQUEST_EXECUTED, curtailments(0).RequestState)

        duration = 8
        NetBilling.CheckCurtailments(curtailments, ten.Date.AddHours(8), duration, "R1")
        ' Now that R1 is no longer submitted, a second check leaves the duration at 8.
        Assert.Equal(8.0, duration)
    End Sub

    <Fact>
    Public Sub GetLightsRate_FindsTheSlotByEitherZoneNumber()
        NetBilling.Add(Nothing, "L1", False, ten, 2, 4.5, 7, 3)
        ' The slot holds low zone 7 and high zone 3, so either number finds its rate, and any
        ' other number gives 0.
        Assert.Equal(4.5, NetBilling.getLightsRate(3))
        Assert.Equal(4.5, NetBilling.getLightsRate(7))
        Assert.Equal(0.0, NetBilling.getLightsRate(9))
    End Sub
End Class
