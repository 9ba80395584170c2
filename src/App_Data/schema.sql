-- The tables that the OP prescriptions page reads and writes (SQLite).

-- The frequency master, and the times of day of each frequency (FMN_TIME as 08:00 AM).
CREATE TABLE Frequency (
    FM_CODE INTEGER PRIMARY KEY,
    FM_DESC TEXT NOT NULL
);
CREATE TABLE FrequencyTime (
    FM_CODE INTEGER NOT NULL REFERENCES Frequency,
    FMC_DESC TEXT NOT NULL,
    FMN_TIME TEXT NOT NULL
);

-- An OP prescription and its medicines. ExternalMedicine 'Y': ItemCode is the external medicine's code.
-- FrequencyCode is left empty for a medicine given on several frequencies: OPMultiDosage holds those.
CREATE TABLE OPPrescription (
    opn_key INTEGER PRIMARY KEY,
    PtNo TEXT NOT NULL,
    DoCode TEXT NOT NULL,
    VisitDate TEXT NOT NULL
);
CREATE TABLE OPPrescriptionLine (
    ItemSlno INTEGER PRIMARY KEY,
    opn_key INTEGER NOT NULL REFERENCES OPPrescription,
    ItemCode TEXT NOT NULL,
    ExternalMedicine TEXT NOT NULL DEFAULT 'N',
    GenericCode TEXT,
    GenericName TEXT,
    MedicineName TEXT NOT NULL,
    Strength TEXT,
    UOMCode TEXT,
    Dosage REAL,
    FrequencyCode INTEGER REFERENCES Frequency,
    RouteCode INTEGER,
    Route TEXT,
    Period INTEGER,
    PeriodType TEXT,
    TotalQty REAL,
    Mrp REAL,
    Remarks TEXT,
    RemarkCode INTEGER,
    CatagoryAlias TEXT,
    Time TEXT NOT NULL,
    Status INTEGER NOT NULL DEFAULT 0
);
CREATE TABLE OPMultiDosage (
    ItemSlno INTEGER NOT NULL REFERENCES OPPrescriptionLine,
    MutiDosage INTEGER NOT NULL REFERENCES Frequency,
    Period INTEGER,
    PeriodType TEXT,
    Cancelled TEXT NOT NULL DEFAULT 'N'
);

-- The IP prescription: a consultation of an admission, its medicines (ItemSlno: the OP line saved),
-- their times and their multi-frequency lines.
CREATE TABLE IPConsult (
    ConsultSlno INTEGER PRIMARY KEY,
    PatientNo TEXT NOT NULL,
    IpNo TEXT NOT NULL,
    DoctorCode TEXT NOT NULL,
    VisitDate TEXT NOT NULL,
    UserCode TEXT NOT NULL,
    RequestNo TEXT
);
CREATE TABLE IPPrescription (
    IPLineSlno INTEGER PRIMARY KEY,
    ConsultSlno INTEGER NOT NULL REFERENCES IPConsult,
    PatientNo TEXT NOT NULL,
    ItemSlno INTEGER NOT NULL,
    ItemCode TEXT,
    ExternalMedicineCode INTEGER,
    GenericCode TEXT,
    GenericName TEXT,
    MedicineName TEXT,
    Strength TEXT,
    UOM TEXT,
    Dosage REAL,
    Frequency INTEGER,
    FrequencyDesc TEXT,
    FMCode TEXT,
    Route INTEGER,
    Period INTEGER,
    PeriodType TEXT,
    TotalQty REAL,
    Mrp REAL,
    Remarks TEXT,
    RemarkCode INTEGER,
    VSCCatagory TEXT,
    ScheduleTime TEXT,
    PrescDate TEXT,
    MultiDosageMark TEXT,
    MultiDosageQty REAL,
    MultiDosageFreq TEXT,
    IsSchedGeneration TEXT,
    IsMedReqToPharmacy TEXT,
    OnceOnly TEXT,
    MhCode TEXT,
    UserCode TEXT
);
CREATE TABLE IPFrequency (
    IPLineSlno INTEGER NOT NULL REFERENCES IPPrescription,
    ItemCode TEXT,
    FreqId INTEGER,
    FreqTime TEXT,
    FMCode TEXT
);
CREATE TABLE IPMultiDosage (
    IPLineSlno INTEGER NOT NULL REFERENCES IPPrescription,
    ItemCode TEXT,
    DosageCode INTEGER,
    OMNDays INTEGER,
    OMNSlNo INTEGER,
    IMNSlno INTEGER,
    PeriodType TEXT,
    FMCode TEXT,
    ExternalMedCode INTEGER
);
