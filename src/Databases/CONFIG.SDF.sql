-- CONFIG.SDF: settings as lookup/value rows, users and methods. The rows below are what users.initialise and
-- methods.initialise write on a factory reset (users.add and methods.add number them from 0).
CREATE TABLE config (lookup nvarchar(64), value nvarchar(256));
INSERT INTO config (lookup,value) VALUES ('users_protectionlevel','0');
INSERT INTO config (lookup,value) VALUES ('users_selectiontype','0');
INSERT INTO config (lookup,value) VALUES ('users_pinlength','3');
INSERT INTO config (lookup,value) VALUES ('users_maxage','0');
INSERT INTO config (lookup,value) VALUES ('users_rememberlastuser','0');
INSERT INTO config (lookup,value) VALUES ('users_prohibitrecycling','0');
INSERT INTO config (lookup,value) VALUES ('users_userlockout','0');
INSERT INTO config (lookup,value) VALUES ('users_fastchange','0');
INSERT INTO config (lookup,value) VALUES ('users_pinresetonly','0');
INSERT INTO config (lookup,value) VALUES ('users_keeploggedin','30');
INSERT INTO config (lookup,value) VALUES ('methods_usemethods','0');
INSERT INTO config (lookup,value) VALUES ('methods_selected','0');
INSERT INTO config (lookup,value) VALUES ('methods_hidenom','0');
INSERT INTO config (lookup,value) VALUES ('methods_selectmeth','0');
CREATE TABLE users (name nvarchar(100), pin nvarchar(20), tagid nvarchar(20), prevpins0 nvarchar(20), prevpins1 nvarchar(20), prevpins2 nvarchar(20), prevpins3 nvarchar(20), prevpins4 nvarchar(20), prevpins5 nvarchar(20), prevpins6 nvarchar(20), prevpins7 nvarchar(20), prevpins8 nvarchar(20), prevpins9 nvarchar(20), actualname nvarchar(100), dob nvarchar(20), rights int, i bigint);
INSERT INTO users (name,pin,tagid,actualname,dob,rights,i) VALUES ('unknown user','','','Unknown user',strftime('%Y-%m-%d %H:%M:%S','now','localtime'),0,0);
INSERT INTO users (name,pin,tagid,actualname,dob,rights,i) VALUES ('engineer','*9129','','Engineer',strftime('%Y-%m-%d %H:%M:%S','now','localtime'),255,1);
INSERT INTO users (name,pin,tagid,actualname,dob,rights,i) VALUES ('administrator','000','','Administrator',strftime('%Y-%m-%d %H:%M:%S','now','localtime'),255,2);
INSERT INTO users (name,pin,tagid,actualname,dob,rights,i) VALUES ('calibrator','355','','Calibrator',strftime('%Y-%m-%d %H:%M:%S','now','localtime'),3,3);
INSERT INTO users (name,pin,tagid,actualname,dob,rights,i) VALUES ('operator','123','','Operator',strftime('%Y-%m-%d %H:%M:%S','now','localtime'),1,4);
CREATE TABLE methods (name nvarchar(100), scale nvarchar(100), tc nvarchar(100), settemp float, stab_mode int, stab_parameter int, limits_0_parameter int, limits_0_lower float, limits_0_upper float, limits_1_parameter int, limits_1_lower float, limits_1_upper float, limits_2_parameter int, limits_2_lower float, limits_2_upper float, stab_value float, stab_noof int, resol int, eqconst_0 float, eqconst_1 float, eqconst_2 float, eqconst_3 float, secmode int, secscale nvarchar(100), sectc nvarchar(100), secresol int, i bigint, multi float, tubelength float, range int, eqconst_4 float, eqconst_5 float);
-- normal as for an ADP model (isADP): angular scale, no temperature correction.
INSERT INTO methods VALUES ('normal','angular (°a)','none',20,0,0,99,0,0,99,0,0,99,0,0,0,0,1,0,0,0,0,0,'angular (°a)','none',1,0,1,200,3,0,0);
INSERT INTO methods VALUES ('span','angular (°a)','quartz',20,0,1,99,0,0,99,0,0,99,0,0,0,0,1,0,0,0,0,0,'','',0,1,1,200,3,0,0);
