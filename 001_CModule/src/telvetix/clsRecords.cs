using System;

namespace telvetix
{
    public enum TS_RecordMode
    {
        Undefined = 0,
        Card = 1,
        Password = 2,
        Fingerprint = 3,
        Face = 4,
        Mixed = 5,
        Cloud = 6,
        Iris = 7,
        Virtual = 8,
        Manual = 9
    }
    /// <summary>
    /// Values 3 and 4 are unused; keep the numbers as they are.
    /// </summary>
    public enum RecordCalculationState
    {
        Valid = 0,
        Pair = 1,
        Invalid = 2,
        NotAuthorized = 5,
        SingleRecord = 6,
        // the names the VB library uses
        /// <summary>
        /// A record no calculation has classified yet: the state a record starts in.
        /// </summary>
        NotCalculated = Valid,
        /// <summary>
        /// Left waiting for its pair (a lone or invalidated punch).
        /// </summary>
        Pending = Invalid,
        /// <summary>
        /// Kept out of the calculation (no service, or a work code the user may not use).
        /// </summary>
        CalculationLocked = NotAuthorized
    }

    /// <summary>
    /// Determina l'origine del Record
    /// undefined = non specificato
    /// userGenerated = record generato dall'utente
    /// virtualCalendar = record virtuale correttivo generato automaticamente dal calendario utente
    /// virtualWorkcode = record virtuale correttivo generato dal workcode di assenza
    /// </summary>
    public enum RecordSource
    {
        Undefined = 0,
        UserGenerated = 1,
        /// <summary>
        /// Value 2 is unused.
        /// </summary>
        VirtualCalendar = 3,
        VirtualWorkcode = 4,
        // the names the VB library uses
        /// <summary>
        /// A real punch, from the database or a device (the engine rounds and aligns these).
        /// </summary>
        Standard = UserGenerated, CorrectedRecord = UserGenerated,
        /// <summary>
        /// A punch the calendar puts in (schedule points, pauses without punch, automatic exits).
        /// </summary>
        Virtual = VirtualCalendar, ShiftRecord = VirtualCalendar, AutoOut = VirtualCalendar,
        WorkCodeRecord = VirtualWorkcode
    }

    public enum RecordStateUpdate
    {
        Invalidate = 0,
        WorkCodeNotAuthorized = 1,
        NotForService = 2,
        SingleRecord = 3,
        Generated = 4,
        BreakGenerated = 5,
        FlipEnter = 6,
        FlipExit = 7,
        Pair = 8,
        // the names the VB library uses
        NoService = NotForService,
        ValidPair = Pair,
        /// <summary>
        /// A punch found where an entrance belongs is corrected to an entrance.
        /// </summary>
        UnvalidCorrection = FlipEnter,
        /// <summary>
        /// A punch found where an exit belongs is corrected to an exit.
        /// </summary>
        UnvalidPair = FlipExit,
        InvalidWorkCode = WorkCodeNotAuthorized, InvalidForWorkCode = WorkCodeNotAuthorized
    }

    [Flags]
    public enum RecordExtraInformation
    {
        /// <summary>
        /// None is 1 rather than 0, so a flag test against None is true for any value that has bit
        /// 1 set.
        /// </summary>
        None = 1, //<-solo record utili per qualsiasi gestione
        GetGeo = 2, //<-get geo
        GetExtra = 4, //<-get extra
        GetInvalid = 8, //get even if NOT AUTHORIZED or INVALID
        GetHistory = 16,
        // the names the VB library uses
        Positioning = GetGeo,
        ManualInsertReason = GetExtra,
        Validity = GetInvalid,
        Changelog = GetHistory,
        /// <summary>
        /// Only the punch itself: its work code comes from logCode, not from a joined table.
        /// </summary>
        WorkCode = None,
        All = None | GetGeo | GetExtra | GetInvalid | GetHistory
    }

    [Flags]
    public enum RecordDirections
    {
        GetEntrance = 1, //<-only for presence
        GetExits = 2, //<-for service and presence
        /// <summary>
        /// GetPresence equals GetEntrance | GetExits, which is 3.
        /// </summary>
        GetPresence = 3, //<-get entrance and exits
        GetOpenDoor = 4, //<-get door openings
        GetAllRecords = GetPresence | GetOpenDoor,
        // the names the VB library uses
        CheckIn = GetEntrance,
        CheckOut = GetExits,
        Both = GetPresence,
        All = GetAllRecords
    }

    [Flags]
    public enum RecordCorrectionAction
    {
        /// <summary>
        /// Not true bit flags: flippedExit is 3, equal to none | flippedEnter, and Generated is 6,
        /// equal to flippedEnter | Aligned, so compare these values with equality, not HasFlag.
        /// </summary>
        none = 1,
        flippedEnter = 2,
        flippedExit = 3,
        Aligned = 5,
        Generated = 6
    }

}
