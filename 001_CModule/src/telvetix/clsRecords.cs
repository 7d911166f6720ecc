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
        SingleRecord = 6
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
        VirtualWorkcode = 4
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
        Pair = 8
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
        GetHistory = 16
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
        GetAllRecords = GetPresence | GetOpenDoor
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
