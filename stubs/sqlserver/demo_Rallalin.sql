-- Demo data of the central database for runs against the stand-in.
INSERT INTO Clientes (Cnpj, AppFDig) VALUES ('11.222.333/0001-81', 1);
