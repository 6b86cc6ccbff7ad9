-- The suite's database schema: every table and column that the parts read or write, with SQL
-- Server types. Keys are named as DatabaseUtils.GetIdFieldName derives them from the table name,
-- except the key ID of HicapsFunds and HicapsProvider, as TableDescription names it.
-- IPAddresses is created by Udp.clsUDP itself. Batches are separated by GO lines.

CREATE TABLE [dbo].[AppointmentTypes] (
    [AppointmentTypeID] [uniqueidentifier] NOT NULL,
    [AppointmentName] [nvarchar](max) NULL,
    [TextColour] [int] NULL,
    CONSTRAINT [PK_AppointmentTypes] PRIMARY KEY CLUSTERED ([AppointmentTypeID] ASC)
)
GO

CREATE TABLE [dbo].[Arrivals] (
    [ArrivalID] [uniqueidentifier] NOT NULL,
    [ArrivalTime] [datetime] NULL,
    [PatientID] [uniqueidentifier] NULL,
    [PatientsAppointmentID] [uniqueidentifier] NULL,
    [Unloaded] [bit] NULL,
    [UnloadedTime] [datetime] NULL,
    CONSTRAINT [PK_Arrivals] PRIMARY KEY CLUSTERED ([ArrivalID] ASC)
)
GO

CREATE TABLE [dbo].[AuditLog] (
    [AuditLogID] [uniqueidentifier] NOT NULL,
    [ChangeDate] [datetime] NULL,
    [ChangeType] [nvarchar](max) NULL,
    [Deleted] [nvarchar](max) NULL,
    [Ignore] [bit] NULL,
    [Inserted] [nvarchar](max) NULL,
    [Processed] [bit] NULL,
    [TableName] [nvarchar](max) NULL,
    CONSTRAINT [PK_AuditLog] PRIMARY KEY CLUSTERED ([AuditLogID] ASC)
)
GO

CREATE TABLE [dbo].[AuditLogDetails] (
    [AuditLogDetailID] [uniqueidentifier] NOT NULL,
    [AuditLogID] [uniqueidentifier] NULL,
    [ColumnName] [nvarchar](max) NULL,
    [NewValue] [nvarchar](max) NULL,
    [OldValue] [nvarchar](max) NULL,
    [RecordID] [uniqueidentifier] NULL,
    CONSTRAINT [PK_AuditLogDetails] PRIMARY KEY CLUSTERED ([AuditLogDetailID] ASC)
)
GO

CREATE TABLE [dbo].[BankAccounts] (
    [BankAccountID] [uniqueidentifier] NOT NULL,
    [AccountName] [nvarchar](max) NULL,
    [AccountType] [nvarchar](max) NULL,
    CONSTRAINT [PK_BankAccounts] PRIMARY KEY CLUSTERED ([BankAccountID] ASC)
)
GO

CREATE TABLE [dbo].[CareProgramDetails] (
    [CareProgramDetailID] [uniqueidentifier] NOT NULL,
    [AdjustmentNumber] [int] NULL,
    [AppointmentTypeID] [uniqueidentifier] NULL,
    [CareProgramID] [uniqueidentifier] NULL,
    [Date] [datetime] NULL,
    [DocumentTemplateID] [uniqueidentifier] NULL,
    [Email] [bit] NULL,
    [EmailSmsTemplateID] [uniqueidentifier] NULL,
    [Frequency] [nvarchar](max) NULL,
    [MicroTicID] [uniqueidentifier] NULL,
    [WeekNumber] [int] NULL,
    CONSTRAINT [PK_CareProgramDetails] PRIMARY KEY CLUSTERED ([CareProgramDetailID] ASC)
)
GO

CREATE TABLE [dbo].[CarePrograms] (
    [CareProgramID] [uniqueidentifier] NOT NULL,
    [Name] [nvarchar](max) NULL,
    CONSTRAINT [PK_CarePrograms] PRIMARY KEY CLUSTERED ([CareProgramID] ASC)
)
GO

CREATE TABLE [dbo].[DocumentTemplates] (
    [DocumentTemplateID] [uniqueidentifier] NOT NULL,
    [Admin] [bit] NULL,
    [DocumentTemplateTypeID] [uniqueidentifier] NULL,
    [Educational] [bit] NULL,
    [Exercise] [bit] NULL,
    [Extension] [nvarchar](max) NULL,
    [Images] [bit] NULL,
    [Name] [nvarchar](max) NULL,
    [NeedsReview] [bit] NULL,
    [ReferralLetter] [bit] NULL,
    CONSTRAINT [PK_DocumentTemplates] PRIMARY KEY CLUSTERED ([DocumentTemplateID] ASC)
)
GO

CREATE TABLE [dbo].[EmailSMSItems] (
    [EmailSmsItemID] [uniqueidentifier] NOT NULL,
    [Attachments] [nvarchar](max) NULL,
    [BatchID] [uniqueidentifier] NULL,
    [Body] [nvarchar](max) NULL,
    [DateCreated] [datetime] NULL,
    [From] [nvarchar](max) NULL,
    [GeneratedBy] [nvarchar](max) NULL,
    [MessageCategory] [nvarchar](max) NULL,
    [MessageId] [nvarchar](max) NULL,
    [MessageType] [nvarchar](max) NULL,
    [PatientDocumentID] [uniqueidentifier] NULL,
    [PatientID] [uniqueidentifier] NULL,
    [Status] [nvarchar](max) NULL,
    [StatusDate] [datetime] NULL,
    [Subject] [nvarchar](max) NULL,
    [To] [nvarchar](max) NULL,
    [UserID] [uniqueidentifier] NULL,
    CONSTRAINT [PK_EmailSMSItems] PRIMARY KEY CLUSTERED ([EmailSMSItemID] ASC)
)
GO

