-- TALRENO Workforce database schema. Database.Initialize runs this whole script on every start,
-- so every statement is idempotent. Columns that Initialize later adds with EnsureColumn are
-- declared here with the same definitions, so a new database is complete from the start.

CREATE TABLE IF NOT EXISTS AppSettings(Key TEXT PRIMARY KEY, Value TEXT NOT NULL);

CREATE TABLE IF NOT EXISTS Employees(
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    DSN TEXT NOT NULL COLLATE NOCASE,
    FirstName TEXT NOT NULL,
    LastName TEXT NOT NULL,
    Title TEXT NOT NULL DEFAULT '',
    Division TEXT NOT NULL DEFAULT '',
    HireDate TEXT NULL,
    Email TEXT NOT NULL DEFAULT '',
    SupervisorEmployeeId INTEGER NULL REFERENCES Employees(Id),
    Active INTEGER NOT NULL DEFAULT 1 CHECK(Active IN (0,1)),
    CreatedUtc TEXT NOT NULL,
    UpdatedUtc TEXT NOT NULL,
    UnitNumber TEXT NOT NULL DEFAULT '' CHECK(length(UnitNumber)<=30),
    Squad TEXT NOT NULL DEFAULT '' COLLATE NOCASE CHECK(length(Squad)<=100),
    TerminatedOn TEXT NOT NULL DEFAULT '',
    TerminationReason TEXT NOT NULL DEFAULT '');
-- A badge may be reused once its former holder is inactive.
CREATE UNIQUE INDEX IF NOT EXISTS IX_Employees_ActiveDSN ON Employees(DSN COLLATE NOCASE) WHERE Active=1;

CREATE TABLE IF NOT EXISTS Users(
    Id INTEGER PRIMARY KEY,
    EmployeeId INTEGER NULL REFERENCES Employees(Id),
    Username TEXT NOT NULL COLLATE NOCASE UNIQUE,
    DisplayName TEXT NOT NULL DEFAULT '',
    PasswordSalt TEXT NOT NULL,
    PasswordHash TEXT NOT NULL,
    Role TEXT NOT NULL,
    Active INTEGER NOT NULL DEFAULT 1,
    MustChangePassword INTEGER NOT NULL DEFAULT 0,
    FailedLogins INTEGER NOT NULL DEFAULT 0,
    LockedUntilUtc TEXT NULL,
    LastLoginUtc TEXT NULL,
    CreatedUtc TEXT NOT NULL,
    PendingWelcome INTEGER NOT NULL DEFAULT 0 CHECK(PendingWelcome IN (0,1)));

CREATE TABLE IF NOT EXISTS AuditLog(
    Id INTEGER PRIMARY KEY,
    ActorUserId INTEGER NULL REFERENCES Users(Id),
    Action TEXT NOT NULL,
    EntityType TEXT NOT NULL,
    EntityId TEXT NOT NULL,
    Detail TEXT NOT NULL,
    BeforeValue TEXT NOT NULL DEFAULT '',
    AfterValue TEXT NOT NULL DEFAULT '',
    OccurredUtc TEXT NOT NULL);

CREATE TABLE IF NOT EXISTS AccountSignatures(
    UserId INTEGER PRIMARY KEY REFERENCES Users(Id),
    Png BLOB NOT NULL,
    UpdatedBy INTEGER NOT NULL REFERENCES Users(Id),
    UpdatedUtc TEXT NOT NULL);

-- RecordId points at a timesheet, leave request, task or onboarding row, so it has no key.
CREATE TABLE IF NOT EXISTS FormSignatures(
    Id INTEGER PRIMARY KEY,
    FormKind TEXT NOT NULL,
    RecordId INTEGER NOT NULL,
    Stage TEXT NOT NULL,
    ActorId INTEGER NOT NULL REFERENCES Users(Id),
    ActorRole TEXT NOT NULL,
    ActorName TEXT NOT NULL,
    SignedUtc TEXT NOT NULL,
    Png BLOB NULL,
    Active INTEGER NOT NULL DEFAULT 1);

-- Pay periods, timesheets and time entries.
CREATE TABLE IF NOT EXISTS PayPeriods(
    Id INTEGER PRIMARY KEY,
    Name TEXT NOT NULL,
    StartDate TEXT NOT NULL,
    EndDate TEXT NOT NULL,
    SplitDays INTEGER NOT NULL DEFAULT 14,
    OTThreshold REAL NOT NULL DEFAULT 80,
    PersonalDayHours REAL NOT NULL DEFAULT 8,
    UNIQUE(StartDate,EndDate));

CREATE TABLE IF NOT EXISTS Timesheets(
    Id INTEGER PRIMARY KEY,
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    PeriodId INTEGER NOT NULL REFERENCES PayPeriods(Id),
    PositionTitle TEXT NOT NULL DEFAULT '',
    ScheduledFirst REAL NOT NULL DEFAULT 0,
    ScheduledSecond REAL NOT NULL DEFAULT 0,
    Status TEXT NOT NULL DEFAULT 'Draft',
    Revision INTEGER NOT NULL DEFAULT 0,
    SubmittedBy INTEGER NULL REFERENCES Users(Id),
    SubmittedUtc TEXT NULL,
    SupervisorBy INTEGER NULL,
    SupervisorUtc TEXT NULL,
    CommandBy INTEGER NULL,
    CommandUtc TEXT NULL,
    PayrollBy INTEGER NULL,
    PayrollUtc TEXT NULL,
    RejectedBy INTEGER NULL,
    RejectionReason TEXT NULL,
    ApprovedThrough TEXT NOT NULL DEFAULT '',
    UNIQUE(EmployeeId,PeriodId));

