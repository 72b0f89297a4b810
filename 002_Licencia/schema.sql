create table producto (codigo varchar(50) primary key);