CREATE TABLE [dbo].[EmailSmsItemStates] (
    [EmailSmsItemStateID] [uniqueidentifier] NOT NULL,
    [Details] [nvarchar](max) NULL,
    [EmailSmsItemID] [uniqueidentifier] NULL,
    [Status] [nvarchar](max) NULL,
    [StatusDate] [datetime] NULL,
    [UserID] [uniqueidentifier] NULL,
    CONSTRAINT [PK_EmailSmsItemStates] PRIMARY KEY CLUSTERED ([EmailSmsItemStateID] ASC)
)
GO

CREATE TABLE [dbo].[EmailSMSTemplates] (
    [EmailSMSTemplateID] [uniqueidentifier] NOT NULL,
    [Body] [nvarchar](max) NULL,
    [DisableAutoSignature] [bit] NULL,
    [MessageType] [nvarchar](max) NULL,
    [Name] [nvarchar](max) NULL,
    [Subject] [nvarchar](max) NULL,
    [System] [bit] NULL,
    CONSTRAINT [PK_EmailSMSTemplates] PRIMARY KEY CLUSTERED ([EmailSMSTemplateID] ASC)
)
GO

CREATE TABLE [dbo].[Groups] (
    [GroupID] [uniqueidentifier] NOT NULL,
    [CanAdmin] [bit] NULL,
    [CanBroadcastDocAndSms] [bit] NULL,
    [CanClinical] [bit] NULL,
    [CanCloudRetrieve] [bit] NULL,
    [CanCloudSend] [bit] NULL,
    [CanExportPatientDetails] [bit] NULL,
    [CanPromotions] [bit] NULL,
    [CanRemoteShutdown] [bit] NULL,
    [CanReportAdministration] [bit] NULL,
    [CanReportEducation] [bit] NULL,
    [CanReportFinancial] [bit] NULL,
    [CanReportMailMerge] [bit] NULL,
    [CanReportOthers] [bit] NULL,
    [CanReportOthersLookbackDays] [int] NULL,
    [CanReportPerformance] [bit] NULL,
    [CanReportZt] [bit] NULL,
    [CanSettingsGeneral] [bit] NULL,
    [CanSettingsSecurity] [bit] NULL,
    [CanTransDeleteHicaps] [bit] NULL,
    [CanTransRefund] [bit] NULL,
    [CanTransTransfer] [bit] NULL,
    [CanTransWriteoff] [bit] NULL,
    [CanUnpackUpdate] [bit] NULL,
    [CanZtMonitor] [bit] NULL,
    [GroupName] [nvarchar](max) NULL,
    [Homepage] [nvarchar](max) NULL,
    CONSTRAINT [PK_Groups] PRIMARY KEY CLUSTERED ([GroupID] ASC)
)
GO

CREATE TABLE [dbo].[GroupUsers] (
    [GroupUsersID] [uniqueidentifier] NOT NULL,
    [GroupID] [uniqueidentifier] NULL,
    [UserID] [uniqueidentifier] NULL,
    CONSTRAINT [PK_GroupUsers] PRIMARY KEY CLUSTERED ([GroupUsersID] ASC)
)
GO

CREATE TABLE [dbo].[Images] (
    [ImageID] [uniqueidentifier] NOT NULL,
    [Analysed] [bit] NULL,
    [Brightness] [float] NULL,
    [Calibrated] [bit] NULL,
    [CalibrationBar] [float] NULL,
    [CalibrationBarOrientation] [nvarchar](max) NULL,
    [Contrast] [float] NULL,
    [Date] [datetime] NULL,
    [DICOMOriginal] [bit] NULL,
    [DPI] [float] NULL,
    [FlipX] [float] NULL,
    [FlipY] [float] NULL,
    [Height] [float] NULL,
    [ImageTypeID] [uniqueidentifier] NULL,
    [LiftSide] [nvarchar](max) NULL,
    [LiftUsed] [float] NULL,
    [OldSystemId] [nvarchar](max) NULL,
    [PatientID] [uniqueidentifier] NULL,
    [Reviewed] [bit] NULL,
    [Rotation] [float] NULL,
    [Source] [nvarchar](max) NULL,
    [Width] [float] NULL,
    [X0] [float] NULL,
    [Y0] [float] NULL,
    [Zoom] [float] NULL,
    CONSTRAINT [PK_Images] PRIMARY KEY CLUSTERED ([ImageID] ASC)
)
GO

CREATE TABLE [dbo].[LedgerPaymentJunction] (
    [LedgerID] [uniqueidentifier] NULL,
    [PaidAmount] [decimal](18, 2) NULL,
    [PaymentID] [uniqueidentifier] NULL,
    [PaymentNo] [nvarchar](max) NULL,
    [ProviderID] [int] NULL,
    CONSTRAINT [PK_LedgerPaymentJunction] PRIMARY KEY CLUSTERED ([LedgerID] ASC, [PaymentID] ASC)
)
GO