CREATE TABLE IF NOT EXISTS TimeEntries(
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    TimesheetId INTEGER NOT NULL REFERENCES Timesheets(Id) ON DELETE CASCADE,
    WorkDate TEXT NOT NULL,
    IsOff INTEGER NOT NULL DEFAULT 0,
    In1 TEXT NOT NULL DEFAULT '',
    Out1 TEXT NOT NULL DEFAULT '',
    In2 TEXT NOT NULL DEFAULT '',
    Out2 TEXT NOT NULL DEFAULT '',
    ManualTotal REAL NULL,
    SourceTotal REAL NULL,
    WorkedHours REAL NOT NULL DEFAULT 0,
    Vacation REAL NOT NULL DEFAULT 0,
    Holiday REAL NOT NULL DEFAULT 0,
    Sick REAL NOT NULL DEFAULT 0,
    Personal REAL NOT NULL DEFAULT 0,
    Corps REAL NOT NULL DEFAULT 0,
    Bereavement REAL NOT NULL DEFAULT 0,
    OtherHours REAL NOT NULL DEFAULT 0,
    OTLogged INTEGER NOT NULL DEFAULT 0,
    Reason TEXT NOT NULL DEFAULT '',
    LegacyExtra TEXT NOT NULL DEFAULT '',
    RestMode TEXT NOT NULL DEFAULT 'Manual' CHECK(RestMode IN ('Auto','Manual')),
    Comp REAL NOT NULL DEFAULT 0,
    ActualShiftHours REAL CHECK(ActualShiftHours IS NULL OR (ActualShiftHours>=0 AND ActualShiftHours<=24)),
    OTStart TEXT NOT NULL DEFAULT '',
    OTEnd TEXT NOT NULL DEFAULT '',
    MilitaryLeave REAL NOT NULL DEFAULT 0 CHECK(MilitaryLeave>=0 AND MilitaryLeave<=24),
    UNIQUE(TimesheetId,WorkDate));

CREATE TABLE IF NOT EXISTS EmployeeClockEntries(
    Id INTEGER PRIMARY KEY,
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    InUtc TEXT NOT NULL,
    OutUtc TEXT NULL,
    Reason TEXT NOT NULL DEFAULT '',
    Revision INTEGER NOT NULL DEFAULT 0,
    UpdatedBy INTEGER NOT NULL REFERENCES Users(Id),
    UpdatedUtc TEXT NOT NULL);

CREATE TABLE IF NOT EXISTS PayHistory(
    Id INTEGER PRIMARY KEY,
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    EffectiveDate TEXT NOT NULL,
    PayType TEXT NOT NULL,
    Amount REAL NOT NULL,
    Reason TEXT NOT NULL,
    RecordedBy INTEGER NOT NULL REFERENCES Users(Id),
    RecordedUtc TEXT NOT NULL);

-- Leave balances and scheduled credits or uses.
CREATE TABLE IF NOT EXISTS LeaveOpening(
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    Category TEXT NOT NULL,
    AsOfDate TEXT NOT NULL,
    OpeningHours REAL NOT NULL,
    Note TEXT NOT NULL DEFAULT '',
    PRIMARY KEY(EmployeeId,Category));

CREATE TABLE IF NOT EXISTS LeaveTransactions(
    Id INTEGER PRIMARY KEY,
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    Category TEXT NOT NULL,
    EffectiveDate TEXT NOT NULL,
    HoursDelta REAL NOT NULL,
    SourceType TEXT NOT NULL,
    SourceId TEXT NOT NULL,
    Note TEXT NOT NULL DEFAULT '',
    CreatedBy INTEGER NULL REFERENCES Users(Id),
    CreatedUtc TEXT NOT NULL,
    VoidedUtc TEXT NOT NULL DEFAULT '',
    VoidReason TEXT NOT NULL DEFAULT '',
    VoidedBy INTEGER REFERENCES Users(Id),
    UNIQUE(SourceType,SourceId,Category));

CREATE TABLE IF NOT EXISTS ScheduledLeave(
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    Category TEXT NOT NULL,
    EffectiveDate TEXT NOT NULL,
    Hours REAL NOT NULL,
    Action TEXT NOT NULL,
    Reason TEXT NOT NULL,
    Status TEXT NOT NULL DEFAULT 'Scheduled',
    CreatedBy INTEGER NOT NULL REFERENCES Users(Id),
    CreatedUtc TEXT NOT NULL,
    AppliedUtc TEXT NULL);

