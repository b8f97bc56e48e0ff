-- SELRALIO's database (PostgreSQL): the tables and columns the middleware reads and writes.
-- Base logs every raw and filtered read; Filters stores filtered reads with the reader's location
-- and raises alerts for expired or deactivated items.
-- Shims for the SQL Server forms the given SQL uses: + joins strings, getdate() is the time now.
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
CREATE FUNCTION getdate() RETURNS timestamp AS 'SELECT localtimestamp' LANGUAGE sql;

CREATE TABLE rawlog (ReaderID text, EventData text, Timestamp timestamp, Antenna text);
CREATE TABLE filterlog (ReaderID text, EventData text, Timestamp timestamp, Antenna text);
-- Hosts that receive an alert (net send); Filters reads the second column.
CREATE TABLE kaipaddr (IpID serial PRIMARY KEY, IpAddr text);
CREATE TABLE KaLocMst (LocID integer PRIMARY KEY, LocDesc text);
CREATE TABLE KaDevMst (DevIpAddr text, DevAntNo text, DevLocID integer REFERENCES KaLocMst);
CREATE TABLE katagtrn (TagID text, TagTimestamp text, TagIpaddr text, Tagantno text, TagLocid text);
CREATE TABLE KaItmMst (ItmID integer PRIMARY KEY, ItmDesc text);
CREATE TABLE KaItmMap (ImTagId text, ImItmID integer, ImExpDt timestamp, ImActive integer);
