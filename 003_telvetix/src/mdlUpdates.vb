' Brings the MySQL schema and its seed data up to the application's build through a chain of
' numbered migration steps. runUpdate reads the highest schema build recorded in ts_updates and
' runs every block whose threshold is above it, in ascending order, all on one shared connection.
' Each block ends with Update_ver, which writes a ts_updates row and raises the caller's dbVer, so
' later comparisons see the new build. If a step throws, the chain stops, the error is logged and
' False is returned, while the rows written by finished steps stay recorded. ConvertOldTimeTables
' and CompressMySql serve single steps, and a final stamp records the application build itself.
Imports CModule
Imports CModule.Devices
Imports ToolKit

Public Module mdlUpdates
    ''' <summary>
    ''' Returns True only when every pending step and the final version stamp ran without throwing.
    ''' Blocks are plain sequential Ifs on a single counter, so one call can run many of them. For
    ''' example, a stored build of 10100 skips everything up to the 10100 block and then runs 10101,
    ''' 10103, 10104 and each later block in turn. A new step must keep this ascending order and end
    ''' with Update_ver, or the next start will run it again.
    ''' </summary>
    Public Function runUpdate() As Boolean
        Try
            ' Every step that passes cn shares this connection. The Using block disposes it on
            ' both the normal and the exception path.
            Using cn = mysql.NewCN
                Dim currDBVer As Integer = APP.GetVersion(True)
                ' Only rows with Extra = 0 count as schema builds. Rows written with Extra = 1,
                ' such as the API version row added in build 10157, never affect which steps run.
                Dim dbVer As Integer = mysql.Scalar("SELECT Ver FROM ts_updates WHERE Extra = 0 ORDER BY Ver DESC LIMIT 1", cn)
                ' When ts_updates has no rows, the scalar gives nothing and dbVer stays 0, which
                ' selects the fresh-install branch below.
                If common.IsDBNullOrNothing(dbVer) Then dbVer = 0

                ' On a fresh install the lookup rows are seeded and build 10000 is recorded as
                ' "init_schema". Each insert is guarded by an existence check, so a partly seeded
                ' database only gets the missing rows. After this dbVer is 10000, so every later
                ' block also runs, because all of their thresholds are higher.
                If dbVer = 0 Then
                    ' Only an empty device type list gets seeded. A single existing row skips the
                    ' whole insert.
                    If common.IsDBNullOrNothing(mysql.Scalar("SELECT devType FROM ts_devices_list ORDER BY devType DESC LIMIT 1", cn)) Then
                        mysql.Execute("INSERT INTO ts_devices_list VALUES (1, 'i980'), (2, 'i985'), (3, 'xFace 380'), (4, 'xFace 103'), (5, 'i910'), (6, 'i955'), (7, 'M6'), (8, 'M3-Pro'), (9, 'M6-Pro'), (10, 'M3')", cn)
                    End If

                    If common.IsDBNullOrNothing(mysql.Scalar("SELECT Cod FROM ts_settings WHERE Cod = 1", cn)) Then
                        ' The values after the connection are listed in the same order as the
                        ' placeholders in the statement. The settings rows are keyed by Cod, and
                        ' later steps reshape their Val columns by that key.
                        mysql.Execute("INSERT INTO ts_settings (Cod, `Desc`, Val1, Val2, Val3) VALUES (1, @desc, @v1, @v2, @v3)", cn, "Day/Night", "0", "1320", "480")
                    End If

                    If common.IsDBNullOrNothing(mysql.Scalar("SELECT Cod FROM ts_settings WHERE Cod = 2", cn)) Then
                        mysql.Execute("INSERT INTO ts_settings (Cod, `Desc`, Val1, Val2) VALUES (2, @desc, @v1, @v2)", cn, "TimeSettings", "0", "0")
                    End If

                    If common.IsDBNullOrNothing(mysql.Scalar("SELECT Cod FROM ts_settings WHERE Cod = 3", cn)) Then
                        mysql.Execute("INSERT INTO ts_settings (Cod, `Desc`, Val1, Val2, Val3) VALUES (3, @desc, @v1, @v2, @v3)", cn, "Security", "0", "", "0")
                    End If
                    ' dbVer is passed ByRef, so after this call it holds 10000 and the next
                    ' comparison uses that value.
                    Update_ver(cn, 10000, dbVer, "init_schema")
                End If

                ' Adds the Cod 4 settings row only when it is missing. Its Val3 is filled later,
                ' in build 10201.
                If dbVer < 10001 Then
                    If common.IsDBNullOrNothing(mysql.Scalar("SELECT Cod FROM ts_settings WHERE Cod = 4", cn)) Then
                        mysql.Execute("INSERT INTO ts_settings (Cod, `Desc`, Val1, Val2) VALUES (4, @desc, @v1, @v2)", cn, "SmartSync", "120", "1000")
                    End If
                    Update_ver(cn, 10001, dbVer)
                End If

                If dbVer < 10003 Then
                    ' ADD PRIMARY KEY fails when the table already has one, so this statement
                    ' relies on the version gate to run only once. It has to run before the
                    ' inserts below, because they leave ID out and depend on AUTO_INCREMENT to
                    ' fill it.
                    mysql.Execute("ALTER TABLE `ts_schedules_ex_list` CHANGE COLUMN `ID` `ID` INT(11) Not NULL AUTO_INCREMENT, ADD PRIMARY KEY (`ID`)", cn)

                    ' Only installs in this language get the default list of reasons. The list is
                    ' inserted only when the 'AS' entry is absent, and that entry is the only one
                    ' checked.
                    If APP.Lang = AppMultilanguage.MultilanguageLangs.it Then
                        If common.IsDBNullOrNothing(mysql.Scalar("SELECT id FROM ts_schedules_ex_list WHERE exWhy LIKE @exWhy AND exCode LIKE @exCode", cn, "Aspettativa", "AS")) Then
                            mysql.Execute("INSERT INTO ts_schedules_ex_list (exWhy, exCode) VALUES ('Aspettativa', 'AS')", cn)
                            mysql.Execute("INSERT INTO ts_schedules_ex_list (exWhy, exCode) VALUES ('Congedo', 'CO')", cn)
                            mysql.Execute("INSERT INTO ts_schedules_ex_list (exWhy, exCode) VALUES ('Ferie', 'FR')", cn)
                            mysql.Execute("INSERT INTO ts_schedules_ex_list (exWhy, exCode) VALUES ('Festivo', 'FS')", cn)
                            mysql.Execute("INSERT INTO ts_schedules_ex_list (exWhy, exCode) VALUES ('Malattia', 'MA')", cn)
                            mysql.Execute("INSERT INTO ts_schedules_ex_list (exWhy, exCode) VALUES ('Maternità/Paternità', 'MP')", cn)
                            mysql.Execute("INSERT INTO ts_schedules_ex_list (exWhy, exCode) VALUES ('Permesso', 'PE')", cn)
                            mysql.Execute("INSERT INTO ts_schedules_ex_list (exWhy, exCode) VALUES ('Riposo', 'RI')", cn)
                        End If
                    End If

                    Update_ver(cn, 10003, dbVer)
                End If

                If dbVer < 10019 Then
                    ' Turns the stored lengths into a unit 60 times smaller: a value of 2 becomes
                    ' 120, while zero and negative values stay as they are. Running this again
                    ' would multiply the values again, so it depends on the version gate. Cod 2's
                    ' Val1 is then copied into Val3, and build 10108 later reads that Val3.
                    mysql.Execute("UPDATE ts_schedules_ex SET exLen_time = (exLen_time * 60) WHERE exLen_time > 0", cn)
                    mysql.Execute("UPDATE ts_settings SET Val3 = Val1 WHERE Cod = 2", cn)

                    Update_ver(cn, 10019, dbVer)
                End If

                If dbVer < 10025 Then
                    ' The table is dropped and created again, so any rows it held are lost. This
                    ' string holds several statements in one Execute call.
                    mysql.Execute("
                            DROP TABLE IF EXISTS `ts_workcodes`;
                            CREATE TABLE `ts_workcodes`
                            (
                            `id_WorkCode` int Not Null AUTO_INCREMENT,
                            `WorkCode_Number` varchar(50) Not Null UNIQUE,
                            `WorkCode_Desc` varchar(255),
                            `WorkCode_Function` varchar(255) Not null,
                            `WorkCode_Title` varchar(255) Not null,
                            `NotDeletable`boolean NOT NULL,
                            PRIMARY KEY (`Id_WorkCode`)
                            )
                            ENGINE = InnoDB
                            DEFAULT CHARACTER SET = utf8
                            COLLATE = utf8_general_ci;
                            ", cn)
                    ' WorkCode_Function is a 16-character flag string. Build 10156 reads position
                    ' 12 of it into Workcode_Service and position 15 into Workcode_showmessages.
                    ' In this default value the only '1' is at index 12, so the default row later
                    ' gets Workcode_Service = 1. With MySQL's default escaping, '\\' stores a
                    ' single backslash, and build 10036 overwrites it.
                    mysql.Execute("INSERT INTO ts_workcodes (WorkCode_Number,WorkCode_Desc,WorkCode_Function,WorkCode_Title, NotDeletable) VALUES (0,'Predefinito','0000000000001000','\\',1)", cn)

                    Update_ver(cn, 10025, dbVer)
                End If

                If dbVer < 10036 Then
                    mysql.Execute("UPDATE ts_workcodes SET WorkCode_Title = '0' WHERE WorkCode_Number = 0", cn)

                    Update_ver(cn, 10036, dbVer)
                End If

                If dbVer < 10040 Then
                    ' Only devices of types 1 to 4 that still have the old port are changed. Every
                    ' other row keeps its port.
                    mysql.Execute("UPDATE ts_devices SET port = 4370 WHERE port = 4870 AND devType BETWEEN 1 AND 4", cn)

                    Update_ver(cn, 10040, dbVer)
                End If

                If dbVer < 10055 Then
                    ' Takes a snapshot of idLog, idUser and logTime for every record that exists
                    ' when this step runs. Build 10206 joins against this snapshot to pick out
                    ' records with no copy here.
                    mysql.Execute("
                        DROP TABLE IF EXISTS `ts_records_shadow`;
                        CREATE TABLE `ts_records_shadow` (
                            `idLog` INT NOT NULL,
                            `idUser` INT NULL,
                            `logTime` DATETIME NULL,
                            PRIMARY KEY (`idLog`)
                        )
                        ENGINE = InnoDB
                        DEFAULT CHARACTER SET = utf8
                        COLLATE = utf8_general_ci;", cn)
                    mysql.Execute("INSERT INTO `ts_records_shadow` (`idLog`,  `idUser`, `logTime`)
                    SELECT `idLog`,  `idUser`, `logTime` FROM ts_records", cn)

                    Update_ver(cn, 10055, dbVer)
                End If

                If dbVer < 10062 Then
                    ' A positive value of 2 becomes 120, and the columns are then retyped to INT
                    ' with default 0. The multiplication must stay gated to a single run. Val4 of
                    ' Cod 2 starts as "0;0;0", and build 10150 later moves it into ts_rules.
                    mysql.Execute("UPDATE ts_timetables SET maxOvertime_day = maxOvertime_day * 60 WHERE maxOvertime_day > 0;" &
                                  " UPDATE ts_timetables SET maxOvertime_week = maxOvertime_week * 60 WHERE maxOvertime_week > 0;", cn)
                    mysql.Execute("ALTER TABLE `ts_timetables` 
                    CHANGE COLUMN `maxOvertime_day` `maxOvertime_day` INT(11) NULL DEFAULT '0' ,
                    CHANGE COLUMN `maxOvertime_week` `maxOvertime_week` INT(11) NULL DEFAULT '0' ;", cn)
                    mysql.Execute("UPDATE ts_settings SET Val4 = @v4 WHERE Cod = 2", cn, "0;0;0")

                    Update_ver(cn, 10062, dbVer)
                End If

                If dbVer < 10066 Then
                    ' Adds the Cod 5 row, the pending and geolocation record tables, and device
                    ' type 11.
                    mysql.Execute("INSERT INTO ts_settings (Cod, `Desc`, Val1) VALUES (5, @desc, @v1)", cn, "SmartAccess", "1")
                    mysql.Execute("
                  DROP TABLE IF EXISTS `ts_records_pending`;
                   CREATE TABLE `ts_records_pending` (
                      `id` INT Not NULL AUTO_INCREMENT,
                      `idLog` INT NULL,
                      `idUser` INT NULL,
                      `logTime` DATETIME NULL,
                      `logAction` INT NULL DEFAULT 2,
                      `logCode` INT NULL DEFAULT 0,
                      `logNote` TINYTEXT NULL,
                      `logLatitude` TINYTEXT NULL,
                      `logLongitude` TINYTEXT NULL,
                      `logAccuracy` TINYTEXT NULL,
                      `logStateChanged` DATETIME NULL DEFAULT CURRENT_TIMESTAMP,
                      `gestito` INT(1) NULL DEFAULT 0,
                      PRIMARY KEY(`id`))
                      ENGINE = InnoDB
                      DEFAULT CHARACTER SET = utf8
                      COLLATE = utf8_general_ci;
                    ", cn)
                    mysql.Execute("
                      DROP TABLE IF EXISTS `ts_records_geoloc`;
                      CREATE TABLE `ts_records_geoloc` (
                      `id` INT Not NULL AUTO_INCREMENT,
                      `idLog` INT Not NULL DEFAULT 0,
                      `latitude` TINYTEXT NULL,
                      `longitude` TINYTEXT NULL,
                      `accuracy` TINYTEXT NULL,
                      PRIMARY KEY(`id`))
                      ENGINE = InnoDB
                      DEFAULT CHARACTER SET = utf8
                      COLLATE = utf8_general_ci;
                      ", cn)
                    ' An INSERT without a column list needs one value per column. At this build
                    ' ts_devices_list still has only two columns. From build 10136 on it has more,
                    ' which is why later inserts supply six values.
                    mysql.Execute("INSERT INTO ts_devices_list VALUES (11, @iris170)", cn, "iRIS 170")

                    Update_ver(cn, 10066, dbVer)
                End If

                If dbVer < 10074 Then
                    mysql.Execute("ALTER TABLE `ts_users` ADD COLUMN `cf` VARCHAR(45) NULL DEFAULT NULL AFTER `Email`, ADD COLUMN `dAssunzione` DATETIME NULL DEFAULT NULL AFTER `bDay`", cn)
                    ' Each UPDATE sees what the ones before it changed, so the order decides the
                    ' result. Old 1 becomes 3 first, so rows set to 1 afterwards are not touched
                    ' again. Old 2 and old 8 become 1, old 4 becomes 2, and old 15 becomes 4. If
                    ' 4→2 ran before 2→1, old 4 rows would end as 1, and if 15→4 ran before 4→2
                    ' they would end as 2.
                    mysql.Execute("UPDATE ts_records SET logMode = 3 WHERE logMode = 1;" &
                                  "UPDATE ts_records SET logMode = 1 WHERE logMode = 2;" &
                                  "UPDATE ts_records Set logMode = 1 WHERE logMode = 8;" &
                                  "UPDATE ts_records Set logMode = 2 WHERE logMode = 4;" &
                                  "UPDATE ts_records Set logMode = 4 WHERE logMode = 15;", cn)

                    Update_ver(cn, 10074, dbVer)
                End If

                If dbVer < 10086 Then
                    mysql.Execute("
                      DROP TABLE IF EXISTS `ts_export_templates`; 
                      CREATE TABLE `ts_export_templates` (
                      `tp_id` INT NOT NULL AUTO_INCREMENT,
                      `tp_object` MEDIUMTEXT NULL,
                      `tp_name` VARCHAR(255) NULL,
                      `tp_default` TINYINT(1) NULL DEFAULT 0,
                      PRIMARY KEY (`tp_id`))
                      ENGINE = InnoDB
                      DEFAULT CHARACTER SET = utf8
                      COLLATE = utf8_general_ci;", cn)

                    ' A missing row makes the scalar return nothing, and only then is device type
                    ' 12 added.
                    If IsNothing(mysql.Scalar("SELECT devType FROM ts_devices_list WHERE devType = 12", cn)) Then
                        mysql.Execute("INSERT INTO `ts_devices_list` (`devType`, `devTypeName`) VALUES ('12', 'M4-Pro');", cn)
                    End If
                    Update_ver(cn, 10086, dbVer)
                End If

                If dbVer < 10095 Then
                    ' Build 10095 adds `code` after `cf`, and build 10100 places two more columns
                    ' after it, so these steps must run in this order.
                    mysql.Execute("ALTER TABLE `ts_users` ADD COLUMN `code` VARCHAR(55) NULL DEFAULT NULL AFTER `cf`", cn)
                    Update_ver(cn, 10095, dbVer)
                End If

                If dbVer < 10100 Then
                    mysql.Execute("ALTER TABLE `ts_users` 
                    ADD COLUMN `company_code` VARCHAR(55) NULL DEFAULT NULL AFTER `code` ,
                    ADD COLUMN `tax_code` VARCHAR(55) NULL DEFAULT NULL AFTER `company_code` ;", cn)
                    Update_ver(cn, 10100, dbVer)
                End If

                If dbVer < 10101 Then
                    mysql.Execute("
                              DROP TABLE IF EXISTS `ts_profiles`; 
                              CREATE TABLE `ts_profiles` (
                              `pro_id` INT NOT NULL AUTO_INCREMENT,
                              `pro_privilege` INT NOT NULL DEFAULT 0,
                              `pro_password` VARCHAR(100) NULL,
                              `pro_name` VARCHAR(150) NULL,
                              `pro_email` VARCHAR(150) NULL,
                              `pro_parent` INT NULL,
                              `pro_creation_date` DATETIME NULL DEFAULT CURRENT_TIMESTAMP,
                              `pro_state` INT NOT NULL DEFAULT 1,
                              PRIMARY KEY (`pro_id`))
                              ENGINE = InnoDB
                              DEFAULT CHARACTER SET = utf8
                              COLLATE = utf8_general_ci;", cn)
                    ' editBy is retyped to INT NOT NULL DEFAULT 0, and every existing value is
                    ' then reset to 0. The settings step clears Val1 of Cod 3.
                    mysql.Execute("ALTER TABLE `ts_records_history` CHANGE COLUMN `editBy` `editBy` INT NOT NULL DEFAULT 0;" &
                                  "UPDATE ts_records_history SET editBy = 0;", cn)
                    mysql.Execute("UPDATE `ts_settings` SET Val1 = NULL WHERE Cod = 3", cn)

                    Update_ver(cn, 10101, dbVer)
                End If

                If dbVer < 10103 Then
                    ' CompressMySql opens a connection of its own instead of using cn.
                    CompressMySql()
                    Update_ver(cn, 10103, dbVer)
                End If

                If dbVer < 10104 Then
                    ' The table is dropped and created again. Build 10188 later adds an index and
                    ' a second flag to it.
                    mysql.Execute("
                                    DROP TABLE IF EXISTS `ts_users_rules`; 
                                    CREATE TABLE `ts_users_rules` (
                                      `rls_id` int(11) NOT NULL AUTO_INCREMENT,
                                      `rls_user_index` int(11) DEFAULT NULL,
                                      `rls_use_dept_plan` tinyint(1) DEFAULT '1',
                                      PRIMARY KEY (`rls_id`)
                                    )
                                    ENGINE = InnoDB
                                    DEFAULT CHARACTER SET = utf8
                                    COLLATE = utf8_general_ci;", cn)
                    Update_ver(cn, 10104, dbVer)
                End If

                If dbVer < 10108 Then
                    ' Reshapes Cod 2 into new formats. Old Val2 moves to Val1, Val2 becomes
                    ' "oldVal1;oldVal3;0;0;0", and Val3 becomes "0;1080". For example, Val1 "5",
                    ' Val2 "1" and Val3 "5" become Val1 "1", Val2 "5;5;0;0;0" and Val3 "0;1080".
                    Dim TimeFormatValue As String = ""
                    Dim RoundTotalValue As String = ""
                    Dim TimeBetweenSettingsValue As String = "0;1080"

                    Dim q = "SELECT Val1, Val2, Val3 FROM ts_settings WHERE Cod = 2"

                    ' The values are read through a second connection, which is disposed once the
                    ' three values are copied. The reader is closed before cn runs the UPDATE.
                    ' Read() assumes a Cod 2 row exists, which the install branch creates.
                    Using cn_R = New Devart.Data.MySql.MySqlConnection(mysql.ConnectionString)
                        Dim RS = mysql.Reader(q, cn_R)
                        RS.Read()
                        RoundTotalValue = $"{RS(0)};{RS(2)};0;0;0"
                        TimeFormatValue = $"{RS(1)}"
                        RS.Close()
                    End Using

                    mysql.Execute("UPDATE ts_settings SET Val1 = @TimeFormat, Val2 = @RoundTotal, Val3 = @TimeBetweenSettings WHERE Cod = 2", cn, TimeFormatValue, RoundTotalValue, TimeBetweenSettingsValue)
                    Update_ver(cn, 10108, dbVer)
                End If

                If dbVer < 10117 Then
                    ' Val5 of Cod 2 is filled only when it is empty, so an existing value is kept.
                    If common.IsDBNullOrNothing(mysql.Scalar("Select Val5 FROM ts_settings WHERE Cod = 2", cn)) Then
                        mysql.Execute("UPDATE ts_settings SET Val5 = @saldo WHERE Cod = 2", cn, "0;1;1")
                    End If
                    Update_ver(cn, 10117, dbVer)
                End If

                If dbVer < 10119 Then
                    mysql.Execute("ALTER TABLE `ts_timetables` ADD COLUMN `timeShortName` VARCHAR(45) NULL AFTER `timeName`;", cn)
                    Update_ver(cn, 10119, dbVer)
                End If

                If dbVer < 10124 Then
                    ' Adds the Cod 6 row with Val1 = 1 only when no Cod 6 row exists.
                    If common.IsDBNullOrNothing(mysql.Scalar("Select * FROM ts_settings WHERE Cod = 6")) Then
                        mysql.Execute("INSERT INTO `ts_settings` (`Cod`, `Desc`, `Val1`) VALUES (6, 'Advanced', 1)", cn)
                    End If
                    Update_ver(cn, 10124, dbVer)
                End If

                If dbVer < 10127 Then
                    'serve da forzare definitivamente il setting del web server che nelle versioni precedenti veniva impostato a 0 ma rimaneva attivo
                    If common.IsDBNullOrNothing(mysql.Scalar("Select Val2 FROM ts_settings WHERE Cod = 6")) Then
                        mysql.Execute("UPDATE `ts_settings` SET Val2 = 1 WHERE Cod = 6", cn)
                    End If
                    Update_ver(cn, 10127, dbVer)
                End If

                If dbVer < 10129 Then
                    ' The new column is placed after tax_code, which build 10100 added.
                    mysql.Execute("ALTER TABLE `ts_users` ADD COLUMN `bank_code` VARCHAR(55) NULL DEFAULT NULL AFTER `tax_code`", cn)
                    Update_ver(cn, 10129, dbVer)
                End If

                If dbVer < 10132 Then
                    ' This two-value insert matches the table as it is at this build. The default
                    ' and order columns arrive in builds 10136 and 10139.
                    mysql.Execute("INSERT INTO ts_devices_list VALUES (13, @qvisio)", cn, "Q-Visio")
                    Update_ver(cn, 10132, dbVer)
                End If

                If dbVer < 10133 Then
                    mysql.Execute("
                                DROP TABLE IF EXISTS `ts_qrcards`;
                                CREATE TABLE `ts_qrcards` (
                                  `id` INT NOT NULL AUTO_INCREMENT,
                                  `qrcard_name` VARCHAR(45) NULL,
                                  `date_creation` DATETIME NULL,
                                  `date_validation_start` DATETIME NULL,
                                  `date_validation_end` DATETIME NULL,
                                  `validation_length` INT NULL,
                                  `validation_times` INT NULL,
                                  `devices` TEXT NULL,
                                  `note` TEXT NULL,
                                  `email_note` TEXT NULL,
                                  `email_to` TEXT NULL,
                                  `email_send_date` DATETIME NULL,
                                  PRIMARY KEY (`id`))
                                  ENGINE = InnoDB
                                  DEFAULT CHARACTER SET = utf8
                                  COLLATE = utf8_general_ci;
                    ", cn)
                    Update_ver(cn, 10133, dbVer)
                End If

                If dbVer < 10136 Then
                    ' The unique index on devType makes a second insert of an existing type fail.
                    ' That is why builds 10144, 10170 and 10198 insert new types after checking or
                    ' shifting. The UPDATEs that follow fill defaults for types 1 to 13 only.
                    mysql.Execute("
                    ALTER TABLE `ts_devices_list` 
                    ADD COLUMN `devDefaultMode` INT NULL AFTER `devTypeName`,
                    ADD COLUMN `devDefaultPort` INT NULL AFTER `devDefaultMode`,
                    ADD COLUMN `devDefaultProtocol` VARCHAR(45) NULL AFTER `devDefaultPort`,
                    ADD UNIQUE INDEX `devType_UNIQUE` (`devType` ASC);
                    ", cn)

                    mysql.Execute("
                    UPDATE `ts_devices_list` SET `devDefaultMode` = '1', `devDefaultPort` = '4370', `devDefaultProtocol` = 'UDP' WHERE (`devType` = '1');
                    UPDATE `ts_devices_list` SET `devDefaultMode` = '1', `devDefaultPort` = '4370', `devDefaultProtocol` = 'UDP' WHERE (`devType` = '2');
                    UPDATE `ts_devices_list` SET `devDefaultMode` = '1', `devDefaultPort` = '4370', `devDefaultProtocol` = 'UDP' WHERE (`devType` = '3');
                    UPDATE `ts_devices_list` SET `devDefaultMode` = '1', `devDefaultPort` = '4370', `devDefaultProtocol` = 'UDP' WHERE (`devType` = '4');
                    UPDATE `ts_devices_list` SET `devDefaultMode` = '1', `devDefaultPort` = '5010', `devDefaultProtocol` = 'TCP' WHERE (`devType` = '5');
                    UPDATE `ts_devices_list` SET `devDefaultMode` = '1', `devDefaultPort` = '5010', `devDefaultProtocol` = 'TCP' WHERE (`devType` = '6');
                    UPDATE `ts_devices_list` SET `devDefaultMode` = '2', `devDefaultPort` = '5010', `devDefaultProtocol` = 'TCP' WHERE (`devType` = '7');
                    UPDATE `ts_devices_list` SET `devDefaultMode` = '2', `devDefaultPort` = '5010', `devDefaultProtocol` = 'TCP' WHERE (`devType` = '8');
                    UPDATE `ts_devices_list` SET `devDefaultMode` = '2', `devDefaultPort` = '5010', `devDefaultProtocol` = 'TCP' WHERE (`devType` = '9');
                    UPDATE `ts_devices_list` SET `devDefaultMode` = '1', `devDefaultPort` = '2000', `devDefaultProtocol` = 'UDP' WHERE (`devType` = '10');
                    UPDATE `ts_devices_list` SET `devDefaultMode` = '1', `devDefaultPort` = '9980', `devDefaultProtocol` = 'TCP' WHERE (`devType` = '11');
                    UPDATE `ts_devices_list` SET `devDefaultMode` = '2', `devDefaultPort` = '5010', `devDefaultProtocol` = 'TCP' WHERE (`devType` = '12');
                    UPDATE `ts_devices_list` SET `devDefaultMode` = '6', `devDefaultPort` = '0' WHERE (`devType` = '13');
                 ", cn)
                    Update_ver(cn, 10136, dbVer)
                End If

                If dbVer < 10139 Then
                    ' Val1 to Val8 are widened to TEXT, and Val9 is renamed to ValData. Code that
                    ' reads Val9 would no longer find it after this step. devOrder sets a display
                    ' order that does not follow devType: for example, type 10 is shown seventh
                    ' and type 7 tenth.
                    mysql.Execute("ALTER TABLE `ts_settings` 
                                    CHANGE COLUMN `Val1` `Val1` TEXT NULL DEFAULT NULL, 
                                    CHANGE COLUMN `Val2` `Val2` TEXT NULL DEFAULT NULL, 
                                    CHANGE COLUMN `Val3` `Val3` TEXT NULL DEFAULT NULL, 
                                    CHANGE COLUMN `Val4` `Val4` TEXT NULL DEFAULT NULL, 
                                    CHANGE COLUMN `Val5` `Val5` TEXT NULL DEFAULT NULL, 
                                    CHANGE COLUMN `Val6` `Val6` TEXT NULL DEFAULT NULL, 
                                    CHANGE COLUMN `Val7` `Val7` TEXT NULL DEFAULT NULL, 
                                    CHANGE COLUMN `Val8` `Val8` TEXT NULL DEFAULT NULL, 
                                    CHANGE COLUMN `Val9` `ValData` MEDIUMTEXT NULL DEFAULT NULL;

                                    INSERT INTO ts_settings (`Cod`, `Desc`, `Val1`) VALUES (7, 'QR-Card', '0');

                                    ALTER TABLE `ts_qrcards` Add COLUMN `created_by` INT(11) NULL DEFAULT NULL AFTER `email_send_date`;
                                    ALTER TABLE `ts_devices` ADD COLUMN `serial` VARCHAR(255) NULL DEFAULT NULL AFTER `connType`;

                                    ALTER TABLE `ts_devices_list` 
                                    ADD COLUMN `devOrder` INT NOT NULL DEFAULT 0 AFTER `devDefaultProtocol`;

                                    UPDATE `ts_devices_list` SET `devOrder` = '1' WHERE (`devType` = '1');
                                    UPDATE `ts_devices_list` SET `devOrder` = '2' WHERE (`devType` = '2');
                                    UPDATE `ts_devices_list` SET `devOrder` = '3' WHERE (`devType` = '3');
                                    UPDATE `ts_devices_list` SET `devOrder` = '4' WHERE (`devType` = '4');
                                    UPDATE `ts_devices_list` SET `devOrder` = '5' WHERE (`devType` = '5');
                                    UPDATE `ts_devices_list` SET `devOrder` = '6' WHERE (`devType` = '6');
                                    UPDATE `ts_devices_list` SET `devOrder` = '10' WHERE (`devType` = '7');
                                    UPDATE `ts_devices_list` SET `devOrder` = '7' WHERE (`devType` = '10');
                                    UPDATE `ts_devices_list` SET `devOrder` = '8' WHERE (`devType` = '8');
                                    UPDATE `ts_devices_list` SET `devOrder` = '9' WHERE (`devType` = '12');
                                    UPDATE `ts_devices_list` SET `devOrder` = '11' WHERE (`devType` = '9');
                                    UPDATE `ts_devices_list` SET `devOrder` = '12' WHERE (`devType` = '11');
                                    UPDATE `ts_devices_list` SET `devOrder` = '13' WHERE (`devType` = '13');
                                    ", cn)
                    Update_ver(cn, 10139, dbVer)
                End If

                If dbVer < 10144 Then
                    If mysql.Scalar("SELECT devType FROM ts_devices_list WHERE devType = 14", cn) Is Nothing Then
                        ' The six values follow the column order built up so far: devType,
                        ' devTypeName, devDefaultMode, devDefaultPort, devDefaultProtocol,
                        ' devOrder.
                        mysql.Execute("INSERT INTO ts_devices_list VALUES (14, @qvisio_pro, 6, 0, NULL, 14)", cn, "Q-Visio Pro")
                    End If
                    Update_ver(cn, 10144, dbVer)
                End If

                If dbVer < 10150 Then
                    ' Moves the rounding settings out of Cod 2 into a new ts_rules row, then
                    ' clears them in ts_settings. Both values are read before the clearing UPDATE.
                    ' At this build Val2 holds the "a;b;0;0;0" string written in build 10108, and
                    ' Val4 holds the value set in build 10062.
                    Dim sb As New Text.StringBuilder("DROP TABLE IF EXISTS ts_rules;")

                    sb.Append("CREATE TABLE `ts_rules` (
                      `rls_id` INT NOT NULL AUTO_INCREMENT,
                      `rls_code` INT NOT NULL DEFAULT 0,
                      `rls_name` VARCHAR(255) NULL,
                      `rls_subj_id` INT NOT NULL DEFAULT 0,
                      `rls_subj_type` INT NOT NULL,
                      `rls_value1` TEXT NULL DEFAULT NULL,
                      `rls_value2` TEXT NULL DEFAULT NULL,
                      PRIMARY KEY (`rls_id`))
                      ENGINE = InnoDB
                      DEFAULT CHARACTER SET = utf8
                      COLLATE = utf8_general_ci;
                        ")
                    mysql.Execute(sb.ToString, cn)

                    sb.Clear()
                    sb.Append("SELECT Val2 FROM ts_settings WHERE Cod = 2")
                    ' val1 holds Cod 2's Val2 and val2 holds its Val4. They become value1 and
                    ' value2 of the rule for subject 1, type 0.
                    Dim val1 = mysql.Scalar(sb.ToString, cn)
                    sb.Clear()
                    sb.Append("SELECT Val4 FROM ts_settings WHERE Cod = 2")
                    Dim val2 = mysql.Scalar(sb.ToString, cn)
                    Dim roundRule As TS_Rule = New TS_Rule With {.code = TS_Rules_Codes.Rounding,
                    .subject_id = 1, .subject_type = 0, .value1 = CStr(val1), .value2 = CStr(val2)}
                    roundRule.save(cn)
                    sb.Clear()
                    sb.Append("UPDATE ts_settings SET Val2 = NULL, Val4 = NULL WHERE Cod = 2")
                    mysql.Execute(sb.ToString, cn)

                    Update_ver(cn, 10150, dbVer)
                End If

                If dbVer < 10151 Then
                    mysql.Execute("ALTER TABLE `ts_profiles` Add COLUMN `pro_dept` INT(11) NOT NULL DEFAULT 1 AFTER `pro_creation_date`;", cn)
                    Update_ver(cn, 10151, dbVer)
                End If

                If dbVer < 10152 Then
                    Dim sb As New Text.StringBuilder

                    ' Both export tables are dropped and created in a single multi-statement
                    ' Execute.
                    sb.Append("DROP TABLE IF EXISTS ts_export_logs;")
                    sb.Append("
                    CREATE TABLE `ts_export_logs` (
                      `exl_id` INT NOT NULL AUTO_INCREMENT,
                      `exl_operator` VARCHAR(255) NULL,
                      `exl_machine_name` VARCHAR(255) NULL,
                      `exl_subject` VARCHAR(255) NULL,
                      `exl_template_name` VARCHAR(255) NULL,
                      `exl_period_start` DATETIME NULL,
                      `exl_period_end` DATETIME NULL,
                      `exl_filename` TEXT NULL,
                      `exl_file_mode` VARCHAR(255) NULL,
                      `exl_process_state` VARCHAR(255) NULL,
                      `exl_process_start` DATETIME NULL DEFAULT CURRENT_TIMESTAMP,
                      `exl_process_end` DATETIME NULL,
                      `exl_process_mode` VARCHAR(255) NULL,
                      PRIMARY KEY (`exl_id`))
                      ENGINE = InnoDB
                      DEFAULT CHARACTER SET = utf8
                      COLLATE = utf8_general_ci;
                    ")

                    sb.Append("DROP TABLE IF EXISTS ts_export_schedules;")
                    sb.Append("
                    CREATE TABLE `ts_export_schedules` (
                      `exs_id` INT NOT NULL AUTO_INCREMENT,
                      `exs_name` VARCHAR(255) NULL,
                      `exs_template_id` INT NOT NULL,
                      `exs_subj_id` INT NOT NULL,
                      `exs_subj_type` INT NOT NULL,
                      `exs_period` INT NOT NULL,
                      `exs_execute` INT NOT NULL,
                      `exs_execute_dow` INT NOT NULL DEFAULT 1,
                      `exs_execute_dt` DATETIME NULL,
                      `exs_last_execute` DATETIME NULL,
                      `exs_state` INT NOT NULL DEFAULT 1,
                      PRIMARY KEY (`exs_id`))
                      ENGINE = InnoDB
                      DEFAULT CHARACTER SET = utf8
                      COLLATE = utf8_general_ci;
                    ")

                    mysql.Execute(sb.ToString, cn)
                    Update_ver(cn, 10152, dbVer)
                End If

                If dbVer < 10153 Then
                    ' This step changes no table. It writes ClockSync = True to the "main" section
                    ' of the ini file, and the build is recorded all the same.
                    IniCommands.Write("main", "ClockSync", CStr(True), "")
                    Update_ver(cn, 10153, dbVer)
                End If

                ' The projects table is rebuilt empty. The root project is inserted first, so on a
                ' newly created table with default auto-increment settings it gets id 1, which the
                ' association rows below hardcode.
                If dbVer < 10156 Then
                    'DROP OLD TABLES
                    mysql.Execute("DROP TABLE IF EXISTS ts_projects", cn)
                    'REBUILD TABLE
                    mysql.Execute("CREATE TABLE `ts_projects` (
                                      `prj_project_id` int(11) Not NULL AUTO_INCREMENT,
                                      `prj_name` varchar(80) DEFAULT NULL,
                                      `prj_shortname` varchar(10) DEFAULT NULL,
                                      `prj_parent_id` int(11) DEFAULT NULL,
                                      `prj_description` varchar(300) DEFAULT NULL,
                                      PRIMARY KEY(`prj_project_id`),
                                      UNIQUE KEY `pro_project_id_UNIQUE` (`prj_project_id`)
                                    )
                                    ENGINE = InnoDB
                                    DEFAULT CHARACTER SET = utf8
                                    COLLATE = utf8_general_ci;", cn)
                    'CREATE ROOT PROJECT
                    mysql.Execute("INSERT INTO ts_projects (prj_name,prj_shortname,prj_parent_id,prj_description) VALUES ('TimeStudio','TSA',-1,'')", cn)

                    'DROP OLD TABLES
                    mysql.Execute("DROP TABLE IF EXISTS ts_projects_associations")
                    'REBUILD TABLE
                    mysql.Execute("CREATE TABLE `ts_projects_associations` (
                          `pja_project_id` int(11) NOT NULL,
                          `pja_type` int(3) unsigned NOT NULL,
                          `pja_target_id` int(10) unsigned NOT NULL,
                          INDEX (`pja_project_id`,`pja_target_id`) 
                        )
                        ENGINE = InnoDB
                        DEFAULT CHARACTER SET = utf8
                        COLLATE = utf8_general_ci;", cn)

                    ' The two new flag columns are filled from WorkCode_Function in the loop
                    ' below. For that reason WorkCode_Function is dropped only after the loop.
                    mysql.Execute("ALTER TABLE `ts_workcodes` ADD COLUMN `Workcode_Service` tinyint(1) NOT NULL DEFAULT 0", cn)
                    mysql.Execute("ALTER TABLE `ts_workcodes` ADD COLUMN `Workcode_showmessages` tinyint(1) NOT NULL DEFAULT 0", cn)
                    'DROP OLD TABLES
                    mysql.Execute("DROP TABLE IF EXISTS ts_workcodes_functions", cn)
                    'REBUILD TABLE
                    mysql.Execute("CREATE TABLE `ts_workcodes_functions` (
                                `wcf_id` int(11) NOT NULL AUTO_INCREMENT,
                                `wcf_workcode_id` int(11) DEFAULT NULL,
                                `wcf_delegate_id` int(11) DEFAULT NULL,
                                `wcf_parameterstring` varchar(300) DEFAULT NULL,
                                PRIMARY KEY (`wcf_id`),
                                UNIQUE KEY `Id_WorkCodeFunc_UNIQUE` (`wcf_id`)
                            )
                            ENGINE = InnoDB
                            DEFAULT CHARACTER SET = utf8
                            COLLATE = utf8_general_ci;", cn)

                    Dim dt = mysql.FillDT("SELECT id_WorkCode, WorkCode_Number, WorkCode_Function FROM ts_workcodes", cn)
                    For Each dr As DataRow In dt.Rows
                        ' Each WorkCode_Function must hold at least 16 characters, or Substring
                        ' throws and the whole update returns False. Index 15 sets showmessages
                        ' for every workcode except number "0". Index 12 sets Service for every
                        ' workcode, including the default one.
                        If Not dr("WorkCode_Number").ToString = "0" AndAlso dr("WorkCode_Function").ToString.Substring(15, 1) = "1" Then
                            mysql.Execute("UPDATE ts_workcodes SET Workcode_showmessages = 1 WHERE id_WorkCode = @idWC", cn, dr("id_WorkCode").ToString)
                        End If

                        If dr("WorkCode_Function").ToString.Substring(12, 1) = "1" Then
                            mysql.Execute("UPDATE ts_workcodes SET Workcode_Service = 1 WHERE id_WorkCode = @idWC", cn, dr("id_WorkCode").ToString)
                        End If

                        ' Every workcode except the default is linked to root project 1 with
                        ' association type 3.
                        If Not dr("WorkCode_Number").ToString = "0" Then
                            mysql.Execute("INSERT INTO ts_projects_associations VALUES (1, 3, @idWC)", cn, dr("id_WorkCode").ToString)
                        End If
                    Next

                    mysql.Execute("ALTER TABLE `ts_workcodes` DROP `WorkCode_Function`", cn)
                    ' Switches the default protocol of device type 12 from the value set in build
                    ' 10136.
                    mysql.Execute("UPDATE `ts_devices_list` Set `devDefaultProtocol` = 'TCP' WHERE (`devType` = '12');", cn)

                    Update_ver(cn, 10156, dbVer)
                End If

                If dbVer < 10157 Then
                    ' New columns are added before any timetable is converted, because Save writes
                    ' into them. The ColumnExists checks keep an ADD from being issued for hidden
                    ' or weeklyRearrange when the column is already there. flexTime is modified to
                    ' INT with default 0.
                    Dim lista_fields As New List(Of TableField)
                    lista_fields.Add(New TableField("maxFlexibility", ESQLAlterAction.ADD, "INT NULL DEFAULT 0"))
                    lista_fields.Add(New TableField("flexTime", ESQLAlterAction.MODIFY, "`flexTime` INT NULL DEFAULT '0'"))
                    lista_fields.Add(New TableField("segments", ESQLAlterAction.ADD, "TEXT"))
                    If Not mysql.ColumnExists(cn, "ts_timetables", "hidden") Then
                        lista_fields.Add(New TableField("hidden", ESQLAlterAction.ADD, "TINYINT(1) NULL DEFAULT 0 AFTER `segments`"))
                    End If
                    If Not mysql.ColumnExists(cn, "ts_timetables", "weeklyRearrange") Then
                        lista_fields.Add(New TableField("weeklyRearrange", ESQLAlterAction.ADD, "TINYINT(1) NOT NULL DEFAULT 0 AFTER `maxFlexibility`"))
                    End If
                    ' The catch rethrows, so a failed ALTER still reaches the outer handler, which
                    ' logs it and returns False.
                    Try
                        mysql.AlterTable(cn, "ts_timetables", lista_fields.ToArray)
                    Catch ex As Exception
                        Throw ex
                    End Try
                    ' Every old row is converted and saved through its own Save(cn). Repeated
                    ' names get a suffix: the list stores each name before renaming, so three
                    ' timetables named "Day" become "Day", "Day_1" and "Day_2".
                    Dim dt = mysql.FillDT("SELECT * FROM ts_timetables", cn)
                    Dim lista_tt_name As New List(Of String)
                    For Each t As DataRow In dt.Rows
                        Dim new_tt = ConvertOldTimeTables(t)
                        lista_tt_name.Add(new_tt.Name)
                        Dim exist_count = (From x As String In lista_tt_name Where x = new_tt.Name).Count
                        If exist_count > 1 Then new_tt.Name = $"{new_tt.Name}_{exist_count - 1}"
                        new_tt.Save(cn)
                    Next

                    ' The old columns are dropped only after the loop, because
                    ' ConvertOldTimeTables reads weekTime, weekPause, autoPause and the alignment
                    ' columns from every row.
                    lista_fields = New List(Of TableField) From {
                        New TableField("weekTime", ESQLAlterAction.DROP, ""),
                         New TableField("weekPause", ESQLAlterAction.DROP, ""),
                         New TableField("autoPause", ESQLAlterAction.DROP, ""),
                         New TableField("maxLateIn", ESQLAlterAction.DROP, ""),
                         New TableField("maxEarlyOut", ESQLAlterAction.DROP, ""),
                         New TableField("minOvertime_in", ESQLAlterAction.DROP, ""),
                         New TableField("minOvertime_out", ESQLAlterAction.DROP, ""),
                         New TableField("roundOvertime", ESQLAlterAction.DROP, "")
                        }
                    Try
                        mysql.AlterTable(cn, "ts_timetables", lista_fields.ToArray)
                    Catch ex As Exception
                        Throw ex
                    End Try

                    lista_fields.Clear()
                    lista_fields.Add(New TableField("color", ESQLAlterAction.DROP, ""))
                    Try
                        mysql.AlterTable(cn, "ts_schedules", lista_fields.ToArray)
                    Catch ex As Exception
                        Throw ex
                    End Try

                    Dim sb As New Text.StringBuilder
                    sb.Clear()
                    ' Sets rls_value2 to "0;0;0;0" for every rule whose rls_code is 1.
                    Dim val5 = "0;0;0;0"
                    sb.Append("UPDATE ts_rules SET rls_value2 = @rounding_inout_val WHERE rls_code = @code")
                    mysql.Execute(sb.ToString, cn, val5, 1)

                    sb.Clear()
                    sb.Append("INSERT INTO ts_updates (Ver, Operation, DateTime, Extra) VALUES (@Ver, @Operation, NOW(), @Extra)")
                    ' The API version is stored with Extra = 1, so the build query at the start of
                    ' runUpdate never picks it up.
                    mysql.Execute(sb.ToString, cn, APP.API_GetVersion, "init_API", 1)

                    lista_fields.Clear()
                    lista_fields.Add(New TableField("specialty", ESQLAlterAction.ADD, "VARCHAR(255) NULL AFTER `bank_code`"))
                    mysql.AlterTable(cn, "ts_users", lista_fields.ToArray)

                    Update_ver(cn, 10157, dbVer)
                End If

                If dbVer < 10166 Then
                    Dim lista_fields As New List(Of TableField)
                    ' Adds the hidden column after segments. Build 10157 adds it only when it was
                    ' absent.
                    lista_fields.Add(New TableField("hidden", ESQLAlterAction.ADD, "TINYINT(1) NULL DEFAULT 0 AFTER `segments`;"))
                    mysql.AlterTable(cn, "ts_timetables", lista_fields.ToArray)
                    Update_ver(cn, 10166, dbVer)
                End If

                If dbVer < 10170 Then
                    ' Each device type is inserted only when absent. Entries ordered after the
                    ' target slot are shifted up by one first. For example, orders 10 to 14 become
                    ' 11 to 15, and the new type takes 10. The second insert reuses the same
                    ' placeholder name with the value "M6-XP".
                    If mysql.Scalar("SELECT devType FROM ts_devices_list WHERE devType = 15", cn) Is Nothing Then
                        Dim sb As New Text.StringBuilder
                        sb.Append("UPDATE ts_devices_list SET devOrder = devOrder + 1 WHERE devOrder > 9;")
                        sb.Append("INSERT INTO ts_devices_list VALUES (15, @m4xp, 1, 5010, 'TCP', 10);")
                        mysql.Execute(sb.ToString, cn, "M4-XP")
                    End If
                    If mysql.Scalar("SELECT devType FROM ts_devices_list WHERE devType = 16", cn) Is Nothing Then
                        Dim sb As New Text.StringBuilder
                        sb.Append("UPDATE ts_devices_list SET devOrder = devOrder + 1 WHERE devOrder > 12;")
                        sb.Append("INSERT INTO ts_devices_list VALUES (16, @m4xp, 1, 5010, 'TCP', 13);")
                        mysql.Execute(sb.ToString, cn, "M6-XP")
                    End If
                    Update_ver(cn, 10170, dbVer)
                End If

                If dbVer < 10173 Then
                    ' Indexes idLog on the extra and geolocation record tables.
                    mysql.Execute("CREATE INDEX `idx_ts_records_extra_idLog`  ON `ts_records_extra` (idLog) COMMENT '' ALGORITHM DEFAULT LOCK DEFAULT", cn)
                    mysql.Execute("CREATE Index `idx_ts_records_geoloc_idLog`  ON `ts_records_geoloc` (idLog) COMMENT '' ALGORITHM DEFAULT LOCK DEFAULT", cn)
                    Update_ver(cn, 10173, dbVer)
                End If

                If dbVer < 10188 Then
                    ' Adds an index on rls_user_index and a second per-user flag that defaults to
                    ' 1.
                    mysql.Execute("ALTER TABLE `ts_users_rules`
                            ADD INDEX `USERIDX` (`rls_user_index` ASC),
                            ADD COLUMN `rls_use_dept_abs` TINYINT(1) NULL DEFAULT 1 AFTER `rls_use_dept_plan`;")
                    Update_ver(cn, 10188, dbVer)
                End If

                If dbVer < 10198 Then
                    ' Creates the areas table and gives each device an area id that defaults to 0.
                    Dim sb As New Text.StringBuilder

                    sb.Append("DROP TABLE IF EXISTS `ts_areas`;")
                    sb.Append("CREATE TABLE IF NOT EXISTS `ts_areas` (
                              `tsa_id` INT NOT NULL AUTO_INCREMENT,
                              `tsa_name` VARCHAR(255) NULL,
                              `tsa_parent_id` INT NULL,
                              PRIMARY KEY (`tsa_id`)
                             )
                             ENGINE = InnoDB
                             DEFAULT CHARACTER SET = utf8
                             COLLATE = utf8_general_ci;")
                    sb.Append("ALTER TABLE `ts_devices` Add COLUMN `tsa_id` INT NULL DEFAULT 0 AFTER `masterPC`;")
                    ' This overload takes the connection first and the statement second, the
                    ' reverse of the calls above.
                    mysql.Execute(cn, sb.ToString)

                    sb.Clear()
                    sb.Append("DROP TABLE IF EXISTS `ts_areadev_associations`;")
                    sb.Append("
                        CREATE TABLE IF NOT EXISTS `ts_areadev_associations` (
                          `ada_areadev_id` INT NOT NULL,
                          `ada_areadev_type` INT NOT NULL,
                          `ada_target_id` INT NOT NULL,
                          `ada_target_type` INT NOT NULL,
                          INDEX (`ada_areadev_type` ASC, `ada_areadev_id` ASC))
                          ENGINE = InnoDB
                          DEFAULT CHARACTER SET = utf8
                          COLLATE = utf8_general_ci;
                        ")
                    'Inserisco in principio il dipartimento generale che non posso togliere
                    sb.Append("INSERT INTO `ts_areadev_associations` VALUES (0, @area, 1, @assoc_dept);")
                    ' The two enum values fill @area and @assoc_dept, and the row is tied to
                    ' department 1.
                    mysql.Execute(cn, sb.ToString, AreaTreeObjectType.Area, AssociationType.Department)

                    sb.Clear()
                    sb.Append("DROP TABLE IF EXISTS `ts_devices_users`;")
                    ' Stores one row per device and user number, keyed on both.
                    sb.Append("
                        CREATE TABLE IF NOT EXISTS `ts_devices_users` (
                          `idDevice` INT UNSIGNED NOT NULL,
                          `nUser` INT UNSIGNED NOT NULL,
                          `userHash` VARCHAR(32) NULL,
                          `userBio` VARCHAR(32) NULL,
                          `userHash_log` TEXT NULL,
                          `lastUpdateDate` DATETIME NOT NULL DEFAULT current_timestamp,
                          `lastUpdatePC` VARCHAR(100) NULL,
                          PRIMARY KEY (`idDevice`, `nUser`))
                        ENGINE = InnoDB
                        DEFAULT CHARACTER SET = utf8
                        COLLATE = utf8_general_ci;
                        ")
                    mysql.Execute(sb.ToString, cn)

                    ' SHOW TABLES LIKE returns no row when the old queue table is missing. In that
                    ' case no user is treated as already queued, and nothing is deleted or
                    ' dropped.
                    Dim QueueTableExist = Not common.IsDBNullOrNothing(mysql.Scalar("SHOW TABLES LIKE 'ts_users_queue'", cn))
                    Dim lista_dev = GetDevices(cn, True)
                    ' hasBio is true if any listed device is biometric, and it decides how the
                    ' user list is loaded for all devices.
                    Dim hasBio = lista_dev.Any(Function(d) d.isBiometric)
                    Dim cts_users = QueueAction.GetCTSUserListForQueue(cn, hasBio)
                    For Each d In lista_dev
                        ' Biometric data is loaded for a user only when the device is biometric
                        ' and Iapp.shortcut_PersonalInfo_use is set.
                        Dim carica_anche_bio = d.isBiometric AndAlso Iapp.shortcut_PersonalInfo_use
                        ' Disabled devices are skipped entirely, and their old queue rows are
                        ' removed only when the whole table is dropped below.
                        If d.Enabled Then
                            Dim done_users As New List(Of Integer)
                            If QueueTableExist Then
                                sb.Clear()
                                sb.Append("SELECT idUser FROM ts_users_queue WHERE idDevice = @idDev AND action = @action")
                                ' Users that already have an UpdateUser action queued for this
                                ' device in the old table are recorded here, so they are not
                                ' queued a second time.
                                Dim dt_done = mysql.FillDT(cn, sb.ToString, d.idDevice, QueueActionType.UpdateUser)
                                For Each dr As DataRow In dt_done.Rows
                                    done_users.Add(CInt(dr(0)))
                                Next
                                dt_done.Dispose()
                            End If
                            ' Every other user is queued for this device through
                            ' QueueAction.Update. The device's old queue rows are then deleted.
                            For Each u In cts_users.Values
                                If Not done_users.Contains(u.idUser) Then
                                    If carica_anche_bio Then u.GetBio(cn, False)
                                    QueueAction.Update(cn, u, d.idDevice, False)
                                End If
                            Next
                            If QueueTableExist Then
                                mysql.Execute(cn, "DELETE FROM ts_users_queue WHERE idDevice = @idDev", d.idDevice)
                            End If
                        End If
                    Next
                    If QueueTableExist Then
                        mysql.Execute(cn, "DROP TABLE ts_users_queue")
                    End If

                    sb.Clear()
                    ' The new type takes display slot 14, and entries above 13 move up by one.
                    sb.Append("UPDATE ts_devices_list SET devOrder = devOrder + 1 WHERE devOrder > 13;")
                    sb.Append("INSERT INTO ts_devices_list VALUES (17, @m8p, 1, 4370, 'UDP', 14);")
                    mysql.Execute(sb.ToString, cn, "M8-Pro")

                    Update_ver(cn, 10198, dbVer)
                End If

                If dbVer < 10201 Then
                    mysql.Execute("UPDATE ts_settings SET Val3 = 1 WHERE Cod = 4", cn)
                    Update_ver(cn, 10201, dbVer)
                End If

                If dbVer < 10206 Then
                    ' Existing workcodes keep their Service and showmessages values. The changed
                    ' defaults of 1 apply only to rows inserted afterwards.
                    mysql.Execute("
                            ALTER TABLE `ts_devices` 
                            ADD COLUMN `workcode_mode` INT(11) NOT NULL DEFAULT 0,
                            ADD COLUMN `workcode_value` INT(11) NULL DEFAULT NULL;", cn)
                    mysql.Execute("
                            ALTER TABLE `ts_workcodes` 
                            ADD COLUMN `Workcode_Presence` TINYINT(1) NOT NULL DEFAULT 1 AFTER `Workcode_Service`,
                            CHANGE COLUMN `Workcode_Service` `Workcode_Service` TINYINT(1) NOT NULL DEFAULT 1 ,
                            CHANGE COLUMN `Workcode_showmessages` `Workcode_showmessages` TINYINT(1) NOT NULL DEFAULT 1;", cn)

                    ' Records with logMode 0 get logMode 9 when the snapshot from build 10055 has
                    ' no matching idLog, or when its copy has a null logTime. Such records have no
                    ' copy in that snapshot.
                    mysql.Execute("UPDATE ts_records r LEFT JOIN ts_records_shadow s USING (idLog) SET logMode = 9 WHERE logMode = 0 AND s.logTime IS NULL;", cn)

                    Update_ver(cn, 10206, dbVer)
                End If

                If dbVer < 10210 Then
                    Dim lista_fields As New List(Of TableField)
                    ' Adds weeklyRearrange after maxFlexibility. Build 10157 adds this column only
                    ' when it was absent.
                    lista_fields.Add(New TableField("weeklyRearrange", ESQLAlterAction.ADD, "TINYINT(1) NOT NULL DEFAULT 0 AFTER `maxFlexibility`"))
                    mysql.AlterTable(cn, "ts_timetables", lista_fields.ToArray)
                    Update_ver(cn, 10210, dbVer)
                End If

                If dbVer < 10212 Then
                    mysql.Execute("DROP TABLE IF EXISTS `ts_schedules_ex_cloud`;")
                    ' Holds one row per idEx, with an index on ada_cod.
                    mysql.Execute("CREATE TABLE `ts_schedules_ex_cloud` (
                              `idEx` int(11) NOT NULL,
                              `ada_cod` varchar(45) DEFAULT NULL,
                              `sync_date` datetime DEFAULT CURRENT_TIMESTAMP,
                              PRIMARY KEY (`idEx`),
                              KEY `Cod` (`ada_cod`)
                            )
                            ENGINE=InnoDB DEFAULT CHARSET=utf8
                            COLLATE = utf8_general_ci;", cn)
                    Update_ver(cn, 10212, dbVer)
                End If

                If dbVer < 10222 Then
                    ' MySQL requires an AUTO_INCREMENT column to be a key. The new id column and
                    ' its primary key are therefore added in the same ALTER.
                    mysql.Execute("ALTER TABLE `ts_loginstatus`
                            ADD COLUMN `id_status` INT NOT NULL AUTO_INCREMENT FIRST,
                            Add COLUMN `pc_user` VARCHAR(255) NULL DEFAULT NULL AFTER `profile`,
                            ADD PRIMARY KEY (`id_status`);", cn)
                    Update_ver(cn, 10222, dbVer)
                End If

                If dbVer < 10224 Then
                    mysql.Execute("ALTER TABLE `ts_records_history` ADD INDEX `idLog` (`idLog`);", cn)
                    Update_ver(cn, 10224, dbVer)
                End If

                If dbVer < 10231 Then
                    ' Adds logDevice and an index on idLog, and keeps idLog nullable.
                    mysql.Execute("
                        ALTER TABLE `ts_records_pending` 
                        ADD COLUMN `logDevice` VARCHAR(255) NULL AFTER `logNote`,
                        CHANGE COLUMN `idLog` `idLog` INT(11) NULL ,
                        ADD INDEX `idLog` (`idLog` ASC);", cn)
                    Update_ver(cn, 10231, dbVer)
                End If

                If dbVer < 10237 Then
                    mysql.Execute("ALTER TABLE `ts_profiles` ADD COLUMN `pro_user_num` INT(11) NULL AFTER `pro_parent`;", cn)
                    Update_ver(cn, 10237, dbVer)
                End If

                ' After the steps, the application build itself is recorded when it is higher than
                ' the last schema build. For example, a last block of 10237 with an application
                ' build of 10240 adds a row for 10240. A failure here returns False without going
                ' through the outer logging.
                Try
                    If mysql.Scalar("SELECT Ver FROM ts_updates WHERE Extra = 0 ORDER BY Ver DESC LIMIT 1", cn) < APP.GetVersion(True) Then
                        mysql.Execute("INSERT INTO ts_updates (Ver, Operation, DateTime, Extra) VALUES (@Ver, @Operation, NOW(), @Extra)", cn, APP.GetVersion(True), "update", 0)
                    End If
                Catch ex As Exception
                    Return False
                End Try
            End Using

            Return True
        Catch ex As Exception
            tsglobal.WriteException("runUpdate", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Backticks in the name are doubled, so the whole value is read as one quoted identifier. A
    ''' Nothing name becomes empty. The statement runs without an explicit connection, and the
    ''' function returns whatever mysql.Execute returns.
    ''' </summary>
    Public Function TalvorixDropTables(tableName As String) As Boolean
        Return mysql.Execute($"Drop Table `{If(tableName, "").Replace("`", "``")}`")
    End Function

    ''' <summary>
    ''' This overload has no connection argument. It opens one for this single record and disposes
    ''' it afterwards.
    ''' </summary>
    Public Sub Update_ver(ByVal build As Integer, ByRef old_build As Integer, Optional ByVal update_description As String = "update")
        Using cn = mysql.NewCN
            Update_ver(cn, build, old_build, update_description)
        End Using
    End Sub

    ''' <summary>
    ''' old_build is the caller's counter. Because it is set before the insert runs, later version
    ''' checks in the caller compare against the new build. Every row written here has Extra = 0, so
    ''' it counts in the build query at the start of runUpdate.
    ''' </summary>
    Public Sub Update_ver(ByRef cn As Devart.Data.MySql.MySqlConnection, ByVal build As Integer, ByRef old_build As Integer, Optional ByVal update_description As String = "update")
        old_build = build
        mysql.Execute("INSERT INTO ts_updates (Ver, Operation, DateTime, Extra) VALUES (@Ver, @Operation, NOW(), @Extra)", cn, build, update_description, 0)
    End Sub

    ''' <summary>
    ''' Builds one TS_TimeTable from a row in the old timetable format. The row needs the columns
    ''' that build 10157 drops after the conversion.
    ''' </summary>
    Public Function ConvertOldTimeTables(OldTT As DataRow) As TS_TimeTable
        Dim OldServiceTime = OldTT.Field(Of String)("weekTime")
        Dim OldPauseTime = OldTT.Field(Of String)("weekPause")

        Dim tt As New TS_TimeTable
        With tt
            .id = OldTT("idTime")
            .Name = OldTT("timeName")
            .ShortName = If(common.IsDBNullOrNothing(OldTT("timeShortName")), "", OldTT("timeShortName"))
            ' A flexTime of 1 gives weekly flexibility with a plain Time segment. Any other value
            ' gives a fixed timetable whose segment includes a pause.
            .Flexibility = If(OldTT("flexTime") = 1, TimeFlexibility.Weekly, TimeFlexibility.Fixed)
            Dim TTS As New TS_TimeSegment(SegmentType.TimeWithPause)
            If .Flexibility <> TimeFlexibility.Fixed Then
                TTS = New TS_TimeSegment(SegmentType.Time)
            Else
                TTS = New TS_TimeSegment(SegmentType.TimeWithPause)
            End If
            Dim autopause As Short = OldTT("autoPause")
            ' Pause_PunchRequired is the inverse of what ToBool returns for the old autoPause
            ' value.
            TTS.Pause_PunchRequired = Not autopause.ToBool
            ' The old limits map onto the two alignment windows as follows. Entry: pre from
            ' minOvertime_in, post from maxLateIn. Exit: pre from maxEarlyOut, post from
            ' minOvertime_out.
            TTS.allineamento_in.pre = OldTT("minOvertime_in")
            TTS.allineamento_in.post = OldTT("maxLateIn")
            TTS.allineamento_out.pre = OldTT("maxEarlyOut")
            TTS.allineamento_out.post = OldTT("minOvertime_out")
            For d = 0 To 6
                ' Each day takes 8 characters in weekTime and weekPause: 4 for the start and 4 for
                ' the duration, both whole minutes, since TimeSpan(0, m, 0) takes minutes. Day 0
                ' reads the last block at offset 48, and day d from 1 to 6 reads offset (d-1)*8.
                ' Day 3, for example, reads characters 16 to 23. Both strings therefore need 56
                ' characters.
                Dim i = If(d = 0, 6, d - 1) * 8
                Dim ServiceStart = New TimeSpan(0, OldServiceTime.Substring(i, 4), 0)
                Dim ServiceDuration = New TimeSpan(0, OldServiceTime.Substring(i + 4, 4), 0)
                Dim BreakStart = New TimeSpan(0, OldPauseTime.Substring(i, 4), 0)
                Dim BreakDuration = New TimeSpan(0, OldPauseTime.Substring(i + 4, 4), 0)
                TTS.Days(d).ServiceChunk.StartTime = ServiceStart
                TTS.Days(d).ServiceChunk.Duration = ServiceDuration
                TTS.Days(d).BreakChunk.Duration = BreakDuration
                TTS.Days(d).BreakChunk.StartTime = BreakStart
            Next
            ' A segment that fails Validate is not added. The timetable is still returned and
            ' saved with its name, flexibility and overtime.
            If TTS.Validate Then
                .AddSegment(TTS)
            End If
            ' The overtime values are copied as stored, which is after build 10062 multiplied them
            ' by 60.
            .MaxOvertime_day = OldTT("maxOvertime_day")
            .MaxOvertime_week = OldTT("maxOvertime_week")
        End With
        Return tt

    End Function

    ''' <summary>
    ''' Rebuilds every table of the database (OPTIMIZE TABLE), which compacts its data and index
    ''' files and gives the space of deleted rows back. Opens a connection of its own.
    ''' </summary>
    Public Sub CompressMySql()
        Using cn = mysql.NewCN
            ' DATABASE() limits the list to the schema of this connection, and the TABLE_TYPE
            ' filter leaves views out. An empty schema yields no rows, so no OPTIMIZE runs.
            Dim dt = mysql.FillDT("SELECT TABLE_NAME FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_TYPE = 'BASE TABLE'", cn)
            For Each dr As DataRow In dt.Rows
                ' OPTIMIZE reports its outcome as a result set, which is read and dropped.
                mysql.FillDT($"OPTIMIZE TABLE `{dr(0).ToString.Replace("`", "``")}`", cn)
            Next
        End Using
    End Sub

End Module