CREATE TABLE IF NOT EXISTS WorkforceLeaveRequests(
    Id INTEGER PRIMARY KEY,
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    Category TEXT NOT NULL,
    StartDate TEXT NOT NULL,
    EndDate TEXT NOT NULL,
    HoursPerDay REAL NOT NULL,
    Note TEXT NOT NULL,
    RequestedBy INTEGER NOT NULL REFERENCES Users(Id),
    RequestedUtc TEXT NOT NULL,
    Status TEXT NOT NULL DEFAULT 'Pending',
    ReviewedBy INTEGER NULL REFERENCES Users(Id),
    ReviewedUtc TEXT NULL,
    ReviewNote TEXT NOT NULL DEFAULT '',
    PayKind TEXT NOT NULL DEFAULT 'Paid' CHECK(PayKind IN ('Paid','Unpaid')),
    ReasonLabel TEXT NOT NULL DEFAULT '');

CREATE TABLE IF NOT EXISTS WorkforceLeaveLinks(
    RequestId INTEGER NOT NULL REFERENCES WorkforceLeaveRequests(Id),
    ScheduleId INTEGER NOT NULL REFERENCES ScheduledLeave(Id),
    PRIMARY KEY(RequestId,ScheduleId));

CREATE TABLE IF NOT EXISTS WorkforceUnpaidDays(
    RequestId INTEGER NOT NULL REFERENCES WorkforceLeaveRequests(Id),
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    Day TEXT NOT NULL,
    Category TEXT NOT NULL,
    PRIMARY KEY(RequestId,Day));

-- Schedule: working and published shifts, day statuses, open shifts, events.
CREATE TABLE IF NOT EXISTS WorkforceShifts(
    Id INTEGER PRIMARY KEY,
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    StartAt TEXT NOT NULL,
    EndAt TEXT NOT NULL,
    Label TEXT NOT NULL,
    Status TEXT NOT NULL DEFAULT 'Draft',
    UpdatedBy INTEGER NOT NULL REFERENCES Users(Id),
    UpdatedUtc TEXT NOT NULL,
    Notes TEXT NOT NULL DEFAULT '',
    ColorKey TEXT NOT NULL DEFAULT 'Auto');

-- Rows keep the Id of their working shift and outlive it until the next publish.
CREATE TABLE IF NOT EXISTS WorkforcePublishedShifts(
    Id INTEGER PRIMARY KEY,
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    StartAt TEXT NOT NULL,
    EndAt TEXT NOT NULL,
    Label TEXT NOT NULL,
    Notes TEXT NOT NULL DEFAULT '',
    ColorKey TEXT NOT NULL DEFAULT 'Auto',
    Status TEXT NOT NULL DEFAULT 'Published',
    UpdatedBy INTEGER NOT NULL REFERENCES Users(Id),
    UpdatedUtc TEXT NOT NULL);

CREATE TABLE IF NOT EXISTS WorkforcePublishedDays(
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    Day TEXT NOT NULL,
    PublishedBy INTEGER NOT NULL REFERENCES Users(Id),
    PublishedUtc TEXT NOT NULL,
    PRIMARY KEY(EmployeeId,Day));

CREATE TABLE IF NOT EXISTS WorkforceDayStatuses(
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    Day TEXT NOT NULL,
    Category TEXT NOT NULL CHECK(length(trim(Category)) BETWEEN 1 AND 40),
    UpdatedBy INTEGER NOT NULL REFERENCES Users(Id),
    UpdatedUtc TEXT NOT NULL,
    PRIMARY KEY(EmployeeId,Day));

-- AssignedShiftId names a WorkforceShifts row; the code clears it before a shift is deleted.
CREATE TABLE IF NOT EXISTS WorkforceOpenShifts(
    Id INTEGER PRIMARY KEY,
    StartAt TEXT NOT NULL,
    EndAt TEXT NOT NULL,
    Label TEXT NOT NULL,
    Division TEXT NOT NULL DEFAULT '',
    Notes TEXT NOT NULL DEFAULT '',
    ColorKey TEXT NOT NULL DEFAULT 'Auto',
    Status TEXT NOT NULL DEFAULT 'Draft',
    AssignedShiftId INTEGER NULL,
    UpdatedBy INTEGER NOT NULL REFERENCES Users(Id),
    UpdatedUtc TEXT NOT NULL);

CREATE TABLE IF NOT EXISTS WorkforceEvents(
    Id INTEGER PRIMARY KEY,
    Day TEXT NOT NULL,
    Title TEXT NOT NULL,
    Notes TEXT NOT NULL DEFAULT '',
    Cancelled INTEGER NOT NULL DEFAULT 0,
    UpdatedBy INTEGER NOT NULL REFERENCES Users(Id),
    UpdatedUtc TEXT NOT NULL,
    ColorHex TEXT NOT NULL DEFAULT '#EBDCF9');

CREATE TABLE IF NOT EXISTS WorkforceTemporarySquads(
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    PeriodStart TEXT NOT NULL,
    DraftSquad TEXT NOT NULL DEFAULT '',
    PublishedSquad TEXT NOT NULL DEFAULT '',
    Reason TEXT NOT NULL DEFAULT '',
    UpdatedBy INTEGER NOT NULL REFERENCES Users(Id),
    UpdatedUtc TEXT NOT NULL,
    PRIMARY KEY(EmployeeId,PeriodStart));

