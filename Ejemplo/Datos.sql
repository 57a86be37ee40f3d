-- Catalogue rows for the example (company 1, user 1).
INSERT INTO Moneda VALUES (1, 'GS', 'Guaraníes', 1);
INSERT INTO Banco VALUES (1, '01', 'Banco Nacional', 1);
INSERT INTO PlanCuentas VALUES (1, '1.1.01', 'Bancos', 1);
INSERT INTO TipoCredito VALUES (1, '01', 'Depósito', 1);
INSERT INTO Sucursal VALUES (1, 'Casa Central', 1);
INSERT INTO Cobrador VALUES (1, 'Cajero principal');
INSERT INTO Caja VALUES (1, '1', 1);
INSERT INTO Billetes VALUES (1, 'Billete de 100.000'), (2, 'Billete de 50.000');
INSERT INTO EstadoCheque VALUES (1, '0', 'En cartera'), (2, '1', 'Depositado');
INSERT INTO ChequeRecibido VALUES (1, '000123', 'Comercial Asunción', '20261220', 100000, 1, 1);
