-- Rows a new database needs for the program to start: company 1 with its central branch 001 (the number
-- the integration looks it up by), its cost centre and its currency (the guarani), user ADMIN with
-- password admin holding every module of system 9 (Integración Contable) with all permissions, the
-- configuration row and the fiscal year 2026 (CONPARAMETRO).
INSERT INTO EMPRESA (CODEMPRESA, DESEMPRESA, NOMFANTASIA, NOMCONTRIBUYENTE, RUCCONTRIBUYENTE, DIRECCION, TELEFONO)
VALUES (1, 'EMPRESA DE PRUEBA S.A.', 'EMPRESA DE PRUEBA', 'EMPRESA DE PRUEBA S.A.', '80000000-1', 'ASUNCION', '021 000 000')

INSERT INTO SUCURSAL (CODSUCURSAL, CODEMPRESA, NUMSUCURSAL, DESSUCURSAL, TIPO, CODSUCURSALPERTENECE, INTEGRATRANSFERENCIA)
VALUES (1, 1, '001', 'CASA CENTRAL', 1, 1, 0)

-- The integration screens propose the cost centre with PRIORIDAD 1.
INSERT INTO CENTROCOSTO (CODCENTRO, CODEMPRESA, CODSUCURSAL, NUMCENTRO, DESCENTRO, PRIORIDAD)
VALUES (1, 1, 1, '001', 'CASA CENTRAL', 1)

INSERT INTO MONEDA (CODMONEDA, CODEMPRESA, NUMMONEDA, DESMONEDA, SIMBOLO, DECIMALES, PRIORIDAD, CODUSUARIO, FECGRA)
VALUES (1, 1, '1', 'GUARANI', 'Gs.', 0, 1, 1, GETDATE())

INSERT INTO USUARIO (CODUSUARIO, CODEMPRESA, DESUSUARIO, PASSUSUARIO, NIVELCUENTA, USUGRA, FECGRA)
VALUES (1, 1, 'ADMIN', 'admin', 1, 1, GETDATE())

INSERT INTO SISTEMAS (CODSISTEMAS, CODEMPRESA, NUMSISTEMAS, DESSISTEMAS, CODUSUARIO, FECGRA)
VALUES (9, 1, '9', 'INTEGRACION CONTABLE', 1, GETDATE())

-- The systems whose movements the integration proposes; a proposal keeps its system's code.
INSERT INTO SISTEMAS (CODSISTEMAS, CODEMPRESA, NUMSISTEMAS, DESSISTEMAS, CODUSUARIO, FECGRA) VALUES
    (2, 1, '2', 'STOCK', 1, GETDATE()),
    (3, 1, '3', 'VENTAS Y COBRANZAS', 1, GETDATE()),
    (4, 1, '4', 'BANCOS', 1, GETDATE()),
    (5, 1, '5', 'MOVIMIENTOS BANCARIOS', 1, GETDATE()),
    (7, 1, '7', 'COMPRAS Y PAGOS', 1, GETDATE()),
    (8, 1, '8', 'CAJA', 1, GETDATE()),
    (11, 1, '11', 'SUELDOS', 1, GETDATE())