CREATE TABLE IF NOT EXISTS VacantRosterSlots(
    Id INTEGER PRIMARY KEY,
    DSN TEXT NOT NULL COLLATE NOCASE,
    Division TEXT NOT NULL,
    Squad TEXT NOT NULL DEFAULT '',
    SupervisorEmployeeId INTEGER NULL REFERENCES Employees(Id),
    OpenedOn TEXT NOT NULL,
    ClosedOn TEXT NOT NULL DEFAULT '',
    FormerEmployeeId INTEGER NULL REFERENCES Employees(Id),
    FilledEmployeeId INTEGER NULL REFERENCES Employees(Id),
    CreatedBy INTEGER NOT NULL REFERENCES Users(Id));
-- One open slot per badge.
CREATE UNIQUE INDEX IF NOT EXISTS IX_VacantRosterSlots_OpenDSN ON VacantRosterSlots(DSN COLLATE NOCASE) WHERE ClosedOn='';

-- Days on which no shift may be planned: approved leave, unpaid leave and all-day statuses.
-- Database.Initialize keeps the same text.
CREATE VIEW IF NOT EXISTS WorkforceBlockedDays AS SELECT EmployeeId,EffectiveDate Day,Category FROM ScheduledLeave WHERE Action='Use' AND Status IN ('Scheduled','Applied') UNION ALL SELECT EmployeeId,Day,Category FROM WorkforceUnpaidDays UNION ALL SELECT EmployeeId,Day,Category FROM WorkforceDayStatuses;

-- Saving, copying or assigning a shift relies on these guards: an employee's working shifts may
-- not overlap, and no shift may start on a blocked day.
CREATE TRIGGER IF NOT EXISTS TR_WorkforceShiftOverlapInsert BEFORE INSERT ON WorkforceShifts
WHEN EXISTS(SELECT 1 FROM WorkforceShifts x WHERE x.EmployeeId=NEW.EmployeeId AND x.StartAt<NEW.EndAt AND x.EndAt>NEW.StartAt)
BEGIN SELECT RAISE(ABORT,'This shift overlaps another shift of the employee.'); END;
CREATE TRIGGER IF NOT EXISTS TR_WorkforceShiftOverlapUpdate BEFORE UPDATE OF EmployeeId,StartAt,EndAt ON WorkforceShifts
WHEN EXISTS(SELECT 1 FROM WorkforceShifts x WHERE x.Id<>NEW.Id AND x.EmployeeId=NEW.EmployeeId AND x.StartAt<NEW.EndAt AND x.EndAt>NEW.StartAt)
BEGIN SELECT RAISE(ABORT,'This shift overlaps another shift of the employee.'); END;
CREATE TRIGGER IF NOT EXISTS TR_WorkforceShiftBlockedInsert BEFORE INSERT ON WorkforceShifts
WHEN EXISTS(SELECT 1 FROM WorkforceBlockedDays b WHERE b.EmployeeId=NEW.EmployeeId AND b.Day=substr(NEW.StartAt,1,10))
BEGIN SELECT RAISE(ABORT,'Approved leave or an all-day status blocks this date.'); END;
CREATE TRIGGER IF NOT EXISTS TR_WorkforceShiftBlockedUpdate BEFORE UPDATE OF EmployeeId,StartAt,EndAt ON WorkforceShifts
WHEN EXISTS(SELECT 1 FROM WorkforceBlockedDays b WHERE b.EmployeeId=NEW.EmployeeId AND b.Day=substr(NEW.StartAt,1,10))
BEGIN SELECT RAISE(ABORT,'Approved leave or an all-day status blocks this date.'); END;

-- Lookup lists (Data/lookup-v4.sql upgrades an older table).
CREATE TABLE IF NOT EXISTS LookupOptions(
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    ListName TEXT NOT NULL CHECK(ListName IN ('Timesheet note','Leave hours','Rank / title','Division','Shift template','All-day status')),
    Value TEXT NOT NULL COLLATE NOCASE,
    Active INTEGER NOT NULL DEFAULT 1 CHECK(Active IN (0,1)),
    UNIQUE(ListName,Value));

-- Internal mail and notifications.
CREATE TABLE IF NOT EXISTS InternalMessages(
    Id INTEGER PRIMARY KEY,
    SenderId INTEGER NOT NULL REFERENCES Users(Id),
    RecipientId INTEGER NOT NULL REFERENCES Users(Id),
    Subject TEXT NOT NULL,
    Body TEXT NOT NULL,
    SentUtc TEXT NOT NULL,
    ReadUtc TEXT NOT NULL DEFAULT '');

CREATE TABLE IF NOT EXISTS MailboxState(
    UserId INTEGER NOT NULL REFERENCES Users(Id),
    MessageId INTEGER NOT NULL REFERENCES InternalMessages(Id),
    Starred INTEGER NOT NULL DEFAULT 0,
    Folder TEXT NOT NULL DEFAULT 'Active',
    PRIMARY KEY(UserId,MessageId));

CREATE TABLE IF NOT EXISTS MailDrafts(
    UserId INTEGER PRIMARY KEY REFERENCES Users(Id),
    RecipientId INTEGER NOT NULL REFERENCES Users(Id),
    Subject TEXT NOT NULL,
    Body TEXT NOT NULL);

CREATE TABLE IF NOT EXISTS UserNotifications(
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    UserId INTEGER NOT NULL REFERENCES Users(Id),
    Kind TEXT NOT NULL,
    Title TEXT NOT NULL,
    Body TEXT NOT NULL,
    CreatedUtc TEXT NOT NULL,
    ReadUtc TEXT NOT NULL DEFAULT '');

