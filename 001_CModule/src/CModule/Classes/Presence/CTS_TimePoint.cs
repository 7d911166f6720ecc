/*
 * Pairs a TimeSpan value with an ETimePointType that classifies it.
 */
using System;

namespace CModule.Classes.Presence;

public class CTS_TimePoint
{
    public ETimePointType Type;

    public TimeSpan Time;
}
