create table admempresa (n_comercial varchar(100), rut varchar(15));
create table ctccomprmm (empresa varchar(10), subsistema varchar(10), f_comp date, documento varchar(10), num_docum integer, libro varchar(20), rut_persona varchar(15));
create table ctdcomprmm (empresa varchar(10), subsistema varchar(10), f_comp date, documento varchar(10), num_docum integer, secuencia integer, centro varchar(20), centro2 varchar(20), auxiliar varchar(20));
create table ctmcentros (centro varchar(20), req_auxiliar varchar(1));