CREATE TABLE IF NOT EXISTS NotificationPreferences(
    UserId INTEGER NOT NULL REFERENCES Users(Id),
    Kind TEXT NOT NULL,
    Inbox INTEGER NOT NULL DEFAULT 1,
    Email INTEGER NOT NULL DEFAULT 1,
    PRIMARY KEY(UserId,Kind));

CREATE TABLE IF NOT EXISTS NotificationTiming(
    UserId INTEGER PRIMARY KEY REFERENCES Users(Id),
    DelayMinutes INTEGER NOT NULL);

-- Schedule and notification e-mail outbox, drained by ScheduleMail.DeliverOne.
CREATE TABLE IF NOT EXISTS ScheduleMailOutbox(
    Id INTEGER PRIMARY KEY,
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    PeriodStart TEXT NOT NULL DEFAULT '',
    PeriodEnd TEXT NOT NULL DEFAULT '',
    Recipient TEXT NOT NULL,
    Subject TEXT NOT NULL,
    Body TEXT NOT NULL,
    SnapshotKey TEXT NOT NULL,
    Status TEXT NOT NULL,
    Detail TEXT NOT NULL DEFAULT '',
    CreatedUtc TEXT NOT NULL,
    UpdatedUtc TEXT NOT NULL);

CREATE TABLE IF NOT EXISTS ScheduleMailSnapshots(
    OutboxId INTEGER PRIMARY KEY REFERENCES ScheduleMailOutbox(Id) ON DELETE CASCADE,
    Payload TEXT NOT NULL);

CREATE TABLE IF NOT EXISTS ScheduleRefreshQueue(
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    PeriodStart TEXT NOT NULL,
    PeriodEnd TEXT NOT NULL,
    PRIMARY KEY(EmployeeId,PeriodStart));

-- A notification to a user whose employee record has a work e-mail is also queued for e-mail;
-- DeliverOne applies the user's preferences and delay.
CREATE TRIGGER IF NOT EXISTS TR_NotificationMail AFTER INSERT ON UserNotifications
BEGIN
    INSERT INTO ScheduleMailOutbox(EmployeeId,Recipient,Subject,Body,SnapshotKey,Status,CreatedUtc,UpdatedUtc)
    SELECT e.Id,trim(e.Email),'TALRENO Workforce - ' || NEW.Title,NEW.Body,'notice:' || NEW.Id,'Pending',NEW.CreatedUtc,NEW.CreatedUtc
    FROM Users u JOIN Employees e ON e.Id=u.EmployeeId
    WHERE u.Id=NEW.UserId AND u.Active=1 AND e.Active=1 AND trim(e.Email)<>'';
END;

-- A published shift removed outside a publish (approved leave) queues a fresh roster e-mail for
-- its pay period.
CREATE TRIGGER IF NOT EXISTS TR_PublishedShiftRefresh AFTER DELETE ON WorkforcePublishedShifts
BEGIN
    INSERT OR IGNORE INTO ScheduleRefreshQueue(EmployeeId,PeriodStart,PeriodEnd)
    SELECT OLD.EmployeeId,p.StartDate,p.EndDate FROM PayPeriods p
    WHERE substr(OLD.StartAt,1,10) BETWEEN p.StartDate AND p.EndDate;
END;

-- Operations Center.
CREATE TABLE IF NOT EXISTS OperationsTasks(
    Id INTEGER PRIMARY KEY,
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    Category TEXT NOT NULL,
    Title TEXT NOT NULL,
    Instructions TEXT NOT NULL DEFAULT '',
    DueDate TEXT NOT NULL,
    Priority TEXT NOT NULL,
    Status TEXT NOT NULL DEFAULT 'Assigned',
    Revision INTEGER NOT NULL DEFAULT 0,
    CreatedBy INTEGER NOT NULL REFERENCES Users(Id),
    CreatedUtc TEXT NOT NULL,
    UpdatedUtc TEXT NOT NULL,
    AssignedSupervisorId INTEGER REFERENCES Users(Id));

CREATE TABLE IF NOT EXISTS OperationsActivity(
    Id INTEGER PRIMARY KEY,
    TaskId INTEGER NOT NULL REFERENCES OperationsTasks(Id),
    ActorId INTEGER NOT NULL REFERENCES Users(Id),
    Action TEXT NOT NULL,
    Note TEXT NOT NULL,
    OccurredUtc TEXT NOT NULL);

CREATE TABLE IF NOT EXISTS OperationsForms(
    Id INTEGER PRIMARY KEY,
    Name TEXT NOT NULL,
    Category TEXT NOT NULL,
    CreatedBy INTEGER NOT NULL REFERENCES Users(Id),
    CreatedUtc TEXT NOT NULL,
    Archived INTEGER NOT NULL DEFAULT 0);

CREATE TABLE IF NOT EXISTS OperationsFormVersions(
    Id INTEGER PRIMARY KEY,
    FormId INTEGER NOT NULL REFERENCES OperationsForms(Id),
    Version INTEGER NOT NULL,
    Name TEXT NOT NULL,
    Category TEXT NOT NULL,
    PublishedBy INTEGER NOT NULL REFERENCES Users(Id),
    PublishedUtc TEXT NOT NULL,
    UNIQUE(FormId,Version));

