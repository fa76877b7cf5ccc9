-- The tables that the fax service reads and writes. Run on the service's database:
--   psql -f Lorvidor.NET.Services.sql
-- Firms: the code and the alias that goes into a sent fax's contact file.
CREATE TABLE IF NOT EXISTS SYS_AZI (
	RECORD_ID SERIAL PRIMARY KEY,
	CDAZI TEXT NOT NULL,
	AZALS TEXT
);
-- Settings by key, for a firm or for none (CDAZI '').
CREATE TABLE IF NOT EXISTS SYS_CFG (
	RECORD_ID SERIAL PRIMARY KEY,
	CFKEY TEXT NOT NULL,
	CDAZI TEXT NOT NULL DEFAULT '',
	CFVAL TEXT,
	UNIQUE (CFKEY, CDAZI)
);
-- Faxes. FXTYP: 1 sent, 2 received, 3 to send, 4 handed to the fax server, 6 failed.
CREATE TABLE IF NOT EXISTS SYS_FAX (
	RECORD_ID SERIAL PRIMARY KEY,
	CDAZI TEXT,
	FXTYP INTEGER,
	FXSTA INTEGER,
	FXNUM TEXT,
	FXRAS TEXT,
	FXDAT TIMESTAMP,
	FXOBJ TEXT,
	FXTXT TEXT,
	FXREF TEXT,
	FXRE2 TEXT
);
-- Attachments of any table's rows: ATTBL the table, ATKEY the row's RECORD_ID, ATDOC the file.
CREATE TABLE IF NOT EXISTS SYS_ATT (
	RECORD_ID SERIAL PRIMARY KEY,
	ATTBL TEXT NOT NULL,
	ATKEY INTEGER NOT NULL,
	ATNAM TEXT,
	ATDOC BYTEA
);
