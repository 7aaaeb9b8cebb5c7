-- Stand-in for the ERP's SQL Server database, in PostgreSQL's dialect: the tables and the procedure
-- that the plug-in reads, with no rows. Loaded by start.sh into the database lanrevan.
CREATE TABLE documento (
    empresa varchar(10), tipodocto varchar(10), correlativo integer, glosa varchar(250),
    comentario1 varchar(250), comentario2 varchar(250), comentario3 varchar(250), comentario4 varchar(250),
    dpfechavto date, premolque varchar(50), codpago varchar(50), dfechavto date, telefono varchar(50), impresora varchar(50),
    PRIMARY KEY (empresa, tipodocto, correlativo));
CREATE TABLE documentod (
    empresa varchar(10), tipodocto varchar(10), correlativo integer, linea integer, producto varchar(30),
    analisis1 varchar(50), precio numeric(18,2), subtotal numeric(18,2), total numeric(18,2),
    PRIMARY KEY (empresa, tipodocto, correlativo, linea));
CREATE TABLE gen_tabcod (
    empresa varchar(10), tipo varchar(30), codigo varchar(30), descripcion varchar(100), texto varchar(250));
CREATE TABLE producto (
    empresa varchar(10), producto varchar(30), factor7 numeric(18,4), factor9 numeric(18,4),
    PRIMARY KEY (empresa, producto));
CREATE TABLE tipodocumentoformula (
    empresa varchar(10), tipodocto varchar(10), nombre varchar(30), porcentaje numeric(18,4),
    PRIMARY KEY (empresa, tipodocto, nombre));

-- The document's payment and delivery data; Exec SP_PE_Get_DatoAdj_FE reaches it as a set-returning function.
CREATE FUNCTION SP_PE_Get_DatoAdj_FE(p_empresa varchar, p_tipodocto varchar, p_correlativo integer)
RETURNS TABLE (DPfechavto text, PRemolque varchar, CodPago varchar, Dfechavto text, Telefono varchar, impresora varchar)
LANGUAGE sql AS $$
    SELECT d.dpfechavto::text, d.premolque, d.codpago, d.dfechavto::text, d.telefono, d.impresora FROM documento d
    WHERE d.empresa = p_empresa AND d.tipodocto = p_tipodocto AND d.correlativo = p_correlativo $$;

-- T-SQL joins strings with +.
CREATE FUNCTION tsql_concatenar(a text, b text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT a || b';
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = tsql_concatenar);
