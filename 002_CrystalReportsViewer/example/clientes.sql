CREATE TABLE clientes (codigo TEXT PRIMARY KEY, nombre TEXT NOT NULL);
INSERT INTO clientes VALUES ('C001', 'Ferretería Los Andes');
INSERT INTO clientes VALUES ('C002', 'Distribuidora Austral');
INSERT INTO clientes VALUES ('C003', 'Comercial Pacífico');
