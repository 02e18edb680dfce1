-- Tables of the central database (Rallalin) that AppFarmaDig reads.
CREATE TABLE Parametros (
    VersaoFarmaDig TEXT NULL
);

CREATE TABLE Clientes (
    Cnpj VARCHAR(18) NOT NULL PRIMARY KEY,
    AppFDig INT NOT NULL DEFAULT 0
);

CREATE TABLE IpClientes (
    Cnpj VARCHAR(18) NOT NULL PRIMARY KEY,
    Ip VARCHAR(100) NOT NULL DEFAULT ''
);