CREATE TABLE [dbo].[Ledgers] (
    [LedgerID] [uniqueidentifier] NOT NULL,
    [Billed] [decimal](18, 2) NULL,
    [DoctorID] [uniqueidentifier] NULL,
    [Fee] [decimal](18, 2) NULL,
    [GST] [decimal](18, 2) NULL,
    [InsuranceDate] [datetime] NULL,
    [InsurancePaid] [bit] NULL,
    [LedgerDate] [datetime] NULL,
    [ModifiedByUserID] [uniqueidentifier] NULL,
    [ModifiedDate] [datetime] NULL,
    [NeedsToPayID] [uniqueidentifier] NULL,
    [Paid] [bit] NULL,
    [PaidAmount] [decimal](18, 2) NULL,
    [ParentID] [uniqueidentifier] NULL,
    [PatientID] [uniqueidentifier] NULL,
    [PatientsAppointmentID] [uniqueidentifier] NULL,
    [PatientsCareProgramID] [uniqueidentifier] NULL,
    [ProductID] [uniqueidentifier] NULL,
    [Quantity] [int] NULL,
    [StateTax] [decimal](18, 2) NULL,
    [ThirdPartyPaid] [decimal](18, 2) NULL,
    [Total] [decimal](18, 2) NULL,
    [UserID] [uniqueidentifier] NULL,
    [Void] [bit] NULL,
    CONSTRAINT [PK_Ledgers] PRIMARY KEY CLUSTERED ([LedgerID] ASC)
)
GO

CREATE TABLE [dbo].[Locks] (
    [LockID] [uniqueidentifier] NOT NULL,
    [Expires] [datetime] NULL,
    [MachineName] [nvarchar](max) NULL,
    [Name] [nvarchar](max) NULL,
    [Pid] [int] NULL,
    CONSTRAINT [PK_Locks] PRIMARY KEY CLUSTERED ([LockID] ASC)
)
GO

CREATE TABLE [dbo].[Maintenance] (
    [MaintenanceID] [int] IDENTITY(1,1) NOT NULL,
    [ComputerName] [nvarchar](max) NULL,
    [Daily] [datetime] NULL,
    [Monthly] [datetime] NULL,
    [Weekly] [datetime] NULL,
    CONSTRAINT [PK_Maintenance] PRIMARY KEY CLUSTERED ([MaintenanceID] ASC)
)
GO

CREATE TABLE [dbo].[Microtics] (
    [MicroTicID] [uniqueidentifier] NOT NULL,
    [MicroTic] [nvarchar](max) NULL,
    [Random] [bit] NULL,
    CONSTRAINT [PK_Microtics] PRIMARY KEY CLUSTERED ([MicroticID] ASC)
)
GO

CREATE TABLE [dbo].[NeedsToPay] (
    [NeedstoPayID] [uniqueidentifier] NOT NULL,
    [Amount] [decimal](18, 2) NULL,
    [CCCVN] [nvarchar](max) NULL,
    [CCExpiryMonth] [nvarchar](max) NULL,
    [CCExpiryYear] [nvarchar](max) NULL,
    [CCHolderName] [nvarchar](max) NULL,
    [CCNumber] [nvarchar](max) NULL,
    [CCProvidername] [nvarchar](max) NULL,
    [Date] [datetime] NULL,
    [DetailedStatus] [nvarchar](max) NULL,
    [LastAttemptOn] [datetime] NULL,
    [Message] [nvarchar](max) NULL,
    [NoOfAttempts] [int] NULL,
    [OrderNumber] [nvarchar](max) NULL,
    [ParentID] [uniqueidentifier] NULL,
    [PatientEmail] [nvarchar](max) NULL,
    [PatientID] [uniqueidentifier] NULL,
    [PatientMobilePhone] [nvarchar](max) NULL,
    [PCPID] [uniqueidentifier] NULL,
    [ReceiptNumber] [nvarchar](max) NULL,
    [SettlementDate] [datetime] NULL,
    [Status] [nvarchar](max) NULL,
    [TransactionDate] [datetime] NULL,
    [UserID] [uniqueidentifier] NULL,
    [ZTPaymentAccount] [uniqueidentifier] NULL,
    CONSTRAINT [PK_NeedsToPay] PRIMARY KEY CLUSTERED ([NeedsToPayID] ASC)
)
GO

CREATE TABLE [dbo].[Parents] (
    [ParentID] [uniqueidentifier] NOT NULL,
    [FamilyName] [nvarchar](max) NULL,
    [GivenName] [nvarchar](max) NULL,
    [HomeEmail] [nvarchar](max) NULL,
    [MobilePhone] [nvarchar](max) NULL,
    [StatementEmail] [nvarchar](max) NULL,
    [StatementsByEmail] [bit] NULL,
    [Address1] [nvarchar](100) NULL,
    [Address2] [nvarchar](100) NULL,
    [Suburb] [nvarchar](50) NULL,
    [State] [nvarchar](20) NULL,
    [Postcode] [nvarchar](10) NULL,
    [Country] [nvarchar](50) NULL,
    [HomeFax] [nvarchar](50) NULL,
    [HomePhone] [nvarchar](50) NULL,
    CONSTRAINT [PK_Parents] PRIMARY KEY CLUSTERED ([ParentID] ASC)
)
GO

CREATE TABLE [dbo].[PatientDocuments] (
    [PatientDocumentID] [uniqueidentifier] NOT NULL,
    [Date] [datetime] NULL,
    [Deliver] [bit] NULL,
    [Delivered] [bit] NULL,
    [DocID] [bigint] IDENTITY(1,1) NOT NULL,
    [IncludeInReport] [bit] NULL,
    [Name] [nvarchar](max) NULL,
    [OldSystemId] [nvarchar](max) NULL,
    [PatientID] [uniqueidentifier] NULL,
    [Reviewed] [bit] NULL,
    [Type] [nvarchar](max) NULL,
    CONSTRAINT [PK_PatientDocuments] PRIMARY KEY CLUSTERED ([PatientDocumentID] ASC),
    CONSTRAINT [UQ_PatientDocuments_DocID] UNIQUE ([DocID])
)
GO

