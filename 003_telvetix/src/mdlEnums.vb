''' <summary>
''' Groups the enums for time handling and export objects: flexibility, segment kind, day or night
''' preference, fill direction, and the SEObjectDelegate codes. TimeFlexibility adds older names as
''' aliases that share values with existing members. SEObjectDelegate mixes implicit and explicit
''' numbering. undefined is -1, so user_id through user_deptname take the values 0 to 4, and every
''' later member has its own fixed number. No two SEObjectDelegate members share a value, so each
''' code maps back to exactly one name.
''' </summary>
Public Enum TimeFlexibility
    disabled
    [partial]
    full_daily
    full_weekly
    ' The names the schema upgrade uses for the old timetables: weekly flexibility, or none.
    Weekly = full_weekly
    ''' <summary>
    ''' Fixed shares the value 0 with disabled, and Weekly shares its value with full_weekly, so
    ''' each pair compares equal.
    ''' </summary>
    Fixed = disabled
End Enum
Public Enum SegmentType
    Time
    Pause
    TimeWithPause
End Enum
Public Enum PreferenceInDay
    Day
    [Night]
End Enum
Public Enum FillDirection
    Upwards
    Downwards
    Both
End Enum
Public Enum SEObjectDelegate
    ''' <summary>
    ''' Setting undefined to -1 leaves 0 to 4 for the implicitly numbered user members that follow
    ''' it.
    ''' </summary>
    undefined = -1
    user_id
    user_nome
    user_cognome
    user_cf
    user_deptname
    user_card = 34
    user_cod_matricola = 35
    user_cod_ditta = 41
    user_sigla_previd = 42
    user_qualifica = 65

    common_export_date_start = 14
    common_export_date_end = 15

    common_counter_static_increment = 52
    common_counter_static_reset = 53
    common_counter_static_write = 54

    common_memo_one = 70
    ''' <summary>
    ''' The memo numbers are out of step: common_memo_two is 72 and common_memo_three is 71.
    ''' </summary>
    common_memo_two = 72
    common_memo_three = 71

    common_memo_four = 77
    common_memo_five = 78
    common_memo_six = 79
    common_memo_seven = 80
    common_memo_eight = 81
    common_memo_nine = 82


    common_text_insert = 18
    common_text_repeated = 17
    common_today = 13
    common_crlf = 12
    common_lf = 10
    common_cr = 11

    record_src_device_num = 5
    record_src_direzione = 6
    record_src_dataora = 7
    record_src_wc_desc = 20
    record_src_wc_num = 21

    record_src_extrainfo_note = 75

    record_mng_device_num = 45
    record_mng_direzione = 46
    record_mng_dataora = 47
    record_mng_wc_desc = 48
    record_mng_wc_num = 49

    record_mng_extrainfo_note = 76

    loop_counter = 36

    day_data = 16
    day_dayofweek = 44
    day_mng_ore_previste = 43
    day_mng_ord = 27
    day_mng_ord_day = 19
    day_mng_ord_night = 28

    day_mng_str = 26

    day_mng_str_day = 25
    day_mng_str_night = 29
    day_mng_servizio = 30
    day_mng_assenze_giust = 31
    day_mng_assenze_ingiust = 51
    day_mng_str_extrasoglia_day = 32
    day_mng_str_extrasoglia_night = 33

    day_mng_period_ord = 60
    day_mng_period_ord_days = 61
    day_mng_period_ord_week = 69
    day_mng_period_servizio_days = 62

    day_mng_period_str_days = 66
    day_mng_period_str = 67
    day_mng_period_str_week = 68

    day_mng_period_cal_sign = 73

    period_assenza_date_start = 37
    period_assenza_date_end = 38

    period_assenza_giorni = 55

    period_assenza_sigla = 40

    period_assenza_titolo = 50
    period_assenza_ore = 39

    period_assenza_giorno_intero = 64

    period_assenza_grp_giorni = 56
    period_assenza_grp_sigla = 57
    period_assenza_grp_titolo = 58
    period_assenza_grp_ore = 59

    day_assenza_sigla = 22
    day_assenza_ore = 24
    day_assenza_titolo = 23
    day_assenza_giorno_intero = 63
End Enum
