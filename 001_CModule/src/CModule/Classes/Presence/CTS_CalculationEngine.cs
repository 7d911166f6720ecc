using System;
using System.Collections.Generic;

namespace CModule.Classes.Presence
{
    /// <summary>
    /// The part of the calculation engine the timetable model needs (the full engine is the VB
    /// library's TS_CalculationEngine).
    /// </summary>
    public static class CTS_CalculationEngine
    {
        /// <summary>
        /// Seven timelines indexed by weekday; days without segments stay null. An all-null array when
        /// the timetable has no segments, null on any exception.
        /// </summary>
        public static CTS_TimeLine[] GenerateTimeLinesFromTimeTable(CTS_TimeTable TimeTable, bool RefrenceToSegment = false)
        {
            var TLines = new CTS_TimeLine[7];
            int WeekWork = 0;
            try
            {
                if (TimeTable.Segments.Count == 0)
                {
                    tsglobal.WriteLog(string.Format("TS_Calculations>GenerateTimeLinesFromTimeTable: No timelines generated, TimeTable with no Segments Found, TimeTable:{0}[{1}]", TimeTable.Name, TimeTable.id), false);
                    return TLines;
                }

                foreach (CTS_TimeSegment Segment in TimeTable.Segments)
                {
                    bool timeSegment = Segment.Type == ESegmentType.Time || Segment.Type == ESegmentType.TimeWithPause;
                    // the weekly minutes of full-weekly time segments, the same total on every day
                    WeekWork += Segment.WeekMinutes > 0 && Segment.Flexibility == ETimeFlexibility.full_weekly && timeSegment ? Segment.WeekMinutes : 0;

                    foreach (CTS_TimeSegment_Day STime in Segment.Days)
                    {
                        if (STime.Parent == null) STime.Parent = Segment;
                        int day = (int)STime.Day;
                        if (TLines[day] == null) TLines[day] = new CTS_TimeLine(STime.Day, TimeTable.id);
                        if (!STime.Valid)
                            continue;
                        CTS_TimeLine TL = TLines[day];
                        bool withPause = STime.Type == ESegmentType.TimeWithPause;

                        if (Segment.Flexibility == ETimeFlexibility.full_daily || Segment.Flexibility == ETimeFlexibility.full_weekly)
                        {
                            // fully flexible segments make no schedule points: they add the day's
                            // nominal value and its flexibility ceiling
                            if (STime.Type == ESegmentType.Time || withPause)
                            {
                                int LenghtChunk = 0, DayAbsenceValue = 0;
                                if (timeSegment)
                                {
                                    DayAbsenceValue = (int)(STime.ServiceChunk.Duration.TotalMinutes + (withPause ? STime.BreakChunk.Duration.TotalMinutes : 0));
                                    LenghtChunk = Segment.Flexibility == ETimeFlexibility.full_daily
                                        ? DayAbsenceValue
                                        : (int)(STime.ServiceChunk.MaxDuration.TotalMinutes + (withPause ? STime.BreakChunk.MaxDuration.TotalMinutes : 0));
                                }
                                TL.DayFlexibilityProperties.AbsenceValue += DayAbsenceValue;
                                TL.DayFlexibilityProperties.MaxFlexibility += LenghtChunk;
                                if (withPause)
                                    AddAutoBreak(TL, Segment, STime);
                            }
                            else if (STime.Type == ESegmentType.Pause)
                                AddAutoBreak(TL, Segment, STime);
                        }
                        else if (STime.Type == ESegmentType.Time || withPause)
                        {
                            if (STime.ServiceChunk.Duration.TotalMinutes < 1)
                                continue;
                            CTS_TimeTableTimePoint StartService = NewPoint(STime.ServiceChunk.StartTime, ETimePointType.StartService, Segment.allineamento_in, Segment, TimeTable, RefrenceToSegment);
                            CTS_TimeTableTimePoint EndService = NewPoint(STime.EndTime, ETimePointType.EndService, Segment.allineamento_out, Segment, TimeTable, RefrenceToSegment);
                            if (withPause && STime.BreakChunk.Duration > TimeSpan.Zero)
                            {
                                if (STime.Pause_Mode == EPauseMode.@fixed)
                                {
                                    CTS_TimeTableTimePoint StartPause = NewPoint(STime.BreakChunk.StartTime, ETimePointType.EndService, Segment.allineamento_out, Segment, TimeTable, RefrenceToSegment);
                                    StartPause.PauseNoPunchReqiuerd = !Segment.Pause_PunchRequired;
                                    StartService.PairedTimePoint = StartPause;
                                    StartPause.PairedTimePoint = StartService;

                                    CTS_TimeTableTimePoint EndPause = NewPoint(STime.BreakChunk.EndTime, ETimePointType.StartService, Segment.allineamento_in, Segment, TimeTable, RefrenceToSegment);
                                    EndPause.PauseNoPunchReqiuerd = !Segment.Pause_PunchRequired;
                                    EndPause.PairedTimePoint = EndService;
                                    EndService.PairedTimePoint = EndPause;
                                    TL.TimePoints.Add(StartPause);
                                    TL.TimePoints.Add(EndPause);
                                }
                                else if (STime.Pause_Mode == EPauseMode.flexible)
                                {
                                    var flexBreak = new CTS_FlexBreak
                                    {
                                        AllowMultiple = true,
                                        BreakDuration = STime.BreakChunk.Duration,
                                        MinService = STime.BreakChunk.MinimumService,
                                        ServiceTotal = STime.ServiceChunk.Duration,
                                        parentSegment = RefrenceToSegment ? Segment : null
                                    };
                                    StartService.FlexBreak = flexBreak;
                                    EndService.FlexBreak = flexBreak;
                                    StartService.PairedTimePoint = EndService;
                                    EndService.PairedTimePoint = StartService;
                                }
                            }
                            else
                            {
                                StartService.PairedTimePoint = EndService;
                                EndService.PairedTimePoint = StartService;
                            }
                            TL.TimePoints.Add(StartService);
                            TL.TimePoints.Add(EndService);
                        }
                        else if (STime.Type == ESegmentType.Pause)
                            AddAutoBreak(TL, Segment, STime);
                    }
                }

                foreach (CTS_TimeLine TL in TLines)
                {
                    if (TL == null)
                        continue;
                    TL.TimePoints.Sort((a, b) => a == null || b == null ? 0 : a.Time.CompareTo(b.Time));
                    TL.Flexibility = TimeTable.Flexibility;
                    TL._MaxPartialFlexibility = TimeTable.PartialFlexAmount;
                    TL.MaxOverTimeDay = TimeTable.MaxOvertime_day;
                    TL.MaxOverTimeWeek = TimeTable.MaxOvertime_week;
                    TL.WeekFlexibility = WeekWork;
                    TL.WeekFlexibilityRedistributeOrdinaryTime = TimeTable.Weekly_RearrangeHours;
                }
            }
            catch (Exception ex)
            {
                tsglobal.WriteLog(string.Format("Ex, GenerateTimeLineFromSegment: {0}", ex.Message), false);
                return null;
            }
            return TLines;
        }