CREATE TABLE [dbo].[PatientPayerSettings] (
    [PatientPayerSettingID] [uniqueidentifier] NOT NULL,
    [BankAccountID] [uniqueidentifier] NULL,
    [Json] [nvarchar](max) NULL,
    [PatientID] [uniqueidentifier] NULL,
    [Type] [nvarchar](max) NULL,
    CONSTRAINT [PK_PatientPayerSettings] PRIMARY KEY CLUSTERED ([PatientPayerSettingID] ASC)
)
GO

CREATE TABLE [dbo].[Patients] (
    [PatientID] [uniqueidentifier] NOT NULL,
    [DOB] [datetime] NULL,
    [Email] [nvarchar](max) NULL,
    [EwaySettings] [nvarchar](max) NULL,
    [eWayToken] [nvarchar](max) NULL,
    [FirstName] [nvarchar](max) NULL,
    [KnownAs] [nvarchar](max) NULL,
    [LastName] [nvarchar](max) NULL,
    [MobilePhone] [nvarchar](max) NULL,
    [Notes] [nvarchar](max) NULL,
    [ParentID] [uniqueidentifier] NULL,
    [RendavioClientId] [nvarchar](max) NULL,
    [StripeSettings] [nvarchar](max) NULL,
    [Title] [nvarchar](50) NULL,
    [ReadablePatientID] [int] NULL,
    [WorkPhone] [nvarchar](50) NULL,
    [MedicareNumber] [nvarchar](20) NULL,
    [MedicareOrdinal] [nvarchar](5) NULL,
    [MedicareExpiry] [nvarchar](10) NULL,
    [PreferredDoctorID] [uniqueidentifier] NULL,
    CONSTRAINT [PK_Patients] PRIMARY KEY CLUSTERED ([PatientID] ASC)
)
GO

CREATE TABLE [dbo].[PatientsAdjustments] (
    [PatientsAdjustmentID] [uniqueidentifier] NOT NULL,
    [Date] [datetime] NULL,
    [Details] [nvarchar](max) NULL,
    [Details2] [nvarchar](max) NULL,
    [Event] [nvarchar](max) NULL,
    [OldSystemId] [nvarchar](max) NULL,
    [PatientID] [uniqueidentifier] NULL,
    [UserID] [uniqueidentifier] NULL,
    CONSTRAINT [PK_PatientsAdjustments] PRIMARY KEY CLUSTERED ([PatientsAdjustmentID] ASC)
)
GO

CREATE TABLE [dbo].[PatientsAppointments] (
    [PatientsAppointmentID] [uniqueidentifier] NOT NULL,
    [AppointmentTypeID] [uniqueidentifier] NULL,
    [CareProgramDetailID] [uniqueidentifier] NULL,
    [Confirmed] [bit] NULL,
    [CreatedByUserID] [uniqueidentifier] NULL,
    [CreatedDate] [datetime] NULL,
    [Date] [datetime] NULL,
    [DayID] [uniqueidentifier] NULL,
    [DoctorID] [uniqueidentifier] NULL,
    [DocumentTemplateID] [uniqueidentifier] NULL,
    [FollowUpInitiated] [bit] NULL,
    [KeepWithReMAP] [bit] NULL,
    [MicroTicID] [uniqueidentifier] NULL,
    [ModifiedByUserID] [uniqueidentifier] NULL,
    [ModifiedDate] [datetime] NULL,
    [NonProgramAppointment] [bit] NULL,
    [Note] [nvarchar](max) NULL,
    [OSA] [bit] NULL,
    [ParentID] [uniqueidentifier] NULL,
    [PatientID] [uniqueidentifier] NULL,
    [PatientsCareProgramID] [uniqueidentifier] NULL,
    [RendavioChanged] [bit] NULL,
    [RendavioClientId] [nvarchar](max) NULL,
    [RendavioHash] [bigint] NULL,
    [Status] [nvarchar](max) NULL,
    CONSTRAINT [PK_PatientsAppointments] PRIMARY KEY CLUSTERED ([PatientsAppointmentID] ASC)
)
GO

CREATE TABLE [dbo].[PatientsCarePrograms] (
    [PatientsCareProgramID] [uniqueidentifier] NOT NULL,
    [BankAccountID] [uniqueidentifier] NULL,
    [CareProgramID] [uniqueidentifier] NULL,
    [EndDate] [datetime] NULL,
    [PatientID] [uniqueidentifier] NULL,
    [PaymentClass] [nvarchar](max) NULL,
    [PaymentType] [nvarchar](max) NULL,
    [StartDate] [datetime] NULL,
    CONSTRAINT [PK_PatientsCarePrograms] PRIMARY KEY CLUSTERED ([PatientsCareProgramID] ASC)
)
GO

CREATE TABLE [dbo].[PatientsMessages] (
    [PatientsMessageID] [uniqueidentifier] NOT NULL,
    [DeliverAt] [nvarchar](max) NULL,
    [DeliveryDate] [datetime] NULL,
    [Message] [nvarchar](max) NULL,
    [PatientID] [uniqueidentifier] NULL,
    [UserID] [uniqueidentifier] NULL,
    CONSTRAINT [PK_PatientsMessages] PRIMARY KEY CLUSTERED ([PatientsMessageID] ASC)
)
GO