CREATE TABLE IF NOT EXISTS OperationsFormFields(
    VersionId INTEGER NOT NULL REFERENCES OperationsFormVersions(Id),
    Id TEXT NOT NULL,
    Label TEXT NOT NULL,
    FieldKind TEXT NOT NULL,
    Choices TEXT NOT NULL DEFAULT '',
    Placeholder TEXT NOT NULL DEFAULT '',
    HelpText TEXT NOT NULL DEFAULT '',
    LayoutX INTEGER NOT NULL,
    LayoutY INTEGER NOT NULL,
    LayoutWidth INTEGER NOT NULL,
    LayoutHeight INTEGER NOT NULL,
    IsRequired INTEGER NOT NULL DEFAULT 0,
    PRIMARY KEY(VersionId,Id));

CREATE TABLE IF NOT EXISTS OperationsTaskForms(
    TaskId INTEGER PRIMARY KEY REFERENCES OperationsTasks(Id),
    VersionId INTEGER NOT NULL REFERENCES OperationsFormVersions(Id));

CREATE TABLE IF NOT EXISTS OperationsFormAnswers(
    TaskId INTEGER NOT NULL REFERENCES OperationsTasks(Id),
    VersionId INTEGER NOT NULL,
    FieldId TEXT NOT NULL,
    Answer TEXT NOT NULL,
    UNIQUE(TaskId,FieldId));

-- IT support.
CREATE TABLE IF NOT EXISTS SupportTickets(
    Id INTEGER PRIMARY KEY,
    OwnerId INTEGER NOT NULL REFERENCES Users(Id),
    Feature TEXT NOT NULL,
    IssueType TEXT NOT NULL,
    Priority TEXT NOT NULL,
    Subject TEXT NOT NULL,
    Description TEXT NOT NULL,
    Status TEXT NOT NULL DEFAULT 'Open',
    AssignedTo INTEGER NULL REFERENCES Users(Id),
    Screenshot BLOB NULL,
    CreatedUtc TEXT NOT NULL,
    UpdatedUtc TEXT NOT NULL);

CREATE TABLE IF NOT EXISTS SupportReplies(
    Id INTEGER PRIMARY KEY,
    TicketId INTEGER NOT NULL REFERENCES SupportTickets(Id),
    AuthorId INTEGER NOT NULL REFERENCES Users(Id),
    Body TEXT NOT NULL,
    CreatedUtc TEXT NOT NULL);

CREATE TABLE IF NOT EXISTS SupportReplyFiles(
    Id INTEGER PRIMARY KEY,
    ReplyId INTEGER NOT NULL REFERENCES SupportReplies(Id),
    FileName TEXT NOT NULL,
    Content BLOB NOT NULL);

CREATE TABLE IF NOT EXISTS SupportTicketNumbers(
    TicketId INTEGER PRIMARY KEY REFERENCES SupportTickets(Id),
    TicketNumber TEXT NOT NULL UNIQUE);

CREATE TABLE IF NOT EXISTS SupportTicketSequence(
    TicketYear INTEGER PRIMARY KEY,
    NextNumber INTEGER NOT NULL);

CREATE TABLE IF NOT EXISTS SupportWaitingTech(
    TicketId INTEGER PRIMARY KEY REFERENCES SupportTickets(Id));

CREATE TABLE IF NOT EXISTS SupportAgents(
    UserId INTEGER PRIMARY KEY REFERENCES Users(Id),
    GrantedBy INTEGER NOT NULL REFERENCES Users(Id),
    GrantedUtc TEXT NOT NULL);

-- Inventory and assets.
CREATE TABLE IF NOT EXISTS AgencyAssets(
    Id INTEGER PRIMARY KEY,
    AssetTag TEXT NOT NULL,
    ItemName TEXT NOT NULL,
    Category TEXT NOT NULL,
    Division TEXT NOT NULL,
    SerialNumber TEXT NOT NULL DEFAULT '',
    Manufacturer TEXT NOT NULL DEFAULT '',
    Model TEXT NOT NULL DEFAULT '',
    Condition TEXT NOT NULL DEFAULT '',
    Location TEXT NOT NULL DEFAULT '',
    AcquiredDate TEXT NOT NULL DEFAULT '',
    InspectionDue TEXT NOT NULL DEFAULT '',
    Notes TEXT NOT NULL DEFAULT '',
    Status TEXT NOT NULL DEFAULT 'Available',
    EmployeeId INTEGER NULL REFERENCES Employees(Id),
    Revision INTEGER NOT NULL DEFAULT 0,
    CreatedUtc TEXT NOT NULL,
    UpdatedUtc TEXT NOT NULL,
    UnitNumber TEXT NOT NULL DEFAULT '',
    VIN TEXT NOT NULL DEFAULT '',
    VehicleYear TEXT NOT NULL DEFAULT '',
    TrimLevel TEXT NOT NULL DEFAULT '',
    VehicleColor TEXT NOT NULL DEFAULT '',
    PlateNumber TEXT NOT NULL DEFAULT '',
    RegistrationNumber TEXT NOT NULL DEFAULT '',
    RegistrationExpires TEXT NOT NULL DEFAULT '',
    InsuranceCarrier TEXT NOT NULL DEFAULT '',
    PolicyNumber TEXT NOT NULL DEFAULT '',
    InsuranceEffective TEXT NOT NULL DEFAULT '',
    InsuranceExpires TEXT NOT NULL DEFAULT '',
    InsuranceContact TEXT NOT NULL DEFAULT '',
    Deductible TEXT NOT NULL DEFAULT '',
    Mileage TEXT NOT NULL DEFAULT '',
    FuelType TEXT NOT NULL DEFAULT '',
    Drivetrain TEXT NOT NULL DEFAULT '',
    LastService TEXT NOT NULL DEFAULT '',
    NextService TEXT NOT NULL DEFAULT '',
    Vendor TEXT NOT NULL DEFAULT '',
    AccountingCode TEXT NOT NULL DEFAULT '',
    PurchaseCost REAL CHECK(PurchaseCost IS NULL OR PurchaseCost>=0),
    CurrentValue REAL CHECK(CurrentValue IS NULL OR CurrentValue>=0),
    VehicleAssetId INTEGER REFERENCES AgencyAssets(Id),
    Lifecycle TEXT NOT NULL DEFAULT '' CHECK(Lifecycle IN ('','Damaged','Missing','Disposed','Deleted')));