        private static CTS_TimeTableTimePoint NewPoint(TimeSpan time, ETimePointType type, CTS_Allineamento alignment, CTS_TimeSegment Segment, CTS_TimeTable TimeTable, bool RefrenceToSegment)
        {
            var point = new CTS_TimeTableTimePoint(time, type)
            {
                AligmentPre = alignment.pre,
                AligmentPost = alignment.post,
                Precision = Segment.Precision,
                FlipRange = Segment.FlipRange
            };
            if (Segment.Flexibility == ETimeFlexibility.@partial && TimeTable.PartialFlexAmount > 0)
                point.PartialFlex = TimeTable.PartialFlexAmount;
            if (RefrenceToSegment)
                point.ParentSegment = Segment;
            return point;
        }

        private static void AddAutoBreak(CTS_TimeLine TL, CTS_TimeSegment Segment, CTS_TimeSegment_Day STime)
        {
            if (STime.BreakChunk.Duration.TotalMinutes > 0)
                TL.AutoBreakChunks.Add(new CTS_AutoBreak
                {
                    Duration = STime.BreakChunk.Duration,
                    MinimumTime = STime.BreakChunk.MinimumService,
                    Pause_MinServiceMode = Segment.Pause_MinServiceMode,
                    RemoveOptionPriority = Segment.Pause_AutoBreakRemoveFrom,
                    Parent = Segment,
                    SegDay = STime
                });
        }
    }
}