CREATE TABLE [dbo].[PaymentClass] (
    [PaymentClassID] [uniqueidentifier] NOT NULL,
    [Name] [nvarchar](max) NULL,
    CONSTRAINT [PK_PaymentClass] PRIMARY KEY CLUSTERED ([PaymentClassID] ASC)
)
GO

CREATE TABLE [dbo].[PaymentMethods] (
    [PaymentMethodID] [uniqueidentifier] NOT NULL,
    [Discontinued] [bit] NULL,
    [IsCheque] [bit] NULL,
    [IsEFTPOS] [bit] NULL,
    [Method] [nvarchar](max) NULL,
    [OtherReconcileSettingsPmId] [uniqueidentifier] NULL,
    [ReconcileSettings] [nvarchar](max) NULL,
    [Settings] [nvarchar](max) NULL,
    [UseOtherReconcileSettings] [bit] NULL,
    CONSTRAINT [PK_PaymentMethods] PRIMARY KEY CLUSTERED ([PaymentMethodID] ASC)
)
GO

CREATE TABLE [dbo].[Payments] (
    [PaymentID] [uniqueidentifier] NOT NULL,
    [Amount] [decimal](18, 2) NULL,
    [BankAccountID] [uniqueidentifier] NULL,
    [ChequeBankAndBranch] [nvarchar](max) NULL,
    [ChequeDrawer] [nvarchar](max) NULL,
    [CreditCardCVN] [nvarchar](max) NULL,
    [CreditCardExpiry] [datetime] NULL,
    [CreditCardName] [nvarchar](max) NULL,
    [CreditCardNumber] [nvarchar](max) NULL,
    [Date] [datetime] NULL,
    [Notes] [nvarchar](max) NULL,
    [ParentID] [uniqueidentifier] NULL,
    [PaymentMethodID] [uniqueidentifier] NULL,
    [ReceiptNumber] [nvarchar](max) NULL,
    [ZTMachineName] [nvarchar](max) NULL,
    CONSTRAINT [PK_Payments] PRIMARY KEY CLUSTERED ([PaymentID] ASC)
)
GO

CREATE TABLE [dbo].[Products] (
    [ProductID] [uniqueidentifier] NOT NULL,
    [ProductName] [nvarchar](max) NULL,
    [Price] [decimal](18, 2) NULL,
    [ProductType] [nvarchar](max) NULL,
    CONSTRAINT [PK_Products] PRIMARY KEY CLUSTERED ([ProductID] ASC)
)
GO

CREATE TABLE [dbo].[ScheduledPayZeroTouch] (
    [ScheduledPayZeroTouchID] [uniqueidentifier] NOT NULL,
    [CreatedBy] [nvarchar](max) NULL,
    [CreatedDate] [datetime] NULL,
    [Error] [nvarchar](max) NULL,
    [NeedsToPayID] [uniqueidentifier] NULL,
    [ParentID] [uniqueidentifier] NULL,
    [PatientID] [uniqueidentifier] NULL,
    [PaymentAmount] [decimal](18, 2) NULL,
    [PaymentDate] [datetime] NULL,
    [PCPID] [uniqueidentifier] NULL,
    [ScheduledPayStartDate] [datetime] NULL,
    CONSTRAINT [PK_ScheduledPayZeroTouch] PRIMARY KEY CLUSTERED ([ScheduledPayZeroTouchID] ASC)
)
GO

CREATE TABLE [dbo].[ShiftBreakdowns] (
    [ShiftBreakDownID] [uniqueidentifier] NOT NULL,
    [Finish] [datetime] NULL,
    [ShiftComponentID] [uniqueidentifier] NULL,
    [ShiftID] [uniqueidentifier] NULL,
    [Start] [datetime] NULL,
    CONSTRAINT [PK_ShiftBreakdowns] PRIMARY KEY CLUSTERED ([ShiftBreakdownID] ASC)
)
GO

CREATE TABLE [dbo].[ShiftComponents] (
    [ShiftComponentID] [uniqueidentifier] NOT NULL,
    [AdjustingTime] [bit] NULL,
    [ShiftComponentColour] [int] NULL,
    [ShiftComponentName] [nvarchar](max) NULL,
    CONSTRAINT [PK_ShiftComponents] PRIMARY KEY CLUSTERED ([ShiftComponentID] ASC)
)
GO

CREATE TABLE [dbo].[Shifts] (
    [ShiftID] [uniqueidentifier] NOT NULL,
    [DayID] [uniqueidentifier] NULL,
    [ShiftName] [nvarchar](max) NULL,
    [ShiftSetID] [uniqueidentifier] NULL,
    [UserID] [uniqueidentifier] NULL,
    CONSTRAINT [PK_Shifts] PRIMARY KEY CLUSTERED ([ShiftID] ASC)
)
GO

CREATE TABLE [dbo].[ShiftSets] (
    [ShiftSetID] [uniqueidentifier] NOT NULL,
    [Name] [nvarchar](max) NULL,
    [StartDate] [datetime] NULL,
    [uHoursEnd] [int] NULL,
    [uHoursStart] [int] NULL,
    [UserID] [uniqueidentifier] NULL,
    CONSTRAINT [PK_ShiftSets] PRIMARY KEY CLUSTERED ([ShiftSetID] ASC)
)
GO

