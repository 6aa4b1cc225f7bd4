CREATE TABLE dateli (keyeli integer PRIMARY KEY, logeli varchar(100));
CREATE TABLE datclf (keyclf integer PRIMARY KEY, barclf integer, estclf char(1));
CREATE TABLE datfac (fecfac date, punfac integer, secfac integer, totfac float8, elifac integer);

CREATE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible
  LANGUAGE sql AS 'SELECT coalesce($1, $2)';

CREATE FUNCTION facbyy(purext integer, tddext varchar, fveext timestamp, resext integer,
  sysext timestamp, totext float8, basext float8, ivaext float8, efeext float8,
  tcrext float8, tdbext float8, cmkext float8, pesext float8, otrext float8,
  hymext integer, swxext varchar, recext float8, fobext varchar, rucext integer,
  desext varchar, eliext integer, usuext integer, OUT errext varchar)
  LANGUAGE sql AS
  'INSERT INTO datfac VALUES (sysext::date, purext, resext, totext, eliext) RETURNING ''''::varchar';

GRANT SELECT ON dateli, datclf TO score;
GRANT SELECT, INSERT ON datfac TO score;