INSERT INTO MODULOS (CODMODULO, CODEMPRESA, CODSISTEMAS, DESMODULO, USUARIO, FECGRA) VALUES
    (1, 1, 9, 'Usuario', 1, GETDATE()),
    (2, 1, 9, 'Monedas y Cotización', 1, GETDATE()),
    (3, 1, 9, 'Configuración', 1, GETDATE()),
    (4, 1, 9, 'Propuestas de Asientos', 1, GETDATE()),
    (5, 1, 9, 'Eliminar Propuestas de Asientos', 1, GETDATE()),
    (6, 1, 9, 'Generación de Asientos', 1, GETDATE()),
    (7, 1, 9, 'Reversión de Asientos', 1, GETDATE()),
    (8, 1, 9, 'Reversión del Libro de Ventas', 1, GETDATE()),
    (9, 1, 9, 'Reversión del Libro de Compras', 1, GETDATE()),
    (10, 1, 9, 'Integración de Ventas - Stock', 1, GETDATE()),
    (11, 1, 9, 'Integración de Ventas - Clientes', 1, GETDATE()),
    (12, 1, 9, 'Integración de Compras - Stock', 1, GETDATE()),
    (13, 1, 9, 'Integración de Compras - Proveedores', 1, GETDATE()),
    (14, 1, 9, 'Devoluciones de Ventas', 1, GETDATE()),
    (15, 1, 9, 'Devoluciones de Compras', 1, GETDATE()),
    (16, 1, 9, 'Transferencias de Productos', 1, GETDATE()),
    (17, 1, 9, 'Ajustes', 1, GETDATE()),
    (18, 1, 9, 'Cobros a Clientes', 1, GETDATE()),
    (19, 1, 9, 'Pagos a Proveedores', 1, GETDATE()),
    (20, 1, 9, 'Depósitos', 1, GETDATE()),
    (21, 1, 9, 'Cheques', 1, GETDATE()),
    (22, 1, 9, 'Costos de Ventas', 1, GETDATE()),
    (23, 1, 9, 'Provisión de Sueldo', 1, GETDATE()),
    (24, 1, 9, 'Liquidación Mensual', 1, GETDATE()),
    (25, 1, 9, 'Liquidación de Anticipo', 1, GETDATE()),
    (26, 1, 9, 'Acreditación de Anticipo', 1, GETDATE()),
    (27, 1, 9, 'Producción de Matadero', 1, GETDATE()),
    (28, 1, 9, 'Orden de Producción de Balanceados', 1, GETDATE()),
    (29, 1, 9, 'Madre', 1, GETDATE()),
    (30, 1, 9, 'Cuentas Contables de Clientes', 1, GETDATE()),
    (31, 1, 9, 'Cuentas Contables de Proveedores', 1, GETDATE()),
    (32, 1, 9, 'Cuentas Contables de Productos', 1, GETDATE()),
    (33, 1, 9, 'Cuentas Contables de Comprobantes', 1, GETDATE()),
    (34, 1, 9, 'Cuentas Contables de Tipos de Gastos', 1, GETDATE()),
    (35, 1, 9, 'Cuentas Contables de Tipos de Débitos', 1, GETDATE()),
    (36, 1, 9, 'Cuentas Contables de Tipos de Créditos', 1, GETDATE()),
    (37, 1, 9, 'Control de Ventas en el Libro', 1, GETDATE()),
    (38, 1, 9, 'Control de Compras en el Libro', 1, GETDATE()),
    (39, 1, 9, 'Control de Transferencias', 1, GETDATE()),
    (40, 1, 9, 'Control de Producción de Matadero', 1, GETDATE()),
    (41, 1, 9, 'Control de Pagos a Proveedores', 1, GETDATE()),
    (42, 1, 9, 'Control de Orden de Producción', 1, GETDATE()),
    (43, 1, 9, 'Control de Devoluciones de Ventas', 1, GETDATE()),
    (44, 1, 9, 'Control de Depósitos', 1, GETDATE()),
    (45, 1, 9, 'Control de Costos de Ventas', 1, GETDATE()),
    (46, 1, 9, 'Control de Cobros a Clientes', 1, GETDATE()),
    (47, 1, 9, 'Control de Cheques', 1, GETDATE()),
    (48, 1, 9, 'Control de Ajustes', 1, GETDATE()),
    (49, 1, 9, 'Reversion de Asientos de Costos', 1, GETDATE()),
    (50, 1, 9, 'Reversion de Asientos de Pagos', 1, GETDATE()),
    (51, 1, 9, 'Reversion de Asientos de Devolución', 1, GETDATE()),
    (52, 1, 9, 'Reversion de Asientos de Cobranzas', 1, GETDATE()),
    (53, 1, 9, 'Reversion de Asientos de Bancos', 1, GETDATE())

INSERT INTO MODULOUSUARIO (CODMODULO, CODUSUARIO, CODEMPRESA, [SELECT], [INSERT], [UPDATE], [DELETE], [PRINT], ANULAR, [DESC], LIMITECREDITO, VENCIDAS, FECGRA)
SELECT CODMODULO, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, 1, GETDATE() FROM MODULOS

INSERT INTO CONFIGURACION (CODCONFIGURACION, CODEMPRESA, CODUSUARIO, FECGRA, MONEDA1, CANDECIMALESIMPORTE, CANDECIMALESCANTIDAD,
    PRODUCTO1, PRODUCTO2, PRODUCTO3, CALCIVA, CALCDESC, PORCENDESC, COSTOPP, COSTOUC, FORMATOFECHA,
    COLOR1, COLOR2, COLOR3, COLOR4, COLOR5, COLOR6, COLOR7, COLOR8, COLOR9, COLOR10,
    TAMANO1, TAMANO2, TAMANO3, TAMANO4, TAMANO5, TAMANO6,
    CONCOMPRAS, CONVENTAS, CONCAJA, CONCOBROS, CONPAGOS, CONBANCOS, CONDEVO, CONTRANSFER, CONAJUSTE, CONTARJE,
    CONNDEBITO, CONNCREDITO, CONRETENPRO, CONRETENCLI)
VALUES (1, 1, 1, GETDATE(), 1, 0, 2,
    'CODIGO', 'CODIGO DE BARRA', 'CODIGO NUMERICO', 1, 0, 0, 1, 0, 'dd/MM/yyyy',
    '0,0,0', '0,0,0', '0,0,0', '0,0,0', '0,0,0', '0,0,0', '0,0,0', '0,0,0', '0,0,0', '0,0,0',
    8, 8, 8, 9, 10, 12,
    1, 1, 1, 1, 1, 1, 1, 1, 1, 1,
    1, 1, 1, 1)

INSERT INTO CONPARAMETRO (CODEMPRESA, INICIO, FIN, ULTIMOASIENTO)
VALUES (1, '01/01/2026', '31/12/2026', 0)
