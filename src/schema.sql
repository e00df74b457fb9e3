-- The outbox that R_Sender reads, in SQL that runs on SQL Server and on SQLite.
-- Text columns that R_Sender trims are NOT NULL, but CVALID_UNTIL: empty or NULL means no expiry.
-- CVALID_UNTIL and CPROCESS_DATE are yyyyMMdd text. CSTATUS is '00' (new) or '01' (claimed).
create table GST_EMAIL_OUTBOX (
    CEMAIL_ID varchar(50) not null primary key,
    CSMTP_ID varchar(20) not null default '',
    CEMAIL_FROM varchar(255) not null default '',
    CEMAIL_TO varchar(4000) not null default '',
    CEMAIL_CC varchar(4000) not null default '',
    CEMAIL_BCC varchar(4000) not null default '',
    CEMAIL_SUBJECT varchar(255) not null default '',
    CEMAIL_BODY text not null default '',
    LFLAG_HTML bit not null default 0,
    LFLAG_PRIORITY bit not null default 0,
    LFLAG_ACTIVE bit not null default 1,
    LFLAG_ERROR bit not null default 0,
    CSTATUS char(2) not null default '00',
    CVALID_UNTIL char(8) default '',
    CPROCESS_DATE char(8) not null default '',
    CERROR_MESSAGE varchar(4000) not null default '',
    DCREATE_DATE datetime not null default current_timestamp
);

create table GSM_SMTP_CONFIG (
    CSMTP_ID varchar(20) not null primary key,
    CSMTP_SERVER varchar(255) not null default '',
    CSMTP_PORT varchar(10) not null default '',
    CSMTP_CREDENTIAL_USER varchar(255) not null default '',
    CSMTP_CREDENTIAL_PASSWORD varchar(255) not null default '',
    LSUPPORT_SSL bit not null default 0
);

create table GST_EMAIL_ATTACHMENT (
    CEMAIL_ID varchar(50) not null,
    CFILE_NAME varchar(255) not null default '',
    CFILE_EXTENSION varchar(20) not null default '',
    OFILE image not null
);

create table GST_EMAIL_EMBEDDED (
    CEMAIL_ID varchar(50) not null,
    CFILE_ID varchar(255) not null default '',
    OFILE image not null
);
