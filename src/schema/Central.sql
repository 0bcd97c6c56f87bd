-- The central database of costring. FREEZE keeps the branches' freeze columns in their order,
-- since the branches' rows are copied into it with select *.
CREATE TABLE BRNLOC (loc varchar(5), shrtnm varchar(30));
CREATE TABLE FREEZE (loc varchar(5), repcode varchar(10), name varchar(100), remarks varchar(200), frdate datetime,
    letternum varchar(30), origdate datetime, crn varchar(20), frzrem varchar(20));
CREATE TABLE FREEZETRANS (opcode varchar(20), loc varchar(5), repcode varchar(10), remarks varchar(200), frdate datetime,
    editremarks varchar(200), status varchar(20), editdt datetime, crn varchar(20));
CREATE TABLE ERRLOGREP (loc varchar(5), name varchar(max), startdt varchar(30), enddt varchar(30), status varchar(100));
