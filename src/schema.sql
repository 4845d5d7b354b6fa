-- The display's database: the plainest tables that TVDisplaySystemBLL and SettingsBLL read.
-- The rest of the hospital system writes the calls, the queue, the bookings and the schedules.

CREATE TABLE HOSPITAL_SETTINGS (
    FTP_IMAGE_PATH varchar(200) NOT NULL DEFAULT '',
    FTP_USER_NAME varchar(50) NOT NULL DEFAULT '',
    FTP_PASSWORD varchar(50) NOT NULL DEFAULT '',
    WEB_IMAGE_PATH varchar(200) NOT NULL DEFAULT ''
);
INSERT INTO HOSPITAL_SETTINGS DEFAULT VALUES;

CREATE TABLE TV_DISPLAY_UNIT (
    TDN_SLNO integer PRIMARY KEY,
    MH_CODE varchar(10) NOT NULL,
    TDC_TYPE varchar(10) NOT NULL DEFAULT 'OP',
    TDC_IPADDRESS varchar(50),
    TDC_DISPLAYTITLE varchar(100),
    TDC_SHOWHEADER varchar(1) NOT NULL DEFAULT 'Y',
    TDC_SCROLLNEWS varchar(1) NOT NULL DEFAULT 'N',
    TDN_MSGSCROLLDURATION integer,
    TDN_DOCTORSCROLLDURATION integer,
    TDC_VIDEODISPLAY varchar(1) NOT NULL DEFAULT 'N',
    TDC_VIDEOPOS varchar(3),
    TDN_VIDEOWIDTHPERC integer,
    TDN_VIDEOHEIGHTPERC integer,
    TDN_FONTSIZEPROPORTION numeric,
    TDN_NOTOKENS integer,
    TDC_TOKENVIEW varchar(1) NOT NULL DEFAULT 'Y',
    TDC_TOKENSPEECH varchar(1) NOT NULL DEFAULT 'Y',
    TDC_PID varchar(1) NOT NULL DEFAULT 'Y',
    TDC_PNAME varchar(1) NOT NULL DEFAULT 'Y',
    TDC_PGENDERAGE varchar(1) NOT NULL DEFAULT 'N',
    TDC_PPHOTO varchar(1) NOT NULL DEFAULT 'N',
    TDC_PCALLROOM varchar(1) NOT NULL DEFAULT 'Y',
    TDC_BILLNO varchar(1) NOT NULL DEFAULT 'N',
    TDC_DOCTORVIEW varchar(1) NOT NULL DEFAULT 'N',
    TDC_OPNEXTTOKENVIEW varchar(1) NOT NULL DEFAULT 'N'
);

CREATE TABLE DOCTOR (
    DO_CODE varchar(10) PRIMARY KEY,
    DOC_NAME varchar(100) NOT NULL,
    SAC_ALIAS varchar(10),
    DPC_DESC varchar(100)
);

CREATE TABLE DOCTOR_LEAVE (
    DO_CODE varchar(10) NOT NULL REFERENCES DOCTOR,
    LEAVE_DATE date NOT NULL
);

-- One row for each call of a patient to a room or counter.
CREATE TABLE TV_PATIENT_CALL (
    PCN_SLNO serial PRIMARY KEY,
    MH_CODE varchar(10) NOT NULL,
    TDN_SLNO integer NOT NULL,
    VSN_TOKEN integer,
    DO_CODE varchar(10),
    CS_CODE varchar(10),
    PT_NO varchar(20),
    PCC_PATIENTNAME varchar(100),
    PCC_PGENDERAGE varchar(20),
    PCC_TYPE varchar(2) NOT NULL DEFAULT 'OP',
    PTC_PATIENTIMAGENAME varchar(100),
    TRC_DISPLAYNAME varchar(50),
    COUNTERNAME varchar(50),
    PCC_BILLNO varchar(20),
    PCD_CALLTIME timestamp NOT NULL DEFAULT now()
);

-- Today's out-patient queue: a patient waits until a call for that doctor is made.
CREATE TABLE OP_VISIT (
    MH_CODE varchar(10) NOT NULL,
    DO_CODE varchar(10) NOT NULL,
    CS_CODE varchar(10) NOT NULL,
    VSN_TOKEN integer NOT NULL,
    PT_NO varchar(20) NOT NULL,
    PCC_PATIENTNAME varchar(100),
    VSD_DATE date NOT NULL DEFAULT current_date
);

CREATE TABLE BOOKING (
    BK_SLNO serial PRIMARY KEY,
    PT_NO varchar(20) NOT NULL,
    DO_CODE varchar(10) NOT NULL,
    BK_DATE date NOT NULL
);

-- Calls of the OP reception's token system.
CREATE TABLE TOKEN_CALL (
    TTN_SLNO serial PRIMARY KEY,
    MH_CODE varchar(10) NOT NULL,
    TDN_SLNO integer NOT NULL,
    TTN_TOKEN varchar(20) NOT NULL,
    TOKENNUMBER integer,
    NOOFCALLS integer NOT NULL DEFAULT 1,
    TTD_CALLTIME timestamp NOT NULL DEFAULT now(),
    ROOMNAME varchar(50)
);

-- Text messages (TSC_DISPLAYTYPE 'TT') and videos ('VD'), for all centres (TSC_DISPLAYIN 'AC'),
-- one display (SD) or one centre (SC), in a period (TSC_SCHTYPE 'P') or a daily time window.
CREATE TABLE TV_SCHEDULE (
    TSC_SLNO serial PRIMARY KEY,
    TSC_DISPLAYTYPE varchar(2) NOT NULL,
    TSC_TEXTMESSAGE varchar(500),
    TSC_FILENAME varchar(500),
    TSC_FILETYPE varchar(1),
    TSC_DISPLAYIN varchar(2) NOT NULL,
    TSC_SCHTYPE varchar(1) NOT NULL,
    TSD_STARTTIME timestamp NOT NULL,
    TSD_ENDTIME timestamp NOT NULL,
    MH_CODE varchar(10),
    TDN_SLNO integer
);