CREATE TABLE [dbo].[SmtpServers] (
    [SmtpServerID] [uniqueidentifier] NOT NULL,
    [AllowCertException] [bit] NULL,
    [Authenticate] [bit] NULL,
    [CertThumbprint] [nvarchar](max) NULL,
    [Description] [nvarchar](max) NULL,
    [IsSystem] [bit] NULL,
    [MaxSendRate] [int] NULL,
    [Password] [nvarchar](max) NULL,
    [Port] [int] NULL,
    [ServerName] [nvarchar](max) NULL,
    [TlsEnabled] [bit] NULL,
    [Username] [nvarchar](max) NULL,
    CONSTRAINT [PK_SmtpServers] PRIMARY KEY CLUSTERED ([SmtpServerID] ASC)
)
GO

CREATE TABLE [dbo].[Sounds] (
    [SoundsID] [uniqueidentifier] NOT NULL,
    [Active] [bit] NULL,
    [Location] [nvarchar](max) NULL,
    [Module] [nvarchar](max) NULL,
    [Name] [nvarchar](max) NULL,
    CONSTRAINT [PK_Sounds] PRIMARY KEY CLUSTERED ([SoundsID] ASC)
)
GO

CREATE TABLE [dbo].[SystemSettings] (
    [SystemSettingID] [uniqueidentifier] NOT NULL,
    [AppBookInterval] [int] NULL,
    [CallingInterval] [int] NULL,
    [DataStoragePath] [nvarchar](max) NULL,
    [EncryptedCheckDate] [nvarchar](max) NULL,
    [EncryptedDateOfStatus] [nvarchar](max) NULL,
    [EncryptedStatus] [nvarchar](max) NULL,
    [LocateTablesByUserName] [bit] NULL,
    [PhoneCountryCode] [nvarchar](max) NULL,
    [PracticeAddress] [nvarchar](max) NULL,
    [PracticeEmail] [nvarchar](max) NULL,
    [PracticeID] [uniqueidentifier] NULL,
    [PracticeName] [nvarchar](max) NULL,
    [PracticeTelephone] [nvarchar](max) NULL,
    [PurchaseEmail] [nvarchar](max) NULL,
    [RendavioApiKey] [nvarchar](max) NULL,
    [SLModule] [nvarchar](max) NULL,
    [SMSProvider] [nvarchar](max) NULL,
    [SmsServerType] [nvarchar](max) NULL,
    [SMSSignature] [nvarchar](max) NULL,
    [SmsSmtpServer] [nvarchar](max) NULL,
    [SmtpServerID] [uniqueidentifier] NULL,
    [SmtpServerTransID] [uniqueidentifier] NULL,
    [UseFingerScanners] [bit] NULL,
    CONSTRAINT [PK_SystemSettings] PRIMARY KEY CLUSTERED ([SystemSettingID] ASC)
)
GO

CREATE TABLE [dbo].[Tables] (
    [TableID] [uniqueidentifier] NOT NULL,
    [Active] [bit] NULL,
    [ArrivalID] [uniqueidentifier] NULL,
    [Available] [bit] NULL,
    [LastPatientID] [uniqueidentifier] NULL,
    [Location] [nvarchar](max) NULL,
    [LoggedOnDoctorID] [uniqueidentifier] NULL,
    [Name] [nvarchar](max) NULL,
    [PatientID] [uniqueidentifier] NULL,
    [PID] [int] NULL,
    [TickerTime] [datetime] NULL,
    CONSTRAINT [PK_Tables] PRIMARY KEY CLUSTERED ([TableID] ASC)
)
GO

CREATE TABLE [dbo].[UserExperts] (
    [UserExpertID] [uniqueidentifier] NOT NULL,
    [Cancelled] [bit] NULL,
    [Completed] [bit] NULL,
    [CompletionTime] [datetime] NULL,
    [ExpertID] [uniqueidentifier] NULL,
    [ParentExpertDetailID] [uniqueidentifier] NULL,
    [PatientID] [uniqueidentifier] NULL,
    [StartTime] [datetime] NULL,
    [UserID] [uniqueidentifier] NULL,
    CONSTRAINT [PK_UserExperts] PRIMARY KEY CLUSTERED ([UserExpertID] ASC)
)
GO

CREATE TABLE [dbo].[Users] (
    [UserID] [uniqueidentifier] NOT NULL,
    [DefaultAppointmentTypeID] [uniqueidentifier] NULL,
    [DefaultBankAccountID] [uniqueidentifier] NULL,
    [Email] [nvarchar](max) NULL,
    [ExpertsAlwaysOnTopEnable] [bit] NULL,
    [FamilyName] [nvarchar](max) NULL,
    [GivenName] [nvarchar](max) NULL,
    [HicapsProvider] [bit] NULL,
    [HicapsProviderID] [uniqueidentifier] NULL,
    [InActive] [bit] NULL,
    [IsDoctor] [bit] NULL,
    [OldSystemId] [nvarchar](max) NULL,
    [Password] [nvarchar](max) NULL,
    [PDFFitToHeight] [bit] NULL,
    [PDFFitToWidth] [bit] NULL,
    [PDFTwoSideBySide] [bit] NULL,
    [PhotoPath] [nvarchar](max) NULL,
    [PractitionerTypeID] [uniqueidentifier] NULL,
    [ProductID] [uniqueidentifier] NULL,
    [ProviderNumber] [nvarchar](max) NULL,
    [RendavioChanged] [bit] NULL,
    [RendavioClientId] [nvarchar](max) NULL,
    [RendavioHash] [bigint] NULL,
    [SignaturePath] [nvarchar](max) NULL,
    [TicketID] [nvarchar](max) NULL,
    [Title] [nvarchar](max) NULL,
    [Username] [nvarchar](max) NULL,
    CONSTRAINT [PK_Users] PRIMARY KEY CLUSTERED ([UserID] ASC)
)
GO

