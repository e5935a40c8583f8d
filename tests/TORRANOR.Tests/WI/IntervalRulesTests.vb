Imports System.Globalization
Imports TORRANOR.Framework.Core.ModuleLayers.WI

Namespace WI

    ''' <summary>
    ''' The next due date of a maintenance from its interval (DBLayerWI.CalculateNextDate, .CheckDates).
    ''' </summary>
    Public Class IntervalRulesTests

        ''' <summary>
        ''' Parses with a fixed pattern and the invariant culture, so the test data reads the same
        ''' on any machine culture. It returns Date? so the result compares directly with the
        ''' nullable result of CalculateNextDate. Text in any other shape throws a FormatException.
        ''' </summary>
        Private Shared Function D(text As String) As Date?
            Return Date.ParseExact(text, "yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Every case starts from Monday 2024-01-15 08:00 and keeps the time of day. Monatlich with
        ''' interval 2 gives 2024-01-30 20:00, fifteen and a half days on, not two months. The
        ''' AnfangEnde types land on a month's last day, 2024-02-29 in this leap year. Jaehrig2halb
        ''' adds two and a half years. Tage, Wochen, Monate and Jahre multiply their unit by the
        ''' interval, for example Wochen 3 gives 2024-02-05.
        ''' </summary>
        <Theory>
        <InlineData(MTIntervalTypes.Taeglich, 1, "2024-01-16 08:00")>
        <InlineData(MTIntervalTypes.Woechentlich, 1, "2024-01-22 08:00")>
        <InlineData(MTIntervalTypes.ZweiWoechentlich, 1, "2024-01-29 08:00")>
        <InlineData(MTIntervalTypes.Monatlich, 1, "2024-02-15 08:00")>
        <InlineData(MTIntervalTypes.Monatlich, 2, "2024-01-30 20:00")>
        <InlineData(MTIntervalTypes.MonatlichAnfangEnde, 1, "2024-02-29 08:00")>
        <InlineData(MTIntervalTypes.ZweiMonatlich, 1, "2024-03-15 08:00")>
        <InlineData(MTIntervalTypes.Quartal, 1, "2024-04-15 08:00")>
        <InlineData(MTIntervalTypes.QuartalAnfangEnde, 1, "2024-04-30 08:00")>
        <InlineData(MTIntervalTypes.VierMonatlich, 1, "2024-05-15 08:00")>
        <InlineData(MTIntervalTypes.Halbjaehrlich, 1, "2024-07-15 08:00")>
        <InlineData(MTIntervalTypes.Jaehrlich, 1, "2025-01-15 08:00")>
        <InlineData(MTIntervalTypes.Jaehrig2, 1, "2026-01-15 08:00")>
        <InlineData(MTIntervalTypes.Jaehrig2halb, 1, "2026-07-15 08:00")>
        <InlineData(MTIntervalTypes.Jaehrig3, 1, "2027-01-15 08:00")>
        <InlineData(MTIntervalTypes.Jaehrig4, 1, "2028-01-15 08:00")>
        <InlineData(MTIntervalTypes.Jaehrig5, 1, "2029-01-15 08:00")>
        <InlineData(MTIntervalTypes.Jaehrig6, 1, "2030-01-15 08:00")>
        <InlineData(MTIntervalTypes.Jaehrig10, 1, "2034-01-15 08:00")>
        <InlineData(MTIntervalTypes.Jaehrig12, 1, "2036-01-15 08:00")>
        <InlineData(MTIntervalTypes.Tage, 10, "2024-01-25 08:00")>
        <InlineData(MTIntervalTypes.Wochen, 3, "2024-02-05 08:00")>
        <InlineData(MTIntervalTypes.Monate, 2, "2024-03-15 08:00")>
        <InlineData(MTIntervalTypes.Jahre, 2, "2026-01-15 08:00")>
        Public Sub NextDateFollowsTheIntervalType(type As MTIntervalTypes, interval As Integer, expected As String)
            ' No data source is passed, so none of these types needs an interval configuration to
            ' be read.
            Assert.Equal(D(expected), DBLayerWI.CalculateNextDate(Nothing, interval, type, D("2024-01-15 08:00").Value))
        End Sub

        <Fact>
        Public Sub OnDemandAndZeroIntervalsHaveNoNextDate()
            ' Neither Bedarf nor an interval of 0 has a next date. The second call shows that a
            ' zero interval gives Nothing even for a type that otherwise has one.
            Assert.Null(DBLayerWI.CalculateNextDate(Nothing, 1, MTIntervalTypes.Bedarf, D("2024-01-15 08:00").Value))
            Assert.Null(DBLayerWI.CalculateNextDate(Nothing, 0, MTIntervalTypes.Monatlich, D("2024-01-15 08:00").Value))
        End Sub

        <Fact>
        Public Sub WorkdaysSkipTheWeekendAndTakeTheStartTime()
            ' TaeglichWT needs the data source, because its working week is read from the interval
            ' type table.
            Dim ds = TestData.Open()
            ' Friday to Monday: the default week "xxxxx--" when the interval type has no config.
            Assert.Equal(D("2024-01-22 08:00"), DBLayerWI.CalculateNextDate(ds, 1, MTIntervalTypes.TaeglichWT, D("2024-01-19 08:00").Value))
            ' The optional start time "0700" replaces the time of day of the result: Monday 08:00
            ' gives Tuesday 07:00.
            Assert.Equal(D("2024-01-16 07:00"), DBLayerWI.CalculateNextDate(ds, 1, MTIntervalTypes.TaeglichWT, D("2024-01-15 08:00").Value, "0700"))
            ' Back from a Tuesday, the last date is the Monday before.
            Assert.Equal(D("2024-01-15 08:00"), DBLayerWI.CalculateNextLast(ds, 1, MTIntervalTypes.TaeglichWT, D("2024-01-16 08:00").Value))
            ' Saturdays too when the type's config says so.
            ds.ExcecuteNonQuery("INSERT INTO ISH_TORRANOR.OT_MT_INTERVALLTYPES (ID, IntervallName, Config) VALUES (8, 'täglich', 'xxxxxx-')")
            ' The inserted config makes Saturday count as a working day, so Friday the 19th now
            ' moves to Saturday the 20th instead of Monday. Read against the default "xxxxx--",
            ' the seven characters run from Monday to Sunday.
            Assert.Equal(D("2024-01-20 08:00"), DBLayerWI.CalculateNextDate(ds, 1, MTIntervalTypes.TaeglichWT, D("2024-01-19 08:00").Value))
        End Sub

        <Fact>
        Public Sub CheckDatesFillsTheOtherDateFromTheGivenOne()
            ' Both dates are passed ByRef and kept across the calls below. Each call overwrites
            ' them, so the later asserts see only the newest call. CheckDates returns False when
            ' it could fill the dates and True when it could not.
            Dim dateMT As Date?, dateLast As Date?
            ' The given date is the last one: the due date is one interval later.
            Assert.False(DBLayerWI.CheckDates(Nothing, 1, MTIntervalTypes.Jaehrlich, dateMT, dateLast, D("2024-01-15 00:00").Value, False))
            ' Given as the last date, 2024-01-15 plus the yearly interval gives a due date of
            ' 2025-01-15.
            Assert.Equal(D("2025-01-15 00:00"), dateMT)
            Assert.Equal(D("2024-01-15 00:00"), dateLast)
            ' The given date is the due date: the last one is one interval earlier, at the start time.
            Assert.False(DBLayerWI.CheckDates(Nothing, 1, MTIntervalTypes.Monatlich, dateMT, dateLast, D("2024-03-15 00:00").Value, True, "0930"))
            ' With the True flag the given date is the due date. The start time "0930" is applied
            ' to both dates, and the last date is one month earlier at 09:30.
            Assert.Equal(D("2024-03-15 09:30"), dateMT)
            Assert.Equal(D("2024-02-15 09:30"), dateLast)
            ' Without a start time the midnight time is kept: two weeks back from 2024-01-29 gives
            ' 2024-01-15 00:00.
            Assert.False(DBLayerWI.CheckDates(Nothing, 1, MTIntervalTypes.ZweiWoechentlich, dateMT, dateLast, D("2024-01-29 00:00").Value, True))
            Assert.Equal(D("2024-01-15 00:00"), dateLast)
            ' On demand there is no due date: the dates are not valid.
            Assert.True(DBLayerWI.CheckDates(Nothing, 1, MTIntervalTypes.Bedarf, dateMT, dateLast, D("2024-01-15 00:00").Value, False))
        End Sub

    End Class

End Namespace
