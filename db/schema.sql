-- Base schema of a new installation: the tables and columns the code uses, in their layout before
-- the numbered blocks of 003_telvetix/src/mdlUpdates.vb. TS_Database.dbUpdate (mdlUpdates.runUpdate)
-- then creates and alters the rest. ts_updates starts empty: runUpdate reads version 0, seeds
-- ts_devices_list (types 1-10) and ts_settings (Cod 1-3), stamps 10000 and runs every block after it.
-- Left out on purpose because a block creates or changes them: the ts_users columns cf, code,
-- company_code, tax_code, bank_code, specialty, dAssunzione; ts_devices serial, tsa_id, workcode_*;
-- ts_timetables timeShortName, maxFlexibility, segments, hidden, weeklyRearrange; ts_devices_list
-- defaults and devOrder (and its unique index); the key of ts_schedules_ex_list and of ts_loginstatus;
-- the idLog indexes of ts_records_history and ts_records_extra.

CREATE TABLE `ts_updates` (
  `Ver` INT NOT NULL,
  `Operation` VARCHAR(100) NULL,
  `DateTime` DATETIME NULL,
  `Extra` INT NOT NULL DEFAULT 0
) ENGINE = InnoDB DEFAULT CHARACTER SET = utf8 COLLATE = utf8_general_ci;

-- 10139 widens Val1-Val8 to TEXT and renames Val9 to ValData.
CREATE TABLE `ts_settings` (
  `Cod` INT NOT NULL,
  `Desc` VARCHAR(100) NULL,
  `Val1` VARCHAR(255) NULL,
  `Val2` VARCHAR(255) NULL,
  `Val3` VARCHAR(255) NULL,
  `Val4` VARCHAR(255) NULL,
  `Val5` VARCHAR(255) NULL,
  `Val6` VARCHAR(255) NULL,
  `Val7` VARCHAR(255) NULL,
  `Val8` VARCHAR(255) NULL,
  `Val9` TEXT NULL,
  PRIMARY KEY (`Cod`)
) ENGINE = InnoDB DEFAULT CHARACTER SET = utf8 COLLATE = utf8_general_ci;

-- Two columns only: the seeds insert positional (devType, devTypeName) pairs.
CREATE TABLE `ts_devices_list` (
  `devType` INT NOT NULL,
  `devTypeName` VARCHAR(45) NULL
) ENGINE = InnoDB DEFAULT CHARACTER SET = utf8 COLLATE = utf8_general_ci;

CREATE TABLE `ts_devices` (
  `idDevice` INT NOT NULL AUTO_INCREMENT,
  `devNum` INT NOT NULL DEFAULT 0,
  `devName` VARCHAR(100) NULL,
  `devType` INT NOT NULL DEFAULT 0,
  `devKey` VARCHAR(45) NULL,
  `connType` INT NOT NULL DEFAULT 0,
  `addr` VARCHAR(255) NULL,
  `port` INT NOT NULL DEFAULT 0,
  `COM_port` INT NOT NULL DEFAULT 0,
  `COM_baudrate` INT NOT NULL DEFAULT 0,
  `workMode` INT NOT NULL DEFAULT 0,
  `masterPC` VARCHAR(255) NULL,
  `Enabled` TINYINT(1) NOT NULL DEFAULT 1,
  PRIMARY KEY (`idDevice`)
) ENGINE = InnoDB DEFAULT CHARACTER SET = utf8 COLLATE = utf8_general_ci;

-- One row while a PC holds a terminal (TS_Device.CheckQueue/StartQueue).
CREATE TABLE `ts_devices_queue` (
  `idDevice` INT NOT NULL,
  `source` VARCHAR(255) NULL,
  `action` VARCHAR(255) NULL,
  `time` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (`idDevice`)
) ENGINE = InnoDB DEFAULT CHARACTER SET = utf8 COLLATE = utf8_general_ci;

