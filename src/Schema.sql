-- The tables of the staging and PlanNet databases, named as in App.config. Run with sqlite3 in the
-- service's working folder: it makes the two databases where they are missing.
ATTACH 'Staging.mdb' AS staging;
CREATE TABLE IF NOT EXISTS staging.publishtable (FileID integer primary key, displayfilename text, publisheddate datetime, status text);
ATTACH 'PlanNet.mdf' AS plannet;
CREATE TABLE IF NOT EXISTS plannet.proposals (filename text, address text, street text, town text, postcode text);
