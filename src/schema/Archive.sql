-- An archive year's database: Brnmasters followed by the two two-digit years (Brnmasters2425).
CREATE TABLE artrans (loc varchar(5), custcode varchar(10), date datetime);