CREATE TABLE [dbo].[Days] (
    [DayID] [uniqueidentifier] NOT NULL,
    [Day] [nvarchar](20) NOT NULL,
    CONSTRAINT [PK_Days] PRIMARY KEY CLUSTERED ([DayID] ASC)
)
GO

CREATE TABLE [dbo].[EmailTemplateAttachments] (
    [EmailTemplateAttachmentID] [uniqueidentifier] NOT NULL,
    [EmailSMSTemplateID] [uniqueidentifier] NOT NULL,
    [DocumentTemplateID] [uniqueidentifier] NOT NULL,
    CONSTRAINT [PK_EmailTemplateAttachments] PRIMARY KEY CLUSTERED ([EmailTemplateAttachmentID] ASC)
)
GO

INSERT INTO [dbo].[SystemSettings] ([SystemSettingID], [DataStoragePath], [AppBookInterval], [CallingInterval], [LocateTablesByUserName], [UseFingerScanners], [PracticeName], [PracticeTelephone], [PracticeEmail], [PracticeAddress], [PhoneCountryCode], [SMSSignature], [SmsServerType], [SMSProvider])
VALUES ('5d1c3a3e-8f7e-4c61-9d0b-1f2a3b4c5d6e', '/tmp/IxmenexData', 15, 60, 0, 0, 'Ixmenex Practice', '02 9000 0000', 'practice@localhost', '1 Main Street', '61', '', 'Email', '@sms.localhost')
GO

INSERT INTO [dbo].[Maintenance] ([ComputerName]) VALUES ('')
GO

INSERT INTO [dbo].[Days] ([DayID], [Day]) VALUES
    ('0b1f0a01-0000-4000-8000-000000000001', 'Monday'),
    ('0b1f0a01-0000-4000-8000-000000000002', 'Tuesday'),
    ('0b1f0a01-0000-4000-8000-000000000003', 'Wednesday'),
    ('0b1f0a01-0000-4000-8000-000000000004', 'Thursday'),
    ('0b1f0a01-0000-4000-8000-000000000005', 'Friday'),
    ('0b1f0a01-0000-4000-8000-000000000006', 'Saturday'),
    ('0b1f0a01-0000-4000-8000-000000000007', 'Sunday')
GO

-- Imaging (006)
-- The tables of the clinical image viewer (006_Imaging ClinicalImageViewer); it reads and writes Images above.

CREATE TABLE [dbo].[ImageTypes] (
    [ImageTypeID] [uniqueidentifier] NOT NULL,
    [Name] [nvarchar](100) NULL,
    CONSTRAINT [PK_ImageTypes] PRIMARY KEY CLUSTERED ([ImageTypeID] ASC)
)
GO

CREATE TABLE [dbo].[ImageContrasting] (
    [ImageContrastID] [uniqueidentifier] NOT NULL,
    [ImageID] [uniqueidentifier] NOT NULL,
    [ImageTypeID] [uniqueidentifier] NULL,
    [StartX] [int] NULL,
    [StartY] [int] NULL,
    [EndX] [int] NULL,
    [EndY] [int] NULL,
    CONSTRAINT [PK_ImageContrasting] PRIMARY KEY CLUSTERED ([ImageContrastID] ASC)
)
GO

CREATE TABLE [dbo].[ImageContrastBrightness] (
    [ImageContrastBrightnessID] [uniqueidentifier] NOT NULL,
    [ImageID] [uniqueidentifier] NOT NULL,
    [Contrast] [int] NOT NULL,
    [Brightness] [int] NOT NULL,
    CONSTRAINT [PK_ImageContrastBrightness] PRIMARY KEY CLUSTERED ([ImageContrastBrightnessID] ASC)
)
GO

CREATE TABLE [dbo].[ImageRegistrationPoints] (
    [ImageRegistrationPointID] [uniqueidentifier] NOT NULL,
    [ImageID] [uniqueidentifier] NOT NULL,
    [ImageTypeID] [uniqueidentifier] NULL,
    [Ordinal] [int] NULL,
    [Name] [nvarchar](100) NULL,
    [x] [float] NULL,
    [y] [float] NULL,
    [Registered] [bit] NULL,
    CONSTRAINT [PK_ImageRegistrationPoints] PRIMARY KEY CLUSTERED ([ImageRegistrationPointID] ASC)
)
GO

CREATE TABLE [dbo].[ImageTypeCalculatedValues] (
    [ImageTypeCalculatedValueID] [uniqueidentifier] NOT NULL,
    [ImageTypeID] [uniqueidentifier] NULL,
    [Name] [nvarchar](100) NULL,
    [SDPlus] [float] NULL,
    [SDMinus] [float] NULL,
    [Optimal] [float] NULL,
    [Units] [nvarchar](20) NULL,
    CONSTRAINT [PK_ImageTypeCalculatedValues] PRIMARY KEY CLUSTERED ([ImageTypeCalculatedValueID] ASC)
)
GO

CREATE TABLE [dbo].[ImageCalculatedValues] (
    [ImageCalculatedValueID] [uniqueidentifier] NOT NULL,
    [ImageID] [uniqueidentifier] NOT NULL,
    [ImageTypeCalculatedValueID] [uniqueidentifier] NULL,
    [Name] [nvarchar](100) NULL,
    [Value] [float] NULL,
    [Available] [bit] NULL,
    CONSTRAINT [PK_ImageCalculatedValues] PRIMARY KEY CLUSTERED ([ImageCalculatedValueID] ASC)
)
GO

