-- A branch's database (the constring catalog, Brnmasters, and each branch's Brnmasters behind
-- its linked server): the tables and columns that the programs' SQL names.
CREATE TABLE curloc (loc varchar(5), outgngser varchar(100), outgngprt int, yearst datetime);
CREATE TABLE offcode (code varchar(5), othbrnloc varchar(50), othbrnfet varchar(200), custcareid varchar(100),
    fzdesg varchar(100), fzmail varchar(500), acctemail varchar(500), stocksid varchar(500), rmmail varchar(500));
CREATE TABLE sbucode (code varchar(5), name varchar(50), divcat varchar(50));
CREATE TABLE mktuser (uidcode varchar(50), designation varchar(100), flowcode varchar(10));
CREATE TABLE apprflow (mloc varchar(5), regrp varchar(5), lclappcode varchar(10), extappcode varchar(10), ab3yrapcode varchar(10));
CREATE TABLE custmast (custcode varchar(10), offcode varchar(5), name varchar(100), bifur varchar(5), sbutyp varchar(5),
    fzdays int, fzamt numeric(15,2), ufzdays int, curbln numeric(15,2), crperiod int, fzuzrsmse varchar(500),
    typcust char(1), datecr datetime, crn varchar(20));
CREATE TABLE age_dr (loc varchar(5), custcode varchar(10), ddate datetime, amount numeric(15,2));
CREATE TABLE age_cr (loc varchar(5), custcode varchar(10), ddate datetime, amount numeric(15,2));
CREATE TABLE permdccd (loc varchar(5), custcode varchar(10), date datetime, invamt numeric(15,2), chqclr char(1));
CREATE TABLE freeze (loc varchar(5), repcode varchar(10), name varchar(100), remarks varchar(200), frdate datetime,
    letternum varchar(30), origdate datetime, crn varchar(20), frzrem varchar(20));
-- The auto freezes and unfreezes write no letternum here, while the copy to the other branches
-- takes their rows by the auto freeze's letter number: that number is the default.
CREATE TABLE freezetrans (opcode varchar(20), loc varchar(5), repcode varchar(10), remarks varchar(200), frdate datetime,
    editremarks varchar(200), status varchar(20), editdt datetime, crn varchar(20), letternum varchar(30) DEFAULT 'AC:4739/15-1-14');
CREATE TABLE ERRLOGREP (loc varchar(5), name varchar(max), startdt varchar(30), enddt varchar(30), status varchar(100));
CREATE TABLE promote (repcode varchar(10), typdoc char(1), isbn varchar(20), qtybal int, price numeric(15,2),
    discount numeric(5,2), apprdt datetime);
CREATE TABLE stkappg (repcode varchar(10), typdoc char(1), isbn varchar(20), appqty int, listprice numeric(15,2), appstat char(1));
CREATE TABLE titledet (isbn varchar(20), regrp varchar(5), discount numeric(5,2));
CREATE TABLE stkrtnrem (reqno varchar(20), designation varchar(20), date datetime);
CREATE TABLE artrans (loc varchar(5), custcode varchar(10), date datetime);
-- The location's invoice lines: the code names this table invdet followed by the location code.
CREATE TABLE invdet01 (custcode varchar(10), isbn varchar(20), invtyp char(1), retreq varchar(20), retreqdt datetime,
    reqretqty int, listprice numeric(15,2), disper numeric(5,2));
