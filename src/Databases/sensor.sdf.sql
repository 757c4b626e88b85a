-- sensor.sdf: the current (0), last (1) and factory (2) calibration, as classcalibitem.initialise leaves them.
CREATE TABLE items (type int, vledsp float, spanaim float, spanconst float, lastzerodate nvarchar(20), lastzeroby nvarchar(100), lastzerodetails nvarchar(255), lastzeroaim float, lastspandate nvarchar(20), lastspanby nvarchar(100), lastspandetails nvarchar(255), lastspanaim float);
INSERT INTO items VALUES (0,2.3,33.6,1,'--/--/-- --:--','-','-',0,'--/--/-- --:--','factory','-',33.6);
INSERT INTO items VALUES (1,2.3,33.6,1,'--/--/-- --:--','-','-',0,'--/--/-- --:--','factory','-',33.6);
INSERT INTO items VALUES (2,2.3,33.6,1,'--/--/-- --:--','-','-',0,'--/--/-- --:--','factory','-',33.6);
CREATE TABLE config (lookup nvarchar(64), value nvarchar(256));
INSERT INTO config (lookup,value) VALUES ('calib_wavconst','0');
