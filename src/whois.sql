CREATE TABLE whoisDomain (domain VARCHAR(60), strWhois LONGTEXT, strDate DATETIME);
