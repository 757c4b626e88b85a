-- syslog.sdf: the system event log. The table data is created by classsyslog.load_lastbackup.
CREATE TABLE syslog (i bigint, type int, datestr nvarchar(8), timestr nvarchar(8), datetime nvarchar(30), username nvarchar(100), text nvarchar(255));
