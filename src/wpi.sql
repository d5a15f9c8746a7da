create table repo (id integer primary key autoincrement, reponame text unique, repourl text, dateadded text);
create table pkga (id integer primary key autoincrement, id_repo integer, pkgname text, pkgmajor text, pkgminor text, pkg32 boolean, pkg64 boolean, pkgfile text);
create table pkgi (id integer primary key autoincrement, pname text, major text, minor text, path text, dateadded text);
