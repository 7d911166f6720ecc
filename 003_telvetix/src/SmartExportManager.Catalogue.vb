' Builds the export catalogue for SmartExportManager: the formatting and loop rules, every field a
' template can place, a table of which loop types are listed after a given loop combination, and a
' table of data-filter queries keyed by loop-type sequence. Init_SmartExportMethods fills
' Rule_List first, then builds each SE_Object with a snapshot of the rules that match its flag and
' adds it to InternalObject_List. It then fills LinkGetter and FilterDelegates and resets the
' template through a new SE_File, an empty export tree, GetLinkObjects and GetLoopSelection.
' RebuildCatalogue reruns that build on fresh lists and puts back the tree and file settings that
' the build would otherwise clear or replace.
Imports System.ComponentModel
Imports System.Drawing

Partial Public Class SmartExportManager
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The steps run in a fixed order. Rules come first, because each field below copies its
    ''' matching rules with ToList at the moment it is created. The fields follow, then the loop
    ''' link table and the filter table, and the reset of template state comes last. The method
    ''' appends to Rule_List and InternalObject_List without clearing them, so a second call on the
    ''' same lists would list every rule and field twice. RebuildCatalogue swaps in new lists before
    ''' it calls this method.
    ''' </summary>
    Private Sub Init_SmartExportMethods()
        ' Each rule gets a localized display name from GLS(languageSection, key) and the delegate
        ' that applies it. The variable rule is reused for every new SE_Rule, so each rule is
        ' added to Rule_List before the variable is pointed at the next one.
        Dim rule As New SE_Rule(GLS(languageSection, "Lunghezza"), AddressOf ApplyPadRule)
        ' The padding rule's first parameter is a choice list with two entries: Sinistra carries
        ' the value 0 and Destra carries 1. The 0 passed after the list is the same argument that
        ' rule 10's list receives below, even though that list numbers its entries 1 and 2.
        rule.AddValue(New BindingList(Of mdlComune.ComboElement) From {
            New mdlComune.ComboElement(GLS(languageSection, "Sinistra"), 0),
            New mdlComune.ComboElement(GLS(languageSection, "Destra"), 1)
        }, 0, GLS(languageSection, "Allineamento"))
        ' Fixed length is an Integer parameter that defaults to 0. The fill character is typed
        ' Char, but its default is passed as the one-character string "0", so the stored default
        ' and the declared type differ in form.
        rule.AddValue(0, GetType(Integer), GLS(languageSection, "LunghezzaFissa"))
        rule.AddValue("0", GetType(Char), GLS(languageSection, "CarattereDiRiempimento"))
        ' Filter decides which fields receive this rule. Each SE_Object below keeps the rules
        ' whose Filter shares at least one set bit with the flag named in its own Rules query.
        ' This rule therefore appears on every field whose query tests LengthRules.
        rule.Filter = RuleFilterFlag.LengthRules
        ' RuleID values run from 1 to 10 in creation order and are assigned by hand. When you add
        ' a rule, keep its ID distinct: the ID is a literal, while the display name changes with
        ' the language returned by GLS.
        rule.RuleID = 1
        Rule_List.Add(rule)
        ' The date rule has one String parameter, whose default yyyyMMdd, read as a .NET custom
        ' pattern, is year, month and day digits with no separator. It is the rule that DateRules
        ' fields such as today's date, the period bounds and the absence start and end receive.
        rule = New SE_Rule(GLS(languageSection, "FormatGiorno"), AddressOf ApplyDateFormatRule)
        ' A Size(150, 30) is passed only with free-text String values: the three format strings of
        ' rules 2 to 4, and the text parameters of RepeatText and FixedText. The conversion codes
        ' of rule 5 and the numeric parameters are added without one.
        rule.AddValue("yyyyMMdd", GetType(String), GLS(languageSection, "Formato"), New Size(150, 30))
        rule.Filter = RuleFilterFlag.DateRules
        rule.RuleID = 2
        Rule_List.Add(rule)
        ' The date-time rule goes to the two DataOra fields, which filter on DateTimeRules, one
        ' for calculated records and one for source records.
        rule = New SE_Rule(GLS(languageSection, "FormatoDataOra"), AddressOf ApplyDateCentsFormatRule)
        ' The default is computed once, as the text of
        ' CModule.AppMultilanguage.CurrentCultureShortDate followed by a space and HH:mm. For
        ' example, if that property returns dd/MM/yyyy, the stored default is "dd/MM/yyyy HH:mm".
        ' A later change of culture does not alter this default until the catalogue is built
        ' again.
        rule.AddValue(String.Format("{0} HH:mm", CModule.AppMultilanguage.CurrentCultureShortDate), GetType(String), GLS(languageSection, "Formato"), New Size(150, 30))
        rule.Filter = RuleFilterFlag.DateTimeRules
        rule.RuleID = 3
        Rule_List.Add(rule)
        ' The time rule is attached to every field built with TimeRules. These are most of the
        ' CalcCalendar fields, the period and weekly totals, and the absence hours of the day,
        ' period and group loops.
        rule = New SE_Rule(GLS(languageSection, "FormatoTempo"), AddressOf ApplyMinutesFormatRule)
        ' The default text HH:MM is handed to ApplyMinutesFormatRule exactly as written here.
        rule.AddValue("HH:MM", GetType(String), GLS(languageSection, "Formato"), New Size(150, 30))
        rule.Filter = RuleFilterFlag.TimeRules
        rule.RuleID = 4
        Rule_List.Add(rule)
        ' The conversion rule has three String parameters. Their defaults are the codes "0", "1"
        ' and "2", labelled through GFG with the Entrata, Uscita and Apriporta keys, so each code
        ' is paired with one label. Its filter, TSRecordRules, is the one the two Direzione fields
        ' below test, one for each record loop.
        rule = New SE_Rule(GLS(languageSection, "Conversione"), AddressOf ApplyValueMapRule)
        rule.AddValue("0", GetType(String), GFG("Entrata"))
        rule.AddValue("1", GetType(String), GFG("Uscita"))
        rule.AddValue("2", GetType(String), GFG("Apriporta"))
        ' TSRecordRules is the flag the two Direzione fields test in their Rules query. That is
        ' how this rule, and any other rule sharing a bit with that flag, reaches them.
        rule.Filter = RuleFilterFlag.TSRecordRules
        rule.RuleID = 5
        Rule_List.Add(rule)
        ' Rules 6 and 7 take no parameters and are built inline with an object initializer.
        ' RuleExecutionBefore is set to True on rules 6 to 10 and on none of rules 1 to 5.
        Rule_List.Add(New SE_Rule(GLS(languageSection, "IncRecInv"), AddressOf IncludeInvalidRecordsRule) With {
                      .Filter = RuleFilterFlag.CalcLoopRules, .RuleExecutionBefore = True, .RuleID = 6
                      })
        ' Rule 7 repeats rule 6's shape, with the same filter and the same RuleExecutionBefore
        ' setting. Only its name, delegate and ID differ.
        Rule_List.Add(New SE_Rule(GLS(languageSection, "IncRecGen"), AddressOf IncludeGeneratedRecordsRule) With {
                      .Filter = RuleFilterFlag.CalcLoopRules, .RuleExecutionBefore = True, .RuleID = 7
                      })
        ' Rules 8 and 9 each have one Integer parameter whose default is passed as the string "0".
        ' Both use the LoopLength filter and run with RuleExecutionBefore.
        rule = New SE_Rule(GLS(languageSection, "ImpGirMin"), AddressOf MinimumLoopsRule)
        rule.AddValue("0", GetType(Integer), GLS(languageSection, "Quantita"))
        rule.Filter = RuleFilterFlag.LoopLength
        rule.RuleExecutionBefore = True
        rule.RuleID = 8
        Rule_List.Add(rule)
        ' Rule 9 mirrors rule 8 and shares the same Quantita label and default. The two differ
        ' only in name, delegate and RuleID.
        rule = New SE_Rule(GLS(languageSection, "ImpGirMax"), AddressOf MaximumLoopsRule)
        rule.AddValue("0", GetType(Integer), GLS(languageSection, "Quantita"))
        rule.Filter = RuleFilterFlag.LoopLength
        rule.RuleExecutionBefore = True
        rule.RuleID = 9
        Rule_List.Add(rule)
        rule = New SE_Rule(GLS(languageSection, "ExclAssStartEndOutPer"), AddressOf AbsenceOutOfPeriodRule)
        ' Rule 10's choice list numbers its entries from 1, with Split as 1 and Ignora as 2. The
        ' padding list above starts at 0, yet the same 0 is passed after both lists.
        rule.AddValue(New BindingList(Of mdlComune.ComboElement) From {
            New mdlComune.ComboElement(GLS(languageSection, "Split"), 1),
            New mdlComune.ComboElement(GLS(languageSection, "Ignora"), 2)
        }, 0, GLS(languageSection, "Azione"))
        ' No field in this method filters its Rules on CalcLoopRules, LoopLength or
        ' AbsenceLoopRules. Rules 6 to 10 therefore appear in a field's Rules only where their
        ' Filter shares a bit with the flag that field tests. All of them stay in Rule_List
        ' regardless.
        rule.Filter = RuleFilterFlag.AbsenceLoopRules
        rule.RuleExecutionBefore = True
        rule.RuleID = 10
        Rule_List.Add(rule)

        ' Ten user fields follow this pattern, each with DataType and LoopType User, Flags
        ' LengthRules, a DelegateId from SEObjectDelegate and an Execute delegate. Nothing here
        ' checks that DelegateId and Execute refer to the same data, so change them together.
        Dim user_id As New SE_Object With {
            .Execute = AddressOf ExportUserId,
            .Name = GLS(languageSection, "N_Utente"),
            .DataType = ExportDataTypes.User,
            .LoopType = LoopType.User,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.user_id,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        ' The Where above relies on VB turning the enum result of And into a Boolean, where any
        ' non-zero result counts as a match. The Custom fields further down write the same test
        ' with an explicit <> 0. ToList gives each field its own list, fixed at this moment, so
        ' fields already built do not see a rule added to Rule_List later.
        InternalObject_List.Add(user_id)
        ' The card field is built like the user ID: the same DataType, LoopType, Flags and Rules
        ' query, with only its Name, DelegateId and Execute changed.
        Dim user_card As New SE_Object With {
            .Execute = AddressOf ExportUserCard,
            .Name = GLS(languageSection, "Card"),
            .DataType = ExportDataTypes.User,
            .LoopType = LoopType.User,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.user_card,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(user_card)
        ' The first name and the last name are two separate fields with separate delegates,
        ' ExportUserName and ExportUserSurname. Each one can be placed in a template on its own.
        Dim user_prename As New SE_Object With {
            .Execute = AddressOf ExportUserName,
            .Name = GLS(languageSection, "Nome"),
            .DataType = ExportDataTypes.User,
            .LoopType = LoopType.User,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.user_nome,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(user_prename)
        Dim user_lastname As New SE_Object With {
            .Execute = AddressOf ExportUserSurname,
            .Name = GLS(languageSection, "Cognome"),
            .DataType = ExportDataTypes.User,
            .LoopType = LoopType.User,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.user_cognome,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(user_lastname)
        ' The CF, qualification, registration-number, company-code and social-security-code fields
        ' that follow differ only in Name, Execute and DelegateId. All of them are offered the
        ' padding rule through LengthRules.
        Dim user_cf As New SE_Object With {
            .Execute = AddressOf ExportUserFiscalCode,
            .Name = GLS(languageSection, "CF"),
            .DataType = ExportDataTypes.User,
            .LoopType = LoopType.User,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.user_cf,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(user_cf)
        Dim user_qualifica As New SE_Object With {
            .Execute = AddressOf ExportUserSpecialty,
            .Name = GLS(languageSection, "Qualifica"),
            .DataType = ExportDataTypes.User,
            .LoopType = LoopType.User,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.user_qualifica,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(user_qualifica)
        Dim user_cod_matricola As New SE_Object With {
            .Execute = AddressOf ExportUserCode,
            .Name = GLS(languageSection, "CodiceMatricola"),
            .DataType = ExportDataTypes.User,
            .LoopType = LoopType.User,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.user_cod_matricola,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(user_cod_matricola)
        Dim user_cod_ditta As New SE_Object With {
            .Execute = AddressOf ExportUserCompanyCode,
            .Name = GLS(languageSection, "CodiceDitta"),
            .DataType = ExportDataTypes.User,
            .LoopType = LoopType.User,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.user_cod_ditta,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(user_cod_ditta)
        Dim user_sigla_previdenziale As New SE_Object With {
            .Execute = AddressOf ExportUserTaxCode,
            .Name = GLS(languageSection, "sigla_previdenziale"),
            .DataType = ExportDataTypes.User,
            .LoopType = LoopType.User,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.user_sigla_previd,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(user_sigla_previdenziale)
        ' The department name closes the ten user fields. Every field in this group can take the
        ' padding rule, and none of them can take a date or time rule.
        Dim user_deptname As New SE_Object With {
            .Execute = AddressOf ExportUserDepartment,
            .Name = GLS(languageSection, "NomeReparto"),
            .DataType = ExportDataTypes.User,
            .LoopType = LoopType.User,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.user_deptname,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(user_deptname)

        ' Six calculated-record fields have DataType and LoopType CalcRecords. The source-record
        ' group further down reuses the same six display names with LoopType Record. Two fields
        ' with the same visible name are therefore told apart only by loop type, DataType and
        ' DelegateId.
        Dim record_dev_num As New SE_Object With {
            .Execute = AddressOf ExportRecordDevice,
            .Name = GLS(languageSection, "Ndispositivo"),
            .DataType = ExportDataTypes.CalcRecords,
            .LoopType = LoopType.CalcRecords,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.record_mng_device_num,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(record_dev_num)
        ' Direzione and DataOra are the only fields in this group that do not filter on
        ' LengthRules. The direction field tests TSRecordRules, which brings in the conversion
        ' rule. The date-time field tests DateTimeRules, which brings in the date-time format.
        Dim record_mng_direzione As New SE_Object With {
            .Execute = AddressOf ExportCorrectionAction,
            .Name = GLS(languageSection, "Direzione"),
            .DataType = ExportDataTypes.CalcRecords,
            .LoopType = LoopType.CalcRecords,
            .Flags = RuleFilterFlag.TSRecordRules,
            .DelegateId = SEObjectDelegate.record_mng_direzione,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.TSRecordRules)).ToList
        }
        InternalObject_List.Add(record_mng_direzione)
        ' Because the date-time field is on DateTimeRules, it receives rule 3, whose default
        ' pattern is built from the culture's short date. It does not receive the yyyyMMdd day
        ' format.
        Dim record_mng_dataora As New SE_Object With {
            .Execute = AddressOf ExportCorrectionTime,
            .Name = GLS(languageSection, "DataOra"),
            .DataType = ExportDataTypes.CalcRecords,
            .LoopType = LoopType.CalcRecords,
            .Flags = RuleFilterFlag.DateTimeRules,
            .DelegateId = SEObjectDelegate.record_mng_dataora,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.DateTimeRules)).ToList
        }
        InternalObject_List.Add(record_mng_dataora)
        ' The work code description and number come from two separate delegates. Both are
        ' length-ruled, so a numeric code is offered padding and not a number format.
        Dim record_mng_wc_desc As New SE_Object With {
            .Execute = AddressOf ExportWorkCodeDesc,
            .Name = GLS(languageSection, "CodLavDesc"),
            .DataType = ExportDataTypes.CalcRecords,
            .LoopType = LoopType.CalcRecords,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.record_mng_wc_desc,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(record_mng_wc_desc)
        Dim record_mng_wc_num As New SE_Object With {
            .Execute = AddressOf ExportWorkCodeNumber,
            .Name = GLS(languageSection, "CodLavNum"),
            .DataType = ExportDataTypes.CalcRecords,
            .LoopType = LoopType.CalcRecords,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.record_mng_wc_num,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(record_mng_wc_num)
        Dim record_mng_cal_note As New SE_Object With {
            .Execute = AddressOf ExportRecordNote,
            .Name = GLS(languageSection, "Nota"),
            .DataType = ExportDataTypes.CalcRecords,
            .LoopType = LoopType.CalcRecords,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.record_mng_extrainfo_note,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(record_mng_cal_note)

        ' The source-record fields mirror the calculated group one for one: device, direction,
        ' date-time, work code description, work code number and note. They use LoopType Record
        ' and their own delegates and DelegateIds.
        Dim record_src_device_num As New SE_Object With {
            .Execute = AddressOf RecordDeviceNumber,
            .Name = GLS(languageSection, "Ndispositivo"),
            .DataType = ExportDataTypes.Record,
            .LoopType = LoopType.Record,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.record_src_device_num,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(record_src_device_num)
        ' As in the calculated group, only direction and date-time leave LengthRules here, for
        ' TSRecordRules and DateTimeRules respectively.
        Dim record_src_direzione As New SE_Object With {
            .Execute = AddressOf RecordLogAction,
            .Name = GLS(languageSection, "Direzione"),
            .DataType = ExportDataTypes.Record,
            .LoopType = LoopType.Record,
            .Flags = RuleFilterFlag.TSRecordRules,
            .DelegateId = SEObjectDelegate.record_src_direzione,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.TSRecordRules)).ToList
        }
        InternalObject_List.Add(record_src_direzione)
        Dim record_src_dataora As New SE_Object With {
            .Execute = AddressOf RecordLogTime,
            .Name = GLS(languageSection, "DataOra"),
            .DataType = ExportDataTypes.Record,
            .LoopType = LoopType.Record,
            .Flags = RuleFilterFlag.DateTimeRules,
            .DelegateId = SEObjectDelegate.record_src_dataora,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.DateTimeRules)).ToList
        }
        InternalObject_List.Add(record_src_dataora)
        Dim record_src_wc_desc As New SE_Object With {
            .Execute = AddressOf RecordWorkCodeTitle,
            .Name = GLS(languageSection, "CodLavDesc"),
            .DataType = ExportDataTypes.Record,
            .LoopType = LoopType.Record,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.record_src_wc_desc,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(record_src_wc_desc)
        Dim record_src_wc_num As New SE_Object With {
            .Execute = AddressOf RecordWorkCodeNumber,
            .Name = GLS(languageSection, "CodLavNum"),
            .DataType = ExportDataTypes.Record,
            .LoopType = LoopType.Record,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.record_src_wc_num,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(record_src_wc_num)
        Dim record_src_cal_note As New SE_Object With {
            .Execute = AddressOf RecordLogNote,
            .Name = GLS(languageSection, "Nota"),
            .DataType = ExportDataTypes.Record,
            .LoopType = LoopType.Record,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.record_src_extrainfo_note,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(record_src_cal_note)


        ' LF, CR and NuovaRiga map to LineFeed, CarriageReturn and NewLine and carry no loop data.
        ' Their flag is Empty, so their Rules hold only the rules whose Filter has a bit in common
        ' with Empty.
        Dim common_LF As New SE_Object With {
            .Execute = AddressOf LineFeed,
            .Name = GLS(languageSection, "LF"),
            .DataType = ExportDataTypes.Custom,
            .LoopType = LoopType.Custom,
            .Flags = RuleFilterFlag.Empty,
            .DelegateId = SEObjectDelegate.common_lf,
            .Rules = Rule_List.Where(Function(r) ((r.Filter And RuleFilterFlag.Empty) <> 0)).ToList
        }
        InternalObject_List.Add(common_LF)
        Dim common_CR As New SE_Object With {
            .Execute = AddressOf CarriageReturn,
            .Name = GLS(languageSection, "CR"),
            .DataType = ExportDataTypes.Custom,
            .LoopType = LoopType.Custom,
            .Flags = RuleFilterFlag.Empty,
            .DelegateId = SEObjectDelegate.common_cr,
            .Rules = Rule_List.Where(Function(r) ((r.Filter And RuleFilterFlag.Empty) <> 0)).ToList
        }
        InternalObject_List.Add(common_CR)
        Dim common_CRLF As New SE_Object With {
            .Execute = AddressOf NewLine,
            .Name = GLS(languageSection, "NuovaRiga"),
            .DataType = ExportDataTypes.Custom,
            .LoopType = LoopType.Custom,
            .Flags = RuleFilterFlag.Empty,
            .DelegateId = SEObjectDelegate.common_crlf,
            .Rules = Rule_List.Where(Function(r) ((r.Filter And RuleFilterFlag.Empty) <> 0)).ToList
        }
        InternalObject_List.Add(common_CRLF)
        ' Today's date is a DateRules field, so it is offered the day format rule with the
        ' yyyyMMdd default. The two period bounds below receive the same rule.
        Dim common_today As New SE_Object With {
            .Execute = AddressOf CurrentDateTime,
            .Name = GLS(languageSection, "TodayDate"),
            .DataType = ExportDataTypes.Custom,
            .LoopType = LoopType.Custom,
            .Flags = RuleFilterFlag.DateRules,
            .DelegateId = SEObjectDelegate.common_today,
            .Rules = Rule_List.Where(Function(r) ((r.Filter And RuleFilterFlag.DateRules) <> 0)).ToList
        }
        InternalObject_List.Add(common_today)
        ' Period start and end are the only objects in this method given SemParent = Me, a
        ' reference back to this manager. Other objects built here carry no such link.
        Dim common_export_date_start As New SE_Object With {
            .Execute = AddressOf ParentDateStart,
            .Name = GLS(languageSection, "InizioPeriodo"),
            .DataType = ExportDataTypes.Custom,
            .LoopType = LoopType.Custom,
            .Flags = RuleFilterFlag.DateRules,
            .DelegateId = SEObjectDelegate.common_export_date_start,
            .Rules = Rule_List.Where(Function(r) ((r.Filter And RuleFilterFlag.DateRules) <> 0)).ToList,
            .SemParent = Me
        }
        InternalObject_List.Add(common_export_date_start)
        Dim common_export_date_end As New SE_Object With {
            .Execute = AddressOf ParentDateEnd,
            .Name = GLS(languageSection, "FinePeriodo"),
            .DataType = ExportDataTypes.Custom,
            .LoopType = LoopType.Custom,
            .Flags = RuleFilterFlag.DateRules,
            .DelegateId = SEObjectDelegate.common_export_date_end,
            .Rules = Rule_List.Where(Function(r) ((r.Filter And RuleFilterFlag.DateRules) <> 0)).ToList,
            .SemParent = Me
        }
        InternalObject_List.Add(common_export_date_end)
        ' The repeated-text field gets its parameters after the initializer and before it joins
        ' InternalObject_List. Any caller that reads the catalogue therefore sees the field with
        ' both values in place.
        Dim common_text_repeated As New SE_Object With {
            .Execute = AddressOf RepeatText,
            .Name = GLS(languageSection, "TestoRipetuto"),
            .DataType = ExportDataTypes.Custom,
            .LoopType = LoopType.Custom,
            .Flags = RuleFilterFlag.Empty,
            .DelegateId = SEObjectDelegate.common_text_repeated,
            .Rules = Rule_List.Where(Function(r) ((r.Filter And RuleFilterFlag.Empty) <> 0)).ToList
        }
        ' SE_Object.AddValue takes the same arguments as SE_Rule.AddValue above: a default, its
        ' type, a localized label and, for free text, a Size. Here the text defaults to an empty
        ' string.
        common_text_repeated.AddValue("", GetType(String), GLS(languageSection, "Testo"), New Size(150, 30))
        ' The repeat count is an Integer parameter that defaults to 0 and is added after the text.
        common_text_repeated.AddValue(0, GetType(Integer), GLS(languageSection, "RipetiN"))
        InternalObject_List.Add(common_text_repeated)
        Dim common_text_insert As New SE_Object With {
            .Execute = AddressOf FixedText,
            .Name = GLS(languageSection, "InserisciTesto"),
            .DataType = ExportDataTypes.Custom,
            .LoopType = LoopType.Custom,
            .Flags = RuleFilterFlag.Empty,
            .DelegateId = SEObjectDelegate.common_text_insert,
            .Rules = Rule_List.Where(Function(r) ((r.Filter And RuleFilterFlag.Empty) <> 0)).ToList
        }
        ' FixedText gets a single String parameter, empty by default and labelled with the same
        ' Testo key as the repeated text.
        common_text_insert.AddValue("", GetType(String), GLS(languageSection, "Testo"), New Size(150, 30))
        InternalObject_List.Add(common_text_insert)
        ' The counter and memo fields pair DataType Static with LoopType Custom. Three counter
        ' fields map to IncrementCounter, ResetCounter and CounterValue. Nine memo fields map to
        ' ExecuteSumObject1 through ExecuteSumObject9, one method each. All of them are on
        ' LengthRules.
        Dim common_cnt_static_inc As New SE_Object With {
            .Execute = AddressOf IncrementCounter,
            .Name = GLS(languageSection, "IncConStatico"),
            .DataType = ExportDataTypes.Static,
            .LoopType = LoopType.Custom,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.common_counter_static_increment,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(common_cnt_static_inc)
        Dim common_cnt_static_res As New SE_Object With {
            .Execute = AddressOf ResetCounter,
            .Name = GLS(languageSection, "ResetContStatico"),
            .DataType = ExportDataTypes.Static,
            .LoopType = LoopType.Custom,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.common_counter_static_reset,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(common_cnt_static_res)
        Dim common_cnt_static_prnt As New SE_Object With {
            .Execute = AddressOf CounterValue,
            .Name = GLS(languageSection, "ScriviConStatico"),
            .DataType = ExportDataTypes.Static,
            .LoopType = LoopType.Custom,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.common_counter_static_write,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(common_cnt_static_prnt)
        ' Memo1 to Memo9 are identical apart from Name, DelegateId and Execute. A tenth memo would
        ' need a new delegate method and a new SEObjectDelegate member.
        Dim common_memo1 As New SE_Object With {
            .Execute = AddressOf ExecuteSumObject1,
            .Name = GLS(languageSection, "Memo1"),
            .DataType = ExportDataTypes.Static,
            .LoopType = LoopType.Custom,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.common_memo_one,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(common_memo1)
        Dim common_memo2 As New SE_Object With {
            .Execute = AddressOf ExecuteSumObject2,
            .Name = GLS(languageSection, "Memo2"),
            .DataType = ExportDataTypes.Static,
            .LoopType = LoopType.Custom,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.common_memo_two,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(common_memo2)
        Dim common_memo3 As New SE_Object With {
            .Execute = AddressOf ExecuteSumObject3,
            .Name = GLS(languageSection, "Memo3"),
            .DataType = ExportDataTypes.Static,
            .LoopType = LoopType.Custom,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.common_memo_three,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(common_memo3)
        Dim common_memo4 As New SE_Object With {
            .Execute = AddressOf ExecuteSumObject4,
            .Name = GLS(languageSection, "Memo4"),
            .DataType = ExportDataTypes.Static,
            .LoopType = LoopType.Custom,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.common_memo_four,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(common_memo4)
        Dim common_memo5 As New SE_Object With {
            .Execute = AddressOf ExecuteSumObject5,
            .Name = GLS(languageSection, "Memo5"),
            .DataType = ExportDataTypes.Static,
            .LoopType = LoopType.Custom,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.common_memo_five,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(common_memo5)
        Dim common_memo6 As New SE_Object With {
            .Execute = AddressOf ExecuteSumObject6,
            .Name = GLS(languageSection, "Memo6"),
            .DataType = ExportDataTypes.Static,
            .LoopType = LoopType.Custom,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.common_memo_six,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(common_memo6)
        Dim common_memo7 As New SE_Object With {
            .Execute = AddressOf ExecuteSumObject7,
            .Name = GLS(languageSection, "Memo7"),
            .DataType = ExportDataTypes.Static,
            .LoopType = LoopType.Custom,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.common_memo_seven,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(common_memo7)
        Dim common_memo8 As New SE_Object With {
            .Execute = AddressOf ExecuteSumObject8,
            .Name = GLS(languageSection, "Memo8"),
            .DataType = ExportDataTypes.Static,
            .LoopType = LoopType.Custom,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.common_memo_eight,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(common_memo8)
        Dim common_memo9 As New SE_Object With {
            .Execute = AddressOf ExecuteSumObject9,
            .Name = GLS(languageSection, "Memo9"),
            .DataType = ExportDataTypes.Static,
            .LoopType = LoopType.Custom,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.common_memo_nine,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(common_memo9)

        ' The loop counter's LoopType ORs nine types: every loop type given to another field here
        ' except Custom, plus Calander. Its DataType is AllLoops, unlike every other field, which
        ' names one data type.
        Dim loop_contatore As New SE_Object With {
           .Execute = AddressOf LoopPosition,
           .Name = GLS(languageSection, "ConCiclo"),
           .DataType = ExportDataTypes.AllLoops,
           .LoopType = LoopType.Day Or LoopType.Record Or LoopType.User Or LoopType.Calander Or LoopType.AbsenceDay Or
                       LoopType.CalcCalendar Or LoopType.AbsencePeriod Or LoopType.CalcRecords Or LoopType.AbsencePeriodGroup,
           .Flags = RuleFilterFlag.LengthRules,
           .DelegateId = SEObjectDelegate.loop_counter,
           .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(loop_contatore)
        ' The day fields have DataType Period and LoopType Day. The printed date takes DateRules.
        ' The weekday number takes LengthRules, so it is offered padding and not a date format.
        Dim loop_day_printday As New SE_Object With {
            .Execute = AddressOf DayDate,
            .Name = GLS(languageSection, "StampaGiorno"),
            .DataType = ExportDataTypes.Period,
            .LoopType = LoopType.Day,
            .Flags = RuleFilterFlag.DateRules,
            .DelegateId = SEObjectDelegate.day_data,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.DateRules)).ToList
        }
        InternalObject_List.Add(loop_day_printday)
        Dim loop_day_dayofweek As New SE_Object With {
           .Execute = AddressOf DayOfWeekNumber,
            .Name = GLS(languageSection, "WeekDay"),
            .DataType = ExportDataTypes.Period,
            .LoopType = LoopType.Day,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.day_dayofweek,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(loop_day_dayofweek)

        ' Thirteen calendar-calculation fields with DataType and LoopType CalcCalendar follow.
        ' Time values are on TimeRules, which gives them the HH:MM rule.
        Dim loop_calcal_dayplan_time As New SE_Object With {
            .Execute = AddressOf DayCalendarTime,
            .Name = GLS(languageSection, "OrdPrevisto"),
            .DataType = ExportDataTypes.CalcCalendar,
            .LoopType = LoopType.CalcCalendar,
            .Flags = RuleFilterFlag.TimeRules,
            .DelegateId = SEObjectDelegate.day_mng_ore_previste,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.TimeRules)).ToList
        }
        InternalObject_List.Add(loop_calcal_dayplan_time)
        ' SiglaOrario is the only field in this thirteen-field group on LengthRules, and all the
        ' others are on TimeRules.
        Dim loop_calcal_daycal_name As New SE_Object With {
            .Execute = AddressOf DayTimeTableName,
            .Name = GLS(languageSection, "SiglaOrario"),
            .DataType = ExportDataTypes.CalcCalendar,
            .LoopType = LoopType.CalcCalendar,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.day_mng_period_cal_sign,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(loop_calcal_daycal_name)
        ' The ordinary total, day and night fields that follow are three delegates over the same
        ' calendar loop. The overtime set after them repeats the same split.
        Dim loop_calcal_day_mng_period_ord As New SE_Object With {
            .Execute = AddressOf DayOrdinaryTotal,
            .Name = GLS(languageSection, "Ordinario"),
            .DataType = ExportDataTypes.CalcCalendar,
            .LoopType = LoopType.CalcCalendar,
            .Flags = RuleFilterFlag.TimeRules,
            .DelegateId = SEObjectDelegate.day_mng_ord,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.TimeRules)).ToList
        }
        InternalObject_List.Add(loop_calcal_day_mng_period_ord)
        Dim loop_calcal_day_mng_period_ord_day As New SE_Object With {
            .Execute = AddressOf DayOrdinaryDay,
            .Name = GLS(languageSection, "OrdGiorno"),
            .DataType = ExportDataTypes.CalcCalendar,
            .LoopType = LoopType.CalcCalendar,
            .Flags = RuleFilterFlag.TimeRules,
            .DelegateId = SEObjectDelegate.day_mng_ord_day,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.TimeRules)).ToList
        }
        InternalObject_List.Add(loop_calcal_day_mng_period_ord_day)
        Dim loop_calcal_day_mng_period_ord_night As New SE_Object With {
            .Execute = AddressOf DayOrdinaryNight,
            .Name = GLS(languageSection, "OrdNotte"),
            .DataType = ExportDataTypes.CalcCalendar,
            .LoopType = LoopType.CalcCalendar,
            .Flags = RuleFilterFlag.TimeRules,
            .DelegateId = SEObjectDelegate.day_mng_ord_night,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.TimeRules)).ToList
        }
        InternalObject_List.Add(loop_calcal_day_mng_period_ord_night)
        Dim loop_calcal_day_mng_period_str As New SE_Object With {
            .Execute = AddressOf DayOvertimeTotal,
            .Name = GLS(languageSection, "Stra"),
            .DataType = ExportDataTypes.CalcCalendar,
            .LoopType = LoopType.CalcCalendar,
            .Flags = RuleFilterFlag.TimeRules,
            .DelegateId = SEObjectDelegate.day_mng_str,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.TimeRules)).ToList
        }
        InternalObject_List.Add(loop_calcal_day_mng_period_str)
        Dim loop_calcal_day_mng_period_str_day As New SE_Object With {
            .Execute = AddressOf DayOvertimeDay,
            .Name = GLS(languageSection, "StraGiorno"),
            .DataType = ExportDataTypes.CalcCalendar,
            .LoopType = LoopType.CalcCalendar,
            .Flags = RuleFilterFlag.TimeRules,
            .DelegateId = SEObjectDelegate.day_mng_str_day,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.TimeRules)).ToList
        }
        InternalObject_List.Add(loop_calcal_day_mng_period_str_day)
        Dim loop_calcal_day_mng_period_str_night As New SE_Object With {
            .Execute = AddressOf DayOvertimeNight,
            .Name = GLS(languageSection, "StraNotte"),
            .DataType = ExportDataTypes.CalcCalendar,
            .LoopType = LoopType.CalcCalendar,
            .Flags = RuleFilterFlag.TimeRules,
            .DelegateId = SEObjectDelegate.day_mng_str_night,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.TimeRules)).ToList
        }
        InternalObject_List.Add(loop_calcal_day_mng_period_str_night)
        ' The service total and the two absence totals after it use the same TimeRules filter as
        ' the ordinary and overtime fields.
        Dim loop_calcal_day_mng_period_servizio As New SE_Object With {
             .Execute = AddressOf DayServiceTotal,
            .Name = GLS(languageSection, "Servizio"),
             .DataType = ExportDataTypes.CalcCalendar,
             .LoopType = LoopType.CalcCalendar,
             .Flags = RuleFilterFlag.TimeRules,
             .DelegateId = SEObjectDelegate.day_mng_servizio,
             .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.TimeRules)).ToList
         }
        InternalObject_List.Add(loop_calcal_day_mng_period_servizio)
        Dim loop_calcal_absences_giust As New SE_Object With {
              .Execute = AddressOf DayAbsenceG,
            .Name = GLS(languageSection, "AssenzeG"),
              .DataType = ExportDataTypes.CalcCalendar,
              .LoopType = LoopType.CalcCalendar,
              .Flags = RuleFilterFlag.TimeRules,
              .DelegateId = SEObjectDelegate.day_mng_assenze_giust,
              .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.TimeRules)).ToList
          }
        InternalObject_List.Add(loop_calcal_absences_giust)
        Dim loop_calcal_absences_ingiust As New SE_Object With {
               .Execute = AddressOf DayAbsenceNG,
                .Name = GLS(languageSection, "AssenzeNG"),
               .DataType = ExportDataTypes.CalcCalendar,
               .LoopType = LoopType.CalcCalendar,
               .Flags = RuleFilterFlag.TimeRules,
               .DelegateId = SEObjectDelegate.day_mng_assenze_ingiust,
               .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.TimeRules)).ToList
           }
        InternalObject_List.Add(loop_calcal_absences_ingiust)
        ' This initializer sets Flags before DataType and LoopType. VB runs initializer
        ' assignments in the order written, and the resulting values are the same as in the other
        ' fields.
        Dim loop_calcal_extra_day_soglia As New SE_Object With {
           .Execute = AddressOf DayDiscardedOvertimeDay,
            .Name = GLS(languageSection, "StraExtraGiorno"),
           .Flags = RuleFilterFlag.TimeRules,
           .DataType = ExportDataTypes.CalcCalendar,
           .LoopType = LoopType.CalcCalendar,
           .DelegateId = SEObjectDelegate.day_mng_str_extrasoglia_day,
           .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.TimeRules)).ToList
       }
        InternalObject_List.Add(loop_calcal_extra_day_soglia)
        Dim loop_calcal_extra_night_soglia As New SE_Object With {
           .Execute = AddressOf DayDiscardedOvertimeNight,
            .Name = GLS(languageSection, "StraExtraNotte"),
           .DataType = ExportDataTypes.CalcCalendar,
           .LoopType = LoopType.CalcCalendar,
           .Flags = RuleFilterFlag.TimeRules,
           .DelegateId = SEObjectDelegate.day_mng_str_extrasoglia_night,
           .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.TimeRules)).ToList
       }
        InternalObject_List.Add(loop_calcal_extra_night_soglia)

        ' Seven period-total fields follow, and they are the only objects in this method created
        ' with UsesUser = True. Totals of time use TimeRules, while counts of days (TotGiorOrd,
        ' TotGiorStra, TotGiorSer) use LengthRules.
        Dim loop_calcal_day_mng_tot_ord As New SE_Object With {
             .Execute = AddressOf PeriodOrdinaryTotal,
             .Name = GLS(languageSection, "TotOrd"),
             .DataType = ExportDataTypes.CalcCalendar,
             .LoopType = LoopType.CalcCalendar,
             .Flags = RuleFilterFlag.TimeRules,
             .DelegateId = SEObjectDelegate.day_mng_period_ord,
             .UsesUser = True,
             .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.TimeRules)).ToList
         }
        InternalObject_List.Add(loop_calcal_day_mng_tot_ord)
        ' The weekly ordinary total sits beside the period total and carries the same TimeRules
        ' filter and UsesUser flag.
        Dim loop_calcal_day_mng_tot_ord_settimana As New SE_Object With {
            .Execute = AddressOf WeekOrdinaryTotal,
            .Name = GLS(languageSection, "TotOrdSett"),
            .DataType = ExportDataTypes.CalcCalendar,
            .LoopType = LoopType.CalcCalendar,
           .Flags = RuleFilterFlag.TimeRules,
           .DelegateId = SEObjectDelegate.day_mng_period_ord_week,
           .UsesUser = True,
           .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.TimeRules)).ToList
       }
        InternalObject_List.Add(loop_calcal_day_mng_tot_ord_settimana)
        ' The count of ordinary days is a number and not a time, so it takes LengthRules like the
        ' other day counts.
        Dim loop_calcal_day_mng_tot_ord_giorni As New SE_Object With {
           .Execute = AddressOf PeriodOrdinaryDays,
            .Name = GLS(languageSection, "TotGiorOrd"),
           .DataType = ExportDataTypes.CalcCalendar,
           .LoopType = LoopType.CalcCalendar,
           .Flags = RuleFilterFlag.LengthRules,
           .DelegateId = SEObjectDelegate.day_mng_period_ord_days,
           .UsesUser = True,
           .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
       }
        InternalObject_List.Add(loop_calcal_day_mng_tot_ord_giorni)
        Dim loop_calcal_day_mng_tot_str As New SE_Object With {
           .Execute = AddressOf PeriodOvertimeTotal,
            .Name = GLS(languageSection, "TotStra"),
           .DataType = ExportDataTypes.CalcCalendar,
           .LoopType = LoopType.CalcCalendar,
           .Flags = RuleFilterFlag.TimeRules,
           .DelegateId = SEObjectDelegate.day_mng_period_str,
           .UsesUser = True,
           .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.TimeRules)).ToList
       }
        InternalObject_List.Add(loop_calcal_day_mng_tot_str)
        Dim loop_calcal_day_mng_tot_str_settimana As New SE_Object With {
           .Execute = AddressOf WeekOvertimeTotal,
            .Name = GLS(languageSection, "TotStraSett"),
           .DataType = ExportDataTypes.CalcCalendar,
           .LoopType = LoopType.CalcCalendar,
           .Flags = RuleFilterFlag.TimeRules,
           .DelegateId = SEObjectDelegate.day_mng_period_str_week,
           .UsesUser = True,
           .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.TimeRules)).ToList
       }
        InternalObject_List.Add(loop_calcal_day_mng_tot_str_settimana)
        Dim loop_calcal_day_mng_tot_str_giorni As New SE_Object With {
           .Execute = AddressOf PeriodOvertimeDays,
            .Name = GLS(languageSection, "TotGiorStra"),
           .DataType = ExportDataTypes.CalcCalendar,
           .LoopType = LoopType.CalcCalendar,
           .Flags = RuleFilterFlag.LengthRules,
           .DelegateId = SEObjectDelegate.day_mng_period_str_days,
           .UsesUser = True,
           .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
       }
        InternalObject_List.Add(loop_calcal_day_mng_tot_str_giorni)
        Dim loop_calcal_day_mng_tot_servizio_giorni As New SE_Object With {
             .Execute = AddressOf PeriodServiceDays,
                .Name = GLS(languageSection, "TotGiorSer"),
             .DataType = ExportDataTypes.CalcCalendar,
             .LoopType = LoopType.CalcCalendar,
             .Flags = RuleFilterFlag.LengthRules,
             .DelegateId = SEObjectDelegate.day_mng_period_servizio_days,
             .UsesUser = True,
             .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
         }
        InternalObject_List.Add(loop_calcal_day_mng_tot_servizio_giorni)

        ' Four absence-day fields use LoopType AbsenceDay. Only the hours field is on TimeRules.
        ' The code, title and whole-day fields are on LengthRules.
        Dim loop_absday_siglaAssenza As New SE_Object With {
              .Execute = AddressOf ExceptionCode,
                .Name = GLS(languageSection, "SiglaAssenza"),
              .DataType = ExportDataTypes.AbsenceDay,
              .LoopType = LoopType.AbsenceDay,
              .Flags = RuleFilterFlag.LengthRules,
              .DelegateId = SEObjectDelegate.day_assenza_sigla,
              .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
          }
        InternalObject_List.Add(loop_absday_siglaAssenza)
        Dim loop_absday_OreAssenza As New SE_Object With {
            .Execute = AddressOf ExceptionLength,
                .Name = GLS(languageSection, "OreAssenza"),
            .DataType = ExportDataTypes.AbsenceDay,
            .LoopType = LoopType.AbsenceDay,
            .Flags = RuleFilterFlag.TimeRules,
            .DelegateId = SEObjectDelegate.day_assenza_ore,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.TimeRules)).ToList
        }
        InternalObject_List.Add(loop_absday_OreAssenza)
        Dim loop_absday_titoloAssenza As New SE_Object With {
             .Execute = AddressOf ExceptionReason,
                .Name = GLS(languageSection, "TitoloAssenza"),
             .DataType = ExportDataTypes.AbsenceDay,
             .LoopType = LoopType.AbsenceDay,
             .Flags = RuleFilterFlag.LengthRules,
             .DelegateId = SEObjectDelegate.day_assenza_titolo,
             .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
         }
        InternalObject_List.Add(loop_absday_titoloAssenza)
        ' This field is shown as AssenzaGiorIntero and wired to ExceptionType with DelegateId
        ' day_assenza_giorno_intero. The absence-period group reuses the same display name.
        Dim loop_absday_IsAutogiustificato As New SE_Object With {
          .Execute = AddressOf ExceptionType,
                .Name = GLS(languageSection, "AssenzaGiorIntero"),
          .DataType = ExportDataTypes.AbsenceDay,
          .LoopType = LoopType.AbsenceDay,
          .Flags = RuleFilterFlag.LengthRules,
          .DelegateId = SEObjectDelegate.day_assenza_giorno_intero,
          .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
      }
        InternalObject_List.Add(loop_absday_IsAutogiustificato)

        ' Seven absence-period fields use LoopType AbsencePeriod. Start and end are on DateRules,
        ' the total time is on TimeRules, and the day count, code, title and whole-day flag are on
        ' LengthRules.
        Dim loop_absper_inizioAssenza As New SE_Object With {
                .Execute = AddressOf ExceptionDayStart,
                .Name = GLS(languageSection, "InizioPerAssenza"),
                .DataType = ExportDataTypes.AbsencePeriod,
                .LoopType = LoopType.AbsencePeriod,
                .Flags = RuleFilterFlag.DateRules,
                .DelegateId = SEObjectDelegate.period_assenza_date_start,
                .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.DateRules)).ToList
            }
        InternalObject_List.Add(loop_absper_inizioAssenza)
        Dim loop_absper_fineAssenza As New SE_Object With {
                  .Execute = AddressOf ExceptionDayEnd,
                  .Name = GLS(languageSection, "FinePerAssenza"),
                  .DataType = ExportDataTypes.AbsencePeriod,
                  .LoopType = LoopType.AbsencePeriod,
                  .Flags = RuleFilterFlag.DateRules,
                  .DelegateId = SEObjectDelegate.period_assenza_date_end,
                  .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.DateRules)).ToList
              }
        InternalObject_List.Add(loop_absper_fineAssenza)
        ' The day count is length-ruled, so it takes the padding rule and not a time format.
        Dim loop_absper_nGiorniAssenza As New SE_Object With {
                   .Execute = AddressOf GetAbsenceDays,
                   .Name = GLS(languageSection, "NumDiGiorni"),
                   .DataType = ExportDataTypes.AbsencePeriod,
                   .LoopType = LoopType.AbsencePeriod,
                   .Flags = RuleFilterFlag.LengthRules,
                   .DelegateId = SEObjectDelegate.period_assenza_giorni,
                   .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
               }
        InternalObject_List.Add(loop_absper_nGiorniAssenza)
        Dim loop_absper_SiglaAssenza As New SE_Object With {
                  .Execute = AddressOf GetAbsenceCode,
                  .Name = GLS(languageSection, "SiglaAssenza"),
                  .DataType = ExportDataTypes.AbsencePeriod,
                  .LoopType = LoopType.AbsencePeriod,
                  .Flags = RuleFilterFlag.LengthRules,
                  .DelegateId = SEObjectDelegate.period_assenza_sigla,
                  .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
              }
        InternalObject_List.Add(loop_absper_SiglaAssenza)
        Dim loop_absper_titoloAssenza As New SE_Object With {
                  .Execute = AddressOf GetAbsenceReason,
                  .Name = GLS(languageSection, "TitoloAssenza"),
                  .DataType = ExportDataTypes.AbsencePeriod,
                  .LoopType = LoopType.AbsencePeriod,
                  .Flags = RuleFilterFlag.LengthRules,
                  .DelegateId = SEObjectDelegate.period_assenza_titolo,
                  .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
              }
        InternalObject_List.Add(loop_absper_titoloAssenza)
        ' The absence total in this group goes to TimeRules and takes the HH:MM rule, like
        ' OreAssenza in the day group.
        Dim loop_absper_ore As New SE_Object With {
                .Execute = AddressOf GetAbsenceMinutes,
                .Name = GLS(languageSection, "AssenzaTotOre"),
                .DataType = ExportDataTypes.AbsencePeriod,
                .LoopType = LoopType.AbsencePeriod,
                .Flags = RuleFilterFlag.TimeRules,
                .DelegateId = SEObjectDelegate.period_assenza_ore,
                .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.TimeRules)).ToList
            }
        InternalObject_List.Add(loop_absper_ore)
        Dim loop_absper_AssGiorni As New SE_Object With {
                .Execute = AddressOf GetAbsenceHasTime,
                .Name = GLS(languageSection, "AssenzaGiorIntero"),
            .DataType = ExportDataTypes.AbsencePeriod,
            .LoopType = LoopType.AbsencePeriod,
            .Flags = RuleFilterFlag.LengthRules,
            .DelegateId = SEObjectDelegate.period_assenza_giorno_intero,
            .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
        }
        InternalObject_List.Add(loop_absper_AssGiorni)

        ' Four absence-group fields use LoopType AbsencePeriodGroup and reuse the NumDiGiorni,
        ' SiglaAssenza, TitoloAssenza and AssenzaTotOre names of the period group.
        Dim loop_absper_group_ngiorni As New SE_Object With {
                  .Execute = AddressOf GetGroupDays,
                  .Name = GLS(languageSection, "NumDiGiorni"),
                  .DataType = ExportDataTypes.AbsencePeriodGroup,
                  .LoopType = LoopType.AbsencePeriodGroup,
                  .Flags = RuleFilterFlag.LengthRules,
                  .DelegateId = SEObjectDelegate.period_assenza_grp_giorni,
                  .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
              }
        InternalObject_List.Add(loop_absper_group_ngiorni)
        Dim loop_absper_gruop_sigla As New SE_Object With {
                  .Execute = AddressOf GetGroupCode,
                  .Name = GLS(languageSection, "SiglaAssenza"),
                  .DataType = ExportDataTypes.AbsencePeriodGroup,
                  .LoopType = LoopType.AbsencePeriodGroup,
                  .Flags = RuleFilterFlag.LengthRules,
                  .DelegateId = SEObjectDelegate.period_assenza_grp_sigla,
                  .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
              }
        InternalObject_List.Add(loop_absper_gruop_sigla)
        ' The group title is the only object in this method created with Enabled = False. It is
        ' still added to InternalObject_List like every other field.
        Dim loop_absper_gruop_TitoloAss As New SE_Object With {
                  .Execute = AddressOf GetGroupReason,
                  .Name = GLS(languageSection, "TitoloAssenza"),
                  .DataType = ExportDataTypes.AbsencePeriodGroup,
                  .LoopType = LoopType.AbsencePeriodGroup,
                  .Flags = RuleFilterFlag.LengthRules,
                  .DelegateId = SEObjectDelegate.period_assenza_grp_titolo,
                  .Enabled = False,
                  .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.LengthRules)).ToList
              }
        InternalObject_List.Add(loop_absper_gruop_TitoloAss)
        Dim loop_absper_group_ore As New SE_Object With {
                  .Execute = AddressOf GetGroupMinutes,
                  .Name = GLS(languageSection, "AssenzaTotOre"),
                  .DataType = ExportDataTypes.AbsencePeriodGroup,
                  .LoopType = LoopType.AbsencePeriodGroup,
                .Flags = RuleFilterFlag.TimeRules,
                .DelegateId = SEObjectDelegate.period_assenza_grp_ore,
                  .Rules = Rule_List.Where(Function(r) (r.Filter And RuleFilterFlag.TimeRules)).ToList
              }
        InternalObject_List.Add(loop_absper_group_ore)

        ' The link table maps a loop type, or an OR of several, to the loop types listed for it. A
        ' key is an exact flag value, so Day Or User and Day alone are separate entries with
        ' separate lists. Dictionary.Add throws on a repeated key, so each combination must
        ' produce a distinct value.
        Dim LinkDico As New Dictionary(Of LoopType, List(Of LoopType))
        ' Custom, the loop type of the text, counter and memo fields, lists Day and User.
        LinkDico.Add(LoopType.Custom, New List(Of LoopType) From {LoopType.Day, LoopType.User})
        ' User lists Day, Record and the two absence-period types, but not AbsenceDay or
        ' CalcCalendar. Those two appear only under combinations that include Day.
        LinkDico.Add(LoopType.User, New List(Of LoopType) From {LoopType.Day, LoopType.Record,
                                                                LoopType.AbsencePeriod, LoopType.AbsencePeriodGroup})
        LinkDico.Add(LoopType.Day, New List(Of LoopType) From {LoopType.User})
        ' Record, Day Or Record, the three absence types and CalcRecords all map to empty lists,
        ' so nothing is listed after them.
        LinkDico.Add(LoopType.Record, New List(Of LoopType))
        LinkDico.Add(LoopType.Day Or LoopType.Record, New List(Of LoopType))
        ' With Day, Record and User together, only the three absence types are listed. Day Or
        ' User, the next entry, also lists Record and CalcCalendar.
        LinkDico.Add(LoopType.Day Or LoopType.Record Or LoopType.User, New List(Of LoopType) From {
                     LoopType.AbsencePeriod, LoopType.AbsencePeriodGroup, LoopType.AbsenceDay})
        LinkDico.Add(LoopType.Day Or LoopType.User, New List(Of LoopType) From {LoopType.Record,
                     LoopType.AbsenceDay, LoopType.AbsencePeriod, LoopType.AbsencePeriodGroup, LoopType.CalcCalendar})
        LinkDico.Add(LoopType.AbsenceDay, New List(Of LoopType))
        LinkDico.Add(LoopType.AbsencePeriod, New List(Of LoopType))
        LinkDico.Add(LoopType.AbsencePeriodGroup, New List(Of LoopType))
        ' CalcCalendar lists the three absence types and CalcRecords. CalcRecords is listed under
        ' no other key.
        LinkDico.Add(LoopType.CalcCalendar, New List(Of LoopType) From {LoopType.AbsenceDay,
                                                                        LoopType.AbsencePeriod, LoopType.AbsencePeriodGroup, LoopType.CalcRecords})
        LinkDico.Add(LoopType.CalcRecords, New List(Of LoopType))

        ' LinkGetter receives the finished table in a single assignment, after every entry is in
        ' place. Each call builds a new dictionary, so a rebuild replaces the table instead of
        ' adding to it.
        LinkGetter = LinkDico

        Dim DevNew As Devart.Data.MySql.MySqlConnection = ToolKit.mysql.NewCN(False)

        ' A new dictionary is created here on every call, which keeps a second call from meeting
        ' keys that are already present. Each key is a sequence of LoopType names joined without
        ' separators, so renaming an enum member changes the keys.
        FilterDelegates = New Dictionary(Of String, DelFilterData)

        ' With Option Strict Off, VB converts the Integer 0 to the String "0", so the period query
        ' is stored under the key "0".
        FilterDelegates.Add(0, AddressOf PeriodFilterDataQuery)
        FilterDelegates.Add(LoopType.User.ToString, AddressOf UserFilterDataQuery)
        ' Enum ToString gives the member name, so this key is "UserAbsencePeriod": User then
        ' AbsencePeriod, with nothing between them.
        FilterDelegates.Add(LoopType.User.ToString & LoopType.AbsencePeriod.ToString(), AddressOf SourceUserFilterDataAssences)
        FilterDelegates.Add(LoopType.User.ToString & LoopType.Record.ToString() &
                            LoopType.AbsencePeriod.ToString(), AddressOf SourceUserRecordFilterDataAssences)
        FilterDelegates.Add(LoopType.User.ToString & LoopType.Day.ToString() & LoopType.AbsencePeriod.ToString(),
                            AddressOf SourceUserDayFilterDataAssences)
        ' This four-name key reads "UserRecordDayAbsencePeriod". Order matters, because
        ' "UserDayAbsencePeriod" from the previous key is different text and maps to a different
        ' method.
        FilterDelegates.Add(LoopType.User.ToString & LoopType.Record.ToString & LoopType.Day.ToString() & LoopType.AbsencePeriod.ToString(),
                            AddressOf SourceUserRecordDayFilterDataAssences)
        ' Calander in this key and CalcCalendar in later keys are separate LoopType members, so
        ' they produce different key text.
        FilterDelegates.Add(LoopType.User.ToString & LoopType.Record.ToString & LoopType.Day.ToString() & LoopType.Calander.ToString(),
                            AddressOf CalcCalFilterQuery)
        FilterDelegates.Add(LoopType.Day.ToString & LoopType.AbsencePeriod.ToString(),
                            AddressOf SourceDayFilterDataAssences)
        FilterDelegates.Add(LoopType.Day.ToString & LoopType.Record.ToString(),
                            AddressOf SourceDayRecordFilterDataAssences)
        ' SourceDayUserFilterDataAssences is registered for DayUser, DayUserAbsencePeriod and
        ' DayUserAbsenceDay, so those three sequences share one query method.
        FilterDelegates.Add(LoopType.Day.ToString() & LoopType.User.ToString(), AddressOf SourceDayUserFilterDataAssences)
        FilterDelegates.Add(LoopType.Day.ToString() & LoopType.User.ToString() & LoopType.Record.ToString(),
                            AddressOf SourceDayUserRecordFilterDataAssences)

        FilterDelegates.Add(LoopType.Day.ToString & LoopType.User.ToString & LoopType.AbsencePeriod.ToString(),
                            AddressOf SourceDayUserFilterDataAssences)
        FilterDelegates.Add(LoopType.Day.ToString & LoopType.User.ToString & LoopType.AbsenceDay.ToString(),
                            AddressOf SourceDayUserFilterDataAssences)

        ' CalcCalFilterQuery is added under several spellings, including User+Day+CalcCalendar and
        ' Day+User+CalcCalendar, so it serves both nesting orders.
        FilterDelegates.Add(LoopType.User.ToString & LoopType.Day.ToString & LoopType.CalcCalendar.ToString(),
               AddressOf CalcCalFilterQuery)
        FilterDelegates.Add(LoopType.Day.ToString & LoopType.User.ToString & LoopType.CalcCalendar.ToString(),
               AddressOf CalcCalFilterQuery)

        ' CalcCalAllDataFilterQuery serves the sequences that add CalcRecords after CalcCalendar,
        ' in both the User-then-Day and the Day-then-User order.
        FilterDelegates.Add(LoopType.User.ToString & LoopType.Day.ToString &
                            LoopType.CalcCalendar.ToString & LoopType.CalcRecords.ToString(), AddressOf CalcCalAllDataFilterQuery)
        FilterDelegates.Add(LoopType.Day.ToString & LoopType.User.ToString &
                            LoopType.CalcCalendar.ToString & LoopType.CalcRecords.ToString(), AddressOf CalcCalAllDataFilterQuery)
        ' CalcCalUsAbsenceFilterQuery covers three sequences that end in CalcCalendar followed by
        ' AbsencePeriod. They begin with User, with User then Day, or with Day.
        FilterDelegates.Add(LoopType.User.ToString & LoopType.CalcCalendar.ToString() & LoopType.AbsencePeriod.ToString(),
                            AddressOf CalcCalUsAbsenceFilterQuery)
        FilterDelegates.Add(LoopType.User.ToString & LoopType.Day.ToString() & LoopType.CalcCalendar.ToString() & LoopType.AbsencePeriod.ToString(),
                            AddressOf CalcCalUsAbsenceFilterQuery)
        FilterDelegates.Add(LoopType.Day.ToString & LoopType.CalcCalendar.ToString() & LoopType.AbsencePeriod.ToString(),
                            AddressOf CalcCalUsAbsenceFilterQuery)
        ' CalcCalUsAbsenceDayFilterQuery covers the two sequences that end in CalcCalendar
        ' followed by AbsenceDay. Each of them starts with Day.
        FilterDelegates.Add(LoopType.Day.ToString & LoopType.User.ToString() & LoopType.CalcCalendar.ToString() & LoopType.AbsenceDay.ToString(),
                            AddressOf CalcCalUsAbsenceDayFilterQuery)
        FilterDelegates.Add(LoopType.Day.ToString & LoopType.CalcCalendar.ToString() & LoopType.AbsenceDay.ToString(),
                            AddressOf CalcCalUsAbsenceDayFilterQuery)

        ' CalcCalUserAbsencePeriodFilterQuery is registered under eight keys, all ending in
        ' AbsencePeriodGroup, with different mixes of User, Record, Day and CalcCalendar before
        ' it. A sequence that ends in that group but is not spelled here has no entry in this
        ' table.
        FilterDelegates.Add(LoopType.User.ToString & LoopType.AbsencePeriodGroup.ToString(),
                            AddressOf CalcCalUserAbsencePeriodFilterQuery)
        FilterDelegates.Add(LoopType.User.ToString & LoopType.Record.ToString() & LoopType.AbsencePeriodGroup.ToString(),
                            AddressOf CalcCalUserAbsencePeriodFilterQuery)
        FilterDelegates.Add(LoopType.User.ToString & LoopType.Day.ToString() & LoopType.AbsencePeriodGroup.ToString(),
                            AddressOf CalcCalUserAbsencePeriodFilterQuery)
        FilterDelegates.Add(LoopType.User.ToString & LoopType.Record.ToString() & LoopType.Day.ToString() & LoopType.AbsencePeriodGroup.ToString(),
                            AddressOf CalcCalUserAbsencePeriodFilterQuery)
        FilterDelegates.Add(LoopType.Day.ToString & LoopType.User.ToString() & LoopType.AbsencePeriodGroup.ToString(),
                            AddressOf CalcCalUserAbsencePeriodFilterQuery)
        FilterDelegates.Add(LoopType.User.ToString & LoopType.Day.ToString() & LoopType.CalcCalendar.ToString & LoopType.AbsencePeriodGroup.ToString(),
                            AddressOf CalcCalUserAbsencePeriodFilterQuery)
        FilterDelegates.Add(LoopType.User.ToString & LoopType.Record.ToString() & LoopType.Day.ToString() & LoopType.CalcCalendar.ToString & LoopType.AbsencePeriodGroup.ToString(),
                            AddressOf CalcCalUserAbsencePeriodFilterQuery)
        FilterDelegates.Add(LoopType.Day.ToString() & LoopType.CalcCalendar.ToString() & LoopType.AbsencePeriodGroup.ToString(),
                           AddressOf CalcCalUserAbsencePeriodFilterQuery)

        ' A new SE_File replaces ExportFileSettings and receives this manager through Inizialize.
        ' Inside the With block only .Inizialize is a member of that SE_File, and the other lines
        ' act on the manager itself.
        ExportFileSettings = New SE_File()
        With ExportFileSettings
            .Inizialize(Me)
            ' The export tree, the selected loop and the object list are reset, so this method
            ' leaves an empty template. That is why RebuildCatalogue copies the tree before
            ' calling it.
            ObjectExport_List.Clear()
            SelectedLoop = Nothing
            ' Clear empties the old Object_List instance itself, so any other reference to that
            ' instance also sees it empty before the variable is reassigned.
            Object_List.Clear()
            ' GetLinkObjects receives SelectedLoop, which is Nothing at this point. It runs after
            ' InternalObject_List and LinkGetter are filled.
            Object_List = GetLinkObjects(SelectedLoop)
            ' GetLoopSelection runs last, once Object_List holds the result of GetLinkObjects.
            GetLoopSelection()
        End With

    End Sub

    ''' <summary>
    ''' Builds the catalogue (rules, fields, loop table, filter table) of a template loaded from
    ''' JSON, where the constructor skipped it. The loaded tree and file settings are kept.
    ''' </summary>
    Friend Sub RebuildCatalogue()
        ' The export tree is copied with ToList before Init_SmartExportMethods clears
        ' ObjectExport_List. Without this copy the loaded tree would be lost.
        Dim Tree As List(Of ISERepeatable) = ObjectExport_List.ToList
        ' The loaded file settings are kept aside the same way, because Init_SmartExportMethods
        ' replaces ExportFileSettings with a new SE_File.
        Dim FileSettings As SE_File = ExportFileSettings
        ' New lists go in before the build. Init_SmartExportMethods only appends, so reusing the
        ' current lists would leave every rule and field listed twice.
        Rule_List = New List(Of SE_Rule)
        InternalObject_List = New List(Of SE_Object)
        Init_SmartExportMethods()
        ' The saved items are added back one by one in their original order, into the same
        ' ObjectExport_List instance that the build cleared.
        For Each Item In Tree
            ObjectExport_List.Add(Item)
        Next
        ' Nothing means no settings came with the template. In that case the new SE_File made
        ' during the build, already initialized with this manager, is kept.
        If FileSettings IsNot Nothing Then ExportFileSettings = FileSettings
        ' The period is not saved with the template: until one is assigned, the loaded template
        ' gets the current month, as a new one does.
        If DateStart = Date.MinValue AndAlso DateEnd = Date.MinValue Then
            ' Both bounds are set only when DateStart and DateEnd are both Date.MinValue. If just
            ' one is set, neither changes. DateStart becomes the first day of the current month at
            ' midnight.
            DateStart = New DateTime(DateTime.Now.Year, DateTime.Now.Month, 1)
            ' One month after the first day, minus one day, gives the last day of that month. For
            ' example, a 30-day month gives day 30, and February gives day 28 or 29.
            DateEnd = DateStart.AddMonths(1).AddDays(-1)
        End If
    End Sub


End Class
