-- Schema of data.dbs, the settings read beside the exe by yedeklemeyukle and mailoku.
-- Make it with: sqlite3 data.dbs < data.sql
-- Every value is text; flags are "0" or "1"; saat is "HH:mm".
CREATE TABLE genel (
  gecdizin TEXT NOT NULL DEFAULT '',
  dsifrele TEXT NOT NULL DEFAULT '0',
  ayarydk TEXT NOT NULL DEFAULT '0',
  shut TEXT NOT NULL DEFAULT '0',
  winstart TEXT NOT NULL DEFAULT '0'
);
CREATE TABLE yedek (
  id TEXT NOT NULL DEFAULT '',
  genelon TEXT NOT NULL DEFAULT '0',
  sqlon TEXT NOT NULL DEFAULT '0',
  servison TEXT NOT NULL DEFAULT '0',
  dosyaon TEXT NOT NULL DEFAULT '0',
  localon TEXT NOT NULL DEFAULT '0',
  agon TEXT NOT NULL DEFAULT '0',
  ftpon TEXT NOT NULL DEFAULT '0',
  ack TEXT NOT NULL DEFAULT '',
  saat TEXT NOT NULL DEFAULT '',
  adet TEXT NOT NULL DEFAULT '7',
  start TEXT NOT NULL DEFAULT '0',
  shut TEXT NOT NULL DEFAULT '0',
  local TEXT NOT NULL DEFAULT '',
  local1 TEXT NOT NULL DEFAULT '',
  ag TEXT NOT NULL DEFAULT '',
  ftpserver TEXT NOT NULL DEFAULT '',
  port TEXT NOT NULL DEFAULT '21',
  ftpaltkls TEXT NOT NULL DEFAULT '',
  ftpuser TEXT NOT NULL DEFAULT '',
  ftppas TEXT NOT NULL DEFAULT '',
  sqlserver TEXT NOT NULL DEFAULT '',
  sqluser TEXT NOT NULL DEFAULT '',
  sqlpas TEXT NOT NULL DEFAULT '',
  sqlbackup TEXT NOT NULL DEFAULT '0',
  dosyabackup TEXT NOT NULL DEFAULT '0',
  sifagon TEXT NOT NULL DEFAULT '0',
  paypc TEXT NOT NULL DEFAULT '',
  paykls TEXT NOT NULL DEFAULT '',
  payuser TEXT NOT NULL DEFAULT '',
  paypas TEXT NOT NULL DEFAULT '',
  rstftpon TEXT NOT NULL DEFAULT '0'
);
CREATE TABLE database (
  yref TEXT NOT NULL DEFAULT '',
  zip TEXT NOT NULL DEFAULT '0',
  name TEXT NOT NULL DEFAULT ''
);
CREATE TABLE servis (
  yref TEXT NOT NULL DEFAULT '',
  name TEXT NOT NULL DEFAULT '',
  "desc" TEXT NOT NULL DEFAULT ''
);
CREATE TABLE dosya (
  yref TEXT NOT NULL DEFAULT '',
  drm TEXT NOT NULL DEFAULT '0',
  zip TEXT NOT NULL DEFAULT '0',
  tur TEXT NOT NULL DEFAULT '',
  dosya TEXT NOT NULL DEFAULT '',
  yol TEXT NOT NULL DEFAULT ''
);
CREATE TABLE mail (
  tip TEXT NOT NULL DEFAULT '0',
  mailon TEXT NOT NULL DEFAULT '0',
  konu TEXT NOT NULL DEFAULT '',
  gonmail TEXT NOT NULL DEFAULT '',
  almail TEXT NOT NULL DEFAULT '',
  smtp TEXT NOT NULL DEFAULT '',
  port TEXT NOT NULL DEFAULT '25-False',
  user TEXT NOT NULL DEFAULT '',
  sifre TEXT NOT NULL DEFAULT ''
);