-- Item names already used, offered when a new asset is registered.
CREATE VIEW IF NOT EXISTS InventoryItemNames AS SELECT Category,ItemName,Division FROM AgencyAssets WHERE Lifecycle<>'Deleted';

CREATE TABLE IF NOT EXISTS AgencyAssetHistory(
    Id INTEGER PRIMARY KEY,
    AssetId INTEGER NOT NULL REFERENCES AgencyAssets(Id),
    EmployeeId INTEGER NULL REFERENCES Employees(Id),
    ActorId INTEGER NOT NULL REFERENCES Users(Id),
    Action TEXT NOT NULL,
    OccurredUtc TEXT NOT NULL,
    Detail TEXT NOT NULL,
    ContextKind TEXT NOT NULL DEFAULT '',
    ContextId TEXT NOT NULL DEFAULT '',
    FieldId TEXT NOT NULL DEFAULT '',
    ItemSnapshot TEXT NOT NULL);

CREATE TABLE IF NOT EXISTS InventoryCategories(
    Name TEXT PRIMARY KEY,
    Active INTEGER NOT NULL DEFAULT 1,
    AuditStart TEXT NOT NULL DEFAULT '',
    SerialRequired INTEGER NOT NULL DEFAULT 0 CHECK(SerialRequired IN (0,1)),
    SerialUnique INTEGER NOT NULL DEFAULT 0 CHECK(SerialUnique IN (0,1)));

CREATE TABLE IF NOT EXISTS InventoryAudits(
    Id INTEGER PRIMARY KEY,
    AssetId INTEGER NOT NULL REFERENCES AgencyAssets(Id),
    Category TEXT NOT NULL,
    ActorId INTEGER NOT NULL REFERENCES Users(Id),
    ActorRank TEXT NOT NULL,
    ActorName TEXT NOT NULL,
    AuditDay TEXT NOT NULL,
    RecordedUtc TEXT NOT NULL,
    Result TEXT NOT NULL,
    Notes TEXT NOT NULL,
    AssetSnapshot TEXT NOT NULL,
    Revision INTEGER NOT NULL);

-- Category '*' holds the fields shared by every category but Vehicles, so it has no key.
CREATE TABLE IF NOT EXISTS InventoryFields(
    Id INTEGER PRIMARY KEY,
    Category TEXT NOT NULL,
    Label TEXT NOT NULL,
    Kind TEXT NOT NULL,
    Active INTEGER NOT NULL DEFAULT 1);

CREATE TABLE IF NOT EXISTS InventoryFieldValues(
    AssetId INTEGER NOT NULL REFERENCES AgencyAssets(Id),
    FieldId INTEGER NOT NULL REFERENCES InventoryFields(Id),
    Value TEXT NOT NULL,
    PRIMARY KEY(AssetId,FieldId));

CREATE TABLE IF NOT EXISTS InventoryFormRules(
    Category TEXT NOT NULL,
    FieldKey TEXT NOT NULL,
    Label TEXT NOT NULL,
    Choices TEXT NOT NULL,
    PRIMARY KEY(Category,FieldKey));

CREATE TABLE IF NOT EXISTS InventoryGroupPhotos(
    Category TEXT NOT NULL COLLATE NOCASE,
    ItemName TEXT NOT NULL COLLATE NOCASE,
    Photo BLOB NOT NULL,
    UpdatedUtc TEXT NOT NULL,
    ActorId INTEGER NOT NULL REFERENCES Users(Id),
    UNIQUE(Category,ItemName));

-- Personnel records (payloads are sealed by PersonnelFiles).
CREATE TABLE IF NOT EXISTS PersonnelProtectedProfiles(
    EmployeeId INTEGER PRIMARY KEY REFERENCES Employees(Id),
    Payload BLOB NOT NULL,
    UpdatedUtc TEXT NOT NULL);

CREATE TABLE IF NOT EXISTS PersonnelProfileRecovery(
    Id INTEGER PRIMARY KEY,
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    Payload BLOB NOT NULL,
    OriginalUpdatedUtc TEXT NOT NULL,
    PreservedUtc TEXT NOT NULL);