CREATE TABLE `ts_depts` (
  `IdDept` INT NOT NULL AUTO_INCREMENT,
  `DeptName` VARCHAR(255) NULL,
  `IdUpDept` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`IdDept`)
) ENGINE = InnoDB DEFAULT CHARACTER SET = utf8 COLLATE = utf8_general_ci;

-- Department 1 is the root of every tree (CDepartmentTree.FillTree, FillDepartmentsUp).
INSERT INTO `ts_depts` (`IdDept`, `DeptName`, `IdUpDept`) VALUES (1, 'General', 0);

-- id is the database id, idUser the user number the terminals and ts_records use.
CREATE TABLE `ts_users` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `idUser` INT NOT NULL,
  `Username` VARCHAR(100) NULL,
  `Name_Last` VARCHAR(100) NULL,
  `Name_First` VARCHAR(100) NULL,
  `Card` VARCHAR(45) NULL,
  `Pwd` VARCHAR(45) NULL,
  `idDept` INT NOT NULL DEFAULT 1,
  `isAdmin` TINYINT(1) NOT NULL DEFAULT 0,
  `tzGroup` INT NOT NULL DEFAULT 0,
  `Sex` VARCHAR(10) NULL,
  `Nation` VARCHAR(100) NULL,
  `Tel1` VARCHAR(45) NULL,
  `Tel2` VARCHAR(45) NULL,
  `Email` VARCHAR(255) NULL,
  `bDay` DATETIME NULL,
  `creationDate` DATETIME NULL DEFAULT CURRENT_TIMESTAMP,
  `Enabled` TINYINT(1) NOT NULL DEFAULT 1,
  `Pict` LONGBLOB NULL,
  PRIMARY KEY (`id`),
  KEY `idx_ts_users_idUser` (`idUser`)
) ENGINE = InnoDB DEFAULT CHARACTER SET = utf8 COLLATE = utf8_general_ci;

-- Keyed by user number; bioType is telvetix.bioType.
CREATE TABLE `ts_users_bio` (
  `idUser` INT NOT NULL,
  `bioType` INT NOT NULL,
  `bioIndex` INT NOT NULL,
  `nData1` INT NULL,
  `sData1` LONGTEXT NULL,
  `nData2` INT NULL,
  `sData2` LONGTEXT NULL,
  PRIMARY KEY (`idUser`, `bioType`, `bioIndex`)
) ENGINE = InnoDB DEFAULT CHARACTER SET = utf8 COLLATE = utf8_general_ci;

CREATE TABLE `ts_records` (
  `idLog` INT NOT NULL AUTO_INCREMENT,
  `idUser` INT NOT NULL,
  `logTime` DATETIME NOT NULL,
  `logAction` INT NOT NULL DEFAULT 0,
  `logCode` INT NOT NULL DEFAULT 0,
  `logMode` INT NOT NULL DEFAULT 0,
  `deviceNum` INT NULL DEFAULT 0,
  `valid` TINYINT(1) NOT NULL DEFAULT 1,
  PRIMARY KEY (`idLog`),
  KEY `idx_ts_records_user_time` (`idUser`, `logTime`)
) ENGINE = InnoDB DEFAULT CHARACTER SET = utf8 COLLATE = utf8_general_ci;

-- The previous state of an edited record. 10101 makes editBy INT NOT NULL DEFAULT 0.
CREATE TABLE `ts_records_history` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `idLog` INT NOT NULL,
  `idUser` INT NULL,
  `logTime` DATETIME NULL,
  `logAction` INT NULL,
  `logCode` INT NULL,
  `logMode` INT NULL,
  `deviceNum` INT NULL,
  `valid` TINYINT(1) NULL,
  `editBy` INT NULL,
  PRIMARY KEY (`id`)
) ENGINE = InnoDB DEFAULT CHARACTER SET = utf8 COLLATE = utf8_general_ci;

