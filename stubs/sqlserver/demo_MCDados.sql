-- Demo data of the pharmacy database for runs against the stand-in.
INSERT INTO Classes (Nome, [Desc], DescMax, Ultima_alt) VALUES ('MEDICAMENTOS', 10, 0, '01/12/2026 08:00:00');
INSERT INTO Classes (Nome, [Desc], DescMax, Ultima_alt) VALUES ('PERFUMARIA', 10, 15, '01/12/2026 08:00:00');
INSERT INTO Produto (Cod_prod, Codbarras, Descricao, Unidade, Classe, Fabricante, Pcusto, Pvenda, Desconto, Estoque, Sngpc, UsoCont, [Status], CodFDig, Ultima_mov) VALUES (1, '7891000100103', 'DIPIRONA 500MG 10 COMPRIMIDOS', 'CX', 'MEDICAMENTOS', 'FARMACÊUTICA EXEMPLO', 3.10, 10.00, 0, 25, 0, 0, 'A', '', '01/12/2026 09:00:00');
INSERT INTO Produto (Cod_prod, Codbarras, Descricao, Unidade, Classe, Fabricante, Pcusto, Pvenda, Desconto, Estoque, Sngpc, UsoCont, [Status], CodFDig, Ultima_mov) VALUES (2, '7891000200207', 'LOSARTANA 50MG 30 COMPRIMIDOS', 'CX', 'MEDICAMENTOS', 'GENERICOS EXEMPLO', 5.00, 20.00, 17.90, 12, 2, 1, 'A', '', '01/12/2026 09:00:00');
INSERT INTO Produto (Cod_prod, Codbarras, Descricao, Unidade, Classe, Fabricante, Pcusto, Pvenda, Desconto, Estoque, Sngpc, UsoCont, [Status], CodFDig, Ultima_mov) VALUES (3, '7891000300301', 'SABONETE LÍQUIDO 250ML', 'UN', 'PERFUMARIA', 'COSMÉTICOS EXEMPLO', 4.00, 12.00, 0, 40, 0, 0, 'A', '', '01/12/2026 09:00:00');
INSERT INTO Produto (Cod_prod, Codbarras, Descricao, Unidade, Classe, Fabricante, Pcusto, Pvenda, Desconto, Estoque, Sngpc, UsoCont, [Status], CodFDig, Ultima_mov) VALUES (4, '1234567', 'ALGODAO 50G', 'UN', 'PERFUMARIA', 'COSMÉTICOS EXEMPLO', 1.00, 3.50, 0, 10, 0, 0, 'A', '', '01/12/2026 09:00:00');
INSERT INTO Produto (Cod_prod, Codbarras, Descricao, Unidade, Classe, Fabricante, Pcusto, Pvenda, Desconto, Estoque, Sngpc, UsoCont, [Status], CodFDig, Ultima_mov) VALUES (5, '7891000500505', 'XAROPE FORA DE LINHA 100ML', 'FR', 'MEDICAMENTOS', 'FARMACÊUTICA EXEMPLO', 6.00, 15.00, 0, 0, 0, 0, 'I', '', '01/12/2026 09:00:00');
INSERT INTO Parametros (VersaoBanco, HostMicro) VALUES (215, '127.0.0.1,1666');
INSERT INTO Usuarios (Codigo, Nome, Tipo) VALUES (1, 'ADMINISTRADOR', 1);
INSERT INTO Convenios (Codigo, Nome, Tipo) VALUES (1, 'PARTICULAR', 1);
INSERT INTO Empresa (Cnpj) VALUES ('11222333000181');