CREATE TABLE IF NOT EXISTS PersonnelDocuments(
    Id TEXT PRIMARY KEY,
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    Metadata BLOB NOT NULL,
    CreatedUtc TEXT NOT NULL,
    CreatedBy INTEGER NOT NULL REFERENCES Users(Id),
    Archived INTEGER NOT NULL DEFAULT 0);

CREATE TABLE IF NOT EXISTS PersonnelFolderPaths(Path TEXT PRIMARY KEY);

CREATE TABLE IF NOT EXISTS PersonnelFieldTemplates(
    Id TEXT PRIMARY KEY,
    FormName TEXT NOT NULL,
    Label TEXT NOT NULL,
    FieldKind TEXT NOT NULL,
    Choices TEXT NOT NULL DEFAULT '',
    ScopeKind TEXT NOT NULL,
    ScopeValue TEXT NOT NULL DEFAULT '',
    CreatedBy INTEGER NOT NULL REFERENCES Users(Id),
    CreatedUtc TEXT NOT NULL,
    Archived INTEGER NOT NULL DEFAULT 0);

CREATE TABLE IF NOT EXISTS PersonnelFieldLayouts(
    FieldId TEXT PRIMARY KEY REFERENCES PersonnelFieldTemplates(Id),
    LayoutX INTEGER,
    LayoutY INTEGER,
    LayoutWidth INTEGER,
    LayoutHeight INTEGER,
    IsRequired INTEGER,
    Placeholder TEXT,
    HelpText TEXT);

-- Onboarding checklist.
CREATE TABLE IF NOT EXISTS OnboardingTemplate(
    Id TEXT PRIMARY KEY,
    Section TEXT NOT NULL,
    SortOrder INTEGER NOT NULL,
    Label TEXT NOT NULL,
    Responsible TEXT NOT NULL DEFAULT '',
    FieldKind TEXT NOT NULL,
    AssetCategory TEXT NOT NULL DEFAULT '',
    Archived INTEGER NOT NULL DEFAULT 0,
    Revision INTEGER NOT NULL DEFAULT 0);

-- The checklist rows the program names by Id; further rows are added in the template editor.
INSERT OR IGNORE INTO OnboardingTemplate(Id,Section,SortOrder,Label,Responsible,FieldKind) VALUES
    ('seed-007','Front Office',10,'Hourly pay rate','Payroll','Checklist'),
    ('seed-025','Front Office',20,'DSN assigned','Front Office','Checklist'),
    ('v71-startdate','Front Office',30,'Employment start date','Front Office','Date'),
    ('v71-drugsite','Front Office',40,'Drug screen site','Front Office','Text'),
    ('seed-005','Accounts',10,'Work email account','IT','Checklist'),
    ('seed-021','Accounts',20,'MSA account','IT','Checklist'),
    ('seed-026','Accounts',30,'Evidence system account','IT','Checklist'),
    ('v71-pcuser','Accounts',40,'PC username','IT','Text'),
    ('v71-laptopuser','Accounts',50,'Laptop username','IT','Text'),
    ('v71-csuser','Accounts',60,'CentralSquare username','IT','Text'),
    ('v71-poststatus','Training',10,'POST license status','Training','Checklist'),
    ('v71-postnum','Training',20,'POST number','Training','Checklist'),
    ('v71-startshift','Training',30,'Starting shift','Supervisor','Text'),
    ('v71-ftoshift','Training',40,'FTO shift','Supervisor','Text'),
    ('v71-ftoname','Training',50,'Field training officer','Supervisor','Text'),
    ('v71-mileage','Equipment',10,'Assigned vehicle starting mileage','Fleet','Number'),
    ('review','Final review',1000,'Onboarding reviewed and complete','Administrator or Command','Checklist');

CREATE TABLE IF NOT EXISTS OnboardingScope(
    TemplateId TEXT NOT NULL REFERENCES OnboardingTemplate(Id),
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    OriginalId TEXT NULL REFERENCES OnboardingTemplate(Id),
    PRIMARY KEY(TemplateId,EmployeeId));

CREATE TABLE IF NOT EXISTS OnboardingResponse(
    Id INTEGER PRIMARY KEY,
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    TemplateId TEXT NOT NULL REFERENCES OnboardingTemplate(Id),
    State TEXT NOT NULL,
    Detail TEXT NOT NULL DEFAULT '',
    Expense REAL NULL,
    RecordedBy INTEGER NOT NULL REFERENCES Users(Id),
    RecordedUtc TEXT NOT NULL,
    TemplateRevision INTEGER NOT NULL,
    Revision INTEGER NOT NULL DEFAULT 0,
    UNIQUE(EmployeeId,TemplateId));

CREATE TABLE IF NOT EXISTS OnboardingCredentials(
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    Slot TEXT NOT NULL,
    Envelope BLOB NOT NULL,
    UpdatedUtc TEXT NOT NULL,
    PRIMARY KEY(EmployeeId,Slot));

CREATE TABLE IF NOT EXISTS OnboardingAssetLinks(
    EmployeeId INTEGER NOT NULL REFERENCES Employees(Id),
    TemplateId TEXT NOT NULL REFERENCES OnboardingTemplate(Id),
    AssetId INTEGER NOT NULL REFERENCES AgencyAssets(Id),
    PRIMARY KEY(EmployeeId,TemplateId,AssetId));