CREATE TABLE `ts_records_extra` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `idLog` INT NOT NULL,
  `logNote` TEXT NULL,
  `showNote` TINYINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (`id`)
) ENGINE = InnoDB DEFAULT CHARACTER SET = utf8 COLLATE = utf8_general_ci;

-- TypeDeptUser: 0 department, 1 user. 10157 drops color.
CREATE TABLE `ts_schedules` (
  `IdPlan` INT NOT NULL AUTO_INCREMENT,
  `IdDeptUser` INT NOT NULL,
  `TypeDeptUser` INT NOT NULL,
  `IdTime` INT NOT NULL DEFAULT 0,
  `StartDate` DATETIME NULL,
  `EndDate` DATETIME NULL,
  `Priority` INT NOT NULL DEFAULT 0,
  `Set1` VARCHAR(45) NULL,
  `Set2` VARCHAR(255) NULL,
  `color` INT NULL,
  PRIMARY KEY (`IdPlan`)
) ENGINE = InnoDB DEFAULT CHARACTER SET = utf8 COLLATE = utf8_general_ci;

-- Absences. exLen_time is in minutes after 10019 (-1 means the whole day).
CREATE TABLE `ts_schedules_ex` (
  `IdEx` INT NOT NULL AUTO_INCREMENT,
  `idDeptUser` INT NOT NULL,
  `TypeDeptUser` INT NOT NULL,
  `DayStart` DATETIME NOT NULL,
  `exLen_days` INT NOT NULL DEFAULT 1,
  `exLen_time` INT NOT NULL DEFAULT 0,
  `exWhy` VARCHAR(255) NOT NULL DEFAULT '',
  `exCode` VARCHAR(45) NOT NULL DEFAULT '',
  PRIMARY KEY (`IdEx`)
) ENGINE = InnoDB DEFAULT CHARACTER SET = utf8 COLLATE = utf8_general_ci;

-- No key yet: 10003 makes ID auto-increment and adds the primary key.
CREATE TABLE `ts_schedules_ex_list` (
  `ID` INT(11) NOT NULL,
  `exWhy` VARCHAR(255) NULL,
  `exCode` VARCHAR(45) NULL
) ENGINE = InnoDB DEFAULT CHARACTER SET = utf8 COLLATE = utf8_general_ci;

-- Old timetable layout, converted by 10157 (ConvertOldTimeTables): weekTime and weekPause hold seven
-- 8-digit slots (start minutes, duration minutes), Monday first. 10062 turns the overtime limits
-- from hours into INT minutes; 10157 makes flexTime INT and drops the old columns.
CREATE TABLE `ts_timetables` (
  `idTime` INT NOT NULL AUTO_INCREMENT,
  `timeName` VARCHAR(100) NULL,
  `flexTime` TINYINT(1) NULL DEFAULT 0,
  `weekTime` VARCHAR(56) NULL,
  `weekPause` VARCHAR(56) NULL,
  `autoPause` TINYINT(1) NULL DEFAULT 0,
  `maxLateIn` INT NULL DEFAULT 0,
  `maxEarlyOut` INT NULL DEFAULT 0,
  `minOvertime_in` INT NULL DEFAULT 0,
  `minOvertime_out` INT NULL DEFAULT 0,
  `roundOvertime` INT NULL DEFAULT 0,
  `maxOvertime_day` DOUBLE NULL DEFAULT 0,
  `maxOvertime_week` DOUBLE NULL DEFAULT 0,
  PRIMARY KEY (`idTime`)
) ENGINE = InnoDB DEFAULT CHARACTER SET = utf8 COLLATE = utf8_general_ci;

-- 10222 adds id_status (first, primary key) and pc_user after profile.
CREATE TABLE `ts_loginstatus` (
  `profile` VARCHAR(255) NULL
) ENGINE = InnoDB DEFAULT CHARACTER SET = utf8 COLLATE = utf8_general_ci;
