-- The tables of SentIva; SQL Server and the stand-in in stubs/SqlServer take this script alike.
CREATE TABLE PLANCUENTAS (
    CODPLANCUENTA int PRIMARY KEY,
    NUMPLANCUENTA varchar(30),
    DESPLANCUENTA varchar(100)
);
CREATE TABLE IVA (
    CODIVA int PRIMARY KEY,
    CODUSUARIO int,
    CODEMPRESA int,
    NUMIVA varchar(10),
    DESIVA varchar(50),
    FECGRA datetime,
    PORCENTAJEIVA decimal(9, 4),
    COHEFICIENTE decimal(9, 4),
    PRIORIDAD int,
    CUENTADEBE int NULL,
    CUENTAHABER int NULL
);
