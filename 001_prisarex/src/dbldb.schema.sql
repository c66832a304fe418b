-- Base modèle dbldb : tables d'un projet Prisarex (SQL Jet, une instruction par point-virgule).
-- Types et clés comme DblDbSql.CreateTables et DblDbJet.GetFieldTypeDef ; structure contrôlée par DblDb.Struct.
create table [dbl] (
[file_id] int not null,
[key] varchar(200) not null,
[updated_on] datetime null,
[updated_by] varchar(50) null,
[value] varchar(255) null,
constraint [dbl_pk] primary key ([file_id],[key])
);

create table [dbl_files] (
id identity not null,
[created_on] datetime not null,
[created_by] varchar(50) null,
[f_name] varchar(100) not null,
[f_source] varchar(255) null,
[f_table] varchar(50) not null,
[f_records] int null,
[f_struct] memo null,
[f_ddbl_date] datetime null,
[f_ddbl_sc1] int null,
[f_ddbl_sc2] int null,
[f_dedup_date] datetime null,
[f_dedup_sc1] int null,
[f_dedup_sc2] int null,
[f_dedup_ref] int null,
constraint [dbl_files_pk] primary key ([id])
);

create table [dbl_log] (
id identity not null,
[created_on] datetime null,
[created_by] varchar(50) null,
[l_event] int not null,
[l_text] varchar(255) null,
[l_data] memo null,
constraint [dbl_log_pk] primary key ([id])
);

create table [dbl_ref_communes_insee] (
[id] int not null,
[CDC] int null,
[CHEFLIEU] int null,
[REG] int null,
[DEP] varchar(3) null,
[COM] int null,
[AR] int null,
[CT] int null,
[TNCC] int null,
[ARTN] int null,
[NOM] varchar(55) not null,
constraint [dbl_ref_communes_insee_pk] primary key ([id])
);

insert into [dbl] ([file_id],[key],[value]) values (0,'version','16');