CREATE TABLE [dbo].[PatientsDisplayImageTypes] (
    [PatientsDisplayImageTypeID] [uniqueidentifier] NOT NULL,
    [PatientID] [uniqueidentifier] NULL,
    [ImageTypeID] [uniqueidentifier] NULL,
    CONSTRAINT [PK_PatientsDisplayImageTypes] PRIMARY KEY CLUSTERED ([PatientsDisplayImageTypeID] ASC)
)
GO

-- EmailSms (005): what WordInterop's merge and DictionaryParser read.
CREATE TABLE [dbo].[PatientsExams] (
    [PatientsExamID] [uniqueidentifier] NOT NULL,
    [PatientID] [uniqueidentifier] NOT NULL,
    [UserID] [uniqueidentifier] NULL,
    [Date] [datetime] NULL,
    [LiftUsed] [nvarchar](50) NULL,
    [LiftSide] [nvarchar](50) NULL,
    [NotesExam] [nvarchar](max) NULL,
    [NotesDoctor] [nvarchar](max) NULL,
    [NotesPatient] [nvarchar](max) NULL,
    [Diagnosis] [nvarchar](max) NULL,
    [CoMorbities] [nvarchar](max) NULL,
    [GoalsOfCare] [nvarchar](max) NULL,
    [ManagementPlan] [nvarchar](max) NULL,
    [Prognosis] [nvarchar](max) NULL,
    [xrRequestDate] [datetime] NULL,
    [xrRequestingDr] [uniqueidentifier] NULL,
    [xrIndication1] [nvarchar](200) NULL,
    [xrIndication2] [nvarchar](200) NULL,
    [xrIndication3] [nvarchar](200) NULL,
    [xrStudy1] [uniqueidentifier] NULL,
    [xrStudy2] [uniqueidentifier] NULL,
    [xrStudy3] [uniqueidentifier] NULL,
    [xrNumImages] [int] NULL,
    CONSTRAINT [PK_PatientsExams] PRIMARY KEY CLUSTERED ([PatientsExamID] ASC)
)
GO

CREATE TABLE [dbo].[Practices] (
    [PracticeID] [uniqueidentifier] NOT NULL,
    [PracticeName] [nvarchar](100) NULL,
    [Address1] [nvarchar](100) NULL,
    [Address2] [nvarchar](100) NULL,
    [Suburb] [nvarchar](50) NULL,
    [Postcode] [nvarchar](10) NULL,
    [State] [nvarchar](20) NULL,
    [Country] [nvarchar](50) NULL,
    [Telephone] [nvarchar](50) NULL,
    [Fax] [nvarchar](50) NULL,
    [EMail] [nvarchar](100) NULL,
    [Notes] [nvarchar](max) NULL,
    CONSTRAINT [PK_Practices] PRIMARY KEY CLUSTERED ([PracticeID] ASC)
)
GO

CREATE TABLE [dbo].[Practitioners] (
    [PractitionerID] [uniqueidentifier] NOT NULL,
    [PracticeID] [uniqueidentifier] NULL,
    [Title] [nvarchar](20) NULL,
    [GivenName] [nvarchar](50) NULL,
    [FamilyName] [nvarchar](50) NULL,
    [Email] [nvarchar](100) NULL,
    [Notes] [nvarchar](max) NULL,
    CONSTRAINT [PK_Practitioners] PRIMARY KEY CLUSTERED ([PractitionerID] ASC)
)
GO

CREATE TABLE [dbo].[Dictionaries] (
    [DictionaryID] [uniqueidentifier] NOT NULL,
    [Name] [nvarchar](100) NOT NULL,
    CONSTRAINT [PK_Dictionaries] PRIMARY KEY CLUSTERED ([DictionaryID] ASC)
)
GO

CREATE TABLE [dbo].[DictionaryHeadings] (
    [DictionaryHeadingID] [uniqueidentifier] NOT NULL,
    [DictionaryID] [uniqueidentifier] NOT NULL,
    [ShortCode] [nvarchar](50) NOT NULL,
    [DictionaryHeading] [nvarchar](200) NOT NULL,
    CONSTRAINT [PK_DictionaryHeadings] PRIMARY KEY CLUSTERED ([DictionaryHeadingID] ASC)
)
GO

CREATE TABLE [dbo].[MedicareItems] (
    [MedicareItemID] [uniqueidentifier] NOT NULL,
    [ItemNo] [nvarchar](20) NULL,
    [Description] [nvarchar](max) NULL,
    CONSTRAINT [PK_MedicareItems] PRIMARY KEY CLUSTERED ([MedicareItemID] ASC)
)
GO

CREATE TABLE [dbo].[HicapsFunds] (
    [ID] [uniqueidentifier] NOT NULL,
    [FundName] [nvarchar](100) NULL,
    CONSTRAINT [PK_HicapsFunds] PRIMARY KEY CLUSTERED ([ID] ASC)
)
GO

CREATE TABLE [dbo].[HicapsProvider] (
    [ID] [uniqueidentifier] NOT NULL,
    [ProviderName] [nvarchar](100) NULL,
    CONSTRAINT [PK_HicapsProvider] PRIMARY KEY CLUSTERED ([ID] ASC)
)
GO

CREATE TABLE [dbo].[Stocktakes] (
    [StocktakeID] [uniqueidentifier] NOT NULL,
    [DatePerformed] [datetime] NULL,
    CONSTRAINT [PK_Stocktakes] PRIMARY KEY CLUSTERED ([StocktakeID] ASC)
)
GO
