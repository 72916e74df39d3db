-- Two accounts of the chart of accounts, which another part of the larger program keeps.
INSERT INTO PLANCUENTAS (CODPLANCUENTA, NUMPLANCUENTA, DESPLANCUENTA) VALUES
    (1, '1.1.05.01', 'IVA credito fiscal'),
    (2, '2.1.04.01', 'IVA debito fiscal');
